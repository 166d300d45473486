' Checks tracked changes by comparing counts in the work document body with counts in the answer
' body, without matching content or position. Inserted runs are counted only when their text is
' non-empty. Deleted runs, paragraph-property changes and run-property changes are counted as
' found. The first count that differs returns False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 文書の変更履歴を正しく記録する
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        '挿入履歴の検出
        '関連する要素：/word/document.xml/w:document/w:body/w:p//w:ins
        Dim workInsertedRuns = WorkDocument.Body.Descendants(Of InsertedRun)()
        ' Insertions with empty inner text are dropped; for example, three insertions of which one
        ' has no text count as 2.
        Dim workEffectiveInsertedRuns = workInsertedRuns.Where(Function(t) t.InnerText.Equals(String.Empty) = False)

        Dim ansInsertedRuns = AnswerDocument.Body.Descendants(Of InsertedRun)()
        Dim ansEffectiveInsertedRuns = ansInsertedRuns.Where(Function(t) t.InnerText.Equals(String.Empty) = False)

        If workEffectiveInsertedRuns.Count <> ansEffectiveInsertedRuns.Count Then
            Return False
        End If

        '削除履歴の検出
        '関連する要素：/word/document.xml/w:document/w:body/w:p//w:del
        Dim workDeletedRuns = WorkDocument.Body.Descendants(Of DeletedRun)()
        ' Unlike insertions, deleted runs are counted without filtering on their text.
        Dim ansDeletedRuns = AnswerDocument.Body.Descendants(Of DeletedRun)()

        If workDeletedRuns.Count <> ansDeletedRuns.Count Then
            Return False
        End If

        '段落書式履歴の検出
        '関連する要素：/word/document.xml/w:document/w:body/w:p//w:pPrChange
        Dim workParagraphFormatHistories = WorkDocument.Body.Descendants(Of ParagraphPropertiesChange)()
        Dim ansParagraphFormatHistories = AnswerDocument.Body.Descendants(Of ParagraphPropertiesChange)()

        If workParagraphFormatHistories.Count <> ansParagraphFormatHistories.Count Then
            Return False
        End If

        '文字書式履歴の検出
        '関連する要素：/word/document.xml/w:document/w:body/w:p//w:rPrChange
        Dim workTextFormatHistories = WorkDocument.Body.Descendants(Of RunPropertiesChange)()
        Dim ansTextFormatHistories = AnswerDocument.Body.Descendants(Of RunPropertiesChange)()

        If workTextFormatHistories.Count <> ansTextFormatHistories.Count Then
            Return False
        End If

        ' Equal counts in all four categories are enough to pass; which text was inserted, deleted
        ' or reformatted is not compared.
        Return True
    End Function

End Class
