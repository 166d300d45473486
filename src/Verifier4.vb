' Each class checks one exercise in a Word document through the inherited VerifyInner override,
' mostly by reading the user's WorkDocument with the Open XML SDK and sometimes comparing it with
' the same element in AnswerDocument. The checks cover a DATE field code in the 発行日 paragraph,
' section line numbering, the Intense Reference style and the run style on two heading paragraph
' marks, ruby guide text and fonts, a building block entry in a template file in the user's
' Documents folder, and an XE index field in paragraphs containing 肥料. Every check returns False
' at the first mismatch and True only when all its conditions hold, and the classes share no
' state.
Imports System.Text
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports System.IO


''' <summary>
''' Verifier4_7_2 の概要の説明です
''' </summary>
Public Class Verifier4_7_2
    Inherits AbstractWordprocessingDocumentVerifier


    ''' <summary>
    ''' The DATE field must sit in the paragraph containing TargetText1, and TargetText2 is searched
    ''' among that paragraph's runs to locate the field.
    ''' </summary>
    Private Const TargetText1 As String = "発行日"
    Private Const TargetText2 As String = "DATE"

    ''' <summary>
    ''' Either instruction is accepted; they differ only in whether the 年 and 月 literals in the \@
    ''' date picture are quoted, and spacing must match exactly because the comparison uses Equals.
    ''' </summary>
    Private Const AnswerText1 As String = " DATE  \@ ""yyyy'年'M'月'""  \* MERGEFORMAT "
    Private Const AnswerText2 As String = " DATE  \@ ""yyyy年M月""  \* MERGEFORMAT "

    Protected Overrides Function VerifyInner() As Boolean
        Dim userDocParagraph = Me.WorkDocument.GetParagraph(TargetText1, True, False, True)
        Dim correctDocParagraph = Me.AnswerDocument.GetParagraph(TargetText1, True, False, True)

        If userDocParagraph Is Nothing Then
            Return False
        End If
        ' Nothing here means the paragraph lacks a run with a Begin field character or a run with
        ' an End one, so there is no field to check.
        Dim userRuns = GetRuns(userDocParagraph)
        If userRuns Is Nothing Then
            Return False
        End If
        ' Instruction text split over several runs is joined into one string first, so a code
        ' stored as " DATE " plus "\@ ..." in separate runs still matches.
        Dim FieldCodeText = GetFieldCodeText(userRuns)
        '日付フィールドのテキストがあっているか
        If FieldCodeText.Equals(AnswerText1) = False And FieldCodeText.Equals(AnswerText2) = False Then
            Return False
        End If

        ' GetRunTextIndex counts from -1, so a text missing from the paragraph's runs gets the run
        ' count minus one, the last position. The date field passes only when the run holding DATE
        ' is not before the run holding 発行日.
        If GetRunTextIndex(userDocParagraph.Descendants(Of Run)(), TargetText2) < GetRunTextIndex(userDocParagraph.Descendants(Of Run)(), TargetText1) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Takes the first run whose first FieldChar is Begin and the first whose first FieldChar is
    ''' End, and returns the runs strictly between them. Example: runs [text, begin, instr,
    ''' separate, result, end] give indices 1 and 5, so runs 2, 3 and 4 are returned. If the End run
    ''' comes before the Begin run the result is empty, and with several fields only the first Begin
    ''' and the first End are used.
    ''' </summary>
    Private Function GetRuns(paragraph As Paragraph) As IEnumerable(Of Run)

        Dim allRuns = paragraph.Descendants(Of Run)()

        Dim FieldCharTypeStartRun = paragraph.Descendants(Of Run)().FirstOrDefault(Function(r) r.Descendants(Of FieldChar)().FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin)
        If FieldCharTypeStartRun Is Nothing Then
            Return Nothing
        End If

        Dim indexStart As Integer = allRuns.IndexOf(FieldCharTypeStartRun)

        Dim FieldCharTypeEndRun = paragraph.Descendants(Of Run)().FirstOrDefault(Function(r) r.Descendants(Of FieldChar)().FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.[End])
        If FieldCharTypeEndRun Is Nothing Then
            Return Nothing
        End If

        Dim indexEnd As Integer = allRuns.IndexOf(FieldCharTypeEndRun)

        Return allRuns.Where(Function(r) indexStart < allRuns.IndexOf(r) AndAlso allRuns.IndexOf(r) < indexEnd)

    End Function

    ''' <summary>
    ''' Only FieldCode elements contribute, so the separate and result runs that GetRuns also
    ''' returns add nothing to the string.
    ''' </summary>
    Private Function GetFieldCodeText(Runs As IEnumerable(Of Run)) As String

        Dim txt As New StringBuilder
        For Each run As Run In Runs
            For Each fc As FieldCode In run.Descendants(Of FieldCode)()
                Dim s = fc.InnerText
                If s IsNot Nothing Then
                    txt.Append(s)
                End If
            Next
        Next

        Return txt.ToString()
    End Function


    ''' <summary>
    ''' The result is the matching run's position minus one: a match in run 0 gives -1, and a match
    ''' in run 3 gives 2. Both calls in VerifyInner carry the same offset, so their comparison still
    ''' orders the runs correctly. A run holding a FieldCode with DATE matches through its
    ''' InnerText.
    ''' </summary>
    Private Function GetRunTextIndex(Runs As IEnumerable(Of Run), TargetText As String) As Integer
        Dim runIndex As Integer = -1
        For Each run As Run In Runs
            If run.InnerText.Contains(TargetText) Then
                Exit For
            End If
            runIndex += 1
        Next
        Return runIndex
    End Function

End Class

''' <summary>
''' Verifier4_7_3 の概要の説明です
''' </summary>
Public Class Verifier4_7_3
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' SectionProperties directly under Body hold the final section's settings; settings of
        ' earlier sections live inside paragraph properties and are not examined here.
        Dim workSectionProperties = Me.WorkDocument.Body.Elements(Of SectionProperties)().FirstOrDefault()

        Dim lineNumberType = workSectionProperties.Elements(Of LineNumberType)().FirstOrDefault()
        If lineNumberType Is Nothing Then
            Return False
        End If

        ' Restart is tested on its own because the next condition reads Restart.Value.
        If lineNumberType.Restart Is Nothing Then
            Return False
        End If
        ' Passes only when every line is numbered (CountBy 1) and numbering runs on continuously
        ' instead of restarting per page or section.
        If lineNumberType.CountBy.Value <> 1 Or lineNumberType.Restart.Value.Equals(LineNumberRestartValues.Continuous) = False Then
            Return False
        End If

        Return True

    End Function


End Class

''' <summary>
''' Verifier4_7_4 の概要の説明です
''' </summary>
Public Class Verifier4_7_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The style is looked up by this name in both the work and the answer document.
    ''' </summary>
    Private Const TargetStyle As String = "Intense Reference"

    ''' <summary>
    ''' Each paragraph containing one of these texts must carry the expected run style on its
    ''' paragraph mark.
    ''' </summary>
    Private Shared ReadOnly TargetTexts As New List(Of String)(New String() {"開館時間", "料金"})

    ''' <summary>
    ''' The style must first exist and match the answer's definition, then each target paragraph is
    ''' checked, and finally IsUsedStyle must report False for the style and the collected
    ''' paragraphs.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workStyle = Me.WorkDocument.GetStyle(TargetStyle)

        If workStyle Is Nothing Then
            Return False
        End If

        Dim answerStyle = Me.AnswerDocument.GetStyle(TargetStyle)

        If IsSameStyle(workStyle, answerStyle) = False Then
            Return False
        End If

        Dim workParagraphs As New List(Of Paragraph)

        For Each targetText As String In TargetTexts
            Dim userDocParagraph = Me.WorkDocument.GetParagraph(targetText, True, False, True)

            If userDocParagraph Is Nothing Then
                Return False
            End If

            Dim correctDocParagraph = Me.AnswerDocument.GetParagraph(targetText, False, False, True)

            workParagraphs.Add(userDocParagraph)

            ' 見出し段落チェック
            Dim workParagraphProperties = userDocParagraph.ParagraphProperties

            If workParagraphProperties Is Nothing Then
                Return False
            End If

            Dim answerParagraphProperties = correctDocParagraph.ParagraphProperties

            ' ParagraphMarkRunProperties is the run formatting of the paragraph mark stored inside
            ' the paragraph properties, so this checks the mark rather than the text runs.
            Dim workParagraphMarkRunProperties = workParagraphProperties.ParagraphMarkRunProperties

            If workParagraphMarkRunProperties Is Nothing Then
                Return False
            End If

            Dim workParagraphRunStyle = workParagraphMarkRunProperties.GetFirstChild(Of RunStyle)()

            If workParagraphRunStyle Is Nothing Then
                Return False
            End If

            Dim answerParagraphRunStyle = answerParagraphProperties.ParagraphMarkRunProperties.GetFirstChild(Of RunStyle)()

            ' Only the run style values are compared; the rest of the mark's formatting is not.
            If Not IsSameVal_OpenXmlLeafElement(workParagraphRunStyle, answerParagraphRunStyle) Then
                Return False
            End If
        Next

        If workParagraphs IsNot Nothing Then
            If IsUsedStyle(Me.WorkDocument, workStyle, workParagraphs) Then
                Return False
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Compares the style name, whether run properties exist, whether italic and complex-script
    ''' italic are present (not their values), and the color value, theme color and theme tint. When
    ''' the answer style has no run properties, the comparison ends with True after the name check.
    ''' </summary>
    Private Function IsSameStyle(workStyle As Style, answerStyle As Style) As Boolean

        ' スタイル名が異なる場合は期待する値と異なる
        If IsSameVal_OpenXmlSimpleType(workStyle.StyleName.Val, answerStyle.StyleName.Val, Nothing) = False Then
            Return False
        End If

        '段落の種類に違いがある場合は期待する値と異なる
        If (workStyle.StyleRunProperties Is Nothing) Xor (answerStyle.StyleRunProperties Is Nothing) Then
            Return False
        End If

        ' 文字列スタイルの場合はStyleRunPropertiesはNothingになる
        If answerStyle.StyleRunProperties Is Nothing AndAlso answerStyle.StyleRunProperties Is Nothing Then
            Return True
        End If


        ' I(斜体)
        If (workStyle.StyleRunProperties.Italic Is Nothing) Xor (answerStyle.StyleRunProperties.Italic Is Nothing) Then
            Return False
        End If
        ' CS(複雑なスクリプトの斜体)
        If (workStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Xor (answerStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Then
            Return False
        End If
        ' 色設定
        If (workStyle.StyleRunProperties.Color Is Nothing) Xor (answerStyle.StyleRunProperties.Color Is Nothing) Then
            Return False
        End If
        ' A color is required: when neither style sets one the result is False, and past this
        ' point both Color elements are known to exist.
        If workStyle.StyleRunProperties.Color Is Nothing AndAlso answerStyle.StyleRunProperties.Color Is Nothing Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.Color.Val, answerStyle.StyleRunProperties.Color.Val, Nothing) = False Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.Color.ThemeColor, answerStyle.StyleRunProperties.Color.ThemeColor, Nothing) = False Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.Color.ThemeTint, answerStyle.StyleRunProperties.Color.ThemeTint, Nothing) = False Then
            Return False
        End If

        Return True

    End Function

