' Checks that every run inside a 『…』 span of the main document body is bold and italic. The first
' loop reads runs in document order and collects them, with isInMoji carrying an open span across
' runs. The second loop then fails on the first collected run whose RunProperties, Bold or Italic
' is absent.
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' This pattern is unanchored and tested first. So any text holding both marks, such as
    ''' "x『a』y", is collected as one complete span and never opens a multi-run span.
    ''' </summary>
    Private Const SingleFormat As String = "『.*』"
    Private Const StartFormat As String = "^『"
    Private Const EndFormat As String = "』$"

    Protected Overrides Function VerifyInner() As Boolean
        '『』で囲まれたランをすべて抽出する。
        '蓄えていくリスト
        Dim targetRuns As New List(Of Run)

        Dim isInMoji As Boolean = False

        '全ランループ
        For Each currentRun As Run In Me.WorkDocument.Document.MainDocumentPart.Document.Descendants(Of Run)
            ' Only the run's first Text child is read; runs without one are skipped and leave
            ' isInMoji unchanged.
            Dim runText As Text = currentRun.Elements(Of Text).FirstOrDefault
            If runText Is Nothing Then
                Continue For
            ElseIf Regex.IsMatch(runText.Text, SingleFormat) Then
                'runに単一の『』があった場合
                targetRuns.Add(currentRun)
            ElseIf Regex.IsMatch(runText.Text, StartFormat) Then
                '文字出現していない状態でrunに『がある場合
                isInMoji = True
                targetRuns.Add(currentRun)
            ElseIf isInMoji Then
                '構成上の問題がない場合
                If Regex.IsMatch(runText.Text, EndFormat) Then
                    '1ラン内に終端文字列が入っている場合
                    isInMoji = False
                End If
                ' The run is added after the flag check, so the run that closes the span is
                ' collected as well.
                targetRuns.Add(currentRun)
            End If
        Next

        If targetRuns.Count = 0 Then
            '『』がない場合
            Return False
        End If

        '『」があれば全部ボールド、イタリック
        For Each currentRun As Run In targetRuns
            Dim rPr = currentRun.RunProperties
            If rPr Is Nothing Then
                Return False
            End If
            ' Only the presence of Bold and Italic is tested, not their Val.
            If rPr.Bold Is Nothing Then
                Return False
            End If
            If rPr.Italic Is Nothing Then
                Return False
            End If
        Next

        Return True

    End Function
End Class
