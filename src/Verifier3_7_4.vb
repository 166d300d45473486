' Checks that the style named in TargetStyle exists in the work document, matches the answer
' document's style, and is applied as a run style to exactly the listed phrases. VerifyInner finds
' the style by name in both documents and compares them with IsSameStyle. For each TargetTexts
' entry it locates the paragraph, requires style ID a8 on each run whose text is part of that
' phrase, and forbids that ID on the paragraph's other runs. The located paragraphs are then
' passed to the base IsUsedStyle check, which must return False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>3_7_4検証クラス</summary>
Public Class Verifier3_7_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>変更したスタイル名称</summary>
    Private Const TargetStyle As String = "重要用語"
    ''' <summary>変更したスタイルID</summary>
    Private Const TargetStyleId As String = "a8"

    ''' <summary>書き換えした言葉（新規スタイル適用テキストのみ掲載）</summary>
    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String) From {
            "主食、主菜、副菜の3つの組み合わせ",
            "3つの大きな働き",
            "自分の適量"
        }

    ''' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean
        ' 「重要用語」スタイルは取り込まれていること
        Dim workStyle As Style = MyBase.WorkDocument.GetStyle(TargetStyle)
        ' The style is looked up by its name, while runs below are matched by ID.
        If workStyle Is Nothing Then Return False

        Dim answerStyle As Style = MyBase.AnswerDocument.GetStyle(TargetStyle)
        If Not IsSameStyle(workStyle, answerStyle) Then
            Return False
        End If

        ' 書き換えた段落が存在し、ランに「重要用語」が設定されていること
        Dim paragraphList As New List(Of Paragraph)

        ' Each phrase must be found in its own paragraph lookup, and the first missing one fails
        ' the whole check.
        For Each target In TargetTexts
            Dim targetP As Paragraph = MyBase.WorkDocument.GetParagraph(target, True, False, True)
            If targetP Is Nothing Then Return False
            paragraphList.Add(targetP)

            ' RunPropertiesの子のスタイルNullチェック無し
            For Each r In targetP.Elements(Of Run)()

                ' A run belongs to the phrase when its whole text is a substring of the target;
                ' for example, a run holding "3つの" inside "3つの大きな働き" must carry the style.
                ' Elements(Of Run) looks only at direct child runs, so runs inside hyperlinks are
                ' not checked.
                If target.Contains(r.InnerText) Then
                    If r.RunProperties?.RunStyle Is Nothing Then Return False
                    ' The comparison uses the style ID, so a8 must be the ID the style received in
                    ' the work document.
                    If Not (r.RunProperties.RunStyle.Val = TargetStyleId) Then Return False
                Else
                    ' 検索ボックスで検索した段落とインナーテキストと同じテキストを持っていない場合はRunStyleProperty無視
                    If r.RunProperties IsNot Nothing AndAlso r.RunProperties.RunStyle IsNot Nothing Then
                        ' A run outside the phrase that carries the style fails, so the style must
                        ' not spill onto neighbouring text.
                        If r.RunProperties.RunStyle.Val = TargetStyleId Then
                            Return False
                        End If
                    End If
                End If
            Next
        Next

        ' 重要用語スタイルの使用状況を確認
        If paragraphList IsNot Nothing Then
            ' IsUsedStyle receives the work document, the style and the matched paragraphs, and a
            ' True result fails the check.
            If MyBase.IsUsedStyle(MyBase.WorkDocument, workStyle, paragraphList) Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 2スタイルが同一であること
    ''' </summary>
    ''' <param name="workStyle">解答ドキュメントのスタイル</param>
    ''' <param name="answerStyle">正答ドキュメントのスタイル</param>
    ''' <returns>正否</returns>
    Private Function IsSameStyle(workStyle As Style, answerStyle As Style) As Boolean

        'スタイル名称が同じであること
        If Not MyBase.IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleName.Val, answerStyle.StyleName.Val, Nothing) Then
            ' Style names must match before the run properties are compared.
            Return False
        End If

        ' Xor fails when exactly one of the two styles has a run-properties block.
        If (workStyle.StyleRunProperties Is Nothing) Xor (answerStyle.StyleRunProperties Is Nothing) Then
            Return False

        ElseIf answerStyle.StyleRunProperties Is Nothing AndAlso answerStyle.StyleRunProperties Is Nothing Then '両者ともにスタイルプロパティーがない
            ' After the Xor passes, a missing answer block means both blocks are missing, which
            ' counts as a match.
            Return True

        ElseIf (workStyle.StyleRunProperties.Italic Is Nothing) Xor (answerStyle.StyleRunProperties.Italic Is Nothing) Then
            ' Italic and ItalicComplexScript are compared only for presence on both sides, not for
            ' their values.
            Return False

        ElseIf (workStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Xor (answerStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Then
            Return False

        ElseIf (workStyle.StyleRunProperties.Color Is Nothing) Xor (answerStyle.StyleRunProperties.Color Is Nothing) Then
            Return False

        ElseIf workStyle.StyleRunProperties.Color Is Nothing AndAlso answerStyle.StyleRunProperties.Color Is Nothing Then
            ' When neither style has a Color element, the styles count as different, so a color is
            ' required.
            Return False

        ElseIf Not MyBase.IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.Val, answerStyle.StyleRunProperties.Color.Val, Nothing) Then
            ' With both colors present, the hex value, theme color and theme tint must each match
            ' in turn.
            Return False

        ElseIf Not MyBase.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(workStyle.StyleRunProperties.Color.ThemeColor, answerStyle.StyleRunProperties.Color.ThemeColor, Nothing) Then
            Return False

        ElseIf Not MyBase.IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.ThemeTint, answerStyle.StyleRunProperties.Color.ThemeTint, Nothing) Then
            Return False
        End If

        ' Reached when the names match and every run property comparison above has passed.
        Return True
    End Function

End Class
