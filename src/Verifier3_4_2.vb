' Checks that a recorded Word macro named MacroName has exactly the body in AnswerMacroCode, and
' that no run in the body has both underline and shading. VerifyInner takes the latest status from
' the work Office manager. VerifyRealInner reads the status stored for the task's project in the
' current real test. Both call IsSameMacro before scanning the run properties. IsSameMacro splits
' the stored body on CRLF and requires the same number of lines as the answer. It then compares
' each line exactly, skipping answer lines that begin with an apostrophe.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

'●リアルタイムの場合、先頭に「'」がつくマクロコードが残ってしまう
'＊展開シナリオで比較
Public Class Verifier3_4_2

    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MacroName As String = "拡大太字"

'答えのマクロコード
    Private Shared ReadOnly AnswerMacroCode As New List(Of String) From {
        "Sub 拡大太字()",
        "",
        "    Selection.Font.Name = ""ＭＳ ゴシック""",
        "    Selection.Font.Size = 16",
        "    Selection.Font.Bold = wdToggle",
        "    Selection.Font.Underline = wdUnderlineDouble",
        "    ",
        "End Sub"
    }

    Protected Overrides Function VerifyInner() As Boolean

Dim LastStatus As Word16Manager.Word15Status = WorkOfficeManager.LastStatus

' The macro body must match before the document is scanned at all.
If Not IsSameMacro(LastStatus, MacroName, AnswerMacroCode) Then Return False

'元のマクロコード（1行目のコメントを含む）のコピーが本当に存在しないかを調べる
Dim RunProperts As IEnumerable(Of RunProperties) = WorkDocument.Body.Descendants(Of RunProperties)()
For Each rp As RunProperties In RunProperts
' Both properties must be on the same run, and a run with only the double underline passes.
If rp.Underline IsNot Nothing And rp.Shading IsNot Nothing Then
	Return False
End If
Next

Return True
End Function

Protected Overrides Function VerifyRealInner() As Boolean
Dim realTest As RealTestContent = TestManager.Instance.CurrentTestContent
' The status is keyed by the task's project row rather than taken from the work manager.
Dim LastStatus As Word16Manager.Word15Status = realTest.LastStatuses(TaskRow.ProjectRow)

If Not IsSameMacro(LastStatus, MacroName, AnswerMacroCode) Then Return False

'元のマクロコード（1行目のコメントを含む）のコピーが本当に存在しないかを調べる
Dim RunProperts As IEnumerable(Of RunProperties) = WorkDocument.Body.Descendants(Of RunProperties)()
For Each rp As RunProperties In RunProperts
If rp.Underline IsNot Nothing And rp.Shading IsNot Nothing Then
	Return False
End If
Next

Return True
End Function

Private Function IsSameMacro(LastStatus As Word16Manager.Word15Status, MacroName As String, AnswerMacroCode As List(Of String)) As Boolean

'クイック起動ツールバー以外にManagerの実態がマクロ管理しているため、最後のマクロをLastStatusから取得
Dim MacroNamesAndBody As Dictionary(Of String, String) = LastStatus.MacroNamesAndBody

'実行を求められたマクロ名のマクロが存在すれば、そのBodyを取得。
If Not MacroNamesAndBody.ContainsKey(MacroName) Then Return False
Dim MacroBodyText As String = MacroNamesAndBody(MacroName)
Dim MacroArray As String() = Split(MacroBodyText, vbCrLf)

'想定されたBodyのTextであること
If MacroArray Is Nothing Then Return False
' The answer has 8 lines, so a body that ends with an extra CRLF splits into 9 pieces and fails
' here.
If MacroArray.Count <> AnswerMacroCode.Count Then Return False

For index As Integer = 0 To AnswerMacroCode.Count - 1

'「'」から始まる行は、環境に依存して残ったりしないことが分かっている
If AnswerMacroCode(index).StartsWith("'") Then
	Continue For
End If

' The blank line at index 1 and the four-space line at index 6 must match exactly, whitespace
' included.
If Not AnswerMacroCode(index).Equals(MacroArray(index)) Then
	Return False
End If
Next

Return True
End Function

End Class
