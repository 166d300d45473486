''' <summary>模擬試験 2 の問題の検証：受験者のよくある作業ファイルに、例外でなく正誤で答えること</summary>
Public Class Verify2Tests

    ''' <summary>本文とフッター（header:=True ならヘッダー）1 段落を持つ .docx</summary>
    Private Shared Function SaveWithFooter(paragraph As Paragraph, Optional header As Boolean = False) As String
        ' The body ends with an empty SectionProperties, so the GetFirstChild call at the end
        ' finds a section to hold the reference; without it that call would return Nothing and the
        ' Append would throw.
        Dim path = Save(New Body(Para("本文"), New SectionProperties()))
        ' The package is opened editable, and the Using block saves and closes it before the path
        ' is returned, so Verify reads the added part.
        Using doc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(path, True)
            Dim main = doc.MainDocumentPart
            Dim reference As OpenXmlElement
            ' Exactly one part is added; header:=True puts the same paragraph in a header, which
            ' lets a test place a correct field in the wrong part.
            If header Then
                Dim part = main.AddNewPart(Of DocumentFormat.OpenXml.Packaging.HeaderPart)()
                part.Header = New Header(paragraph)
                ' The relationship id from GetIdOfPart is what ties the reference to the new part;
                ' the Default type makes it the section's ordinary header rather than a first-page
                ' or even-page one.
                reference = New HeaderReference() With {.Type = HeaderFooterValues.Default, .Id = main.GetIdOfPart(part)}
            Else
                Dim part = main.AddNewPart(Of DocumentFormat.OpenXml.Packaging.FooterPart)()
                part.Footer = New Footer(paragraph)
                reference = New FooterReference() With {.Type = HeaderFooterValues.Default, .Id = main.GetIdOfPart(part)}
            End If
            ' The section properties start empty, so the reference becomes their only child and
            ' the schema order of sectPr children is kept.
            main.Document.Body.GetFirstChild(Of SectionProperties)().Append(reference)
        End Using
        Return path
    End Function

    <Fact>
    Public Sub LanguageWithoutValIsNotSpanish()
        ' The first run's lang element carries only eastAsia and no val, and the second run has no
        ' properties at all, so no run is marked with a Western language.
        Dim work = Save(New Body(New Paragraph(New Run(New RunProperties(New Languages() With {.EastAsia = "ja-JP"}), New Text("vino ") With {.Space = SpaceProcessingModeValues.Preserve}), New Run(New Text("blanco")))))
        ' The same file serves as work and answer, so the expected 1 comes from the missing
        ' language and not from a difference between the two files.
        Assert.Equal(1, Program.Verify("Verifier2_1_1", work, work, Nothing))
    End Sub

    <Fact>
    Public Sub ListParagraphSpacingInPointsOnly()
        ' The two documents built from this share every style setting except the spacing, so only
        ' the spacing unit decides the result.
        Dim listStyle = Function(spacing As SpacingBetweenLines) New Styles(New Style(New StyleName() With {.Val = "List Paragraph"},
            New StyleParagraphProperties(spacing), New StyleRunProperties(New Italic())) With {.Type = StyleValues.Paragraph, .StyleId = "a3"})
        ' The answer sets the space before both as 240 twips (12 pt) and as beforeLines 100, which
        ' is one line in hundredths; the work sets only the twips value, so it is graded 1.
        Dim answer = Save(New Body(Para("本文")), listStyle(New SpacingBetweenLines() With {.Before = "240", .BeforeLines = 100}))
        Assert.Equal(1, Program.Verify("Verifier2_2_1", Save(New Body(Para("本文")), listStyle(New SpacingBetweenLines() With {.Before = "240"})), answer, Nothing))
    End Sub

    <Fact>
    Public Sub PictureWithoutCaptionBeforeTable()
        ' In the answer, the picture paragraph is followed by a caption built from "図 ", a SEQ 図
        ' simple field and the caption text.
        Dim answer = Save(New Body(New Paragraph(PictureRun("Picture 3", "実験結果.png")),
            New Paragraph(New Run(New Text("図 ")), New SimpleField(New Run(New Text("1"))) With {.Instruction = " SEQ 図 \* ARABIC "}, New Run(New Text("：実験結果")))))
        ' In the work, the same picture is followed directly by a table with no caption paragraph.
        Dim work = Save(New Body(New Paragraph(PictureRun("Picture 3", "実験結果.png")), New Table(New TableRow(New TableCell(Para("結果"))))))
        Assert.Equal(1, Program.Verify("Verifier2_2_2", work, answer, Nothing))
    End Sub

    <Fact>
    Public Sub TitleTypedWithoutField()
        ' The lambda builds a title paragraph followed by a "ファイル名：" line whose value comes from a
        ' FILENAME field.
        Dim report = Function(title As Paragraph, fileName As String) Save(New Body(title,
            New Paragraph({New Run(New Text("ファイル名："))}.Concat(FieldRuns(" FILENAME   \* MERGEFORMAT ", fileName)))))
        ' Only the answer's theme text comes from a TITLE field.
        Dim answer = report(New Paragraph({New Run(New Text("テーマ："))}.Concat(FieldRuns(" TITLE   \* MERGEFORMAT ", "微生物光学実験"))), "wx2-2-3")
        ' The work types the theme as plain text and has a different file name, so it is graded 1.
        Assert.Equal(1, Program.Verify("Verifier2_2_3", report(Para("テーマ：微生物光学実験"), "wx2-2_実験レポート_bp"), answer, Nothing))
        ' Word saves a field with a one-run result as a simple field
        Dim simple = Function(fileName As String) Save(New Body(
            New Paragraph(New Run(New Text("テーマ：")), New SimpleField(New Run(New Text("微生物光学実験"))) With {.Instruction = " TITLE   \* MERGEFORMAT "}),
            New Paragraph(New Run(New Text("ファイル名：")), New SimpleField(New Run(New Text(fileName))) With {.Instruction = " FILENAME   \* MERGEFORMAT "})))
        ' Both files use simple fields, and their FILENAME results differ; the expected 0 shows
        ' that simple fields are accepted and that the displayed file name is not compared with
        ' the answer's.
        Assert.Equal(0, Program.Verify("Verifier2_2_3", simple("wx2-2_実験レポート_bp.docx"), simple("wx2-2-3.docx"), Nothing))
    End Sub

    <Fact>
    Public Sub MergeFieldTypedAsTextAndHeadingWithoutProperties()
        ' The answer's merge field follows the word "株主" as field runs whose result is the name.
        Dim answer = Save(New Body(New Paragraph({New Run(New Text("株主"))}.Concat(FieldRuns(" MERGEFIELD 氏名 ", "成海佳世")))))
        ' Here the candidate typed the field code and its result as plain text in a single
        ' paragraph.
        Assert.Equal(1, Program.Verify("Verifier2_4_1", Save(New Body(Para("株主 MERGEFIELD 氏名 成海佳世"))), answer, Nothing))
        ' 改ページの後の見出し（段落の書式なし）
        Dim heading = Save(New Body(Para("株主各位"), New Paragraph(New Run(New LastRenderedPageBreak(), New Text("配当金のお支払いについてのお知らせ")))))
        ' The heading paragraph has no pPr, only a run that starts with a lastRenderedPageBreak;
        ' the test expects a normal 0 rather than an exception.
        Assert.Equal(0, Program.Verify("Verifier2_4_2", heading, heading, Nothing))
    End Sub

    <Fact>
    Public Sub TrackingWithoutProtection()
        ' The settings turn on change tracking but contain no document protection element, and the
        ' test expects this to be graded 1.
        Dim work = Save(New Body(Para("本文")), settings:=New Settings(New TrackRevisions()))
        Assert.Equal(1, Program.Verify("Verifier2_5_1", work, work, Nothing))
    End Sub

    <Fact>
    Public Sub IndexEntryWithoutIndexHeading()
        ' A lambda is used because an OpenXML element can belong to only one tree; reusing one
        ' paragraph in two bodies would throw. The XE field carries a reading through the \y
        ' switch, and its result is empty.
        Dim entry = Function() New Paragraph({New Run(New Text("ランニングコスト"))}.Concat(FieldRuns(" XE ""ランニングコスト"" \y ""らんにんぐこすと"" ", "")))
        ' The answer follows the entry with a "索引" heading and an empty paragraph.
        Dim answer = Save(New Body(entry(), Para("索引"), Para("")))
        ' The work has the index entry but no heading and no index after it.
        Dim work = Save(New Body(entry()))
        Assert.Equal(1, Program.Verify("Verifier2_6_1", work, answer, Nothing))
    End Sub

    <Fact>
    Public Sub StyleOutOfGalleryAndWithoutFormatting()
        ' The given properties are concatenated after the style name, so an empty array yields a
        ' character style with a name only.
        Dim term = Function(properties As OpenXmlElement()) New Styles(New Style(New OpenXmlElement() {New StyleName() With {.Val = "専門用語"}}.Concat(properties)) With {.Type = StyleValues.Character, .StyleId = "a5"})
        Dim answer = Save(New Body(Para("本文")), term({New StyleRunProperties(New Bold())}))
        ' Comparing the answer with itself checks that a style outside the gallery, with no
        ' PrimaryStyle, is still graded 0.
        Assert.Equal(0, Program.Verify("Verifier2_6_2", answer, answer, Nothing))
        ' With no run properties the style adds no formatting, so the work is graded 1.
        Assert.Equal(1, Program.Verify("Verifier2_6_2", Save(New Body(Para("本文")), term({})), answer, Nothing))
    End Sub

    <Fact>
    Public Sub MacroRenamedFromMacro1OrMissing()
        Dim answer = Save(New Body(Para("本文")))
        ' The macro is named タイトル, while its comment header still reads Macro1, as Word leaves it
        ' after a rename.
        Dim macro = "Sub タイトル()" & vbCrLf & "'" & vbCrLf & "' Macro1 Macro" & vbCrLf & "'" & vbCrLf & "'" & vbCrLf & "    Selection.Font.Name = ""HGP創英角ゴシックUB""" & vbCrLf &
            "    Selection.Font.Size = 22" & vbCrLf & "    Selection.Font.Bold = wdToggle" & vbCrLf & "End Sub" & vbCrLf
        ' A macro document containing the renamed macro is graded 0 against a plain answer.
        Assert.Equal(0, Program.Verify("Verifier2_6_3", SaveMacroDocument(New Body(Para("本文")), macro), answer, Nothing))
        ' The plain answer used as work has no macro at all, which must give 1 and not an error.
        Assert.Equal(1, Program.Verify("Verifier2_6_3", answer, answer, Nothing))
    End Sub

    <Fact>
    Public Sub UnderlineMissingInSecondParagraph()
        ' Only the first run, "重要文化財", gets the given properties; "に指定" stays unformatted in every
        ' paragraph.
        Dim word = Function(properties As OpenXmlElement) New Paragraph(New Run(New RunProperties(properties), New Text("重要文化財")), New Run(New Text("に指定")))
        ' The first paragraph is double-underlined, but the second is only bold, so not every
        ' occurrence carries the underline.
        Dim work = Save(New Body(word(New Underline() With {.Val = UnderlineValues.Double}), word(New Bold())))
        Assert.Equal(1, Program.Verify("Verifier2_7_2", work, work, Nothing))
    End Sub

    <Fact>
    Public Sub KeywordMacroAndPlainRuns()
        ' The bold run with 15% black-on-white shading is exactly what the macro below produces
        ' from unformatted text.
        Dim body = Function() New Body(Para("城の歴史"), New Paragraph(New Run(New RunProperties(New Bold(), New Shading() With {.Val = ShadingPatternValues.Percent15, .Color = "000000", .Fill = "FFFFFF"}), New Text("日本に築かれた城"))))
        ' The macro toggles bold and switches the shading texture between 15% and none, so running
        ' it once gives the formatting in the body.
        Dim macro = String.Join(vbCrLf, {"Sub キーワード()", "'", "' キーワード Macro", "'", "'", "    Selection.Font.Bold = wdToggle", "    With Selection.Font.Shading",
            "        If .Texture = wdTextureNone Then", "            .Texture = wdTexture15Percent", "            .ForegroundPatternColor = wdColorBlack",
            "            .BackgroundPatternColor = wdColorWhite", "        Else", "            .Texture = wdTextureNone", "        End If", "    End With", "End Sub", ""})
        Dim answer = Save(body())
        ' A macro document with both the macro and the formatted text is graded 0.
        Assert.Equal(0, Program.Verify("Verifier2_7_3", SaveMacroDocument(body(), macro), answer, Nothing))
        ' Without the macro the same text is graded 1.
        Assert.Equal(1, Program.Verify("Verifier2_7_3", answer, answer, Nothing))
    End Sub

    <Fact>
    Public Sub CreationDateInFooter()
        ' A tab run comes before the CREATEDATE field, whose \@ picture sets the displayed date
        ' format.
        Dim dated = Function() New Paragraph({New Run(New TabChar())}.Concat(FieldRuns(" CREATEDATE  \@ ""yyyy-M-d(aaa)""  \* MERGEFORMAT ", "2019-5-1(水)")))
        ' The correct answer places the field in the default footer.
        Dim answer = SaveWithFooter(dated())
        ' The answer compared with itself must pass.
        Assert.Equal(0, Program.Verify("Verifier2_7_4", answer, answer, Nothing))
        ' The identical field placed in a header instead is graded 1.
        Assert.Equal(1, Program.Verify("Verifier2_7_4", SaveWithFooter(dated(), header:=True), answer, Nothing))
    End Sub

    <Fact>
    Public Sub IndexEntriesFormattedDifferently()
        ' The heading flag picks the title paragraph, and the properties factory gives the entry
        ' paragraphs their pPr; Nothing leaves them without one.
        Dim index = Function(heading As Boolean, properties As Func(Of ParagraphProperties))
                        ' The \e switch and the result both contain a literal tab between the
                        ' entry text and its page number.
                        Dim field = FieldRuns(" INDEX \e ""	"" \c ""2"" \z ""1041"" ", "ランニングコスト	1")
                        ' Only the first four field runs go into the first entry paragraph; the
                        ' last run is placed in its own paragraph, so the INDEX field spans
                        ' several paragraphs, as Word saves an index.
                        Dim entries = {New Paragraph(field.Take(4)), New Paragraph(New Run(New Text("初期費用	2")))}
                        ' The factory is called once per paragraph so each gets its own pPr
                        ' instance; PrependChild puts it first, where the schema requires it.
                        If properties IsNot Nothing Then Array.ForEach(entries, Sub(p) p.PrependChild(properties()))
                        ' The empty paragraph whose pPr holds a sectPr puts a section break
                        ' between the heading and the index.
                        Return Save(New Body(If(heading, Para("索引"), Para("索引の前")), New Paragraph(New ParagraphProperties(New SectionProperties())),
                            entries(0), entries(1), New Paragraph(field.Last())))
                    End Function
        ' The lambda returns a new pStyle each time so that no element is shared between
        ' paragraphs.
        Dim style = Function() New ParagraphStyleId() With {.Val = "1"}
        ' Each answer entry has style "1", a right-aligned dot-leader tab at 4240 twips, and a
        ' NoProof paragraph mark.
        Dim answer = index(True, Function() New ParagraphProperties(style(), New Tabs(New TabStop() With {.Val = TabStopValues.Right, .Leader = TabStopLeaderCharValues.Dot, .Position = 4240}),
            New ParagraphMarkRunProperties(New NoProof())))
        ' Entries with no pPr at all are graded 1.
        Assert.Equal(1, Program.Verify("Verifier2_7_5", index(True, Nothing), answer, Nothing))
        ' Entries with the style and mark but no tab stop are graded 1.
        Assert.Equal(1, Program.Verify("Verifier2_7_5", index(True, Function() New ParagraphProperties(style(), New ParagraphMarkRunProperties(New NoProof()))), answer, Nothing))
        ' A document with no "索引" heading before the index is graded 1.
        Assert.Equal(1, Program.Verify("Verifier2_7_5", index(False, Nothing), answer, Nothing))
    End Sub

End Class
