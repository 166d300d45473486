' Checks that the paragraph directly after a caption paragraph holds an inline drawing named
' TargetDraw. The caption paragraph is located by its text, which includes the SEQ field code.
Imports System.Linq
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier3_6_3
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_6_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>対象段落の下の図判断用のテキスト</summary>
    Private Const AnswerText As String = "図  SEQ 図 \* ALPHABETIC A：申し込み手順"

    ''' <summary>挿入されている図の名前</summary>
    Private Const TargetDraw As String = "図表 1"

    ''' <summary>
    '''   総合検証を行います。
    ''' </summary>
    ''' <returns>
    '''   検証OKならtrue、NGならfalse。
    ''' </returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        '対象段落の取得
        Dim targetParagrtaph = Me.WorkDocument.GetParagraph(AnswerText, False, False, True)
        If (targetParagrtaph Is Nothing) Then
            Return False
        End If
        ' The caption's position among the body's child elements is used to take the next element,
        ' which must itself be a Paragraph.
        Dim targetIndex = Me.WorkDocument.Body.ChildElements.IndexOf(targetParagrtaph)
        Dim nextParagraph As Paragraph = TryCast(Me.WorkDocument.Body.ChildElements(targetIndex + 1), Paragraph)
        If (nextParagraph Is Nothing) Then
            Return False
        End If

        ' The drawing must be found in the paragraph's first child element, so a paragraph that
        ' starts with paragraph properties or another run does not match.
        Dim firstChild = nextParagraph.FirstOrDefault
        If (firstChild Is Nothing) Then
            '図表１が消されている場合
            Return False
        End If

        Dim workDrawing = firstChild.GetFirstChild(Of Drawing)()
        If (workDrawing Is Nothing) Then
            '図表１が消されている場合
            Return False
        ElseIf (workDrawing.Inline Is Nothing) Then
            '図表１がインラインオブジェでは無い場合
            Return False
        ElseIf (Not workDrawing.Inline.DocProperties.Name.Value.Equals(TargetDraw)) Then
            ' The inline drawing's DocProperties.Name must equal TargetDraw exactly, so a renamed
            ' figure fails.
            Return False
        End If

        ' This is reached only when the paragraph after the caption holds the named inline
        ' drawing.
        Return True

    End Function

End Class
