Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Text

''' <summary>
''' タスク2-2-3 検証クラス
''' </summary>
Public Class Verifier2_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 対象の段落を識別するテキスト
    ''' </summary>
    Private Const TargetText_Title As String = "テーマ：微生物光学実験"

    ''' <summary>
    ''' 処理対象段落内の置換対象テキスト
    ''' </summary>
    Private Const RunsText_Title As String = " TITLE   \* MERGEFORMAT 微生物光学実験"

    ''' <summary>
    ''' 対象の段落を識別するテキスト
    ''' </summary>
    Private Const TargetText_File As String = "ファイル名：wx2-2-3"

    ''' <summary>
    ''' 処理対象段落内の置換対象テキスト
    ''' </summary>
    Private Const RunsText_File As String = " FILENAME   \* MERGEFORMAT wx2-2-3"

    ''' <summary>
    ''' 対象の段落を識別するテキスト
    ''' </summary>
    Private Const TargetText_File_2 As String = "ファイル名：wx2-2_実験レポート_bp"

    ''' <summary>
    ''' 処理対象段落内の置換対象テキスト
    ''' </summary>
    Private Const RunsText_File_2 As String = " FILENAME   \* MERGEFORMAT wx2-2_実験レポート_bp"

    ''' <summary>
    ''' 検証処理を行います。
    ''' </summary>
    ''' <returns> 検証結果を返します（TRUE:正解/FALSE:不正解）</returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' "タイトル" の検証
        Dim workParagraphText As String = TargetText_Title
        Dim answerParagraphText As String = TargetText_Title
        Dim expectedFieldText As String = RunsText_Title
        ' Both the work and answer paragraphs are found by the same title text. expectedFieldText is
        ' compared with the text of the runs inside the field.
        If Not Me.IsSameText(workParagraphText, answerParagraphText, expectedFieldText) Then Return False

        'ファイル名の検証

        'Office365テストモードか？
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Production Then
            ' In production mode, the work file-name paragraph and its field result are
            ' expected to show the wx2-2-3 name. Other modes expect the longer name.
            workParagraphText = TargetText_File
            answerParagraphText = TargetText_File
            expectedFieldText = RunsText_File
        Else
            'OfficeLiveテストモードか？
            workParagraphText = TargetText_File_2
            answerParagraphText = TargetText_File
            expectedFieldText = RunsText_File_2
        End If

        ' The file-name check runs only after the title check has passed.
        If Not Me.IsSameText(workParagraphText, answerParagraphText, expectedFieldText) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' 入力されているランが適正なものであることを検証します。
    ''' </summary>
    ''' <param name="TargetText">処理対象段落を識別するテキスト</param>
    ''' <param name="AnswerText">構成を比較する基準となるドキュメント内の段落を識別するテキスト</param>
    ''' <param name="RunsText">対象段落内で処理を行う目的で検索するテキスト</param>
    ''' <returns></returns>
    Private Function IsSameText(TargetText As String, AnswerText As String, RunsText As String) As Boolean

        ' 処理対象の段落を識別する
        Dim TargetParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, True, True)
        ' If no work paragraph carries the identifying text, the answer is wrong before any
        ' field is read.
        If TargetParagraph Is Nothing Then Return False
        ' =================================================================================
        ' Runの存在を検証する
        ' =================================================================================
        ' 処理対象の段落を識別する
        Dim AnswerParagraph = AnswerDocument.GetParagraph(AnswerText, True, True, True)
        Dim TargetRuns = TargetParagraph.Elements(Of Run)()
        Dim AnswerRuns = AnswerParagraph.Elements(Of Run)()

        ' 段落内からフィールドを構成するRunの集合を取得する
        Dim FieldRuns As IEnumerable(Of Run) = GetRuns(TargetParagraph)

        ' =================================================================================
        ' 正しい順序でRunが配置されていることを検証する
        ' =================================================================================
        If FieldRuns IsNot Nothing Then

            ' GetRuns returns Nothing when the paragraph has no begin or no end marker. In
            ' that case a simple field is read below, and a paragraph with no field fails. The joined text
            ' is the instruction followed by the displayed result, e.g. " FILENAME   \*
            ' MERGEFORMAT " + "wx2-2-3". ".docx" is removed from it, so a result shown with
            ' the extension still matches.
            Dim RunsTexts = GetRunsText(FieldRuns)
            ' スペースまで区切っている(TITLEで文字列が入ってくるため）
            If Not RunsTexts.Replace(".docx", "").Equals(RunsText) Then Return False

        Else
            ' Word saves a field with a one-run result as a simple field. Its instruction followed by
            ' its displayed text is compared in the same way.
            Dim TargetField = TargetParagraph.Descendants(Of SimpleField)().FirstOrDefault()
            If TargetField Is Nothing OrElse Not (TargetField.Instruction?.Value & TargetField.InnerText).Replace(".docx", "").Equals(RunsText) Then Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 対象の段落内からフィールドを構成するランの集合を返します。
    ''' </summary>
    ''' <param name="paragraph">対象とする段落</param>
    ''' <returns></returns>
    Private Function GetRuns(paragraph As Paragraph) As IEnumerable(Of Run)
        '==============================================================
        ' 対象ファイルの段落内から以下を抽出する
        ' (1)段落に含まれるRun要素すべて
        ' (2)(1)の中で“フィールドの開始(begin)”を含むRun要素
        ' (3)(1)の中で“フィールドの終了(end)”を含むRun要素
        '  “(2)と(3)の要素の間にあるRunすべて” がフィールドを構成するRun
        '==============================================================
        ' 段落に含まれる要素すべを取得する
        Dim R1 = paragraph.Descendants(Of Run)()

        ' 対象段落内から"フィールドの開始(begin)" を構成する"FieldChar"の存在する index を取得する
        ' FieldCharプロパティのFieldCharTypeプロパティが"FieldCharValues.begin"
        Dim R2 = paragraph.Descendants(Of Run)()
        ' Only the first FieldChar in each run is inspected. The first run whose first one is
        ' a begin marker opens the range.
        Dim StartRun = R2.FirstOrDefault(
            Function(r)
                Return (r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing _
                    AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin)
            End Function)

        ' No begin marker means the paragraph holds no complex field, and Nothing is returned
        ' to the caller.
        If StartRun Is Nothing Then Return Nothing

        ' Indexes are positions among all descendant runs of the paragraph, in document order.
        Dim StartIndex = R1.IndexOf(StartRun)

        ' “フィールドの終了(end)” の存在する index を取得する
        ' FieldCharプロパティのFieldCharTypeプロパティが"FieldCharValues.End"
        Dim R3 = paragraph.Descendants(Of Run)()
        ' The first end marker in the paragraph closes the range. With several fields, only
        ' the runs of the first field are taken.
        Dim EndRun = R3.FirstOrDefault(
            Function(r)
                Return (r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing _
                    AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.[End])
            End Function)

        If EndRun Is Nothing Then Return Nothing

        Dim EndIndex = R1.IndexOf(EndRun)

        ' 対象段落内のRun要素で2要素のindex範囲内にあるものを抽出
        ' Both bounds are exclusive, so the begin and end runs themselves are left out. The
        ' Where is deferred and calls IndexOf for every run, so its cost grows with the square
        ' of the run count.
        Return R1.Where(Function(r) StartIndex < R1.IndexOf(r) AndAlso R1.IndexOf(r) < EndIndex)
    End Function

    ''' <summary>
    ''' 対象のランの集合から指定されたテキストを連結して返します。
    ''' </summary>
    ''' <param name="Runs">抽出元のRun要素の集合</param>
    ''' <returns></returns>
    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String

        ' StringBuilder作成
        Dim sb As New StringBuilder

        ' Each run's InnerText joins all of its text descendants. Runs holding only a field
        ' marker add nothing.
        For Each item As Run In Runs
            ' タグ内部のテキストを取得
            Dim InnerText = item.InnerText

            If InnerText IsNot Nothing Then
                sb.Append(InnerText)
            End If
        Next

        ' 結果を文字列で返す
        Return sb.ToString()
    End Function

End Class
