' Reads Word's autosave interval from the registry through WordRegistry rather than from the
' document, and passes only when the value is exactly 20.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Validation
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging

Public Class Verifier4_6_1
    Inherits AbstractWordprocessingDocumentVerifier


    Protected Overrides Function VerifyInner() As Boolean

        Dim AutosaveInterval As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo

        If AutosaveInterval.Value <> 20 Then
            Return False
        End If

        Return True

    End Function
End Class
