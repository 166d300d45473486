''' <summary>
''' Passes only when a file named FileName exists in the roaming quick-styles directory, and the
''' document itself is not inspected.
''' </summary>
Public Class Verifier3_2_4
	Inherits Mos2019.Core.AbstractWordprocessingDocumentVerifier

	Private Const FileName As String = "研修案内_bp.dotx"

	Protected Overrides Function VerifyInner() As Boolean

		'対象のディレクトリを取得
		Dim QuickStylesiDir As IO.DirectoryInfo = SettingsWorkerBase.GetRoamingQuickStylesPath()

		Dim StyleFile As New IO.FileInfo(IO.Path.Combine(QuickStylesiDir.FullName, FileName))

		'ファイルが存在すればOK
		Return StyleFile.Exists
	End Function

End Class
