' Fails the document if any body paragraph has exactly one run that contains exactly one tab
' character. It then requires each of six item paragraphs to exist in the work document with the
' same text as in the answer document. Checks run in order and stop at the first failure.
#If OLDVER = 0 Then
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
#End If

Public Class Verifier1_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' タブを 1 つだけ含む Run が 1 つある段落を探します。見つかれば不正解
        Dim tabIndex = -1
        ' The index runs over all direct body children, including non-paragraphs, which TryCast
        ' turns into Nothing and the loop skips.
        For i = 0 To Me.WorkDocument.Body.Elements.Count - 1
            Dim para = TryCast(Me.WorkDocument.Body.Elements.ElementAtOrDefault(i), Paragraph)
            If para IsNot Nothing Then
                ' A paragraph with two single-tab runs, or a run holding two tabs, does not count
                ' as a match here.
                Dim singleTabRunCount = para.Elements(Of Run).Where(Function(r) r.Elements(Of TabChar).Count = 1).Count
                If singleTabRunCount = 1 Then
                    tabIndex = i
                    Exit For
                End If
            End If
        Next
        ' tabIndex serves only as a found flag; its value is not used further.
        If tabIndex <> -1 Then
            Return False
        End If

        '各項目の段落が操作前と同じ内容で残っているか
        If Not Me.IsSameStyle("日程…") Then
            Return False
        End If
        If Not Me.IsSameStyle("集合場所…") Then
            Return False
        End If
        If Not Me.IsSameStyle("参加費…") Then
            Return False
        End If
        If Not Me.IsSameStyle("定員…") Then
            Return False
        End If
        If Not Me.IsSameStyle("申込方法…") Then
            Return False
        End If
        If Not Me.IsSameStyle("申込締切…") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' 書式設定内容検証
    ''' </summary>
    ''' <param name="targetText">検索する文字列</param>
    Private Function IsSameStyle(targetText As String) As Boolean

        Dim workTarget = Me.WorkDocument.GetParagraph(targetText, True, True, True)
        Dim answerTarget = Me.AnswerDocument.GetParagraph(targetText, True, True, True)

        '操作する前と同じ内容？
        If workTarget Is Nothing Then
            Return False
        End If
        ' Only InnerText is compared, so formatting changes pass as long as the text is identical.
        If workTarget.InnerText.Equals(answerTarget.InnerText) = False Then
            Return False
        End If

        Return True
    End Function

End Class
