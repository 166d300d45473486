' Checks that a macro named MacroName consists of exactly the lines in AnswerMacroCode.
' VerifyInner reads macro data from WorkOfficeManager.LastStatus. VerifyRealInner instead reads it
' from the current test content's LastStatuses, keyed by the task's project row. Both hand the
' result to IsSameMacro, which does the line-by-line comparison.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_6_3
    Inherits AbstractWordprocessingDocumentVerifier

    Const MacroName = "タイトル"
    ''' <summary>
    ''' Each element is one line of the macro as it looks after splitting on CRLF, with comment
    ''' lines and indentation included, so a single changed space fails the match.
    ''' </summary>
    Private Shared ReadOnly AnswerMacroCode As List(Of String) = New List(Of String)(New String() {
                              "Sub タイトル()",
                              "'",
                              "' Macro1 Macro",
                              "'",
                              "'",
                              "    Selection.Font.Name = ""HGP創英角ゴシックUB""",
                              "    Selection.Font.Size = 22",
                              "    Selection.Font.Bold = wdToggle",
                              "End Sub"})

    Protected Overrides Function VerifyInner() As Boolean
        Dim LastStatus As Word16Manager.Word15Status = WorkOfficeManager.LastStatus

        If Not IsSameMacro(LastStatus, MacroName, AnswerMacroCode) Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean
        Dim RealTestContent As RealTestContent = TestManager.Instance.CurrentTestContent
        Dim LastStatus As Word16Manager.Word15Status = RealTestContent.LastStatuses(TaskRow.ProjectRow)

        If Not IsSameMacro(LastStatus, MacroName, AnswerMacroCode) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameMacro(ByVal LastStatus As Word16Manager.Word15Status, ByVal MacroName As String,
                                ByVal AnswerMacroCode As List(Of String)) As Boolean

        Dim Macros As Dictionary(Of String, String) = LastStatus.MacroNamesAndBody
        ' Split yields one string per line. A body ending in CRLF produces one extra empty
        ' element, which then fails the count check below; a missing macro name gives Nothing.
        Dim MacroCodes As String() = If(Macros.ContainsKey(MacroName), Split(Macros(MacroName), vbCrLf), Nothing)
        If MacroCodes Is Nothing Then
            Return False
        End If

        If Not MacroCodes.Count = AnswerMacroCode.Count Then
            Return False
        End If

        For i As Integer = 0 To AnswerMacroCode.Count - 1
            If Not AnswerMacroCode(i).Equals(MacroCodes(i)) Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
