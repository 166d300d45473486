' Verifies the "heading 1" paragraph style of the work document against the answer document. Its
' next style, bottom border size, type, base style, linked style and UI priority must match. A
' primary-style element must be present but carry no value, and indentation and unhide-when-used
' must be absent. Checks run in the written order, and the first failure returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    'スタイル名
    Const TargetStyleName As String = "heading 1"

    Protected Overrides Function VerifyInner() As Boolean
        '段落スタイルの存在
        Dim workStyle = WorkDocument.GetStyleByName(TargetStyleName)
        If workStyle Is Nothing Then
            Return False
        End If

        '次のスタイル段落
        Dim answerStyle = AnswerDocument.GetStyleByName(TargetStyleName)
        ' The next-style ids are compared as strings through ToString.
        If workStyle.NextParagraphStyle Is Nothing Then
            Return False
        ElseIf Not answerStyle.NextParagraphStyle.Val.ToString().Equals(workStyle.NextParagraphStyle.Val.ToString()) Then
            Return False
        End If

        '罫線の検証
        Dim workStyleParagraphProperties = workStyle.StyleParagraphProperties
        If workStyleParagraphProperties Is Nothing Then
            Return False
        End If
        Dim answerStyleParagraphProperties = answerStyle.StyleParagraphProperties
        If answerStyleParagraphProperties.ParagraphBorders Is Nothing Then
            Return False
        ElseIf Not answerStyleParagraphProperties.ParagraphBorders.BottomBorder.Size.ToString().Equals(workStyleParagraphProperties.ParagraphBorders?.BottomBorder?.Size?.ToString()) Then
            Return False
        End If

        'スタイルの種類
        If Not IsSameVal_OpenXmlSimpleType(workStyle.Type, answerStyle.Type) Then
            Return False
        End If
        '基のスタイル
        If Not IsSameVal_OpenXmlLeafElement(workStyle.BasedOn, answerStyle.BasedOn) Then
            Return False
        End If
        '基本スタイルの有無
        If workStyle.PrimaryStyle Is Nothing Then
            Return False
        End If
        'スタイルのリンク
        If Not IsSameVal_OpenXmlLeafElement(workStyle.LinkedStyle, answerStyle.LinkedStyle) Then
            Return False
        End If
        '表示順序
        If Not IsSameVal_OpenXmlLeafElement(workStyle.UIPriority, answerStyle.UIPriority) Then
            Return False
        End If
        '字下げ
        If workStyle.StyleParagraphProperties.Indentation IsNot Nothing Then
            Return False
        End If
        '常に表示
        If workStyle.UnhideWhenUsed IsNot Nothing Then
            Return False
        ElseIf workStyle.PrimaryStyle.Val IsNot Nothing Then
            Return False
        End If
        Return True
    End Function

End Class
