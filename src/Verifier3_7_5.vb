' Checks that each paragraph expected after the task's edits can be found in the work document.
' VerifyInner looks up every string in TargetTexts with GetParagraph and returns False on the
' first one that is not found.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>3_7_5検証クラス</summary>
Public Class Verifier3_7_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>手順の操作により貼り付けられる、または変更される段落。</summary>
    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String) From {
            "食物摂取の目安となる「○○kcal」（キロカロリー）という単位は、たんぱく質、脂質、糖質の3大栄要素のエネルギー総量を指します。",
            "たとえば、身長170cmのオフィスワークの男性の場合は、一日に、63.58×25～30＝1590～1907Kcalが必要ということになります。",
            "⇒筋肉や血液になる、エネルギーになる",
            "⇒目や肌に働く、体機能の調整",
            "⇒エネルギーになる、体温を保つ",
            "⇒骨や歯をつくる",
            "⇒腸の働きをよくする",
            "●標準体重の計算＝＞身長（m）×身長（m）×22＝標準体重",
            "●必要なカロリー数の計算＝＞標準体重×カロリー値＝一日に必要なカロリー",
            "●カロリー値"
        }

    ''' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean

        For Each target In TargetTexts
            Dim targetP As Paragraph = MyBase.WorkDocument.GetParagraph(target, True, False, True)
            ' Only existence is tested, so paragraph order, position and formatting do not affect
            ' the result.
            If targetP Is Nothing Then Return False
        Next

        Return True
    End Function

End Class
