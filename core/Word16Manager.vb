Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop

''' <summary>
''' 試験で使う Word（起動、文書を開く、作業ファイルの状態）
''' </summary>
Public Class Word16Manager

    ''' <summary>起動した Word</summary>
    Public ReadOnly Property Application As New Word.Application()

    ''' <summary>最後に取った作業ファイルの状態</summary>
    Public ReadOnly Property LastStatus As Word15Status

    ''' <summary>文書を開き、作業中の文書にします。</summary>
    Public Function Open(fileName As String) As Word.Document
        Return Application.Documents.Open(fileName)
    End Function

    ''' <summary>作業中の文書の状態を取り、<see cref="LastStatus"/> にします。</summary>
    Public Function TakeStatus() As Word15Status
        _LastStatus = New Word15Status(Application.ActiveDocument)
        Return _LastStatus
    End Function

    ''' <summary>Word のウィンドウを前面にします。</summary>
    Public Sub BringToFront()
        Application.Activate()
    End Sub

    ''' <summary>作業ファイルの状態</summary>
    Public Class Word15Status

        Private Shared ReadOnly ProcedureStart As New Regex("^\s*(?:(?:Public|Private|Friend)\s+)?(?:Static\s+)?(?:Sub|Function)\s+(\w+)", RegexOptions.IgnoreCase)
        Private Shared ReadOnly ProcedureEnd As New Regex("^\s*End\s+(?:Sub|Function)\b", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' VBA プロジェクトのマクロ名と、そのソース（"Sub X()" から "End Sub" まで、CRLF でつなぐ）。
        ''' VBA エディターと同じく、直前の空行とコメント行もそのマクロに含めます。
        ''' </summary>
        Public ReadOnly Property MacroNamesAndBody As New Dictionary(Of String, String)

        Friend Sub New(document As Word.Document)
            For Each component In document.VBProject.VBComponents
                Dim code = component.CodeModule
                If code.CountOfLines = 0 Then Continue For
                Dim lines = code.Lines(1, code.CountOfLines).Split({vbCrLf}, StringSplitOptions.None)
                Dim previousEnd = 0
                For i = 0 To lines.Length - 1
                    Dim match = ProcedureStart.Match(lines(i))
                    If Not match.Success Then Continue For
                    Dim first = i
                    While first > previousEnd AndAlso (lines(first - 1).Trim() = "" OrElse lines(first - 1).TrimStart().StartsWith("'"))
                        first -= 1
                    End While
                    Dim last = i
                    While last < lines.Length - 1 AndAlso Not ProcedureEnd.IsMatch(lines(last))
                        last += 1
                    End While
                    MacroNamesAndBody(match.Groups(1).Value) = String.Join(vbCrLf, lines, first, last - first + 1)
                    previousEnd = last + 1
                    i = last
                Next
            Next
        End Sub

    End Class

End Class
