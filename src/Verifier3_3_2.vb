' Checks that the work document carries an editing restriction for forms that matches the answer.
' Enforcement must equal the answer's value, the edit type must be forms, and a hash must be
' present. A latent style exception with Locked, a formatting restriction, an auto-format override
' or a style-lock setting each fail the check. Every check returns False at once, so their order
' only decides which failure is reported first.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_3_2
	Inherits AbstractWordprocessingDocumentVerifier

	Protected Overrides Function VerifyInner() As Boolean

		Dim protection As DocumentProtection = WorkDocument.Settings.DocumentProtection

		'DocumentProtectionが存在しなければSomethingがおかしい
		If protection Is Nothing Then Return False

		Dim DocumentProtectionAns As DocumentProtection = AnswerDocument.Settings.DocumentProtection

		'【再現】空白文書では、LatentStylesにexceptionを持つスタイルは無し
		'【再現】編集制限を設定した時点でlocked="0"のままなのが、Officeの仕様のようだ
		Dim StylesWork As Styles = WorkDocument.StyleDefinitionsPart.Styles
		Dim StylesAns As Styles = AnswerDocument.StyleDefinitionsPart.Styles

		' Only the presence of Locked is tested, so even locked="0" on any exception fails.
		For Each latentStyleException As LatentStyleExceptionInfo In StylesWork.LatentStyles
			If latentStyleException.Locked IsNot Nothing Then
				Return False
			End If
		Next

		' Enforcement is the only value read from the answer document's protection.
		If Not protection.Enforcement.Value.Equals(DocumentProtectionAns.Enforcement.Value) Then Return False

		'【Open Q】documentProtectionタグ　中身のproperty
		If protection.Formatting IsNot Nothing Then Return False

		'【Open Q】official-word-processing.xmlには認識されず、Visual Studioで認識されたプロパティ（無視してよい）
		If WorkDocument.Settings.AutoFormatOverride IsNot Nothing Then Return False

		If WorkDocument.Settings.StyleLockThemesPart IsNot Nothing Then Return False
		If WorkDocument.Settings.StyleLockStylesPart IsNot Nothing Then Return False

		'【再現】選択された保護タイプや保護文字列（hash）がどこに記録されるかはOpenXmlで決定した。
		'よって、保護タイプと保護文字列(hash)が正しくdocumentProtectionの子要素に記録されていること以外は無視してよい。
		If WorkDocument.Settings.DocumentProtection.Edit.Value <> DocumentProtectionValues.Forms Then Return False
		' Only the presence of the hash is checked and not its value, so any password passes.
		If WorkDocument.Settings.DocumentProtection.Hash Is Nothing Then Return False

		Return True
	End Function

End Class
