' Compares the Title style's run properties in the work document with those in the answer
' document: the last property element must serialize identically, bold must be switched on by a
' bare element, the font size must match, and there must be no underline or italic.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging

Public Class Verifier3_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    Const StyleName As String = "Title"
    Const BuildingBlocksFileName As String = "Mogi3_Building Blocks.dotx"

    Protected Overrides Function VerifyInner() As Boolean

        Dim Style_Work As Style = WorkDocument.GetStyleByName(StyleName)
        Dim Style_Answer As Style = AnswerDocument.GetStyleByName(StyleName)

        ' The null-conditional yields Nothing when the work document has no Title style, so the
        ' check below rejects both a missing style and a style with no run properties.
        Dim StyleRPr_Work As StyleRunProperties = Style_Work?.StyleRunProperties
        Dim StyleRPr_Answer As StyleRunProperties = Style_Answer.StyleRunProperties
        If StyleRPr_Work Is Nothing Then Return False

        '最後の要素が一致するか
        If Not (StyleRPr_Work.LastOrDefault.OuterXml.Equals(StyleRPr_Answer.LastOrDefault.OuterXml)) Then
            Return False
        End If

        '太字の値が未設定であるか
        If StyleRPr_Work.Bold Is Nothing OrElse Not (StyleRPr_Work.Bold.Val Is Nothing) Then
            Return False
        End If

        'フォントサイズが一致するか
        If Not (IsSameVal_OpenXmlLeafElement(Of FontSize)(StyleRPr_Work.FontSize, StyleRPr_Answer.FontSize)) Then
            Return False
        End If

        '下線が未設定であるか
        If Not (StyleRPr_Work.Underline Is Nothing) Then
            Return False
        End If

        '斜体が未設定であるか
        If Not (StyleRPr_Work.Italic Is Nothing) Then
            Return False
        End If

        Return True

    End Function

End Class
