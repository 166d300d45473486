' Passes only when the VBAWarnings value read from Word's registry settings is exactly 4; any
' other value fails.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_7_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim Reg As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo
        If Not Reg.Value = 4 Then
            Return False
        End If

        Return True
    End Function

End Class
