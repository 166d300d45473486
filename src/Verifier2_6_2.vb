' Checks that a style named TargetStyleName exists in the work document. Its base style, linked
' style, UI priority and run properties must equal the answer document's. It must carry no
' unhide-when-used flag and no primary-style value, and IsUsedStyle must return False for it.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_6_2
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetStyleName = "専門用語"

    Protected Overrides Function VerifyInner() As Boolean
        Dim WorkStyle As Style = WorkDocument.GetStyleByName(TargetStyleName)
        If WorkStyle Is Nothing Then
            Return False
        End If

        Dim AnsStyle As Style = AnswerDocument.GetStyleByName(TargetStyleName)

        If Not IsSameVal_OpenXmlLeafElement(WorkStyle.BasedOn, AnsStyle.BasedOn) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlLeafElement(WorkStyle.LinkedStyle, AnsStyle.LinkedStyle) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlLeafElement(WorkStyle.UIPriority, AnsStyle.UIPriority) Then
            Return False
        End If

        If Not WorkStyle.UnhideWhenUsed Is Nothing Then
            Return False
        End If

        If Not WorkStyle.PrimaryStyle?.Val Is Nothing Then
            Return False
        End If

        ' Run properties are compared as serialized XML, so any extra property or different
        ' attribute order makes the strings differ.
        If Not AnsStyle.StyleRunProperties.OuterXml.Equals(WorkStyle.StyleRunProperties?.OuterXml) Then
            Return False
        End If

        If IsUsedStyle(WorkDocument, WorkStyle, Nothing) Then
            Return False
        End If

        Return True
    End Function

End Class
