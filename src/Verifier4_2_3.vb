' Checks a task by reading a value back from an Access database file. VerifyInner passes only when
' VerifyMdbData finds the expected text. VerifyMdbData opens the resource .mdb through the Jet OLE
' DB provider, runs TargetSQL and compares the first column of the last row read with the expected
' text. GetRuns and GetRunsText collect and join the runs of a paragraph that lie inside a field.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Text
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing


Public Class Verifier4_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const FileName As String = "第10期理事_bp.mdb"
    Private Const TargetSQL As String = "SELECT 役職 FROM リスト WHERE 姓 = '佐藤' AND 名 = '次郎' "
    Private Const TargetDataText As String = "会計"

    Protected Overrides Function VerifyInner() As Boolean
        If VerifyMdbData(TargetSQL, TargetDataText) = False Then Return False

        Return True
    End Function

    Private Function GetRuns(paragraph As Paragraph, TargetRunText As String) As IEnumerable(Of Run)
        Dim Runs = paragraph.Descendants(Of Run)()
        'フィールドの開始と終了
        Dim FieldStart As Run = Runs.FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin)
        ' Nothing, rather than an empty sequence, comes back when the paragraph has no field-begin
        ' run or no field-end run.
        If FieldStart Is Nothing Then Return Nothing
        Dim FieldStartIndex = Runs.IndexOf(FieldStart)
        ' The last field end is taken, so with several fields the span runs from the first begin
        ' to the last end.
        Dim FieldEnd As Run = paragraph.Descendants(Of Run)().LastOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.End)
        If FieldEnd Is Nothing Then Return Nothing
        Dim FieldEndIndex = Runs.IndexOf(FieldEnd)
        '区切り文字
        Dim SeparateRun As Run = paragraph.Elements(Of Run).FirstOrDefault(Function(r) r.Elements(Of Text).FirstOrDefault IsNot Nothing AndAlso TargetRunText.Equals(r.Elements(Of Text).FirstOrDefault.Text))
        Dim SeparateIndex = Runs.IndexOf(SeparateRun)

        ' Keeps the runs strictly between the field begin and the field end, but only when the run
        ' whose first text equals TargetRunText lies after the field end. With begin at 1, end at
        ' 5 and that run at 7, runs 2 to 4 come back. With that run at 3, the result is empty.
        Dim FinalRuns As IEnumerable(Of Run) = Runs.Where(Function(r) FieldStartIndex < Runs.IndexOf(r) AndAlso Runs.IndexOf(r) < FieldEndIndex AndAlso FieldEndIndex < SeparateIndex)
        Return FinalRuns
    End Function

    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String
        Dim sb As New StringBuilder

        For Each run In Runs
            Dim t As String = run.InnerText
            If t IsNot Nothing Then sb.Append(t)
        Next run

        Return sb.ToString()
    End Function

    Protected Function VerifyMdbData(Sql As String, expectedText As String) As Boolean
        Dim oleDbCn As OleDbConnection = New OleDbConnection
        Dim oleDbCmd As OleDbCommand
        Dim oleDbRead As OleDbDataReader
        Dim data As String = String.Empty
        Dim file As FileInfo = FileUtility.ResourceFileInDocument(New FileInfo(FileName))
        Try
            oleDbCn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file.FullName & ";"
            oleDbCmd = oleDbCn.CreateCommand()
            oleDbCmd.CommandText = TargetSQL
            oleDbCn.Open()
            oleDbRead = oleDbCmd.ExecuteReader()
            ' Only the last row's first column survives. With no rows, data stays String.Empty and
            ' the comparison below fails for any non-empty expected text.
            While oleDbRead.Read()
                data = oleDbRead(0).ToString
            End While
            oleDbCn.Close()
            oleDbCmd.Dispose()
            oleDbCn.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "エラー")
            Return False
        End Try
        If data.Equals(expectedText) = False Then Return False
        Return True
    End Function
End Class
