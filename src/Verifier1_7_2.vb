' Verifies a paste-link task by locating two paragraphs in the work document by their text. Each
' must have the same inner text as the matching answer paragraph. Every run in the pasted
' paragraph must then have run properties with a Bold element and no FontSize element. The answer
' paragraphs are not null-checked and must exist.
Imports System.Collections.Generic

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier1_7_2 文字をリンク貼り付けする
''' </summary>
Public Class Verifier1_7_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargeCopyText As String = "銀塩一眼レフとデジタル一眼レフの違い"
    Private Const TargePasteText As String = "～『フィルム一眼』と『デジタル一眼』の違いについてまとめてみました～"

    ''' <summary>
    ''' 検定を実行します。
    ''' </summary>
    ''' <returns>実行結果を返します。</returns>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workCopyParagraph = WorkDocument.GetParagraph(TargeCopyText, False, False, True)
        Dim answerCopyParagraph = AnswerDocument.GetParagraph(TargeCopyText, False, False, True)

        If workCopyParagraph Is Nothing Then
            Return False
        End If
        If Not answerCopyParagraph.InnerText.Equals(workCopyParagraph.InnerText) Then
            Return False
        End If

        Dim workPasteParagraph = WorkDocument.GetParagraph(TargePasteText, False, False, True)
        Dim answerPasteParagraph = AnswerDocument.GetParagraph(TargePasteText, False, False, True)

        If workPasteParagraph Is Nothing Then
            Return False
        End If
        If Not answerPasteParagraph.InnerText.Equals(workPasteParagraph.InnerText) Then
            Return False
        End If

        Dim runs As IEnumerable(Of Run) = workPasteParagraph.Descendants(Of Run)
        For Each r As Run In runs
            Dim runPr As RunProperties = r.RunProperties
            ' The null-conditional yields Nothing when a run has no RunProperties, so an
            ' unformatted run fails; a paragraph with no runs passes the loop.
            If (runPr?.Bold Is Nothing) Then
                Return False
            End If
            ' Only the presence of Bold and the absence of FontSize are checked, not their values.
            If Not (runPr.FontSize Is Nothing) Then
                Return False
            End If
        Next

        Return True

    End Function

End Class
