' Verifies the paragraph style "字下げ" in the work document. Its type, base, link, UI priority, and
' left and right indentation (absolute and in characters) must equal the answer document's.
' First-line indentation, paragraph borders, unhide-when-used, run properties and a primary-style
' value must all be absent. As a final step, the check fails if IsUsedStyle reports the style as
' used in the work document. Checks run in the written order, and the first failure returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    'スタイル名
    Const TargetStyleName As String = "字下げ"

    Protected Overrides Function VerifyInner() As Boolean
        '段落スタイルの存在
        Dim workStyle = WorkDocument.GetStyleByName(TargetStyleName)
        If workStyle Is Nothing Then
            Return False
        End If
        Dim answerStyle = AnswerDocument.GetStyleByName(TargetStyleName)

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
        '左インデント
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleParagraphProperties?.Indentation?.Left, answerStyle.StyleParagraphProperties.Indentation.Left) Then
            Return False
        End If
        '左インデント文字数
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleParagraphProperties.Indentation.LeftChars, answerStyle.StyleParagraphProperties.Indentation.LeftChars) Then
            Return False
        End If
        '右インデント
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleParagraphProperties.Indentation.Right, answerStyle.StyleParagraphProperties.Indentation.Right) Then
            Return False
        End If
        '右インデント文字数
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleParagraphProperties.Indentation.RightChars, answerStyle.StyleParagraphProperties.Indentation.RightChars) Then
            Return False
        End If
        '前の行に合わせる
        If workStyle.StyleParagraphProperties.Indentation.FirstLine IsNot Nothing Then
            Return False
        End If
        '1つ目の行
        If workStyle.StyleParagraphProperties.Indentation.FirstLineChars IsNot Nothing Then
            Return False
        End If
        '段落罫線
        If workStyle.StyleParagraphProperties.ParagraphBorders IsNot Nothing Then
            Return False
        End If
        '常に表示
        If workStyle.UnhideWhenUsed IsNot Nothing Then
            Return False
        End If
        '基本スタイルの0
        If workStyle.PrimaryStyle.Val IsNot Nothing Then
            Return False
        End If

        'フォント
        If workStyle.StyleRunProperties IsNot Nothing Then
            Return False
        End If

        ' This runs only after every property check has passed, and a True result fails the
        ' verification.
        If IsUsedStyle(WorkDocument, workStyle) Then
            Return False
        End If

        Return True
    End Function


End Class
