' Compares the ruby (phonetic guide) markup in the paragraph containing TargetText between the
' work and answer documents. Runs are paired by position among the paragraph's direct child runs,
' so both paragraphs must have the same number of runs. For each pair holding a Ruby, the guide
' text, its font size and the base text must match. Pairs without ruby on either side are skipped.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_6_4
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetText = "ぎんえん銀塩いちがん一眼レフとデジタル一眼レフの違い"

    Protected Overrides Function VerifyInner() As Boolean
        Dim WorkPara As Paragraph = WorkDocument.GetParagraph(TargetText, False, False, True)
        If WorkPara Is Nothing Then
            Return False
        End If

        Dim AnsPara As Paragraph = AnswerDocument.GetParagraph(TargetText, False, False, True)

        Dim WorkRuns As IEnumerable(Of Run) = WorkPara.Elements(Of Run)()
        Dim AnsRuns As IEnumerable(Of Run) = AnsPara.Elements(Of Run)()

        If Not WorkRuns.Count = AnsRuns.Count Then
            Return False
        End If

        For i As Integer = 0 To AnsRuns.Count - 1
            Dim WorkRuby As Ruby = WorkRuns(i).Descendants(Of Ruby)().FirstOrDefault
            Dim AnsRuby As Ruby = AnsRuns(i).Descendants(Of Ruby)().FirstOrDefault

            If WorkRuby Is Nothing AndAlso AnsRuby Is Nothing Then
                Continue For
            End If

            ' Xor is true when exactly one side is Nothing, so ruby present on only one side
            ' fails.
            If WorkRuby Is Nothing Xor AnsRuby Is Nothing Then
                Return False
            End If

            ' The first Run under Ruby is the guide run, because the guide text element comes
            ' before rubyBase in document order.
            Dim WorkGuideRun As Run = WorkRuby.Descendants(Of Run)().FirstOrDefault
            Dim AnsGuideRun As Run = AnsRuby.Descendants(Of Run)().FirstOrDefault

            If Not IsSameVal_OpenXmlSimpleType(WorkGuideRun.RunProperties.FontSize.Val, AnsGuideRun.RunProperties.FontSize.Val, Nothing) Then
                Return False
            End If

            If Not WorkGuideRun.InnerText.Equals(AnsGuideRun.InnerText) Then
                Return False
            End If

            Dim WorkRubyBase As RubyBase = WorkRuns(i).Descendants(Of RubyBase)().FirstOrDefault
            Dim AnsRubyBase As RubyBase = AnsRuns(i).Descendants(Of RubyBase)().FirstOrDefault

            If Not WorkRubyBase.InnerText.Equals(AnsRubyBase.InnerText) Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
