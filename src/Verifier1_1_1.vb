' Checks a document in which a macro named 表題 was recorded. The macro's body must match one of
' four accepted line lists, no run anywhere may carry both underline and shading, and the title
' paragraph and the paragraph after it must match the answer document run by run in fonts and
' sizes. VerifyInner and VerifyRealInner run the same three checks in the same order and return
' False at the first failure. They differ only in where the macro status comes from. IsSameMacro
' and IsSameStyle keep no state between calls.
#If OLDVER = 0 Then
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports Zalrovan.Mos.Mos2019.Core.Word16Manager
Imports System.Collections.Generic


''' <summary>解答・検証コード生成時に利用。作成時に都度変更する</summary>
Public Class Verifier1_1_1
    Inherits AbstractWordprocessingDocumentVerifier


#Region "Constants for Answer Generation"

    ' 操作対象のマクロ名称
    Private Const MacroName As String = "表題"

    ''' <summary>検証対象の表題テキスト</summary>
    Private Const TargetText As String = "秋のクルーズ懇親会のご案内"

    ''' <summary>マクロ構文</summary>
    Private Shared ReadOnly AnswerMacroCode_a As List(Of String) = New List(Of String) From {
     "Sub 表題()",
     "'",
     "' 表題 Macro",
     "'",
     "'",
     "    Selection.Font.Name = ""HGP創英角ﾎﾟｯﾌﾟ体""",
     "    Selection.Font.Size = 20",
     "End Sub"
    }
    ''' <summary>マクロ構文</summary>
    Private Shared ReadOnly AnswerMacroCode_b As List(Of String) = New List(Of String) From {
     "Sub 表題()",
     "'",
     "' 表題 Macro",
     "'",
     "'",
    "    Selection.Font.Size = 20",
    "    Selection.Font.Name = ""HGP創英角ﾎﾟｯﾌﾟ体""",
     "End Sub"
    }
    ''' <summary>マクロ構文</summary>
    Private Shared ReadOnly AnswerMacroCode_c As List(Of String) = New List(Of String) From {
     "",
     "Sub 表題()",
     "'",
     "' 表題 Macro",
     "'",
     "'",
     "    Selection.Font.Name = ""HGP創英角ﾎﾟｯﾌﾟ体""",
     "    Selection.Font.Size = 20",
     "End Sub"
    }
    ''' <summary>マクロ構文</summary>
    Private Shared ReadOnly AnswerMacroCode_d As List(Of String) = New List(Of String) From {
     "",
     "Sub 表題()",
     "'",
     "' 表題 Macro",
     "'",
     "'",
    "    Selection.Font.Size = 20",
    "    Selection.Font.Name = ""HGP創英角ﾎﾟｯﾌﾟ体""",
     "End Sub"
    }
