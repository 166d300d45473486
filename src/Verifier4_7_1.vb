Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Validation
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging


''' <summary>
''' Checks that the paragraph holding the target text contains a block content control whose lock
''' setting is exactly SdtLocked, returning False when the paragraph, control or lock is missing.
''' </summary>
Public Class Verifier4_7_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "サブタイトル"


    Protected Overrides Function VerifyInner() As Boolean

        ' The control is looked for inside the paragraph that contains the subtitle text.
        Dim SdtPara As Paragraph = Me.WorkDocument.GetParagraph(TargetText, True, False, True)

        If SdtPara Is Nothing Then
            Return False
        End If

        ' Only the first block control in the paragraph is checked; the null-conditional chain
        ' turns a missing control or properties into a Nothing lock.
        Dim wSdt As SdtBlock = SdtPara.Descendants(Of SdtBlock).FirstOrDefault()
        Dim wSdtPro As SdtProperties = wSdt?.SdtProperties

        Dim wLock As Lock = wSdtPro?.Elements(Of Lock)().FirstOrDefault()

        If wLock Is Nothing Then
            Return False

        ElseIf wLock.Val.Value <> LockingValues.SdtLocked Then
            ' Any other lock value, such as content-only locking, fails.
            Return False
        End If
        Return True

    End Function


End Class
