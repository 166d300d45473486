' Checks that a recorded Word macro has the expected body and that no leftover formatting from the
' original macro remains in the document. Both verification paths get a macro status, pass it to
' IsSameMacro, and only then scan every run's properties in the body. VerifyInner takes the status
' from the work Office manager, while VerifyRealInner takes the status stored for this task's
' project in the current real test. IsSameMacro rejects the status if a macro named
' MacroName_Before still exists, then compares the target macro's body line by line against
' AnswerMacroCode.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_2_3
	Inherits AbstractWordprocessingDocumentVerifier

	''' <summary>
	''' MacroName is the name the answer macro must be saved under, while MacroName_Before is a name
	''' that must no longer exist among the macros.
	''' </summary>
	Private Const MacroName As String = "重要用語"
	Private Const MacroName_Before As String = "Macro1"

	'答えのマクロコード
       Private Shared ReadOnly AnswerMacroCode As New List(Of String) From {
           "Sub 重要用語()",
           "'",
           "' Macro1 Macro",
           "'",
           "'",
           "    Selection.Font.Size = 11",
           "    Selection.Font.Bold = wdToggle",
           "    Selection.Font.UnderlineColor = wdColorAutomatic",
           "    Selection.Font.Underline = wdUnderlineSingle",
           "    Selection.Font.ColorIndex = 6",
           "    ",
           "End Sub"
       }


	Protected Overrides Function VerifyInner() As Boolean
		Dim LastStatus As Word16Manager.Word15Status = WorkOfficeManager.LastStatus

		' A failed macro comparison ends the check before the document is scanned.
		If Not IsSameMacro(LastStatus, MacroName, AnswerMacroCode) Then Return False

		'元のマクロコード（1行目のコメントを含む）のコピーが本当に存在しないかを調べる
		Dim RunProperts As IEnumerable(Of RunProperties) = WorkDocument.Body.Descendants(Of RunProperties)()
		For Each rp As RunProperties In RunProperts
			' A run counts as a leftover copy only when it has both underline and shading, so
			' either one alone is accepted.
			If rp.Underline IsNot Nothing And rp.Shading IsNot Nothing Then
				Return False
			End If
		Next

		Return True
	End Function

	Protected Overrides Function VerifyRealInner() As Boolean
		Dim realTest As RealTestContent = TestManager.Instance.CurrentTestContent
		' The status is looked up by the task's project row, so this path reads the status
		' recorded for this project.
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

		'マクロの中に"Macro1"という名前のマクロが存在しないこと
		If MacroNamesAndBody.Keys.IndexOf(MacroName_Before) >= 0 Then
			Return False
		End If

           '実行を求められたマクロ名のマクロが存在すれば、そのBodyを取得。
           If Not MacroNamesAndBody.ContainsKey(MacroName) Then Return False
           ' From here the body is compared, so a macro missing under MacroName has already
           ' returned False.
           Dim MacroBodyText As String = MacroNamesAndBody(MacroName)
           ' Splitting on CRLF means a body joined with bare LF stays as one element and then
           ' fails the count check.
           Dim MacroArray As String() = Split(MacroBodyText, vbCrLf)

           '想定されたBodyのTextであること
           If MacroArray Is Nothing Then Return False
           ' The line count must match exactly, so with 12 answer lines a body that splits into 13
           ' pieces, for example because of a trailing CRLF, returns False.
           If MacroArray.Count <> AnswerMacroCode.Count Then Return False

           For index As Integer = 0 To AnswerMacroCode.Count - 1

			'「'」から始まる行は、環境に依存して残ったりしないことが分かっている
			If AnswerMacroCode(index).StartsWith("'") Then
				Continue For
			End If

               If Not AnswerMacroCode(index).Equals(MacroArray(index)) Then
                   Return False
               End If
           Next

           Return True
       End Function
End Class
