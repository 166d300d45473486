' Checks the work document's settings for tracked-changes protection. Revision tracking must be
' on, and editing must be restricted to tracked changes. Every hash-related attribute of the
' document protection element must also be present. Only presence is tested; the hash, salt, spin
' count and algorithm values are never compared.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        If WorkDocument.Settings.TrackRevisions Is Nothing Then
            Return False
        End If

        ' The null-conditional chain turns a missing DocumentProtection or Edit into Nothing,
        ' which fails Equals. Once this passes, DocumentProtection is known to exist for the
        ' direct accesses below.
        If Not "trackedChanges".Equals(WorkDocument.Settings.DocumentProtection?.Edit?.InnerText) Then
            Return False
        End If

        If WorkDocument.Settings.DocumentProtection.CryptographicAlgorithmClass Is Nothing Then
            Return False
        End If

        If WorkDocument.Settings.DocumentProtection.CryptographicAlgorithmSid Is Nothing Then
            Return False
        End If

        If WorkDocument.Settings.DocumentProtection.CryptographicAlgorithmType Is Nothing Then
            Return False
        End If

        If WorkDocument.Settings.DocumentProtection.CryptographicProviderType Is Nothing Then
            Return False
        End If

        If WorkDocument.Settings.DocumentProtection.CryptographicSpinCount Is Nothing Then
            Return False
        End If

        If WorkDocument.Settings.DocumentProtection.Enforcement Is Nothing Then
            Return False
        End If

        If WorkDocument.Settings.DocumentProtection.Hash Is Nothing Then
            Return False
        End If

        If WorkDocument.Settings.DocumentProtection.Salt Is Nothing Then
            Return False
        End If

        Return True
    End Function

End Class