#End Region

    ''' <summary>
    ''' Practice-mode check that reads the macro status captured in the work file right after the
    ''' macro ran.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim lastStatus As Word15Status

        lastStatus = Me.WorkOfficeManager.LastStatus   ' workfileに対するマクロ実行直後のワークファイルのステータス

        ' The four accepted bodies differ only in whether Font.Name or Font.Size comes first and
        ' whether an empty line precedes Sub, so any of those four layouts passes. Because And
        ' does not short-circuit, all four comparisons run every time.
        If IsSameMacro(lastStatus, MacroName, AnswerMacroCode_a) = False And IsSameMacro(lastStatus, MacroName, AnswerMacroCode_b) = False And IsSameMacro(lastStatus, MacroName, AnswerMacroCode_c) = False And IsSameMacro(lastStatus, MacroName, AnswerMacroCode_d) = False Then
            Return False
        End If

        ' Every RunProperties in the body is visited, not only those in the title. One run with
        ' both an Underline and a Shading element fails the task, while a run with only one of
        ' them passes.
        For Each rProperites As RunProperties In Me.WorkDocument.Body.Descendants(Of RunProperties)()
            If rProperites.Underline IsNot Nothing And rProperites.Shading IsNot Nothing Then
                Return False
            End If
        Next

        ' The formatting comparison runs last, so it is reached only after the macro and run
        ' checks pass.
        If Not IsSameStyle(TargetText) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' テスト本番プログラムにより実行される、実処理です
    ''' </summary>
    ''' <returns>True 正解。False 不正解。</returns>
    ''' <remarks>終了コード：0 正解、1 不正解、2 検証用ファイルなし、3 提出ファイルなし、9 その他エラー</remarks>
    Protected Overrides Function VerifyRealInner() As Boolean

        ' Real-exam mode takes the status from the current test content's LastStatuses, looked up
        ' by this task's project row; the checks below mirror VerifyInner.
        Dim realContent As RealTestContent = TestManager.Instance.CurrentTestContent
        Dim lastStatus As Word15Status   '実提出時の最終場ステータス
        lastStatus = realContent.LastStatuses(Me.TaskRow.ProjectRow)

        If IsSameMacro(lastStatus, MacroName, AnswerMacroCode_a) = False And IsSameMacro(lastStatus, MacroName, AnswerMacroCode_b) = False And IsSameMacro(lastStatus, MacroName, AnswerMacroCode_c) = False And IsSameMacro(lastStatus, MacroName, AnswerMacroCode_d) = False Then
            Return False
        End If


        For Each rProperites As RunProperties In Me.WorkDocument.Body.Descendants(Of RunProperties)()
            If rProperites.Underline IsNot Nothing And rProperites.Shading IsNot Nothing Then
                Return False
            End If
        Next

        If Not IsSameStyle(TargetText) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Compares one stored macro body line by line against one answer list, and returns False when
    ''' the macro is missing, the line counts differ or any line differs by even one character.
    ''' </summary>
    Private Function IsSameMacro(LastStatus As Word15Status, MacroName As String, AnswerMacroCode As List(Of String)) As Boolean
        Dim macros As Dictionary(Of String, String) = LastStatus.MacroNamesAndBody
        If Not macros.ContainsKey(MacroName) Then Return False
        ' The body is split on vbNewLine with binary comparison. A body that begins with a line
        ' break yields an empty first element, which only lists c and d expect.
        Dim bodyLines() As String = Split(macros.Item(MacroName), vbNewLine, , CompareMethod.Binary)

        If bodyLines Is Nothing Then Return False
        'マクロ内の本文行数が一致していなければ不正解
        If bodyLines.Count() <> AnswerMacroCode.Count Then Return False

        'マクロ本文に解答例が残されていないかチェック
        'マクロ内の本文が変更されていないことをチェック
        'かつ、追加された行がないことをチェック
        For i As Integer = 0 To AnswerMacroCode.Count - 1
            ' String.Equals is exact and case-sensitive, so changed indentation or a changed
            ' comment line fails. The preceding count check keeps bodyLines(i) in range.
            If AnswerMacroCode(i).Equals(bodyLines(i)) = False Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' 書式設定内容検証
    ''' </summary>
    ''' <param name="targetText">検索する文字列</param>
    Private Function IsSameStyle(targetText As String) As Boolean

        ' Finds the title paragraph in both documents and its position among the body's direct
        ' Paragraph children, so that the loop can step to the following paragraph by index.
        Dim workTarget As Paragraph = Me.WorkDocument.GetParagraph(targetText, True, True, True)
        Dim workTargetIndex As Integer = Me.WorkDocument.Body.Elements(Of Paragraph).IndexOf(workTarget)
        Dim answerTarget As Paragraph = Me.AnswerDocument.GetParagraph(targetText, True, True, True)
        Dim answerTargetIndex As Integer = Me.AnswerDocument.Body.Elements(Of Paragraph).IndexOf(answerTarget)

        ' With i = 0 the title paragraph is compared and with i = 1 the paragraph right after it.
        ' For example, a title at work index 3 compares work paragraphs 3 and 4 with the answer's
        ' paragraphs at its own index and index + 1.
        For i As Integer = 0 To 1

            Dim workDocPara As Paragraph = Me.WorkDocument.Body.Elements(Of Paragraph).ElementAt(workTargetIndex + i)
            Dim answerDocPara As Paragraph = Me.AnswerDocument.Body.Elements(Of Paragraph).ElementAt(answerTargetIndex + i)
            Dim workDocRuns As IEnumerable(Of Run) = workDocPara.Elements(Of Run)
            Dim answerDocRuns As IEnumerable(Of Run) = answerDocPara.Elements(Of Run)

            'Runの数が一致しているはず
            If workDocRuns.Count <> answerDocRuns.Count Then

                ' Runs are paired by position, so a differing run count fails before any pairing
                ' is tried.
                Return False
            End If

            For runIndex As Integer = 0 To answerDocRuns.Count - 1

                ' A run without RunProperties is given empty properties, so it matches an answer
                ' run that also lacks fonts and sizes, and the checks below need no null test on
                ' the properties object.
                Dim workRunProps As RunProperties = If(workDocRuns(runIndex).RunProperties, New RunProperties())
                Dim answerRunProps As RunProperties = If(answerDocRuns(runIndex).RunProperties, New RunProperties())

                ' 文字の体裁ありの場合
                If workRunProps.RunFonts Is Nothing Xor answerRunProps.RunFonts Is Nothing Then
                    ' Xor is True when exactly one side has RunFonts, and fonts present on only
                    ' one side count as a mismatch.
                    Return False
                End If
                ' Only Hint, Ascii and EastAsia are compared; other RunFonts attributes are
                ' ignored.
                If workRunProps.RunFonts IsNot Nothing AndAlso answerRunProps.RunFonts IsNot Nothing Then

                    'System.Enum型 / EnumValue<T> 型
                    '標準スタイルは「（標準）」
                    If IsSameVal_OpenXmlSimpleType(workRunProps.RunFonts.Hint, answerRunProps.RunFonts.Hint, Nothing) = False Then
                        Return False
                    End If

                    ' System.String 型 / StringValue 型
                    '標準スタイルは「（游明朝）」「（+本文のフォント-日本語）」「（+本文のフォント-英数字）」
                    If IsSameVal_OpenXmlSimpleType(workRunProps.RunFonts.Ascii, answerRunProps.RunFonts.Ascii, Nothing) = False Then
                        Return False
                    End If

                    ' System.String 型 / StringValue 型
                    '標準スタイルは「（游明朝）」「（+本文のフォント-日本語）」「（+本文のフォント-英数字）」
                    If IsSameVal_OpenXmlSimpleType(workRunProps.RunFonts.EastAsia, answerRunProps.RunFonts.EastAsia, Nothing) = False Then
                        Return False
                    End If

                End If

                ' フォントサイズ
                ' 「サイズ」
                If workRunProps.FontSize Is Nothing Xor answerRunProps.FontSize Is Nothing Then
                    Return False
                End If
                ' Val is in half-points (a 20-point size is stored as 40), and the raw values are
                ' compared without conversion.
                If workRunProps.FontSize IsNot Nothing AndAlso answerRunProps.FontSize IsNot Nothing Then

                    ' StringValue 型 / 半ポイント単位なので 2 で割ってください / HpsMeasureType 型
                    If IsSameVal_OpenXmlSimpleType(workRunProps.FontSize.Val, answerRunProps.FontSize.Val, Nothing) = False Then
                        Return False
                    End If

                End If

                ' フォントサイズ (複合文字)
                ' 「サイズ」
                If workRunProps.FontSizeComplexScript Is Nothing Xor answerRunProps.FontSizeComplexScript Is Nothing Then
                    ' The same presence-then-value rule is applied to the complex-script size.
                    Return False
                End If
                If workRunProps.FontSizeComplexScript IsNot Nothing AndAlso answerRunProps.FontSizeComplexScript IsNot Nothing Then

                    ' StringValue 型 / 半ポイント単位なので 2 で割ってください / HpsMeasureType 型
                    If IsSameVal_OpenXmlSimpleType(workRunProps.FontSizeComplexScript.Val, answerRunProps.FontSizeComplexScript.Val, Nothing) = False Then
                        Return False
                    End If
                End If

            Next

        Next

        ' Reached only when both paragraphs passed every run comparison.
        Return True

    End Function

End Class
#End If
