' Verifies an inserted-field task by checking two paragraphs against the answer document. The
' author-line paragraph must contain a SimpleField whose text equals the answer's first
' SimpleField text. The created-date paragraph is compared on the first 45 characters of its whole
' text.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier1_6_2 フィールドを挿入する
''' </summary>
Public Class Verifier1_6_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText_1 As String = "文：山田 太郎"
    ''' <summary>
    ''' Lookup text for the date paragraph; it embeds a CREATEDATE field code with a date picture
    ''' switch.
    ''' </summary>
    Private Const TargetText_2 As String = "作成日： CREATEDATE  \@ ""yyyy年M月"""

    ''' <summary>
    ''' 検定を実行します。
    ''' </summary>
    ''' <returns>実行結果を返します。</returns>
    Protected Overrides Function VerifyInner() As Boolean

        If Not IsSameText(TargetText_1, True) Then
            Return False
        End If

        If Not IsSameText(TargetText_2, False) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' IsFldSimple chooses the comparison; the answer paragraph, and for True its SimpleField, must
    ''' exist.
    ''' </summary>
    Private Function IsSameText(Target As String, IsFldSimple As Boolean) As Boolean

        Dim workParagraph = WorkDocument.GetParagraph(Target, True, False, True)
        If workParagraph Is Nothing Then
            Return False
        End If
        Dim answerParagraph = AnswerDocument.GetParagraph(Target, True, False, True)
        If IsFldSimple Then
            Dim workFld = workParagraph.Descendants(Of SimpleField)().FirstOrDefault()
            If workFld Is Nothing Then
                Return False
            End If
            Dim ansFld = answerParagraph.Descendants(Of SimpleField)().FirstOrDefault()
            If Not (workFld.InnerText.Equals(ansFld.InnerText)) Then
                Return False
            End If
        Else
            ' Left returns the whole string when it is shorter than 45 characters, so short
            ' paragraphs are compared in full.
            If Not Left(workParagraph.InnerText, 45).Equals(Left(answerParagraph.InnerText, 45)) Then
                Return False
            End If
        End If

        Return True

    End Function

End Class
