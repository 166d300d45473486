' Checks that specific Spanish words are tagged with the es-ES language on the runs that hold
' them. Each target text locates a paragraph, and the words are then matched against whole runs,
' so the result depends on how the text is split into runs: "vino blanco" is expected as the runs
' "vino ", "b" and "lanco". The first run that fails ends the check with False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 検証手順33-1
''' </summary>
Public Class Verifier2_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    ' ３．文字「vino blanco」および「vino tinto」にスペイン語が設定されているか（２）
    ' ４．文字「b」「lanco」にスペイン語が設定されているか（２）
    ' ５．文字「tinto」にスペイン語が設定されているか（２）

    Private Shared ReadOnly TargetRunTexts As New List(Of String) From {
        "vino blanco",
        "vino tinto",
        "blanco",
        "tinto"
    }

    ''' <summary>
    ''' 検証を実行して結果を返す
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        For Each targetText In TargetRunTexts
            Dim paragraphs = WorkDocument.GetParagraphs(targetText, True, False, True)
            ' Only paragraphs(0), the first paragraph returned for the target text, is searched by
            ' the run checks below.
            Select Case targetText
                Case TargetRunTexts(0)
                    If checkLanguages("vino ", paragraphs(0)) = False Then Return False
                    If checkLanguages("b", paragraphs(0)) = False Then Return False
                    If checkLanguages("lanco", paragraphs(0)) = False Then Return False
                ' For "blanco" the last matching run is taken, so when the paragraph holds several
                ' runs reading "b" or "lanco" the final ones are checked.
                Case TargetRunTexts(2)
                    If checkLanguages_last("b", paragraphs(0)) = False Then Return False
                    If checkLanguages_last("lanco", paragraphs(0)) = False Then Return False
                Case Else
                    If checkLanguages(targetText, paragraphs(0)) = False Then Return False
            End Select
        Next

        Return True
    End Function

    Private Function checkLanguages(targetText As String, targetParagraph As Paragraph) As Boolean
        ' A run matches only when its first Text element equals the target exactly, so "vino
        ' tinto" must sit alone in one run. Only the Val of the first Languages element is
        ' compared; East Asian and bidirectional language attributes are not read.
        Dim targetRun = targetParagraph.Descendants(Of Run).Where(Function(r) r.Elements(Of Text).FirstOrDefault() IsNot Nothing AndAlso targetText.Equals(r.Elements(Of Text).FirstOrDefault().Text)).FirstOrDefault()
        If targetRun Is Nothing Then Return False
        Dim lang = targetRun.Descendants(Of Languages)().FirstOrDefault()
        If lang Is Nothing Then Return False
        If "es-ES".Equals(lang.Val?.Value) = False Then Return False
        Return True
    End Function

    Private Function checkLanguages_last(targetText As String, targetParagraph As Paragraph) As Boolean
        Dim targetRun = targetParagraph.Descendants(Of Run).Where(Function(r) r.Elements(Of Text).LastOrDefault() IsNot Nothing AndAlso targetText.Equals(r.Elements(Of Text).LastOrDefault().Text)).LastOrDefault()
        If targetRun Is Nothing Then Return False
        Dim lang = targetRun.Descendants(Of Languages)().FirstOrDefault()
        If lang Is Nothing Then Return False
        If "es-ES".Equals(lang.Val?.Value) = False Then Return False
        Return True
    End Function


End Class
