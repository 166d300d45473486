' Checks the work paragraph found by TargetText. It must contain the file name chosen by the
' current test mode, and its field runs must place RunsText no earlier than TargetText and, once
' joined, contain RunsText. GetRuns narrows the paragraph's runs to the field span plus the run
' just before it, GetRunTextIndex gives positions for the order test, and GetRunsText joins their
' text.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Validation
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports System.Text

Public Class Verifier4_5_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "提出ファイル："
    Private Const RunsText As String = "FILENAME  \* Upper \p  \* MERGEFORMAT"
    Private Const FileName_1 As String = "WX4-5-4.DOCX"
    Private Const FileName_2 As String = "WX4-5_論文_BP.DOCX"

    Protected Overrides Function VerifyInner() As Boolean
        Dim FileName As String

        '問題ファイルの場合
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.FirstTestContent Then
            FileName = FileName_1
        Else
            FileName = FileName_2
        End If

        If Me.IsSameText(TargetText, FileName, RunsText) = False Then
            Return False
        End If


        Return True
    End Function

    Private Function IsSameText(ByVal TargetText As String, ByVal FileName As String, ByVal RunsText As String) As Boolean
        Dim wPara As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)

        If wPara Is Nothing Then
            '段落がないので不可
            Return False
        End If

        ' InnerText includes the field's displayed result, and Contains is case-sensitive, so the
        ' name must appear in the casing of the constant.
        If wPara.InnerText.Contains(FileName) = False Then
            'ファイル名が含まれていないので不可
            Return False
        End If

        Dim Runs As IEnumerable(Of Run) = GetRuns(wPara)

        '位置で比較する
        If Runs Is Nothing OrElse GetRunTextIndex(Runs, RunsText) < GetRunTextIndex(Runs, TargetText) Then
            Return False
        End If


        If Not Runs Is Nothing Then
            Dim joinedText As String = GetRunsText(Runs)

            ' Lowercase ".docx" is removed from the joined text before the substring test.
            If Not joinedText.Replace(".docx", "").Contains(RunsText) Then
                Return False
            End If
        End If

        Return True
    End Function

    Private Function GetRuns(ByVal paragraph As Paragraph) As IEnumerable(Of Run)
        Dim runs As IEnumerable(Of Run) = paragraph.Descendants(Of Run)
        Dim beginRun As Run = paragraph.Descendants(Of Run).FirstOrDefault(Function(r) Not r.Descendants(Of FieldChar).FirstOrDefault Is Nothing _
                                                               AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin)

        If beginRun Is Nothing Then
            Return Nothing
        End If
        ' Subtracting 2, together with the strict comparison below, keeps the run just before the
        ' begin run: a begin run at index 3 gives startindex 1, so runs from index 2 on are
        ' returned.
        Dim startindex As Integer = runs.IndexOf(beginRun) - 2


        Dim endRun As Run = paragraph.Descendants(Of Run).LastOrDefault(Function(r) Not r.Descendants(Of FieldChar).FirstOrDefault Is Nothing _
                                                                                     AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.End)

        If endRun Is Nothing Then
            Return Nothing
        End If

        Dim EndIndex As Integer = runs.IndexOf(endRun)


        ' The strict < EndIndex leaves out the end run itself.
        Return runs.Where(Function(r) startindex < runs.IndexOf(r) AndAlso runs.IndexOf(r) < EndIndex)
    End Function

    Private Function GetRunsText(ByVal Runs As IEnumerable(Of Run)) As String
        Dim builder As StringBuilder = New StringBuilder

        For Each r As Run In Runs
            Dim rText As String = r.InnerText

            If Not rText Is Nothing Then
                builder.Append(rText)
            End If
        Next

        Return builder.ToString

    End Function

    Private Function GetRunTextIndex(ByVal Runs As IEnumerable(Of Run), ByVal TargetText As String) As Integer
        ' Starting at -1 and counting the runs before the first match makes the result one less
        ' than the match position: a match in the third run returns 1.
        Dim index As Integer = -1

        For Each r As Run In Runs
            If r.InnerText.Contains(TargetText) Then
                Exit For
            End If

            index = index + 1
        Next

        Return index

    End Function


End Class
