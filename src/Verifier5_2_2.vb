' Checks the second paragraph that GetParagraphs finds for TargetRunText in each document. Its run
' count must match the answer's, and no run whose first Text is exactly TargetRunText may contain
' a Languages element. The first match is not examined.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetRunText As String = "Investment Institute"

    Protected Overrides Function VerifyInner() As Boolean

        'Investment Instituteを確認する
        '2個なので各々チェック
        Dim workParagraphs As IEnumerable(Of Paragraph) = Me.WorkDocument.GetParagraphs(TargetRunText, True, False, True)
        If workParagraphs Is Nothing Then
            '（入力文書に存在しない場合
            Return False
        End If

        ' The answer document is assumed to have at least two matches, since its second entry is
        ' used without a check.
        Dim answerParagraphs As IEnumerable(Of Paragraph) = Me.AnswerDocument.GetParagraphs(TargetRunText, True, False, True)

        '1個目は正解でもなく地雷でもないため調査はしない－－－－－－－－─―――――――――――－－－－－－－－－－－－
        '2個目………同じ数Runがあるかだけチェック
        Dim workRuns As IEnumerable(Of Run) = workParagraphs.ElementAtOrDefault(1).Descendants(Of Run)
        Dim answerRuns As IEnumerable(Of Run) = answerParagraphs.ElementAtOrDefault(1).Descendants(Of Run)
        ' Descendants also counts runs nested inside hyperlinks or other containers.
        If workRuns.Count <> answerRuns.Count Then
            '数があっていない場合---------------------------------------
            Return False
        End If

        '意味があるのは先行するテキスト日本語の始まりInvestment Instituteにのみ 
        For Each currentRun As Run In workParagraphs.ElementAtOrDefault(1).Descendants(Of Run)

            Dim _text As Text = currentRun.Descendants(Of Text).FirstOrDefault

            ' This is an exact equality test, so a run holding extra characters, or the phrase
            ' split over several runs, is not checked for Languages.
            If _text IsNot Nothing AndAlso _text.InnerText.Equals(TargetRunText) Then

                'RunPropertiesに言語設定を含んではいないこと
                For Each language In currentRun.Descendants(Of Languages)
                    ' Any Languages element found anywhere under the run fails the check.
                    If language IsNot Nothing Then
                        '要素が存在している場合
                        Return False
                    End If
                Next

            End If

        Next

        Return True


    End Function

End Class
