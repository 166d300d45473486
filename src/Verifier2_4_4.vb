' Passes only if the theme file named SubDocFileName exists at the location
' FileUtility.ResourceFileInDocument derives from that name; the file's contents are never read.
Imports System.IO
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_4_4
    Inherits AbstractWordprocessingDocumentVerifier

    Const SubDocFileName As String = "株主総会_bp.thmx"

    Protected Overrides Function VerifyInner() As Boolean

        Dim file = FileUtility.ResourceFileInDocument(New FileInfo(SubDocFileName))
        If file.Exists = False Then
            Return False
        End If

        Return True
    End Function
End Class
