' Walks every text node in the work body. For each paragraph whose text contains TargetText, the
' joined field code text must equal TargetFieldCode after all spaces are removed. A paragraph is
' checked once per text node it holds, and the check passes if no paragraph contains the target.
Imports System.Text
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_4_5
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetText As String = "緑茶"
    Const TargetFieldCode As String = "XE""緑茶"" \y ""りょくちゃ"""

    Protected Overrides Function VerifyInner() As Boolean
        For Each txt In WorkDocument.Body.Descendants(Of Text)()
            Dim para As Paragraph = txt.Ancestors(Of Paragraph).FirstOrDefault()
            If para Is Nothing Then
                Continue For
            End If

            Dim paraText = GetText(para)
            If Not paraText.Contains(TargetText) Then
                Continue For
            End If

            ' For example, ` XE "緑茶" \y "りょくちゃ" ` and `XE"緑茶"\y"りょくちゃ"` both reduce to the same
            ' string.
            If Not TargetFieldCode.Replace(" ", String.Empty).Equals(GetFieldCodeText(para).Replace(" ", String.Empty)) Then
                Return False
            End If

        Next

        Return True
    End Function

    Private Function GetFieldCodeText(ByVal paragraph As Paragraph) As String
        Dim fieldCodes As New StringBuilder()
        For Each fc As FieldCode In paragraph.Descendants(Of FieldCode)()
            fieldCodes.Append(fc.InnerText)
        Next
        Return fieldCodes.ToString()
    End Function
End Class
