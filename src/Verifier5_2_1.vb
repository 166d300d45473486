' Compares the style named by TargetStyleName in the work document with the answer document's
' style of the same name. The checks run in order and the first mismatch ends the verification
' with False; properties not checked here are ignored.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyleName As String = "用語"

    Protected Overrides Function VerifyInner() As Boolean

        Dim _work As Style = Me.WorkDocument.GetStyleByName(TargetStyleName)
        If _work Is Nothing Then
            '文書内に存在しない場合
            Return False
        End If

        ' This is read without a Nothing check, so the answer document must define the style.
        Dim _answer As Style = Me.AnswerDocument.GetStyleByName(TargetStyleName)

        '設定文書と標準文書の同一性チェックを行う------------------------------------------------------
        'BasedOn
        If Not IsSameVal_OpenXmlLeafElement(Of BasedOn)(_work.BasedOn, _answer.BasedOn) Then
            ' BasedOn, LinkedStyle and UIPriority comparisons are delegated to the inherited
            ' helper, one element type at a time.
            Return False
        End If

        'LinedStyle
        If Not IsSameVal_OpenXmlLeafElement(Of LinkedStyle)(_work.LinkedStyle, _answer.LinkedStyle) Then
            Return False
        End If

        'UiPriority
        If Not IsSameVal_OpenXmlLeafElement(Of UIPriority)(_work.UIPriority, _answer.UIPriority) Then
            Return False
        End If

        'UnhideWhenUsed
        If _work.UnhideWhenUsed IsNot Nothing Then
            ' UnhideWhenUsed must be absent and PrimaryStyle present with no val, whatever the
            ' answer has.
            Return False
        End If

        'PrimaryStyle
        If _work.PrimaryStyle Is Nothing OrElse _work.PrimaryStyle.Val IsNot Nothing Then
            Return False
        End If

        'RunProperites部分
        '今回調査項目が少ないため、全体でチェック
        If Not _answer.StyleRunProperties.OuterXml.Equals(_work.StyleRunProperties?.OuterXml) Then
            ' Reached when the serialized run properties differ as text, so child order and
            ' attribute order matter. A work style without StyleRunProperties gives Nothing
            ' through ?. and never equals.
            Return False
        End If

        'それ以外のパラメーター はインポートによりチェックしない
        Return True

    End Function

End Class
