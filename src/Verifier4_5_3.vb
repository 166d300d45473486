' Passes only when the work document's settings part holds no AutoHyphenation element. The
' element's presence fails the check whatever its value.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Validation
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging

Public Class Verifier4_5_3
    Inherits AbstractWordprocessingDocumentVerifier


    Protected Overrides Function VerifyInner() As Boolean
        Dim wSettings As Settings = WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings

        Dim wAuto As AutoHyphenation = wSettings.Elements(Of AutoHyphenation)().FirstOrDefault()

        If Not wAuto Is Nothing Then
            Return False
        End If

        Return True

    End Function
End Class
