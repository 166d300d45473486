' Checks a custom paragraph style by looking up the named style in both the work and answer
' documents. It compares the style's type, base style, linked style and UI priority, and the
' colour and size of all four paragraph borders, against the answer. It then requires the work
' style to have no UnhideWhenUsed element, to have a PrimaryStyle element without val, and to be
' used in the work document. The first failing check returns False.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' (1) 段落スタイルの「小見出し」の設定
'''     ・周囲を罫線で囲まれている。罫線は直線の0.5px。色は「黒」
'''     ・見出しのレベル 3
'''     ・後に続くスタイルは「標準」
'''     ・文書内のスタイル一覧に表示、フォントの書式が簡単に適用できる設定
''' </summary>
Public Class Verifier3_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    '対象となるスタイル名
    Private Const TargetStyleName As String = "小見出し"

    Protected Overrides Function VerifyInner() As Boolean
        '段落スタイル「小見出し」が存在するか
        Dim workStyle As Style = WorkDocument.GetStyleByName(TargetStyleName)
        If workStyle Is Nothing Then
            Return False
        End If
        ' The work style is checked for Nothing first, but the answer style is used unchecked, so
        ' the answer document must define it.
        Dim answerStyle As Style = AnswerDocument.GetStyleByName(TargetStyleName)
        ' The type must match, so a character style with the same name fails even if its other
        ' properties agree.
        If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of StyleValues))(workStyle.Type, answerStyle.Type, Nothing) Then
            Return False
        End If

        '基のスタイルが標準ならば、Style要素が無くOK
        If Not IsSameVal_OpenXmlLeafElement(Of BasedOn)(workStyle.BasedOn, answerStyle.BasedOn) Then
            Return False
        End If

        'フォントを自動更新するか(ParagraphStyleId要素が有ればON)
        If Not IsSameVal_OpenXmlLeafElement(Of LinkedStyle)(workStyle.LinkedStyle, answerStyle.LinkedStyle) Then
            Return False
        End If

        '優先して表示するスタイル
        If Not IsSameVal_OpenXmlLeafElement(Of UIPriority)(workStyle.UIPriority, answerStyle.UIPriority) Then
            Return False
        End If

        '罫線「直線」type"single"
        '罫線「幅0.5pt」color144(1pt)
        '罫線「黒」color"000000"

        '上罫線
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleParagraphProperties?.ParagraphBorders?.TopBorder?.Color, answerStyle.StyleParagraphProperties.ParagraphBorders.TopBorder.Color, Nothing) Then
            Return False
        End If
        '下罫線
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleParagraphProperties?.ParagraphBorders?.BottomBorder?.Color, answerStyle.StyleParagraphProperties.ParagraphBorders.BottomBorder.Color, Nothing) Then
            Return False
        End If
        '左罫線
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleParagraphProperties?.ParagraphBorders?.LeftBorder?.Color, answerStyle.StyleParagraphProperties.ParagraphBorders.LeftBorder.Color, Nothing) Then
            Return False
        End If
        '右罫線
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleParagraphProperties?.ParagraphBorders?.RightBorder?.Color, answerStyle.StyleParagraphProperties.ParagraphBorders.RightBorder.Color, Nothing) Then
            Return False
        End If

        '上罫線
        If Not IsSameVal_OpenXmlSimpleType(Of UInt32Value)(workStyle.StyleParagraphProperties?.ParagraphBorders?.TopBorder?.Size, answerStyle.StyleParagraphProperties.ParagraphBorders.TopBorder.Size, Nothing) Then
            Return False
        End If
        '下罫線
        If Not IsSameVal_OpenXmlSimpleType(Of UInt32Value)(workStyle.StyleParagraphProperties?.ParagraphBorders?.BottomBorder?.Size, answerStyle.StyleParagraphProperties.ParagraphBorders.BottomBorder.Size, Nothing) Then
            Return False
        End If
        '左罫線
        If Not IsSameVal_OpenXmlSimpleType(Of UInt32Value)(workStyle.StyleParagraphProperties?.ParagraphBorders?.LeftBorder?.Size, answerStyle.StyleParagraphProperties.ParagraphBorders.LeftBorder.Size, Nothing) Then
            Return False
        End If
        '右罫線
        If Not IsSameVal_OpenXmlSimpleType(Of UInt32Value)(workStyle.StyleParagraphProperties?.ParagraphBorders?.RightBorder?.Size, answerStyle.StyleParagraphProperties.ParagraphBorders.RightBorder.Size, Nothing) Then
            Return False
        End If

        '文書内のスタイル一覧に表示されている
        If workStyle.UnhideWhenUsed IsNot Nothing Then
            Return False
        End If

        '簡単に適用にチェックが入っている
        If workStyle.PrimaryStyle Is Nothing OrElse workStyle.PrimaryStyle.Val IsNot Nothing Then
            ' The primary-style element must be present with no val attribute. An explicit val fails, even
            ' one set to on.
            Return False
        End If

        '文書中で使用されているか
        If Not IsUsedStyle(WorkDocument, workStyle, Nothing) Then
            Return False
        End If

        Return True
    End Function

End Class
