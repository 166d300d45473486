''' <summary>模擬試験 3 の検証：Word の保存するふつうの文書で、例外でなく正誤を返す</summary>
Public Class Verify3Tests

    ''' <summary>保存した文書を開いて部品を足します。</summary>
    Private Shared Function WithPart(path As String, add As Action(Of Packaging.MainDocumentPart)) As String
        ' The document is opened editable, so the changes made by the callback are saved when the
        ' Using block disposes it.
        Using doc = Packaging.WordprocessingDocument.Open(path, True)
            ' The callback receives the main part so that it can add parts and references before
            ' the save.
            add(doc.MainDocumentPart)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' The two flags drop one requirement each from the answer style: its borders and its place in
    ''' the style gallery.
    ''' </summary>
    Private Shared Function Task3_1_1(borders As Boolean, quick As Boolean) As String
        Dim style As New Style(New StyleName With {.Val = "小見出し"}) With {.Type = StyleValues.Paragraph, .StyleId = "a3"}
        ' PrimaryStyle writes w:qFormat, which shows the style in Word's style gallery.
        If quick Then style.Append(New PrimaryStyle())
        If borders Then
            Dim box As New ParagraphBorders(New TopBorder(), New LeftBorder(), New BottomBorder(), New RightBorder())
            ' All four children derive from BorderType, so they share one loop; sz 4 is in eighths
            ' of a point, which gives a half-point line.
            For Each border As BorderType In box.ChildElements
                border.Val = BorderValues.Single : border.Size = 4UI : border.Color = "000000"
            Next
            ' The pPr is appended after qFormat, which matches the schema order of a style's
            ' children.
            style.Append(New StyleParagraphProperties(box))
        End If
        ' The paragraph refers to the style by its id "a3", not by its name.
        Return Save(New Body(Para("小見出し", New ParagraphStyleId With {.Val = "a3"})), New Styles(style))
    End Function

    <Fact>
    Public Sub HeadingStyleWithoutBordersOrQuickStyleFails()
        ' The answer has both the box borders and the gallery flag.
        Dim answer = Task3_1_1(True, True)
        ' A style with no borders is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_1_1", Task3_1_1(False, True), answer, Nothing))
        ' A style with borders but no gallery flag is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_1_1", Task3_1_1(True, False), answer, Nothing))
    End Sub

    Private Shared Function Title(ParamArray properties As OpenXmlElement()) As Styles
        ' The run properties passed in become the rPr of a paragraph style named Title with id a3.
        Return New Styles(New Style(New StyleName With {.Val = "Title"}, New StyleRunProperties(properties)) With {.Type = StyleValues.Paragraph, .StyleId = "a3"})
    End Function

    <Fact>
    Public Sub TitleStyleMissingOrNotBoldFails()
        ' A FontSize of 48 is in half-points, which is 24 pt; the same value is set for
        ' complex-script text.
        Dim answer = Save(New Body(Para("表題")), Title(New Bold(), New FontSize With {.Val = "48"}, New FontSizeComplexScript With {.Val = "48"}))
        ' An empty styles part, with no Title style, is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_1_2", Save(New Body(Para("表題")), New Styles()), answer, Nothing))
        ' A Title style with the right size but no bold is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_1_2", Save(New Body(Para("表題")), Title(New FontSize With {.Val = "48"}, New FontSizeComplexScript With {.Val = "48"})), answer, Nothing))
    End Sub

    <Fact>
    Public Sub OptionWithoutCheckBoxFails()
        ' The option uses a typed ☐ character and no check box control, and it is graded 1 even
        ' though the answer is a plain document.
        Assert.Equal(1, Program.Verify("Verifier3_2_2", Save(New Body(Para("☐当社Webサイト"))), Save(New Body(Para("本文"))), Nothing))
    End Sub

    <Fact>
    Public Sub MissingMacroFailsImportantTermTask()
        ' The work has a macro project, but its only procedure, 他, is not the one the task asks
        ' for.
        Dim work = SaveMacroDocument(New Body(Para("本文")), "Sub 他()" & vbCrLf & "End Sub" & vbCrLf)
        ' A macro project without the required procedure is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_2_3", work, Save(New Body(Para("本文"))), Nothing))
    End Sub

    <Fact>
    Public Sub MissingMacroFailsEnlargeBoldTask()
        Dim work = SaveMacroDocument(New Body(Para("本文")), "Sub 他()" & vbCrLf & "End Sub" & vbCrLf)
        ' Again graded 1 because the required macro is absent.
        Assert.Equal(1, Program.Verify("Verifier3_4_2", work, Save(New Body(Para("本文"))), Nothing))
    End Sub

    <Fact>
    Public Sub WidowControlFoundAfterParagraphStyle()
        ' The widow control is checked on the paragraph after the ■ heading.
        Dim task = Function(nextParagraph As Paragraph) Save(New Body(Para("■酸味、青（緑）色の食材"), nextParagraph))
        Dim answer = task(Para("本文", New WidowControl()))
        ' A paragraph with no pPr at all is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_4_1", task(Plain("本文")), answer, Nothing))
        ' A widowControl that follows a pStyle in the pPr is still found, so a run of properties
        ' that does not start with widowControl is graded 0.
        Assert.Equal(0, Program.Verify("Verifier3_4_1", task(Para("本文", New ParagraphStyleId With {.Val = "a3"}, New WidowControl())), answer, Nothing))
    End Sub

    Private Shared Function Task3_4_3(footer As Footer) As String
        ' The body ends with section properties so that a footer reference can be added to them.
        Dim path = Save(New Body(Para("本文"), New SectionProperties()))
        ' With no footer, the file is returned without any footer part or reference.
        If footer Is Nothing Then Return path
        Return WithPart(path, Sub(main)
                                  Dim part = main.AddNewPart(Of Packaging.FooterPart)()
                                  part.Footer = footer
                                  ' The default footer reference is linked through the id of the
                                  ' part that was just added.
                                  main.Document.Body.GetFirstChild(Of SectionProperties)().Append(New FooterReference With {.Type = HeaderFooterValues.Default, .Id = main.GetIdOfPart(part)})
                              End Sub)
    End Function

    <Fact>
    Public Sub PageNumberWithoutFooterOrBlockFails()
        ' The PAGE field uses the ArabicDash format, which is shown as "- 1 -".
        Dim field = FieldRuns(" PAGE  \* ArabicDash  \* MERGEFORMAT ", "- 1 -")
        ' In the answer, the page number sits inside a block content control in the footer.
        Dim answer = Task3_4_3(New Footer(New SdtBlock(New SdtProperties(), New SdtContentBlock(New Paragraph(field)))))
        ' A document with no footer is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_4_3", Task3_4_3(Nothing), answer, Nothing))
        ' The runs are deep-cloned because they already belong to the answer's tree; placed
        ' straight in a footer paragraph with no block around them, they are graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_4_3", Task3_4_3(New Footer(New Paragraph(field.Select(Function(r) r.CloneNode(True))))), answer, Nothing))
    End Sub

    ''' <summary>Office のテーマのように、濃色 1 と淡色 1 をシステムの色で持つ文書</summary>
    Private Shared Function Task3_6_2(accent1 As String) As String
        ' Zip pairs each of the ten slots with its color in order, producing one srgbClr element
        ' per slot; only accent1 varies between documents.
        Dim slots = {"dk2", "lt2", "accent1", "accent2", "accent3", "accent4", "accent5", "accent6", "hlink", "folHlink"}.Zip(
            {"44546A", "E7E6E6", accent1, "ED7D31", "A5A5A5", "FFC000", "5B9BD5", "70AD47", "0563C1", "954F72"}, Function(s, c) $"<a:{s}><a:srgbClr val=""{c}""/></a:{s}>")
        ' dk1 and lt1 use system colors with lastClr values, which the grader must read instead of
        ' an srgbClr.
        Dim xml = "<a:theme xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" name=""Office""><a:themeElements><a:clrScheme name=""Office"">" &
            "<a:dk1><a:sysClr val=""windowText"" lastClr=""000000""/></a:dk1><a:lt1><a:sysClr val=""window"" lastClr=""FFFFFF""/></a:lt1>" &
            String.Concat(slots) & "</a:clrScheme></a:themeElements></a:theme>"
        ' The theme is added to the saved document as a ThemePart parsed from the XML string.
        Return WithPart(Save(New Body(Para("本文"))), Sub(main) main.AddNewPart(Of Packaging.ThemePart)().Theme = New DocumentFormat.OpenXml.Drawing.Theme(xml))
    End Function

    <Fact>
    Public Sub ThemeColorsWithSystemColorsAreGraded()
        Dim answer = Task3_6_2("4472C4")
        ' An accent1 of 4472C4 matches the answer and is graded 0.
        Assert.Equal(0, Program.Verify("Verifier3_6_2", Task3_6_2("4472C4"), answer, Nothing))
        ' An accent1 of ED7D31 is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_6_2", Task3_6_2("ED7D31"), answer, Nothing))
    End Sub

    Private Shared Function Task3_7_1(first As String, before As String, pasted As Run, nextParagraph As Paragraph) As String
        ' The paragraphs are laid out in a fixed order: first, a fixed sentence, before, the
        ' pasted run's paragraph, then next; the grader locates the pasted paragraph by the text
        ' around it.
        Return Save(New Body(Plain(first), Plain("一日に必要なカロリー量は、年齢、性別、生活パターンによって異なりますが、ここでは割り出し方の一例を紹介します。"),
            Plain(before), New Paragraph(pasted), nextParagraph))
    End Function

    ''' <summary>段落の設定（w:pPr）のない段落</summary>
    Private Shared Function Plain(text As String) As Paragraph
        ' The paragraph has no pPr, which is how Word saves a plain paragraph.
        Return New Paragraph(New Run(New Text(text)))
    End Function

    <Fact>
    Public Sub PastedParagraphBetweenPlainParagraphs()
        Dim first = "食物摂取の目安となる", before = "生活パターンから体重1kgあたりに必要なカロリー値を確認する", nextText = "● 標準体重の計算 ＝＞ 身長(m)×身長(m)×22"
        ' Each call builds a new run, so the same run is never placed in two documents.
        Dim pasted = Function(properties As OpenXmlElement()) New Run(New RunProperties(properties), New Text("一日に必要なカロリー量を計算する"))
        Dim task = Function(run As Run, nextParagraph As Paragraph) Task3_7_1(first, before, run, nextParagraph)
        ' The answer's pasted text is bold with size 24 half-points, which is 12 pt.
        Dim answer = task(pasted({New Bold(), New FontSize With {.Val = "24"}}), Plain(nextText))
        ' The answer compared with itself must pass.
        Assert.Equal(0, Program.Verify("Verifier3_7_1", answer, answer, Nothing))
        ' Unformatted pasted text is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_7_1", task(New Run(New Text("一日に必要なカロリー量を計算する")), Plain(nextText)), answer, Nothing))
        ' Bold text with no size is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_7_1", task(pasted({New Bold()}), Plain(nextText)), answer, Nothing))
        ' A changed first paragraph is graded 1 even though the pasted run is correct.
        Assert.Equal(1, Program.Verify("Verifier3_7_1", Task3_7_1("見出し", before, pasted({New Bold(), New FontSize With {.Val = "24"}}), Plain(nextText)), answer, Nothing))
        ' A changed paragraph just before the pasted one is also graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_7_1", Task3_7_1(first, "見出し", pasted({New Bold(), New FontSize With {.Val = "24"}}), Plain(nextText)), answer, Nothing))
        ' 貼り付けの下の段落：空の段落、箇条書きにした段落
        Assert.Equal(1, Program.Verify("Verifier3_7_1", task(pasted({New Bold(), New FontSize With {.Val = "24"}}), Para("")), answer, Nothing))
        ' A next paragraph turned into a list item through numPr is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_7_1", task(pasted({New Bold(), New FontSize With {.Val = "24"}}),
            Para(nextText, New NumberingProperties(New NumberingLevelReference With {.Val = 0}, New NumberingId With {.Val = 1}))), answer, Nothing))
    End Sub

    ''' <summary>「●カロリー値」の下のリンク貼り付けした Excel のオブジェクト</summary>
    Private Shared Function Task3_7_2(locked As String, codes As String) As String
        ' Both the lock flag and the field switches are given as strings and passed unchanged to
        ' LinkedObjectRun.
        Return Save(New Body(Para("●カロリー値"), New Paragraph(LinkedObjectRun(locked, codes))))
    End Function

    <Fact>
    Public Sub LinkedObjectKeepsLinkSettings()
        ' The answer keeps the link unlocked, with the switches "\f 0".
        Dim answer = Task3_7_2("false", "\f 0")
        ' A locked link is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_7_2", Task3_7_2("true", "\f 0"), answer, Nothing))
        ' An extra \r switch on the link is graded 1.
        Assert.Equal(1, Program.Verify("Verifier3_7_2", Task3_7_2("false", "\f 0 \r"), answer, Nothing))
    End Sub

    Private Shared Function Task3_7_4(ParamArray paragraphs As Paragraph()) As String
        ' A character style 重要用語 with id a8 and color C00000.
        Dim style As New Style(New StyleName With {.Val = "重要用語"}, New StyleRunProperties(New Color With {.Val = "C00000"})) With {.Type = StyleValues.Character, .StyleId = "a8"}
        Return Save(New Body(paragraphs), New Styles(style))
    End Function

    <Fact>
    Public Sub PhraseRunWithoutPropertiesFails()
        ' Each call builds a run that carries the a8 character style.
        Dim term = Function(text As String) New Run(New RunProperties(New RunStyle With {.Val = "a8"}), New Text(text))
        Dim answer = Task3_7_4(New Paragraph(term("主食、主菜、副菜の3つの組み合わせ")))
        ' The phrase is split, and its second run has no rPr, so only part of the phrase carries
        ' the style; this is graded 1.
        Dim work = Task3_7_4(New Paragraph(term("主食、主菜、副菜の"), New Run(New Text("3つの組み合わせ"))))
        Assert.Equal(1, Program.Verify("Verifier3_7_4", work, answer, Nothing))
    End Sub

End Class
