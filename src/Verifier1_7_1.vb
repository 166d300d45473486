' Verifies an index-entry task by walking the work and answer paragraphs in parallel, which
' requires both documents to have the same paragraph count. For each work paragraph that holds a
' complex field, GetRuns picks the runs between the Begin and End field characters. GetRunsText
' joins their text, which must equal the XE field code in AnswerText. Each paragraph's inner text
' must also equal the answer paragraph at the same index.
Imports System.Collections.Generic
Imports System.Text

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier1_7_1 インデックス項目をマークする
''' </summary>
Public Class Verifier1_7_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "メモリーカード"
    Private Const AnswerText As String = " XE ""メモリーカード"" \y ""めもりーかーど"" "

    ''' <summary>
    ''' 検定を実行します。
    ''' </summary>
    ''' <returns>実行結果を返します。</returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workParagraphs = WorkDocument.GetParagraphs()
        If workParagraphs Is Nothing Then
            Return False
        End If
        Dim answerParagraphs = AnswerDocument.GetParagraphs()
        If workParagraphs.Count() <> answerParagraphs.Count() Then
            Return False
        End If

        For i As Integer = 0 To answerParagraphs.Count() - 1

            Dim workRuns = workParagraphs(i).Elements(Of Run)
            Dim answerRuns = answerParagraphs(i).Elements(Of Run)

            Dim runs = GetRuns(workParagraphs(i))
            If (runs IsNot Nothing) Then
                Dim s As String = GetRunsText(runs)
                ' Every paragraph with a complete field is held to AnswerText, so any other
                ' complex field in the document fails the check.
                If Not s.Equals(AnswerText) Then
                    Return False
                End If
            End If
            If Not workParagraphs(i).InnerText.Equals(answerParagraphs(i).InnerText) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Positions are counted among all descendant runs in document order. For example, with Begin
    ''' at 0, instruction runs at 1 and 2, and End at 3, start is 0 and last is 3, so runs 1 and 2
    ''' are returned. Nothing is returned when either the Begin or the End run is missing.
    ''' </summary>
    Private Function GetRuns(paragraph As Paragraph) As IEnumerable(Of Run)
        Dim totalRuns = paragraph.Descendants(Of Run)()
        ' A run qualifies by its first FieldChar only; the End search below likewise takes the
        ' first End run in the paragraph.
        Dim startRun = paragraph.Descendants(Of Run)().FirstOrDefault(Function(r) r.Descendants(Of FieldChar)().FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin)
        If startRun Is Nothing Then
            Return Nothing
        End If
        Dim start As Integer = totalRuns.IndexOf(startRun)

        Dim endRun = paragraph.Descendants(Of Run)().FirstOrDefault(Function(r) r.Descendants(Of FieldChar)().FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.End)
        If endRun Is Nothing Then
            Return Nothing
        End If
        Dim last As Integer = totalRuns.IndexOf(endRun)

        Return totalRuns.Where(Function(r) start < totalRuns.IndexOf(r) AndAlso totalRuns.IndexOf(r) < last)
    End Function

    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String
        Dim s As StringBuilder = New StringBuilder()

        For Each r As Run In Runs
            Dim t As String = r.InnerText
            ' Runs whose InnerText is Nothing are skipped, and an empty run set yields an empty
            ' string.
            If Not t Is Nothing Then
                s.Append(t)
            End If
        Next

        Return s.ToString()
    End Function

End Class
