' Grades a recorded-macro task in two parts. The macro named by MacroName must match, line for
' line, one of two accepted bodies; the bodies differ only in whether the bold toggle comes before
' or after the shading block. The paragraph found by TargetText, plus the one before it, must also
' match the answer document's run formatting. VerifyInner takes the macro list from
' WorkOfficeManager.LastStatus, while VerifyRealInner takes it from the current real test content;
' both then run IsSameMacro and IsSameStyle, in that order. IsSameMacro drops blank lines through
' ArrayDeleteBlank before comparing.
Imports Zalrovan.Mos.Mos2019.Core
Imports Zalrovan.Mos.Mos2019.Core.EnumerableExtensions
Imports Zalrovan.Mos.Mos2019.Core.OpenXmlExtensions
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' (a) マクロ「キーワード」が記録されていること
'''     'キーワード Macro
'''     '
'''     Sub キーワード()
'''     '
'''     ' キーワード Macro
'''     '
'''     '
'''         Selection.Font.Bold = wdToggle
'''         With Selection.Font.Shading
'''             If .Texture = wdTextureNone Then
'''                 .Texture = wdTexture15Percent
'''                 .ForegroundPatternColor = wdColorBlack
'''                 .BackgroundPatternColor = wdColorWhite
'''             Else
'''                 .Texture = wdTextureNone
'''             End If
'''         End With
'''     End Sub
''' (b) マクロ内の「太字にする」と「網かけ」の設定が逆でもOKとする
'''     'キーワード Macro
'''     '
'''     Sub キーワード()
'''     '
'''     ' キーワード Macro
'''     '
'''     '
'''         With Selection.Font.Shading
'''             If .Texture = wdTextureNone Then
'''                 .Texture = wdTexture15Percent
'''                 .ForegroundPatternColor = wdColorBlack
'''                 .BackgroundPatternColor = wdColorWhite
'''             Else
'''                 .Texture = wdTextureNone
'''             End If
'''         End With
'''         Selection.Font.Bold = wdToggle
'''     End Sub
''' (2) 「日本に築かれた城」1段落が、マクロを実行する前の段落と書式が異なっていること
''' </summary>
Public Class Verifier2_7_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MacroName As String = "キーワード"
    Private Const TargetText As String = "日本に築かれた城"

    '(a)
    Private Shared ReadOnly AnswerMacroCode_a As New List(Of String)(
        {"Sub キーワード()", "'", "' キーワード Macro", "'", "'",
            "    Selection.Font.Bold = wdToggle", "    With Selection.Font.Shading", "        If .Texture = wdTextureNone Then",
            "            .Texture = wdTexture15Percent", "            .ForegroundPatternColor = wdColorBlack", "            .BackgroundPatternColor = wdColorWhite",
            "        Else", "            .Texture = wdTextureNone", "        End If", "    End With", "End Sub"
        })

    '(b)
    Private Shared ReadOnly AnswerMacroCode_b As New List(Of String)(
        {"Sub キーワード()", "'", "' キーワード Macro", "'", "'",
            "    With Selection.Font.Shading", "        If .Texture = wdTextureNone Then",
            "            .Texture = wdTexture15Percent", "            .ForegroundPatternColor = wdColorBlack", "            .BackgroundPatternColor = wdColorWhite",
            "        Else", "            .Texture = wdTextureNone", "        End If", "    End With", "    Selection.Font.Bold = wdToggle", "End Sub"
        })

    Protected Overrides Function VerifyInner() As Boolean
        Dim lastStatus As Word16Manager.Word15Status = WorkOfficeManager.LastStatus

        '(a)か(b)のマクロが作成されていること
        If Not IsSameMacro(lastStatus, MacroName, AnswerMacroCode_a) And
                Not IsSameMacro(lastStatus, MacroName, AnswerMacroCode_b) Then
            ' Fails only when neither accepted body matches; And evaluates both IsSameMacro calls
            ' even when the first has already succeeded.
            Return False
        End If

        '(2)段落の書式が異なっていること
        If Not IsSameStyle(TargetText) Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean
        ' Runs the same checks as VerifyInner, but the macro snapshot comes from the current
        ' RealTestContent, keyed by this task's project row; the cast assumes the current content
        ' is a RealTestContent.
        Dim lastStatus As Word16Manager.Word15Status = DirectCast(TestManager.Instance.CurrentTestContent, RealTestContent).LastStatuses(TaskRow.ProjectRow)
        '(a)か(b)のマクロが作成されていること
        If Not IsSameMacro(lastStatus, MacroName, AnswerMacroCode_a) And
                Not IsSameMacro(lastStatus, MacroName, AnswerMacroCode_b) Then
            Return False
        End If

        '(2)段落の書式が異なっていること
        If Not IsSameStyle(TargetText) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameMacro(LastStatus As Word16Manager.Word15Status, MacroName As String, AnswerMacroCode As List(Of String)) As Boolean
        Dim macroNamesAndBody As Dictionary(Of String, String) = LastStatus.MacroNamesAndBody
        ' An absent macro name leaves lines as Nothing. Bodies are split on CRLF only, so a body
        ' using bare LF stays a single element.
        Dim lines = If(macroNamesAndBody.ContainsKey(MacroName), Split(macroNamesAndBody.Item(MacroName), vbCrLf), Nothing)

        '空要素を省いた配列を取得する
        If lines Is Nothing Then
            Return False
        End If
        ' Blank lines are dropped anywhere in the body, but indentation and trailing spaces still
        ' count, because each expected line carries its exact spacing.
        lines = ArrayDeleteBlank(lines)

        '現在のマクロ内のコード行数と比較元のコード行数を比較
        If lines.Count <> AnswerMacroCode.Count Then
            ' Both expected lists hold 16 lines, so a body with 17 nonblank lines fails here
            ' before any text is compared.
            Return False
        End If

        'マクロ内のコード変更があればFalse
        For index As Integer = 0 To AnswerMacroCode.Count - 1
            ' The comparison is ordinal and positional, which is why the two statement orders need
            ' two separate expected lists.
            If Not AnswerMacroCode(index).Equals(lines(index)) Then
                Return False
            End If
        Next

        Return True
    End Function

    '配列から空要素を省く
    Private Function ArrayDeleteBlank(arr() As String) As String()
        Dim count As Long
        ' newArr is sized like the input so it can hold every element when none is blank; count
        ' doubles as the next write index.
        Dim newArr(UBound(arr)) As String

        For Each v In arr
            ' VB string = treats Nothing as equal to an empty string, so Nothing entries are
            ' dropped too.
            If Not v = "" Then
                newArr(count) = v
                count = count + 1
            End If
        Next

        '配列を詰める
        ReDim Preserve newArr(count - 1)

        ' ReDim Preserve trims the array to the kept elements. For example, {"Sub", "", "End Sub"}
        ' gives count 2 and a two-element array, while an all-blank input gives ReDim to -1, which
        ' is an empty array.
        Return newArr
    End Function

    Private Function IsSameStyle(targetText As String) As Boolean
        ' Each document's target paragraph is located by its text, and its position among the
        ' body's direct child paragraphs is taken so that the preceding paragraph can be reached
        ' by index.
        Dim nthWorkParagraph As Paragraph = WorkDocument.GetParagraph(targetText, True, True, True)
        Dim workIndex As Integer = WorkDocument.Body.Elements(Of Paragraph).IndexOf(nthWorkParagraph)
        Dim nthAnswerParagraph As Paragraph = AnswerDocument.GetParagraph(targetText, True, True, True)
        Dim answerIndex As Integer = AnswerDocument.Body.Elements(Of Paragraph).IndexOf(nthAnswerParagraph)
        ' Offset -1 is the preceding paragraph and 0 is the target; a target at index 5 compares
        ' paragraphs 4 and 5 of each document.
        For offset As Integer = -1 To 0 Step 1
            Dim workPara As Paragraph = WorkDocument.Body.Elements(Of Paragraph).ElementAt(workIndex + offset)
            Dim answerPara As Paragraph = AnswerDocument.Body.Elements(Of Paragraph).ElementAt(answerIndex + offset)

            Dim workRuns As IEnumerable(Of Run) = workPara.Elements(Of Run)
            Dim answerRuns As IEnumerable(Of Run) = answerPara.Elements(Of Run)
            '段落内のRunの数が合っていないならばNG
            If Not workRuns.Count = answerRuns.Count Then
                ' Run counts must match, so identical formatting that is split into runs
                ' differently still fails.
                Return False
            End If

            For childNo As Integer = 0 To answerRuns.Count - 1 Step 1
                ' A run with no RunProperties is treated as an empty set, so every presence test
                ' below sees Nothing for it.
                Dim workProper As RunProperties = If(workRuns.ElementAtOrDefault(childNo).RunProperties, New RunProperties())
                Dim answerProper As RunProperties = If(answerRuns.ElementAtOrDefault(childNo).RunProperties, New RunProperties())
                'Bold要素の有無が異なっていたならばNG
                If (workProper.Bold Is Nothing) Xor (answerProper.Bold Is Nothing) Then
                    Return False
                End If
                'BoldComplexScript要素の有無が異なっていたならばNG
                If (workProper.BoldComplexScript Is Nothing) Xor (answerProper.BoldComplexScript Is Nothing) Then
                    Return False
                End If
                'Shading要素の有無が異なっていたならばNG
                If (workProper.Shading Is Nothing) Xor (answerProper.Shading Is Nothing) Then
                    Return False
                End If
                If (workProper.Shading IsNot Nothing AndAlso answerProper.Shading IsNot Nothing) Then
                    '色が異なっていたらNG
                    If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ShadingPatternValues))(workProper.Shading.Val, answerProper.Shading.Val, Nothing) Then
                        Return False
                    End If
                    '文字色が異なっていたらNG
                    If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workProper.Shading.Color, answerProper.Shading.Color, Nothing) Then
                        Return False
                    End If
                    '背景色が異なっていたらNG
                    If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workProper.Shading.Fill, answerProper.Shading.Fill, Nothing) Then
                        Return False
                    End If
                End If
            Next
        Next

        Return True
    End Function

End Class
