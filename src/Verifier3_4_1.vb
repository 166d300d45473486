Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_4_1
	Inherits AbstractWordprocessingDocumentVerifier

	Private Const TargetText As String = "■酸味、青（緑）色の食材"
	Protected Overrides Function VerifyInner() As Boolean
		' The paragraph checked is the one right after the heading, and its properties must
		' hold WidowControl.
		Dim nextParagraph As Paragraph = CType(WorkDocument.GetParagraph(TargetText, False, True, True)?.NextSibling(), Paragraph)
           Dim workProps = nextParagraph?.ParagraphProperties
		Dim widow As WidowControl = workProps?.GetFirstChild(Of WidowControl)()

		If widow Is Nothing Then Return False

		Return True
	End Function
   End Class
