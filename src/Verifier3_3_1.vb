' Passes when the page setup dialog control has the same visibility on the document-specific quick
' access toolbar of the work document and of the answer document. GetPageSetupDialogVisible walks
' from the customizations part down through CustomUI, the ribbon, the toolbar and its
' document-specific controls, and returns False at the first level that is missing. Because of
' this, a document that lacks the control counts the same as one where the control is hidden.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_3_1
	Inherits AbstractWordprocessingDocumentVerifier

	Private Const TargetControlIdQ As String = "mso:PageSetupDialog"

	Protected Overrides Function VerifyInner() As Boolean

		If GetPageSetupDialogVisible(WorkDocument) <> GetPageSetupDialogVisible(AnswerDocument) Then Return False

		Return True
	End Function

	Private Function GetPageSetupDialogVisible(document As Mos2019.Core.WordprocessingDocument) As Boolean

		'クイックアクセスツールバーに関する情報はQuickAccessToolbarCustomizationsPartに実態がある
		Dim CustomizationsPart As QuickAccessToolbarCustomizationsPart = document.Document.QuickAccessToolbarCustomizationsPart
		If CustomizationsPart Is Nothing Then Return False

		Dim custom As CustomUI = CustomizationsPart.CustomUI
		If custom Is Nothing Then Return False

		Dim ToolbarRibbon As Ribbon = custom.Ribbon
		If ToolbarRibbon Is Nothing Then Return False

		Dim Toolbar As QuickAccessToolbar = ToolbarRibbon.QuickAccessToolbar
		If Toolbar Is Nothing Then Return False

		Dim SpecificQuickAccessToolbarControls As DocumentSpecificQuickAccessToolbarControls = Toolbar.DocumentSpecificQuickAccessToolbarControls
		If SpecificQuickAccessToolbarControls Is Nothing Then Return False

		Dim controlClones As IEnumerable(Of QuickAccessToolbarControlClone) = SpecificQuickAccessToolbarControls.Descendants(Of QuickAccessToolbarControlClone)()
		' Takes the first control clone whose qualified id, read as text through CStr, equals
		' TargetControlIdQ.
		Dim ToolbarControlPageSetup As QuickAccessToolbarControlClone = controlClones.Where(Function(c) CStr(c.IdQ) = TargetControlIdQ).FirstOrDefault
		If ToolbarControlPageSetup Is Nothing Then Return False

		Return ToolbarControlPageSetup.Visible.Value
	End Function
End Class
