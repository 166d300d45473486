' Passes only when the theme file named by SubDocFileName exists at the location
' FileUtility.ResourceFileInDocument resolves for it; the file's contents are not inspected.
Imports Zalrovan.Mos.Mos2019.Core
Imports System.IO

Public Class Verifier5_7_1

    Inherits AbstractWordprocessingDocumentVerifier

    Private Const SubDocFileName As String = "イベント_bp.thmx"

    Protected Overrides Function VerifyInner() As Boolean

        Dim fi As FileInfo = FileUtility.ResourceFileInDocument(New FileInfo(SubDocFileName))
        If Not fi.Exists Then Return False
        Return True

    End Function

End Class
