' Passes only when the work document's settings contain a DocumentProtection element whose
' Enforcement value is not True; a missing element fails.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Validation
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging

Public Class Verifier4_6_2
    Inherits AbstractWordprocessingDocumentVerifier


    Protected Overrides Function VerifyInner() As Boolean

        If WorkDocument.Settings.DocumentProtection Is Nothing Then
            Return False
        ElseIf WorkDocument.Settings.DocumentProtection.Enforcement.Value = True Then
            Return False
        End If

        Return True

    End Function
End Class
