Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Compares the run formatting of the first header paragraph with the answer file's, run by
''' run.
''' </summary>
Public Class Verifier4_2_2
	Inherits AbstractWordprocessingDocumentVerifier

	Protected Overrides Function VerifyInner() As Boolean
		' Only the first header reference of the first section is used, whatever its header
		' type.
		Dim WorkHeaderReference As HeaderReference = WorkDocument.Body.Descendants(Of SectionProperties)().FirstOrDefault.Elements(Of HeaderReference).FirstOrDefault
		If WorkHeaderReference Is Nothing Then Return False
		Dim WorkHeader As Header = GetHeader(WorkDocument, WorkHeaderReference.Id.Value)
		If WorkHeader Is Nothing Then Return False
		Dim WorkParagraph As Paragraph = WorkHeader.Elements(Of Paragraph).FirstOrDefault
		If WorkParagraph Is Nothing Then Return False
		Dim AnswerHeaderReference As HeaderReference = AnswerDocument.Body.Descendants(Of SectionProperties)().FirstOrDefault.Elements(Of HeaderReference).FirstOrDefault
		Dim AnswerHeader As Header = GetHeader(AnswerDocument, AnswerHeaderReference.Id.Value)
		Dim AnswerParagraph As Paragraph = AnswerHeader.Elements(Of Paragraph).FirstOrDefault
		Dim WorkRuns As IEnumerable(Of Run) = WorkParagraph.Descendants(Of Run)()
		If WorkRuns Is Nothing Then Return False
		Dim AnswerRuns As IEnumerable(Of Run) = AnswerParagraph.Descendants(Of Run)()
		' Runs are paired by position and compared as raw property XML, so element order
		' matters; a run without properties matches only one without (or with empty) properties. A
		' work header with more runs than the answer's fails, and the answer's extra runs are ignored.
		For i As Integer = 0 To WorkRuns.Count - 1
			If i >= AnswerRuns.Count OrElse WorkRuns(i).RunProperties?.InnerXml <> AnswerRuns(i).RunProperties?.InnerXml Then Return False
		Next i
		Return True
	End Function
End Class
