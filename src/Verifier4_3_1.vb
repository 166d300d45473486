' Reads the VBAWarnings registry setting through WordRegistry and passes only when its integer
' value is exactly 3.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim workRegistory = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo()

        If workRegistory.Value <> 3 Then
            Return False
        End If

        Return True
    End Function
End Class
