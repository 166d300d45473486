Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_4_4
    Inherits AbstractWordprocessingDocumentVerifier

    '挿入する画像の名前
    Const TargetDraw As String = "お茶の木.JPG"

    Protected Overrides Function VerifyInner() As Boolean

        '挿入位置の確認
        Dim workParagraph = CType(WorkDocument.GetDrawing(TargetDraw)?.Parent.Parent, Paragraph)
        If workParagraph Is Nothing Then
            Return False
        End If
        Dim workIndex = WorkDocument.Body.ChildElements.IndexOf(workParagraph)
        ' Placement is judged by the next body element, which must be a Paragraph in both
        ' documents; any other element after the learner's picture fails.
        Dim workNextParagraph = TryCast(WorkDocument.Body.ChildElements(workIndex + 1), Paragraph)

        Dim answerParagraph = CType(AnswerDocument.GetDrawing(TargetDraw).Parent.Parent, Paragraph)
        Dim answerIndex = AnswerDocument.Body.ChildElements.IndexOf(answerParagraph)
        Dim answerNextParagraph = CType(AnswerDocument.Body.ChildElements(answerIndex + 1), Paragraph)

        '挿入位置が異なれば不正解とする
        If Not answerNextParagraph.InnerText.Equals(workNextParagraph?.InnerText) Then
            Return False
        End If

        Return True

    End Function
End Class
