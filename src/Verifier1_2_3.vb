' Checks the size of the picture tied to the caption in TargetText. It finds the drawing by that
' text in both documents and compares their anchor extent elements as raw XML, so width and height
' must match exactly.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Word2019 Ex
''' </summary>
''' <remarks>
''' イメージのサイズを H:6センチ、W:7センチに設定
''' </remarks>
Public Class Verifier1_2_3
    Inherits AbstractWordprocessingDocumentVerifier
    '「イメージ 1：ロールパンの完成」に対してのVerify
    Private Const TargetText As String = "イメージ 1：ロールパンの完成"

    ''' <summary>
    ''' 対象の文字の近くにある図面のサイズをチェックする
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        'A1-2-3
        Dim workDrawing As Drawing = WorkDocument.GetDrawingByText(TargetText)
        ' The answer drawing is found with the same helper and caption, but only the work drawing
        ' is null-checked below.
        Dim ansDrawing As Drawing = AnswerDocument.GetDrawingByText(TargetText)

        If workDrawing Is Nothing Then
            '図が見つからないためアウト
            Return False
        End If
        'サイズの取得
        If workDrawing.Anchor.Extent.OuterXml.Equals(ansDrawing.Anchor.Extent.OuterXml) = False Then
            'サイズが異なっていたらアウト
            Return False
        End If

        Return True
    End Function

End Class
