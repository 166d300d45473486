' Verifies a mail-merge setup in the work document. VerifyInner reads the w:mailMerge settings and
' requires a form-letter main document, a connection string whose Data Source is an existing file
' equal to the resource workbook's full path, and a data source object. It then finds the
' paragraph holding the 会社名 merge field and checks the field's instruction text. GetRuns picks the
' runs between the field's begin and separate markers, and GetRunsText joins their text for
' comparison with AnswerText.
Imports Zalrovan.Mos.Mos2019.Core
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const FileName As String = "お客様リスト_bp.xlsx"
    Private Const TargetText As String = " MERGEFIELD 会社名 «会社名»　御中"
    Private Const AnswerText As String = " MERGEFIELD 会社名 "

    ''' <summary>
    ''' 検証内容（<see cref="AbstractVerifier.VerificationItems"/>）をひとつひとつ検証します。
    ''' </summary>
    ''' <returns>検証に成功した場合、true。失敗した場合、false。</returns>
    ''' <remarks>
    ''' <para>★<see cref="AbstractVerifier.VerificationItems"/>にすでに<see cref="VerificationItem"/>が登録されている場合、それらの検証に成功したときにtrueを返してください。</para>
    ''' <para>★<see cref="VerificationItem"/>を登録されていない場合、独自の検証を行ってください。</para>
    ''' </remarks>
    Protected Overrides Function VerifyInner() As Boolean
        Dim MailMerge As MailMerge = WorkDocument.Settings.Base.Elements(Of MailMerge).FirstOrDefault()
        If MailMerge Is Nothing Then Return False
        If Not MailMerge.MainDocumentType.Val.Value = MailMergeDocumentValues.FormLetter Then Return False
        If MailMerge.ConnectString Is Nothing Then Return False
        Dim connectionString As String = MailMerge.ConnectString.Val.Value

        ' The group takes everything after "Data Source=" up to the next semicolon; e.g.
        ' "Provider=X;Data Source=list.xlsx;Mode=Read" gives "list.xlsx". Without a semicolon
        ' after the path the match fails, and the empty group fails the check.
        Dim m As Match = Regex.Match(connectionString, "Data Source=(?<DataSource>[^;]*);")
        Dim DataSourceString As String = m.Groups("DataSource").Value
        If String.IsNullOrEmpty(DataSourceString) Then Return False
        Dim DataSourceInfo As New FileInfo(DataSourceString)
        If Not DataSourceInfo.Exists Then Return False
        Dim ResourceFile As FileInfo = FileUtility.ResourceFileInDocument(New FileInfo(FileName))
        ' String.Equals compares ordinally and case-sensitively, so a path that differs only in
        ' letter case is rejected.
        If Not String.Equals(DataSourceInfo.FullName, ResourceFile.FullName) Then Return False
        Dim DataSourceObject As DataSourceObject = MailMerge.DataSourceObject
        If DataSourceObject Is Nothing Then Return False

        Dim TargetParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If TargetParagraph Is Nothing Then Return False
        ' Nothing here means the paragraph lacks a field begin or separate marker.
        Dim Runs As IEnumerable(Of Run) = GetRuns(TargetParagraph)
        If Runs Is Nothing Then Return False
        Dim instructionText As String = GetRunsText(Runs)
        If Not instructionText.Equals(AnswerText) Then Return False

        Return True
    End Function

    Private Function GetRuns(ByVal paragraph As Paragraph) As IEnumerable(Of Run)
        Dim paragraphRuns As IEnumerable(Of Run) = paragraph.Descendants(Of Run)()
        Dim StartRun As Run = paragraphRuns.FirstOrDefault(Function(r)
                                                               Dim FieldChar As FieldChar = r.Descendants(Of FieldChar).FirstOrDefault()
                                                               Return FieldChar IsNot Nothing AndAlso FieldChar.FieldCharType.Value = FieldCharValues.Begin
                                                           End Function
        )
        If StartRun Is Nothing Then Return Nothing
        Dim StartRunIndex As Integer = paragraphRuns.IndexOf(StartRun)
        Dim EndRun As Run = paragraph.Descendants(Of Run)().LastOrDefault(Function(r)
                                                      Dim FieldChar As FieldChar = r.Descendants(Of FieldChar).FirstOrDefault()
                                                      Return FieldChar IsNot Nothing AndAlso FieldChar.FieldCharType.Value = FieldCharValues.Separate
                                                  End Function
        )
        If EndRun Is Nothing Then Return Nothing
        Dim EndRunIndex As Integer = paragraphRuns.IndexOf(EndRun)
        Return paragraphRuns.Where(Function(r)
                                       Return StartRunIndex < paragraphRuns.IndexOf(r) AndAlso paragraphRuns.IndexOf(r) < EndRunIndex
                                   End Function)
    End Function

    ''' <summary>
    ''' Joins the runs' InnerText so that an instruction split over several runs is still compared
    ''' as one string.
    ''' </summary>
    Private Function GetRunsText(ByVal Runs As IEnumerable(Of Run)) As String
        Dim Sb As New StringBuilder

        For Each item As Run In Runs
            Dim InnerText As String = item.InnerText
            If InnerText IsNot Nothing Then Sb.Append(InnerText)
        Next
        Return Sb.ToString()
    End Function
End Class
