Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Compares the formatting of the heading paragraph run by run against the answer document.
''' </summary>
Public Class Verifier5_6_5

    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The same text locates the heading in both the work and answer documents, so the two
    ''' paragraphs compared are always the same heading.
    ''' </summary>
    Private Const TargetText As String = "人気の野菜ベスト3"

    ''' <summary>
    ''' Returns True only when both paragraphs hold the same number of RunProperties and each pair
    ''' at the same position agrees on all seven properties checked below; the first mismatch
    ''' returns False at once.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' The answer lookup below uses the same arguments, so both paragraphs are found the same
        ' way.
        Dim targetP As DocumentFormat.OpenXml.Wordprocessing.Paragraph = WorkDocument.GetParagraph(TargetText, False, True, True)
        ' A missing heading in the work document fails the check before the answer document is
        ' read.
        If targetP Is Nothing Then Return False
        ' The answer document must contain this paragraph; a Nothing here throws at
        ' Descendants below.
        Dim answerP As DocumentFormat.OpenXml.Wordprocessing.Paragraph = AnswerDocument.GetParagraph(TargetText, False, True, True)

        'Runのプロパティのチェック
        Dim targetRunProperties As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.RunProperties) =
            targetP.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.RunProperties)
        ' Descendants finds RunProperties anywhere under the paragraph, in document order, and
        ' runs without RunProperties are not counted.
        Dim answerRunProperties As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.RunProperties) =
            answerP.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.RunProperties)

        '同じ数か
        If targetRunProperties.Count <> answerRunProperties.Count Then
            ' The run split must match the answer's, so three formatted runs against two fail even
            ' if the text looks the same.
            Return False
        End If

        ' Indexing a lazy Descendants sequence walks it again on every access.
        For i As Integer = 0 To answerRunProperties.Count - 1

            ' Pairing is by position, so the i-th run properties of the work paragraph are judged
            ' against the i-th of the answer.
            Dim targetRunProperty As DocumentFormat.OpenXml.Wordprocessing.RunProperties = targetRunProperties(i)
            Dim answerRunProperty As DocumentFormat.OpenXml.Wordprocessing.RunProperties = answerRunProperties(i)

            'Boldのチェック
            If Not IsSameVal_OpenXmlLeafElement(Of DocumentFormat.OpenXml.Wordprocessing.Bold) _
                (targetRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.Bold) _
                , answerRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.Bold)) Then
                ' GetFirstChild gives Nothing when the property is absent, so an absent property
                ' still reaches the comparison, and only the first child of each type counts.
                Return False
            End If

            'BoldComplexScriptのチェック
            If Not IsSameVal_OpenXmlLeafElement(Of DocumentFormat.OpenXml.Wordprocessing.BoldComplexScript) _
                (targetRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.BoldComplexScript) _
                , answerRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.BoldComplexScript)) Then
                Return False
            End If

            'Capsのチェック
            If Not IsSameVal_OpenXmlLeafElement(Of DocumentFormat.OpenXml.Wordprocessing.Caps) _
                (targetRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.Caps) _
                , answerRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.Caps)) Then
                Return False
            End If

            'SmallCapsのチェック
            If Not IsSameVal_OpenXmlLeafElement(Of DocumentFormat.OpenXml.Wordprocessing.SmallCaps) _
                (targetRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.SmallCaps) _
                , answerRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.SmallCaps)) Then
                Return False
            End If

            'FontSizeのチェック
            If Not IsSameVal_OpenXmlLeafElement(Of DocumentFormat.OpenXml.Wordprocessing.FontSize) _
                (targetRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.FontSize) _
                , answerRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.FontSize)) Then
                ' Only FontSize is compared here, not the complex-script size.
                Return False
            End If

            'Colorのチェック
            If Not IsSameVal_OpenXmlLeafElement(Of DocumentFormat.OpenXml.Wordprocessing.Color) _
                (targetRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.Color) _
                , answerRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.Color)) Then
                Return False
            End If

            'Underlineのチェック
            If Not IsSameVal_OpenXmlLeafElement(Of DocumentFormat.OpenXml.Wordprocessing.Underline) _
                (targetRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.Underline) _
                , answerRunProperty.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.Underline)) Then
                Return False
            End If

        Next
        ' Reached when every pair passed all seven checks, including when neither paragraph has
        ' any RunProperties.
        Return True

    End Function

End Class