End Class

''' <summary>
''' Verifier5_1_1 の概要の説明です
''' </summary>
Public Class Verifier5_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "一般的によく使用される鉢は、素焼き鉢（テラコッタterracotta）、陶器鉢、プラスチック鉢などがあります。"

    ''' <summary>
    ''' Direct child runs of the target paragraph are paired by position in both documents, so the
    ''' user's paragraph must be split into the same number of runs as the answer's.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim userDocParagraph = Me.WorkDocument.GetParagraph(TargetText, True, False, True)
        If userDocParagraph Is Nothing Then
            Return False
        End If
        Dim correctDocParagraph = Me.AnswerDocument.GetParagraph(TargetText, True, False, True)

        Dim userDocRuns = userDocParagraph.Elements(Of Run)()
        Dim correctDocRuns = correctDocParagraph.Elements(Of Run)()

        If userDocRuns.Count <> correctDocRuns.Count Then
            Return False
        End If

        For runIndex = 0 To correctDocRuns.Count - 1
            Dim userDocRuby = userDocRuns(runIndex).Descendants(Of Ruby).FirstOrDefault()
            Dim correctDocRuby = correctDocRuns(runIndex).Descendants(Of Ruby).FirstOrDefault()

            ' Runs without ruby on both sides need no further check, while ruby on only one side
            ' fails.
            If userDocRuby Is Nothing AndAlso correctDocRuby Is Nothing Then
                Continue For
            ElseIf (userDocRuby Is Nothing) Xor (correctDocRuby Is Nothing) Then
                Return False
            End If

            ' ふりがなのフォントサイズ
            Dim userDocGuideRun = userDocRuby.Descendants(Of Run)().FirstOrDefault()
            ' In a ruby element the rt guide text comes before the rubyBase, so the first Run
            ' found on each side is the guide run.
            Dim correctDocGuideRun = correctDocRuby.Descendants(Of Run)().FirstOrDefault()

            If Not IsSameVal_OpenXmlSimpleType(userDocGuideRun.RunProperties.FontSize.Val, correctDocGuideRun.RunProperties.FontSize.Val, Nothing) Then
                Return False
            End If

            ' The guide text must match exactly, as must its font size above and each of the four
            ' RunFonts attributes below.
            If userDocGuideRun.InnerText.Equals(correctDocGuideRun.InnerText) = False Then
                Return False
            End If

            Dim userDocRunFonts = userDocGuideRun.RunProperties.RunFonts
            Dim correctDocRunFonts = correctDocGuideRun.RunProperties.RunFonts

            ' 東アジア言語
            If Not IsSameVal_OpenXmlSimpleType(userDocRunFonts.EastAsia, correctDocRunFonts.EastAsia, Nothing) Then
                Return False
            End If
            ' 英数言語
            If Not IsSameVal_OpenXmlSimpleType(userDocRunFonts.HighAnsi, correctDocRunFonts.HighAnsi, Nothing) Then
                Return False
            End If
            ' 英数言語
            If Not IsSameVal_OpenXmlSimpleType(userDocRunFonts.Ascii, correctDocRunFonts.Ascii, Nothing) Then
                Return False
            End If
            ' ヒント
            If Not IsSameVal_OpenXmlSimpleType(userDocRunFonts.Hint, correctDocRunFonts.Hint, Nothing) Then
                Return False
            End If

            ' 親文字
            Dim userDocRubyBase = userDocRuns(runIndex).Descendants(Of RubyBase).FirstOrDefault()
            ' The base text under the ruby is compared last, only after every guide check has
            ' passed.
            Dim correcDocRubyBase = correctDocRuns(runIndex).Descendants(Of RubyBase).FirstOrDefault()
            If userDocRubyBase.InnerText.Equals(correcDocRubyBase.InnerText) = False Then
                Return False
            End If

        Next

        Return True


    End Function
