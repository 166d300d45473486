' Checks two fixed text lists against the work document. For each paragraph in TargetTexts, the
' first direct inline content control must carry exactly one checkbox setting. For each paragraph
' in NotTargetTexts, any direct inline content control present must carry none.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging

Public Class Verifier3_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    '--- 選択された文字列に対するコンテンツコントロールの検証 ---
    'TargetTexts配列の項目（選択すべき文字列）を構成する文字列に対して
    'コンテンツコントロール（タイプ：チェックボックス）が１つ関連付けられている場合に True、
    'それ以外は False を返す。

    '--- 選択された文字列以外に対するコンテンツコントロールの検証 ---
    'NotTargetTexts配列の項目（選択すべきではない文字列）を構成する文字列に対して
    '関連付けられているコンテンツコントロールが１つもなければ Trueを、
    '１つ以上あれば False を返す

    Private Shared ReadOnly TargetTexts As New List(Of String) From {
           "☐当社Webサイト",
           "☐雑誌、新聞等の広告",
           "☐友人・知人などの紹介",
           "☐その他（ここをクリックまたはタップしてテキストを入力してください。）"}

    Private Shared ReadOnly NotTargetTexts As New List(Of String) From {
           "アンケート協力のお願い",
           "社会人向けビジネス研修にご参加いただき、ありがとうございます。今後の企画、運営の参考とさせていただきますので、以下のアンケートにご協力ください。",
           "アンケート回答日：",
           "本研修をどこでお知りになりましたか（複数回答可）",
           "研修に関する全体的な満足度をお聞かせください。",
           "研修の内容で特に有用だと感じた部分があれば、具体的にお書きください。",
           "ご協力ありがとうございました。"
       }

    Protected Overrides Function VerifyInner() As Boolean

        For Each TargetString In TargetTexts

            '選択すべき文字列を含むパラグラフがドキュメントに含まれていない場合は ×
            If WorkDocument.GetParagraph(TargetString, False, False, True) Is Nothing Then
                Return False
            End If

            ' GetFirstChild looks only at direct children of the paragraph, so a content control
            ' nested deeper, or a second control after the first, is not examined.
            Dim CCSDT As SdtRun = WorkDocument.GetParagraph(TargetString, True, False, True).GetFirstChild(Of SdtRun)
            If CCSDT Is Nothing Then
                Return False
            End If

            'チェックボックスのプロパティが一つでないなら ×
            Dim SdtpCBList = CCSDT.GetFirstChild(Of SdtProperties).Elements(Of DocumentFormat.OpenXml.Office2010.Word.SdtContentCheckBox)
            If SdtpCBList Is Nothing OrElse
                    SdtpCBList.Count <> 1 Then
                Return False
            End If

        Next

        For Each NotTargetString In NotTargetTexts

            ' A paragraph with no direct inline content control passes; only a control that is
            ' present has its checkbox children counted.
            If WorkDocument.GetParagraph(NotTargetString, True, False, True).GetFirstChild(Of SdtRun) IsNot Nothing Then

                Dim CCSDT As SdtRun = WorkDocument.GetParagraph(NotTargetString, True, False, True).GetFirstChild(Of SdtRun)

                'チェックボックスのプロパティが一つでもあるなら ×
                Dim SdtpCBList = CCSDT.GetFirstChild(Of SdtProperties).Elements(Of DocumentFormat.OpenXml.Office2010.Word.SdtContentCheckBox)
                If SdtpCBList.Count <> 0 Then
                    Return False
                End If
            End If
        Next
        ' Reached only when every target paragraph has its single checkbox and no listed
        ' non-target paragraph has one.
        Return True
    End Function

End Class
