' Checks a mail-merge task. Document settings must declare a form-letter merge whose connection
' string points to the expected Excel data file, that workbook's cell E5 must hold AnswerText, and
' two merge-field paragraphs must have exact texts. XLGetCellValue reads one cell through the Open
' XML spreadsheet API and resolves shared-string and boolean cells. Each step returns False at the
' first mismatch.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core
Imports System.IO
Imports System.Text.RegularExpressions
Public Class Verifier5_7_3

    Inherits AbstractWordprocessingDocumentVerifier

    Private Const FileName As String = "生徒名簿_bp.xlsx"
    Private Const AnswerText As String = "千葉県千葉市美浜区中瀬1-*"

    ''' <summary>
    ''' Field-instruction fragments used to locate paragraphs; the second contains two spaces, as
    ''' does its expected text below.
    ''' </summary>
    Private Shared ReadOnly TargetTexts As New List(Of String)(New String() {"MERGEFIELD クラス", "MERGEFIELD  氏名"})


    Protected Overrides Function VerifyInner() As Boolean

        '宛先リストがあるか
        Dim tMailMerge As DocumentFormat.OpenXml.Wordprocessing.MailMerge =
            WorkDocument.Settings.Base.Elements(Of DocumentFormat.OpenXml.Wordprocessing.MailMerge).FirstOrDefault
        If tMailMerge Is Nothing Then Return False
        If Not tMailMerge.MainDocumentType.Val.Value = DocumentFormat.OpenXml.Wordprocessing.MailMergeDocumentValues.FormLetter Then Return False
        If tMailMerge.ConnectString Is Nothing Then Return False
        Dim tConnectString As String = tMailMerge.ConnectString.Val.Value
        ' The group captures everything after "Data Source=" up to the next semicolon, so "…;Data
        ' Source=C:\x\a.xlsx;Mode=…" gives "C:\x\a.xlsx". If there is no match, the value is empty
        ' and the next test fails.
        Dim m As Match = Regex.Match(tConnectString, "Data Source=(?<DataSource>[^;]*);")
        Dim tDBFilePath As String = m.Groups("DataSource").Value
        If String.IsNullOrEmpty(tDBFilePath) Then Return False
        Dim ResultInfo As FileInfo = New FileInfo(tDBFilePath)
        If Not ResultInfo.Exists Then Return False
        Dim AnswerInfo As FileInfo = FileUtility.ResourceFileInDocument(New FileInfo(FileName))
        ' FullName normalises both paths, and String.Equals compares ordinally and
        ' case-sensitively, so paths differing only in letter case fail.
        If Not String.Equals(ResultInfo.FullName, AnswerInfo.FullName) Then Return False

        ' Reads the workbook at the resolved path, so the data file itself must contain the value.
        ' The asterisk in AnswerText is matched literally, since Equals does no pattern matching.
        Dim tAddress As String = XLGetCellValue(ResultInfo.FullName, "Sheet1", "E5")
        If Not tAddress.Equals(AnswerText) Then Return False

        'ウィザード実行結果を確認
        For i As Integer = 0 To TargetTexts.Count - 1
            Dim targetP As DocumentFormat.OpenXml.Wordprocessing.Paragraph =
                WorkDocument.GetParagraph(TargetTexts(i), True, False, True)
            If targetP Is Nothing Then Return False

            Select Case i
                Case 0

                    ' The paragraph's InnerText joins the text of all its descendants, including
                    ' field instruction text, which is why the expected value contains MERGEFIELD.
                    If Not targetP.InnerText.Equals(
                        "3年 MERGEFIELD クラス 1組") Then Return False

                Case 1

                    ' Two forms are accepted: half-width result text, or a DBCHAR switch with
                    ' full-width result text.
                    If Not targetP.InnerText.Equals(
                                  " MERGEFIELD  氏名 Marian Adams様") And
                        Not targetP.InnerText.Equals(
                                  " MERGEFIELD  氏名 \* DBCHAR Ｍａｒｉａｎ　Ａｄａｍｓ様") Then Return False         'ドキュメント内は全角スペース
            End Select

        Next

        Return True

    End Function


    ''' <summary>
    ''' Returns the cell's raw text, resolved through the shared string table for shared-string
    ''' cells or mapped to "FALSE"/"TRUE" for boolean cells. Returns Nothing when the cell is absent
    ''' and throws ArgumentException when no sheet has the given name.
    ''' </summary>
    Public Function XLGetCellValue(fileName As String, sheetName As String, addressName As String) As String

        Dim value As String = Nothing

        ' Open the document as read only.
        Using document As SpreadsheetDocument = SpreadsheetDocument.Open(fileName, False)
            Dim workbookPart As WorkbookPart = document.WorkbookPart
            ' Finds the sheet by its display name; its Id then maps to the worksheet part.
            Dim sheet As Spreadsheet.Sheet = workbookPart.Workbook.Descendants(Of Spreadsheet.Sheet)().Where(Function(s) s.Name = sheetName).FirstOrDefault()

            ' Throw an exception if there is no sheet.
            If sheet Is Nothing Then
                Throw New ArgumentException("sheetName")
            End If

            Dim sheetPart As WorksheetPart = DirectCast(workbookPart.GetPartById(sheet.Id), WorksheetPart)
            ' Matches the cell reference text exactly, so "E5" is found but "e5" is not.
            Dim c As Spreadsheet.Cell = sheetPart.Worksheet.Descendants(Of Spreadsheet.Cell)().Where(Function(cl) cl.CellReference = addressName).FirstOrDefault()

            ' If the cell does not exist, return Nothing.
            If c IsNot Nothing Then
                ' For cells with no data type, or with types other than the two handled below,
                ' this raw text is returned unchanged.
                value = c.InnerText

                If c.DataType IsNot Nothing Then
                    Select Case c.DataType.Value
                        Case Spreadsheet.CellValues.SharedString
                            ' For shared strings, look up the value in the shared strings table.
                            Dim stringTable As SharedStringTablePart = workbookPart.GetPartsOfType(Of SharedStringTablePart)().FirstOrDefault()

                            ' If the shared string table is missing, something is wrong.
                            ' Just return the index that is in the cell.
                            ' Otherwise, look up the correct text in the table.
                            If stringTable IsNot Nothing Then
                                ' The cell text is a zero-based index into the shared string
                                ' table, so "3" selects the fourth item.
                                value = stringTable.SharedStringTable.ElementAt(Int32.Parse(value)).InnerText
                            End If
                            Exit Select
                        Case Spreadsheet.CellValues.Boolean
                            Select Case value
                                ' Boolean cells store "0" or "1"; any value other than "0" becomes
                                ' TRUE.
                                Case "0"
                                    value = "FALSE"
                                    Exit Select
                                Case Else
                                    value = "TRUE"
                                    Exit Select
                            End Select
                            Exit Select
                    End Select
                End If

            End If

        End Using

        Return value

    End Function

End Class