End Class

''' <summary>
''' Verifier5_1_2 の概要の説明です
''' </summary>
Public Class Verifier5_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The template is read from the user's Documents folder under this file name, not from the
    ''' work document.
    ''' </summary>
    Private Const BuildingBlocksFileName As String = "Mogi5_Building Blocks.dotx"

    Private Const DescriptionText As String = "作品タイトルとイメージイラスト"
    Private Const ExpectedBodyText As String = " 手軽に始めるガーデニング "


    ''' <summary>
    ''' Opens the template read-only, finds the glossary entry named 記事タイトル, and checks its
    ''' category, gallery, description, insert behavior, body text and the names of its three
    ''' drawings in order.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        If GetBuildingBlocksInfo().Exists = False Then

            Return False
        End If

        ' The Using block disposes the package on every return inside it.
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(GetBuildingBlocksInfo().FullName, False)

            If doc Is Nothing Then
                Return False
            End If
            If doc.MainDocumentPart Is Nothing Then
                Return False
            End If
            If doc.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
                Return False
            End If
            If doc.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                Return False
            End If
            If doc Is Nothing Then
                Return False
            End If
            If doc.MainDocumentPart Is Nothing Then
                Return False
            End If
            If doc.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
                Return False
            End If
            If doc.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                Return False
            End If


            ' Building block entries live in the glossary document part; the first entry with this
            ' name is used and any later one with the same name is ignored.
            Dim docPartName = doc.MainDocumentPart.GlossaryDocumentPart.RootElement.Descendants(Of DocPartName).Where(Function(n) n.Val IsNot Nothing AndAlso n.Val.Value = "記事タイトル").FirstOrDefault()

            If docPartName Is Nothing Then
                Return False
            End If


            Dim docPartProperties = docPartName.Ancestors(Of DocPartProperties).FirstOrDefault

            If docPartProperties Is Nothing Then
                Return False
            End If

            Dim docPartCategory = docPartProperties.Category

            If docPartCategory Is Nothing Then
                Return False
            End If

            If Not "全般".Equals(docPartCategory.Name.Val.Value) Then
                Return False
            End If

            ' The entry must be filed in the 全般 category and in the DocumentPart gallery.
            If Not docPartCategory.Gallery.Val.Value = DocPartGalleryValues.DocumentPart Then
                Return False
            End If

            ' ノードの存在チェック
            Dim docPart = docPartName.Ancestors(Of DocPart)().FirstOrDefault()

            If docPart Is Nothing Then
                Return False
            End If

            If Not docPart.DocPartProperties.Description.Val.Value.Equals(DescriptionText) Then
                Return False
            End If

            Dim behavior = docPart.Descendants(Of Behavior).FirstOrDefault()

            If behavior Is Nothing Then
                Return False
            End If

            ' Content behavior means the entry is inserted as content only, not in its own
            ' paragraph or on its own page.
            If Not behavior.Val.Value = DocPartBehaviorValues.Content Then
                Return False
            End If

            ' InnerText joins every text node in the entry body, so the leading and trailing
            ' spaces in ExpectedBodyText must be present too.
            Dim bodyText = docPart.DocPartBody.InnerText

            If Not bodyText.Equals(ExpectedBodyText) Then
                Return False
            End If

            ' Drawings come in the body's document order, so each name check below depends on a
            ' drawing's position as well as its name.
            Dim drawings = docPart.DocPartBody.Descendants(Of Drawing)
            If Not drawings.Count = 3 Then
                Return False
            End If

            ' DocProperties carries the drawing's name; the first one inside each drawing is
            ' compared with the expected name.
            If Not drawings(0).Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties).FirstOrDefault().Name.Value.Equals("グラフィックス 4") Then
                Return False
            End If

            If Not drawings(1).Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties).FirstOrDefault().Name.Value.Equals("グラフィックス 3") Then
                Return False
            End If

            If Not drawings(2).Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties).FirstOrDefault().Name.Value.Equals("図 14") Then
                Return False
            End If

            Return True

        End Using


    End Function

    ''' <summary>
    ''' Builds the path fresh on each call, and being Friend Shared it lets other code in the
    ''' assembly find the same template without an instance.
    ''' </summary>
    Friend Shared Function GetBuildingBlocksInfo() As FileInfo

        Return New FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), BuildingBlocksFileName))

    End Function

End Class

''' <summary>
''' Verifier5_1_3 の概要の説明です
''' </summary>
Public Class Verifier5_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "肥料"
    ''' <summary>
    ''' The \y switch gives ひりょう as the reading used when sorting the index entry for 肥料.
    ''' </summary>
    Private Const AnswerText As String = " XE ""肥料"" \y ""ひりょう"" "

    ''' <summary>
    ''' Among the paragraphs containing 肥料, the one at index 1 must hold exactly this XE field and
    ''' every other one must not. Example: with three such paragraphs, index 0 or 2 fails if its
    ''' field text equals AnswerText, and index 1 fails if it does not. With a single paragraph
    ''' index 1 is never reached, so only the absence of the field there is required.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim userDocParagraphs = Me.WorkDocument.GetParagraphs(TargetText, True, False, True)

        If userDocParagraphs Is Nothing Then
            Return False
        End If

        For index = 0 To userDocParagraphs.Count - 1

            If index <> 1 Then
                If AnswerText.Equals(GetFieldCodeText(userDocParagraphs(index))) = True Then
                    Return False
                End If
            Else
                If AnswerText.Equals(GetFieldCodeText(userDocParagraphs(index))) = False Then
                    Return False
                End If
            End If
        Next

        Return True


    End Function

    ''' <summary>
    ''' Unlike the helper in Verifier4_7_2, this reads only runs directly under the paragraph and
    ''' only the first FieldCode child of each, using its Text; runs nested in hyperlinks or other
    ''' containers are skipped.
    ''' </summary>
    Private Function GetFieldCodeText(paragraph As Paragraph) As String

        Dim txt As New StringBuilder

        For Each run As Run In paragraph.Elements(Of Run)
            If run.GetFirstChild(Of FieldCode)() IsNot Nothing Then
                txt.Append((run.GetFirstChild(Of FieldCode)()).Text)
            End If
        Next

        Return txt.ToString()
    End Function

End Class
