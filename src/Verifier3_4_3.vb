' Checks that the footer used by the document's last section holds a page-number field whose
' instruction text equals AnswerText. VerifyInner finds the Default footer reference in the last
' SectionProperties, loads that footer through GetFooter, and takes the first content block under
' the footer's first child. It passes that block's runs to GetRunsText, which joins only the run
' texts containing MERGEFORMAT.
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_4_3
	Inherits AbstractWordprocessingDocumentVerifier

	Private Const AnswerText As String = " PAGE  \* ArabicDash  \* MERGEFORMAT "

	Protected Overrides Function VerifyInner() As Boolean

		'【再現】最後のセクションのフッターにページフィールドを挿入した場合、最後のセクションプロパティにフッター参照が格納される
		Dim SectionPropertiesWork As SectionProperties = WorkDocument.Body.Descendants(Of SectionProperties).LastOrDefault
		' Only the Default-type reference counts, so first-page and even-page footers are ignored.
		Dim FooterReference As FooterReference = SectionPropertiesWork.Elements(Of FooterReference).FirstOrDefault(Function(fr) fr.Type.Value = HeaderFooterValues.Default)
		If FooterReference Is Nothing Then Return False
		Dim FooterWork As Footer = GetFooter(WorkDocument, FooterReference.Id.Value)

		'【再現】フィールドコードは仕様に称し、FieldCharがSdtContentBlockに格納される
		Dim ContentBlock As SdtContentBlock = FooterWork.FirstOrDefault.Elements(Of SdtContentBlock).FirstOrDefault
		If ContentBlock Is Nothing Then Return False
		Dim runs As IEnumerable(Of Run) = ContentBlock.Descendants(Of Run)()
		If runs IsNot Nothing Then
			Dim runsText As String = GetRunsText(runs)
			' Equals is exact, so the spaces inside AnswerText, including the double spaces before
			' each switch, must match.
			If Not runsText.Equals(AnswerText) Then
				Return False
			End If
		End If

		Return True
	End Function

	Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String

		Dim sb As New StringBuilder
		For Each Item As Run In Runs
			Dim runText As String = Item.InnerText
			' Runs without MERGEFORMAT, such as field characters or the shown page number, add
			' nothing, so normally only the instruction run is compared.
			If runText IsNot Nothing And runText.Contains("MERGEFORMAT") Then
				sb.Append(runText)
			End If
		Next

		Return sb.ToString
	End Function

End Class
