''' <summary>模擬試験 4 の問題の検証：受験者の文書に要素がないときは不正解（例外ではなく）</summary>
Public Class Verify4Tests

    ''' <summary>目次や索引の項目：ハイパーリンクの文字列、右揃えのタブ（tabs のとき）、段落記号の書式（mark のとき）</summary>
    Private Shared Function Entry(text As String, Optional tabs As Boolean = True, Optional mark As Boolean = True) As Paragraph
        ' Each optional element is added only when its flag is set, so a test can drop exactly one
        ' of them.
        Dim properties As New ParagraphProperties()
        ' The right-aligned dot-leader tab sits at 8494 twips.
        If tabs Then properties.Append(New Tabs(New TabStop() With {.Val = TabStopValues.Right, .Leader = TabStopLeaderCharValues.Dot, .Position = 8494}))
        If mark Then properties.Append(New ParagraphMarkRunProperties(New NoProof()))
        ' The text is wrapped in a hyperlink to the _Toc1 bookmark, as Word writes contents
        ' entries.
        Return New Paragraph(properties, New Hyperlink(New Run(New Text(text))) With {.Anchor = "_Toc1"})
    End Function

    ''' <summary>最初の節に既定のヘッダー（ランを持つ段落 1 つ）を付けた .docx</summary>
    Private Shared Function SaveWithHeader(ParamArray runs As Run()) As String
        ' The reference uses the fixed id "rIdH" before the part exists; the part added next must
        ' be given the same id.
        Dim path = Save(New Body(New Paragraph(), New SectionProperties(New HeaderReference() With {.Type = HeaderFooterValues.Default, .Id = "rIdH"})))
        Using doc = Packaging.WordprocessingDocument.Open(path, True)
            ' AddNewPart with an explicit id creates the relationship that the section's reference
            ' points to.
            doc.MainDocumentPart.AddNewPart(Of Packaging.HeaderPart)("rIdH").Header = New Header(New Paragraph(runs))
        End Using
        Return path
    End Function

    <Fact>
    Public Sub IssueDateWithoutField()
        ' The answer's date comes from a DATE field whose \@ picture shows the year and month.
        Dim answer = Save(New Body(New Paragraph({New Run(New Text("発行日："))}.Concat(FieldRuns(" DATE  \@ ""yyyy年M月""  \* MERGEFORMAT ", "2019年5月")))))
        ' A typed date with no field is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_7_2", Save(New Body(Para("発行日：2019年5月"))), answer, Nothing))
        ' A document with no issue-date line at all is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_7_2", Save(New Body(Para("本文"))), answer, Nothing))
    End Sub

    <Fact>
    Public Sub LineNumbersOnEveryLine()
        ' A countBy of 5 shows a line number only on every fifth line, and continuous restart
        ' keeps counting across pages; the test expects this to be graded 1.
        Dim numbered = Save(New Body(Para("本文"), New SectionProperties(New LineNumberType() With {.CountBy = 5, .Restart = LineNumberRestartValues.Continuous})))
        Assert.Equal(1, Program.Verify("Verifier4_7_3", numbered, numbered, Nothing))
    End Sub

    <Fact>
    Public Sub HeaderRunsWithoutProperties()
        Dim label = Function() New Run(New RunProperties(New Bold()), New Text("社外秘"))
        ' The header holds a bold label followed by a plain run of text.
        Dim answer = SaveWithHeader(label(), New Run(New Text(" 2019")))
        ' The answer compared with itself must pass.
        Assert.Equal(0, Program.Verify("Verifier4_2_2", answer, answer, Nothing))
        ' A third run that repeats the bold label makes the header differ from the answer, and it
        ' is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_2_2", SaveWithHeader(label(), New Run(New Text(" 2019")), label()), answer, Nothing))
    End Sub

    <Fact>
    Public Sub HeadingStyleWithoutBorder()
        ' The heading 1 style, with id "1", names "a" as the style for the next paragraph; only
        ' its pPr varies.
        Dim heading = Function(properties As StyleParagraphProperties) Save(New Body(Para("見出し")), New Styles(New Style(New StyleName() With {.Val = "heading 1"},
            New NextParagraphStyle() With {.Val = "a"}, properties) With {.Type = StyleValues.Paragraph, .StyleId = "1"}))
        ' The bottom border has sz 12 in eighths of a point, which gives a 1.5 pt single line.
        Dim answer = heading(New StyleParagraphProperties(New ParagraphBorders(New BottomBorder() With {.Val = BorderValues.Single, .Size = 12})))
        ' A heading style with keepNext but no border is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_4_2", heading(New StyleParagraphProperties(New KeepNext())), answer, Nothing))
    End Sub

    <Fact>
    Public Sub FileNameTypedWithoutField()
        ' A file name typed as text, with no field, is graded 1 even when the file is compared
        ' with itself.
        Dim typed = Save(New Body(Para("提出ファイル：WX4-5_論文_BP.DOCX")))
        Assert.Equal(1, Program.Verify("Verifier4_5_4", typed, typed, Nothing))
    End Sub

    <Fact>
    Public Sub IndentStyleWithoutIndent()
        ' The given properties are concatenated after the name and the gallery flag, so an empty
        ' array leaves the style with no pPr.
        Dim indentStyle = Function(properties As OpenXmlElement()) Save(New Body(Para("本文")), New Styles(New Style(
            New OpenXmlElement() {New StyleName() With {.Val = "字下げ"}, New PrimaryStyle()}.Concat(properties)) With {.Type = StyleValues.Paragraph, .StyleId = "ab"}))
        ' The indent is 840 twips and also leftChars 400, which is four characters in hundredths.
        Dim answer = indentStyle({New StyleParagraphProperties(New Indentation() With {.Left = "840", .LeftChars = 400})})
        ' The style without an indent is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_4_3", indentStyle({}), answer, Nothing))
    End Sub

    <Fact>
    Public Sub SubtitleWithoutContentControl()
        ' The subtitle is a plain paragraph inside the text box, with no content control around
        ' it.
        Dim plain = Save(New Body(New Paragraph(TextBoxRun(Para("サブタイトル")))))
        Assert.Equal(1, Program.Verify("Verifier4_7_1", plain, plain, Nothing))
    End Sub

    <Fact>
    Public Sub PictureMissingOrBeforeTable()
        ' A lambda returns a new picture paragraph each time, so it can be used in more than one
        ' document.
        Dim picture = Function() New Paragraph(PictureRun("図 1", "お茶の木.JPG"))
        ' In the answer, the picture comes before the heading "お茶の木の手入れ".
        Dim answer = Save(New Body(picture(), Para("お茶の木の手入れ")))
        ' A document with no picture is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_4_4", Save(New Body(Para("お茶の木の手入れ"))), answer, Nothing))
        ' A picture placed after the heading and followed by a table is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_4_4", Save(New Body(Para("お茶の木の手入れ"), picture(), New Table(New TableRow(New TableCell(Para("表")))))), answer, Nothing))
    End Sub

    <Fact>
    Public Sub ExtraEmptyParagraphAfterMacroTask()
        ' The body is built by a lambda so that the answer and the extended copy never share
        ' paragraphs.
        Dim body = Function() New Body({Para("本理事会に")}.Concat({"理事会開催のお知らせ", "拝啓　", "日頃より", "さて、", "ご多忙中", "敬　具", "以　上"}.Select(Function(t) Para(t))))
        Dim macro = String.Join(vbCrLf, "Sub 段落字下げ()", "", "    With Selection.ParagraphFormat", "", "        .CharacterUnitLeftIndent = 0", "        .CharacterUnitRightIndent = 0",
            "        .CharacterUnitFirstLineIndent = 1", "", "    End With", "End Sub") & vbCrLf
        ' The answer is saved from its own body, and only the copy for the work gets the extra
        ' paragraph.
        Dim answer = Save(body())
        Dim extended = body()
        extended.Append(New Paragraph())
        Dim work = SaveMacroDocument(extended, macro)
        ' Both a missing mode and "Production" must grade the extra paragraph as 1.
        For Each mode In {Nothing, "Production"}
            Assert.Equal(1, Program.Verify("Verifier4_2_1", work, answer, mode))
        Next
    End Sub

    <Fact>
    Public Sub TextBoxSizeOnlyOnRuns()
        ' The 14 pt size, 28 half-points, is set on each run and not on the paragraphs or a style.
        Dim sized = Function(text As String) New Paragraph(New Run(New RunProperties(New FontSize() With {.Val = "28"}), New Text(text)))
        ' The sectPr carries header and footer references, page borders and a section change
        ' record, and the style has neither a type nor an id.
        Dim work = Save(New Body(Para("最新版"), Para("食事代、寝具（シーツ・枕カバー）クリーニング代、活動教材等の実費のみ必要となります。（金額は税抜き税込み価格です。消費税が加算されます。）"),
            New Paragraph(TextBoxRun(sized("山野沢少年自然の家"), sized("山野沢市三吉１２３４－５"))),
            New SectionProperties(New HeaderReference() With {.Id = "rIdH"}, New FooterReference() With {.Id = "rIdF"}, New PageBorders(), New SectionPropertiesChange())),
            New Styles(New Style(New StyleName() With {.Val = "heading 1"})))
        ' The file serves as both work and answer, and it is expected to be graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_3_2", work, work, Nothing))
    End Sub

    <Fact>
    Public Sub ContentsEntryWithoutMarkOrTabs()
        ' The three tables before the caption make the caption's SEQ result 4.
        Dim table = Function() New Table(New TableRow(New TableCell(Para("表"))))
        ' The caption uses a simple SEQ field and keepNext, so it stays with the table after it.
        Dim contents = Function(second As Paragraph) Save(New Body(table(), table(), table(),
            New Paragraph(New ParagraphProperties(New KeepNext()), New SimpleField(New Run(New Text("4"))) With {.Instruction = " SEQ 表 \* ARABIC "}, New Run(New Text("：カテゴリーの一覧"))),
            table(), Para("参考資料"), Entry("第1章"), second, Para("本文")))
        ' In the answer, both entries have the tab stop and the NoProof mark.
        Dim answer = contents(Entry("第2章"))
        ' A second entry without the mark formatting is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_5_2", contents(Entry("第2章", mark:=False)), answer, Nothing))
        ' A second entry without the tab stop is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_5_2", contents(Entry("第2章", tabs:=False)), answer, Nothing))
    End Sub

    <Fact>
    Public Sub IndexEntryWithoutMarkOrTabs()
        ' The INDEX field has an empty result, and the entries follow it as separate paragraphs.
        Dim index = Function(second As Paragraph) Save(New Body(Para("索引"), New Paragraph(FieldRuns(" INDEX \c ""2"" \z ""1041"" ", "")), Entry("あ, 1"), second, New Paragraph()))
        Dim answer = index(Entry("い, 2"))
        ' A second index entry without the mark formatting is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_1_2", index(Entry("い, 2", mark:=False)), answer, Nothing))
        ' A second index entry without the tab stop is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_1_2", index(Entry("い, 2", tabs:=False)), answer, Nothing))
    End Sub

    <Fact>
    Public Sub FigureListEntryWithoutMarkOrTabs()
        ' The list of figures is just a heading and two entry paragraphs, with no field around
        ' them.
        Dim figures = Function(second As Paragraph) Save(New Body(Para("画像の一覧"), Entry("図 1"), second, Para("本文")))
        Dim answer = figures(Entry("図 2"))
        ' A second figure entry without the mark formatting is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_1_3", figures(Entry("図 2", mark:=False)), answer, Nothing))
        ' A second figure entry without the tab stop is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_1_3", figures(Entry("図 2", tabs:=False)), answer, Nothing))
    End Sub

    <Fact>
    Public Sub WordLanguageOnlyEastAsian()
        ' Only the "Salep" run gets the language setting; the Japanese text run has none.
        Dim word = Function(language As Languages) Save(New Body(New Paragraph(New Run(New Text("トルコの飲み物 ")), New Run(New RunProperties(language), New Text("Salep")))))
        ' The answer sets val to tr-TR alongside eastAsia ja-JP.
        Dim answer = word(New Languages() With {.Val = "tr-TR", .EastAsia = "ja-JP"})
        ' The answer compared with itself must pass.
        Assert.Equal(0, Program.Verify("Verifier4_1_4", answer, answer, Nothing))
        ' A language element with only eastAsia set is graded 1.
        Assert.Equal(1, Program.Verify("Verifier4_1_4", word(New Languages() With {.EastAsia = "ja-JP"}), answer, Nothing))
    End Sub

End Class
