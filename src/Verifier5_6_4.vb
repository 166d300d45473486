' Checks a Word task by requiring a macro named "下線と縮小" whose body matches one of two accepted
' line lists exactly, then scanning run properties in the document body. Both verification paths
' use IsSameMacro for the macro comparison. They differ in where the Word status comes from and in
' which run-property condition rejects the document.
Imports Zalrovan.Mos.Mos2019.Core
Imports Zalrovan.Mos.Mos2019.Core.Word16Manager

Public Class Verifier5_6_4

    Inherits AbstractWordprocessingDocumentVerifier


    Private Const MacroName As String = "PROJECT.NEWMACROS.下線と縮小"

    ''' <summary>
    ''' Expected macro body as separate lines, compared element by element, so the line count, each
    ''' blank comment line and every leading space must match.
    ''' </summary>
    Private Shared ReadOnly AnswerMacroCode_a As New List(Of String)(New String() {
    "Sub 下線と縮小()",
    "'",
    "' 下線と縮小 Macro",
    "'",
    "'",
    "    Selection.Font.UnderlineColor = wdColorAutomatic",
    "    Selection.Font.Underline = wdUnderlineSingle",
    "    Selection.Font.Shrink",
    "End Sub"})

    ''' <summary>
    ''' Same body preceded by one empty string, which matches a macro text that begins with a line
    ''' break, since splitting on CRLF then yields an empty first element.
    ''' </summary>
    Private Shared ReadOnly AnswerMacroCode_b As New List(Of String)(New String() {
            "",
            "Sub 下線と縮小()",
            "'",
            "' 下線と縮小 Macro",
            "'",
            "'",
            "    Selection.Font.UnderlineColor = wdColorAutomatic",
            "    Selection.Font.Underline = wdUnderlineSingle",
            "    Selection.Font.Shrink",
            "End Sub"})


    Protected Overrides Function VerifyInner() As Boolean

        ' Status comes from the shared WorkOfficeManager, whereas VerifyRealInner looks it up per
        ' project row.
        Dim ls As Word15Status = WorkOfficeManager.LastStatus

        ' Either accepted form passes; the macro name is passed literally rather than through a
        ' constant.
        If Not (IsSameMacro(ls, "下線と縮小", AnswerMacroCode_a) _
            Or IsSameMacro(ls, "下線と縮小", AnswerMacroCode_b)) Then Return False

        '下線なし
        For Each rPr As DocumentFormat.OpenXml.Wordprocessing.RunProperties In
            WorkDocument.Body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.RunProperties)
            ' Any run in the body carrying an underline element fails the check, whatever that
            ' element's value.
            If rPr.Underline IsNot Nothing Then Return False
        Next
        Return True

    End Function

    Protected Overrides Function VerifyRealInner() As Boolean

        Dim RTC As RealTestContent = CType(TestManager.Instance.CurrentTestContent, RealTestContent)
        ' Status is keyed by the task's project row, and the cast requires the current test
        ' content to be a RealTestContent.
        Dim ls As Word15Status = RTC.LastStatuses(TaskRow.ProjectRow)

        If Not (IsSameMacro(ls, "下線と縮小", AnswerMacroCode_a) _
            Or IsSameMacro(ls, "下線と縮小", AnswerMacroCode_b)) Then Return False

        For Each rPr As DocumentFormat.OpenXml.Wordprocessing.RunProperties In
            WorkDocument.Body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.RunProperties)
            ' Here a run fails only when it has both an underline element and a shading element.
            If rPr.Underline IsNot Nothing And rPr.Shading IsNot Nothing Then Return False
        Next
        Return True

    End Function

    ''' <summary>
    ''' Collects a paragraph's runs from the first one containing the target's first character
    ''' through the next run containing its last character, and returns Nothing for a null
    ''' paragraph. targetText must be non-empty, because both Substring calls index into it.
    ''' </summary>
    Private Function GetRuns(p As DocumentFormat.OpenXml.Wordprocessing.Paragraph, targetText As String) As _
        IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.Run)

        Dim runs As New List(Of DocumentFormat.OpenXml.Wordprocessing.Run)
        Dim startAdd As Boolean = False

        If p Is Nothing Then Return Nothing
        For Each r As DocumentFormat.OpenXml.Wordprocessing.Run In _
            p.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Run)

            ' Example: target "ABC" over runs "xA", "y", "zC" collects all three. Before any
            ' start, a run holding only the last character takes the ElseIf branch and is returned
            ' alone.
            If r.InnerText.Contains(targetText.Substring(0, 1)) And startAdd = False Then
                runs.Add(r)
                startAdd = True

            ElseIf r.InnerText.Contains(targetText.Substring(targetText.Length - 1, 1)) Then
                runs.Add(r)
                Exit For

            Else

                ' Runs between the start and the end are kept, and runs before the start are
                ' skipped.
                If startAdd Then runs.Add(r)

            End If

        Next

        Return runs

    End Function

    Private Function IsSameMacro(ByVal LastStatus As Word15Status, MacroName As String, AnswerMacroCode As List(Of String)) As Boolean

        ' Macro bodies are keyed by name as reported by the status object.
        Dim Macros As Dictionary(Of String, String) = LastStatus.MacroNamesAndBody
        ' A macro of another name, or none, fails.
        If Not Macros.ContainsKey(MacroName) Then Return False
        ' Line endings other than CRLF leave the body as a single element, which then fails the
        ' count check.
        Dim lines() As String = Split(Macros(MacroName), vbCrLf)
        If lines Is Nothing Then Return False

        ' The count is compared first so that the loop can index lines safely; String.Equals
        ' compares ordinally and is case-sensitive.
        If lines.Count <> AnswerMacroCode.Count Then Return False
        For i As Integer = 0 To AnswerMacroCode.Count - 1
            If Not AnswerMacroCode(i).Equals(lines(i)) Then Return False
        Next
        Return True

    End Function

End Class
