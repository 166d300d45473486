' Checks a mail-merge task in two stages: the merge data source must hold the expected value for
' one record, and the paragraph containing TargetText must carry the expected merge fields before
' that text. VerifyInner calls VerifyMdbData first and then locates the paragraph. GetRuns cuts
' out the runs between the first field start and the last field end, and GetRunsText joins their
' text for an exact comparison with AnswerText. Any missing piece or mismatch returns False.
Imports System.Text
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core


Public Class Verifier3_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    'ファイル名
    Const FileName As String = "配布先_bp.mdb"

    '解答
    Const TargetText = "　様"
    ''' <summary>
    ''' Holds both field instructions and their displayed results, because GetRunsText joins the
    ''' full inner text of each run. For example, a field with instruction " MERGEFIELD 姓 " and
    ''' result «姓» contributes " MERGEFIELD 姓 «姓»".
    ''' </summary>
    Const AnswerText As String = " MERGEFIELD 姓 «姓» MERGEFIELD 名 «名»"

    '[姓]=山本 [名]=みどり
    Const TargetSQL As String = "SELECT 役職 FROM リスト WHERE 姓 = '山本' AND 名 = 'みどり' "
    '検証データベース 
    '山本家の住所録の役職「町会長」
    Const TargetDataText As String = "町会長"


    ''' <summary>
    '''  検証メソッド
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' The data check runs before the document is inspected, so a wrong data source fails the
        ' whole task whatever the document holds.
        If VerifyMdbData(TargetSQL, TargetDataText) = False Then
            Return False
        End If

        Dim targetParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If targetParagraph Is Nothing Then
            Return False
        End If

        Dim WorkRuns As IEnumerable(Of Run) = GetRuns(targetParagraph, TargetText)

        If WorkRuns Is Nothing Then
            Return False
        End If

        Dim TextWork = GetRunsText(WorkRuns)

        If Not TextWork.Equals(AnswerText) Then
            Return False
        End If

        Return True

    End Function

    Private Function GetRuns(paragraph As Paragraph, TargetRunText As String) As IEnumerable(Of Run)

        Dim Runs = paragraph.Descendants(Of Run)          'ﾊﾟﾗｸﾞﾗﾌ内の全てのRunを取得

        '技:1  フィールドの開始（FieldCharType = Begin）を持つ最初のRunを特定

        Dim FieldChar_First_Run As Run
        Dim FieldChar_First_Index As Integer

        ' A run qualifies only when its first FieldChar is a Begin marker, so a run whose first
        ' marker is Separate or End is skipped.
        FieldChar_First_Run = paragraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin)
        If FieldChar_First_Run Is Nothing Then
            Return Nothing
        End If

        FieldChar_First_Index = Runs.IndexOf(FieldChar_First_Run)

        '技:2  フィールドの終了（FieldCharType = End）を持つ最後のRunを特定

        Dim FieldChar_Last_Run As Run
        Dim FieldChar_Last_Index As Integer

        ' LastOrDefault takes the final End marker, so with two merge fields the range spans both
        ' fields and the gap between them.
        FieldChar_Last_Run = paragraph.Descendants(Of Run).LastOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.End)
        If FieldChar_Last_Run Is Nothing Then
            Return Nothing
        End If

        FieldChar_Last_Index = Runs.IndexOf(FieldChar_Last_Run)

        '技:3  範囲選択された文字列を持つRunを見つけ、そのインデックスを取得

        Dim Text_Search_Run As Run
        Dim Text_Search_Index As Integer

        ' This search uses Elements and not Descendants, so only runs directly under the paragraph
        ' whose first text equals TargetRunText exactly can match; a run with extra characters
        ' does not.
        Text_Search_Run = paragraph.Elements(Of Run).Where(Function(r) r.Elements(Of Text).FirstOrDefault IsNot Nothing AndAlso TargetRunText.Equals(r.Elements(Of Text).FirstOrDefault.Text)).FirstOrDefault
        Text_Search_Index = Runs.IndexOf(Text_Search_Run)

        'フィールドの開始と終了の間にあるRunを選択
        Return Runs.Where(Function(r) FieldChar_First_Index < Runs.IndexOf(r) AndAlso Runs.IndexOf(r) < FieldChar_Last_Index AndAlso FieldChar_Last_Index < Text_Search_Index)

    End Function

    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String

        Dim str As New StringBuilder

        For Each run In Runs '配列内をeachで回し

            ' InnerText covers field instruction text and result text alike; the FieldChar markers
            ' contribute nothing, so runs holding only a marker add an empty string.
            Dim runInner = run.InnerText '各run毎のinnertextを

            If runInner IsNot Nothing Then


                str.Append(runInner)
            End If

        Next

        Return str.ToString                     'nothingでない場合にStrに蓄積

    End Function

    ''' <summary>
    ''' Mdbファイルを読み込みdataが正しいか検証する
    ''' </summary>
    Protected Function VerifyMdbData(Sql As String, TargetDataText As String) As Boolean

        Dim conn As New OleDb.OleDbConnection
        Dim cmd As OleDb.OleDbCommand
        Dim dr As OleDb.OleDbDataReader

        Dim Value = String.Empty

        Dim Mdb As IO.FileInfo = FileUtility.ResourceFileInDocument(New IO.FileInfo(FileName))

        Try
            conn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Mdb.FullName & ";"
            cmd = conn.CreateCommand()
            cmd.CommandText = TargetSQL

            conn.Open()
            dr = cmd.ExecuteReader()
            ' Every row is read and only the last row's first column is kept; with no rows, Value
            ' stays empty and the comparison below fails.
            While dr.Read()
                Value = dr.Item(0).ToString
            End While

            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        Catch ex As Exception
            ' Any failure while connecting or querying shows the message to the user and counts as
            ' a failed verification.
            MessageBox.Show(ex.Message, "エラー")
            Return False
        End Try

        If Not Value.Equals(TargetDataText) Then Return False

        Return True

    End Function

End Class
