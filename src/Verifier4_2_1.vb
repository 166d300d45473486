' Checks a recorded Word macro and the paragraph indentation it produced against an answer
' document. VerifyInner and VerifyRealInner run the same chain of checks. First, IsSameMacro
' checks the macro text from the last Word status. Then the run formatting, the target paragraph's
' indentation, the seven listed paragraphs and every empty paragraph are compared with the answer
' document. The first mismatch returns False. The two entry points differ only in where the Word
' status comes from.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier4_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MacroName As String = "段落字下げ"
    ''' <summary>
    ''' A macro saved under this shorter name makes IsSameMacro fail, even when MacroName is also
    ''' present.
    ''' </summary>
    Private Const MacroName_Before As String = "段落"
    Private Const TargetText As String = "本理事会に"

    ''' <summary>
    ''' Expected macro text, one entry per line. IsSameMacro compares it line by line, so blank
    ''' lines and the four-space indentation must match exactly.
    ''' </summary>
    Private Shared ReadOnly AnswerMacroCode As List(Of String) = New List(Of String) From {
        "Sub 段落字下げ()", "", "    With Selection.ParagraphFormat", "", "        .CharacterUnitLeftIndent = 0", "        .CharacterUnitRightIndent = 0", "        .CharacterUnitFirstLineIndent = 1", "", "    End With", "End Sub"
    }
    ''' <summary>
    ''' Opening texts of paragraphs whose indentation must equal the answer document's. GetParagraph
    ''' locates each one, and a missing work paragraph fails the check.
    ''' </summary>
    Private Shared ReadOnly NonTargetText As List(Of String) = New List(Of String) From {
        "以　上", "理事会開催のお知らせ", "拝啓　", "日頃より", "さて、", "ご多忙中", "敬　具"
    }
    Protected Overrides Function VerifyInner() As Boolean
        Dim LastStatus As Word16Manager.Word15Status = WorkOfficeManager.LastStatus

        If IsSameMacro(LastStatus, MacroName) = False Then Return False

        ' Any run carrying both an underline and shading fails the task, whatever its other
        ' formatting.
        For Each rPrs As RunProperties In WorkDocument.Body.Descendants(Of RunProperties)()
            If rPrs.Underline IsNot Nothing And rPrs.Shading IsNot Nothing Then Return False
        Next rPrs

        Dim TargetParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If TargetParagraph Is Nothing Then Return False
        Dim AnswerTargetParagraph As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
        ' The work paragraph must carry properties. The answer paragraph and its properties are
        ' used without a null check, so the answer document must contain them.
        If TargetParagraph.ParagraphProperties Is Nothing Then Return False
        If IsSameVal_OpenXmlLeafElement(Of Indentation)(TargetParagraph.ParagraphProperties.Indentation, AnswerTargetParagraph.ParagraphProperties.Indentation) = False Then Return False

        For i As Integer = 0 To NonTargetText.Count - 1
            Dim WorkParagraph As Paragraph = WorkDocument.GetParagraph(NonTargetText(i), True, False, True)
            If WorkParagraph Is Nothing Then Return False
            Dim AnswerNonTargetParagraph As Paragraph = AnswerDocument.GetParagraph(NonTargetText(i), True, False, True)
            ' Where the answer paragraph has no properties, the work paragraph must have none
            ' either, not even empty ones. Otherwise both must have properties, and their
            ' Indentation elements are compared.
            If AnswerNonTargetParagraph.ParagraphProperties Is Nothing Then
                If WorkParagraph.ParagraphProperties IsNot Nothing Then Return False
            Else
                If WorkParagraph.ParagraphProperties Is Nothing Then Return False
                If IsSameVal_OpenXmlLeafElement(Of Indentation)(WorkParagraph.ParagraphProperties.Indentation, AnswerNonTargetParagraph.ParagraphProperties.Indentation) = False Then Return False
            End If
        Next i

        ' Empty paragraphs have no text to search by, so they are matched by position among
        ' body children; where the answer body holds no Paragraph at the same index, the check fails.
        For Each p In WorkDocument.Body.Elements(Of Paragraph).Where(Function(para) para.InnerText = "")
            ' IndexOf counts every body child, including tables and section properties. So an
            ' empty paragraph that is the fourth child (index 3) is compared with the answer's
            ' fourth child.
            Dim index = WorkDocument.Body.ChildElements.IndexOf(p)
            Dim answerParagraph = TryCast(AnswerDocument.Body.ChildElements.ElementAtOrDefault(index), Paragraph)
            If answerParagraph Is Nothing Then Return False
            If answerParagraph.ParagraphProperties Is Nothing Then
                If p.ParagraphProperties IsNot Nothing Then Return False
            Else
                If p.ParagraphProperties Is Nothing Then Return False
                If IsSameVal_OpenXmlLeafElement(Of Indentation)(p.ParagraphProperties.Indentation, answerParagraph.ParagraphProperties.Indentation) = False Then Return False
            End If

        Next
        Return True
    End Function

    ''' <summary>
    ''' Runs the same checks as VerifyInner, but takes the Word status from the current
    ''' RealTestContent, looked up by this task's project row.
    ''' </summary>
    Protected Overrides Function VerifyRealInner() As Boolean
        Dim rtc As RealTestContent = CType(TestManager.Instance.CurrentTestContent, RealTestContent)
        Dim LastStatus As Word16Manager.Word15Status = rtc.LastStatuses(TaskRow.ProjectRow)

        If IsSameMacro(LastStatus, MacroName) = False Then Return False
        For Each rPrs As RunProperties In WorkDocument.Body.Descendants(Of RunProperties)()
            If rPrs.Underline IsNot Nothing And rPrs.Shading IsNot Nothing Then Return False
        Next rPrs

        Dim TargetParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)

        If TargetParagraph Is Nothing Then Return False
        Dim AnswerTargetParagraph As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
        If TargetParagraph.ParagraphProperties Is Nothing Then Return False
        If IsSameVal_OpenXmlLeafElement(Of Indentation)(TargetParagraph.ParagraphProperties.Indentation, AnswerTargetParagraph.ParagraphProperties.Indentation) = False Then Return False

        For i As Integer = 0 To NonTargetText.Count - 1
            Dim WorkParagraph As Paragraph = WorkDocument.GetParagraph(NonTargetText(i), True, False, True)

            If WorkParagraph Is Nothing Then Return False
            Dim AnswerNonTargetParagraph As Paragraph = AnswerDocument.GetParagraph(NonTargetText(i), True, False, True)
            If AnswerNonTargetParagraph.ParagraphProperties Is Nothing Then
                If WorkParagraph.ParagraphProperties IsNot Nothing Then Return False
            Else
                If WorkParagraph.ParagraphProperties Is Nothing Then Return False
                If IsSameVal_OpenXmlLeafElement(Of Indentation)(WorkParagraph.ParagraphProperties.Indentation, AnswerNonTargetParagraph.ParagraphProperties.Indentation) = False Then Return False
            End If
        Next i

        For Each p In WorkDocument.Body.Elements(Of Paragraph).Where(Function(para) para.InnerText = "")
            Dim index = WorkDocument.Body.ChildElements.IndexOf(p)
            Dim answerParagraph = TryCast(AnswerDocument.Body.ChildElements.ElementAtOrDefault(index), Paragraph)
            If answerParagraph Is Nothing Then Return False
            If answerParagraph.ParagraphProperties Is Nothing Then
                If p.ParagraphProperties IsNot Nothing Then Return False
            Else
                If p.ParagraphProperties Is Nothing Then Return False
                If IsSameVal_OpenXmlLeafElement(Of Indentation)(p.ParagraphProperties.Indentation, answerParagraph.ParagraphProperties.Indentation) = False Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when three conditions hold. No macro named MacroName_Before exists. The
    ''' body stored under MacroName, split on CRLF, has exactly as many lines as AnswerMacroCode.
    ''' Each line equals its counterpart, except that answer lines starting with an apostrophe are
    ''' skipped, so comment lines may differ.
    ''' </summary>
    Private Function IsSameMacro(LastStatus As Word16Manager.Word15Status, MacroName As String) As Boolean
        Dim NamesAndBody As Dictionary(Of String, String) = LastStatus.MacroNamesAndBody
        If NamesAndBody.Keys.IndexOf(MacroName_Before) >= 0 Then Return False
        If NamesAndBody.ContainsKey(MacroName) = False Then Return False
        ' A body ending in CRLF splits into one extra empty element, so eleven lines against the
        ' ten expected fail the count check below.
        Dim MacroCode As String() = Split(NamesAndBody.Item(MacroName), vbCrLf)
        If MacroCode Is Nothing Then Return False
        If MacroCode.Count <> AnswerMacroCode.Count Then Return False
        For i As Integer = 0 To AnswerMacroCode.Count - 1
            If AnswerMacroCode(i).StartsWith("'") = False Then
                If AnswerMacroCode(i).Equals(MacroCode(i)) = False Then Return False
            End If
        Next i
        Return True
    End Function
End Class
