''' <summary>模擬試験 5 の問題の検証：要素の欠けた作業ファイルは例外でなく不正解になる</summary>
Public Class Verify5Tests

    ''' <summary>Documents のリスト（listName）を宛先にした差し込み印刷のレター</summary>
    Private Shared Function Letter(listName As String, ParamArray paragraphs As Paragraph()) As String
        ' The list path is the user's Documents folder plus the given file name. This is the same
        ' folder where CompanyNameNeedsMergeField and MergeFieldsOfStudentList write their list
        ' files before they call Letter.
        Dim list = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), listName)
        ' The settings mark the document as a form letter whose ACE OLE DB connection string has
        ' Data Source set to that path. The DataSourceObject is left empty, so only the connection
        ' string carries the list's location.
        Return Save(New Body(paragraphs), settings:=New Settings(New MailMerge(New MainDocumentType() With {.Val = MailMergeDocumentValues.FormLetter},
            New ConnectString() With {.Val = $"Provider=Microsoft.ACE.OLEDB.12.0;User ID=Admin;Data Source={list};Mode=Read"}, New DataSourceObject())))
    End Function

    <Fact>
    Public Sub DefaultFontMatchesAnswerAndTemplateSizeIsChanged()
        ' defaults builds a Styles part whose document defaults set the East Asian theme font and
        ' both sizes in half-points, so "24" is 12 pt. When color is True, the Color element is
        ' inserted at index 1, after RunFonts and before FontSize, which keeps the schema order of
        ' run properties.
        Dim defaults = Function(color As Boolean, size As String, sizeCs As String)
                           Dim rPr As New RunPropertiesBaseStyle(New RunFonts() With {.EastAsiaTheme = ThemeFontValues.MinorEastAsia},
                               New FontSize() With {.Val = size}, New FontSizeComplexScript() With {.Val = sizeCs})
                           If color Then rPr.InsertAt(New Color() With {.Val = "0070C0"}, 1)
                           Return New Styles(New DocDefaults(New RunPropertiesDefault(rPr)))
                       End Function
        ' The same Verify call gives different results once this template file exists, so the
        ' template takes part in grading. The test writes the file itself and deletes it in
        ' Finally, so later tests never see it.
        Dim template = SettingsWorkerBase.GetNormalDotmInfo()
        ' saveTemplate writes a macro-enabled template with an empty body and default sizes but no
        ' colour. It creates the folder first, because Create fails when the directory does not
        ' exist.
        Dim saveTemplate = Sub(size As String, sizeCs As String)
                               template.Directory.Create()
                               Using doc = Packaging.WordprocessingDocument.Create(template.FullName, WordprocessingDocumentType.MacroEnabledTemplate)
                                   doc.AddMainDocumentPart().Document = New Document(New Body())
                                   doc.MainDocumentPart.AddNewPart(Of Packaging.StyleDefinitionsPart)().Styles = defaults(False, size, sizeCs)
                               End Using
                           End Sub
        Dim colored = Save(New Body(Para("本文")), defaults(True, "24", "24"))
        Dim plain = Save(New Body(Para("本文")), defaults(False, "24", "24"))
        Try
            ' No template has been written yet, and the plain work lacks the answer's colour, so
            ' the result is 1.
            Assert.Equal(1, Program.Verify("Verifier5_3_1", plain, colored, Nothing))
            saveTemplate("24", "24")
            ' The template holds 12 pt for both sizes and the work equals the answer, so the
            ' result is 0.
            Assert.Equal(0, Program.Verify("Verifier5_3_1", plain, plain, Nothing))
            ' Word の既定のサイズ（10.5 pt、複雑な文字 11 pt）を残したテンプレート
            saveTemplate("21", "24")
            ' The work matches the answer, but the template still holds 21, so the result is 1.
            ' The template must be changed as well as the document.
            Assert.Equal(1, Program.Verify("Verifier5_3_1", colored, colored, Nothing))
            saveTemplate("24", "22")
            ' Changing only the regular size and leaving the complex-script size at 22 still gives
            ' 1, so both sizes must be changed in the template.
            Assert.Equal(1, Program.Verify("Verifier5_3_1", colored, colored, Nothing))
        Finally
            template.Delete()
        End Try
    End Sub

    <Fact>
    Public Sub TitleBoldResetAndMacroProjectRequired()
        ' Normal, Default Paragraph Font and No List are present in every variant, so only the
        ' Title style's run properties differ between work and answer.
        Dim work = Function(title As StyleRunProperties) Save(New Body(Para("本文")), New Styles(New Style(New StyleName() With {.Val = "Normal"}),
            New Style(New StyleName() With {.Val = "Default Paragraph Font"}), New Style(New StyleName() With {.Val = "No List"}),
            New Style(New StyleName() With {.Val = "Title"}, title)))
        ' The answer's Title has Bold with Val False, which explicitly turns bold off rather than
        ' leaving it unset.
        Dim answer = work(New StyleRunProperties(New Bold() With {.Val = False}))
        Assert.Equal(1, Program.Verify("Verifier5_3_2", work(New StyleRunProperties(New FontSize() With {.Val = "32"})), answer, Nothing))
        ' The answer graded against itself still gives 1. As the test name says, resetting Title's
        ' bold is not enough without a macro project.
        Assert.Equal(1, Program.Verify("Verifier5_3_2", answer, answer, Nothing))
    End Sub

    <Fact>
    Public Sub TermStyleInGalleryWithAnswerFormatting()
        ' term builds the 用語 style, based on a and with UI priority 1. The primary flag adds
        ' PrimaryStyle, which puts the style in the gallery, and the runProperties flag adds bold.
        ' Each failing case drops exactly one of these.
        Dim term = Function(primary As Boolean, runProperties As Boolean)
                       Dim style As New Style(New StyleName() With {.Val = "用語"}, New BasedOn() With {.Val = "a"}, New UIPriority() With {.Val = 1})
                       If primary Then style.Append(New PrimaryStyle())
                       If runProperties Then style.Append(New StyleRunProperties(New Bold()))
                       Return Save(New Body(Para("本文")), New Styles(style))
                   End Function
        Dim answer = term(True, True)
        Assert.Equal(1, Program.Verify("Verifier5_2_1", term(False, True), answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier5_2_1", term(True, False), answer, Nothing))
    End Sub

    <Fact>
    Public Sub CompanyNameNeedsMergeField()
        ' Only an empty list file is needed. The paragraph holds the field code and «会社名» as plain
        ' typed text rather than a field, so grading the work against itself gives 1.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
        File.WriteAllText(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "お客様リスト_bp.xlsx"), "")
        Dim typed = Letter("お客様リスト_bp.xlsx", Para(" MERGEFIELD 会社名 «会社名»　御中"))
        Assert.Equal(1, Program.Verify("Verifier5_4_1", typed, typed, Nothing))
    End Sub

    <Fact>
    Public Sub ContentControlHoldsTwoLines()
        ' first is a lambda so that each call returns a new Run. An Open XML element that already
        ' has a parent cannot be appended to a second paragraph.
        Dim first = Function() New Run(New Text("お問い合わせは⇒ワード旅行株式会社"))
        ' control wraps the given runs in a block content control marked as multi-line plain text.
        Dim control = Function(runs As Run()) Save(New Body(New SdtBlock(New SdtProperties(New SdtContentText() With {.MultiLine = True}),
            New SdtContentBlock(New Paragraph(runs)))))
        ' The answer's two lines are separated by a Break run inside one paragraph.
        Dim answer = control({first(), New Run(New Break()), New Run(New Text("★担当：虎辺留太郎"))})
        Assert.Equal(1, Program.Verify("Verifier5_4_2", control({first()}), answer, Nothing))
        ' A line break with no second line is still wrong.
        Assert.Equal(1, Program.Verify("Verifier5_4_2", control({first(), New Run(New Break())}), answer, Nothing))
    End Sub

    <Fact>
    Public Sub CaptionedPictureAtAnswerOffset()
        ' The caption reads 図, then a SEQ field, then ：姫路城. Space Preserve keeps the trailing
        ' space after 図. The given vertical position becomes the first child of the text box's
        ' anchor, so only the picture's placement varies between calls.
        Dim picture = Function(position As DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition)
                          Dim run = TextBoxRun(New Paragraph({New Run(New Text("図 ") With {.Space = SpaceProcessingModeValues.Preserve})}.
                              Concat(FieldRuns(" SEQ 図 \* ARABIC ", "1")).Concat({New Run(New Text("：姫路城"))})))
                          run.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor)().First().PrependChild(position)
                          Return Save(New Body(Para("締切日：出発日の20日前まで"), New Paragraph(run)))
                      End Function
        ' 12700 EMU is 1 pt, so the answer places the picture 1 pt from its vertical reference.
        Dim answer = picture(New DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition(
            New DocumentFormat.OpenXml.Drawing.Wordprocessing.PositionOffset("12700")))
        ' 余白の上端に揃えた図（wp:align）
        Dim aligned = picture(New DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition(
            New DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalAlignment("top")))
        ' A top-aligned picture may look the same, but it does not use the answer's offset, so the
        ' result is 1.
        Assert.Equal(1, Program.Verify("Verifier5_4_4", aligned, answer, Nothing))
    End Sub

    <Fact>
    Public Sub HeaderShowsDocumentTitle()
        Dim header = Function(content As OpenXmlElement)
                         ' The section refers to the header by rIdH, so the header part added on
                         ' reopen must use that exact relationship id for the reference to
                         ' resolve.
                         Dim path = Save(New Body(Para("本文"), New SectionProperties(New HeaderReference() With {.Type = HeaderFooterValues.Default, .Id = "rIdH"})))
                         Using doc = Packaging.WordprocessingDocument.Open(path, True)
                             doc.MainDocumentPart.AddNewPart(Of Packaging.HeaderPart)("rIdH").Header = New Header(New Paragraph(content))
                         End Using
                         Return path
                     End Function
        ' title builds a simple TITLE field whose displayed text is the given string. The
        ' instruction keeps its extra spaces and the MERGEFORMAT switch.
        Dim title = Function(text As String) New SimpleField(New Run(New Text(text))) With {.Instruction = " TITLE   \* MERGEFORMAT "}
        Dim answer = header(title("家庭菜園のすすめ"))
        Assert.Equal(0, Program.Verify("Verifier5_6_3", answer, answer, Nothing))
        ' The same text typed as a plain run, with no field, is wrong.
        Assert.Equal(1, Program.Verify("Verifier5_6_3", header(New Run(New Text("家庭菜園のすすめ"))), answer, Nothing))
        ' A TITLE field showing a different title is also wrong, so the field's result text is
        ' compared as well.
        Assert.Equal(1, Program.Verify("Verifier5_6_3", header(title("野菜づくり")), answer, Nothing))
    End Sub

    <Fact>
    Public Sub UnderlineMacroMustBeRecorded()
        ' The macro 下線 exists but has an empty body, and the test name requires it to be recorded.
        ' The result is 1 in both practice mode (Nothing) and Production mode.
        Dim work = SaveMacroDocument(New Body(Para("本文")), "Sub 下線()" & vbCrLf & "End Sub" & vbCrLf)
        For Each mode In {Nothing, "Production"}
            Assert.Equal(1, Program.Verify("Verifier5_6_4", work, work, mode))
        Next
    End Sub

    <Fact>
    Public Sub MergeFieldsOfStudentList()
        ' The list is a real workbook with one text cell, E5, on Sheet1. RowIndex 5 must agree
        ' with the cell reference's row.
        Dim list = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "生徒名簿_bp.xlsx")
        Directory.CreateDirectory(Path.GetDirectoryName(list))
        Using book = Packaging.SpreadsheetDocument.Create(list, SpreadsheetDocumentType.Workbook)
            Dim sheet = book.AddWorkbookPart().AddNewPart(Of Packaging.WorksheetPart)()
            sheet.Worksheet = New Spreadsheet.Worksheet(New Spreadsheet.SheetData(New Spreadsheet.Row(New Spreadsheet.Cell(
                New Spreadsheet.CellValue("千葉県千葉市美浜区中瀬1-*")) With {.CellReference = "E5", .DataType = Spreadsheet.CellValues.String}) With {.RowIndex = 5UI}))
            ' The sheet entry points at the worksheet part through its relationship id. Without
            ' that link, the workbook would not reach the sheet data.
            book.WorkbookPart.Workbook = New Spreadsheet.Workbook(New Spreadsheet.Sheets(
                New Spreadsheet.Sheet() With {.Name = "Sheet1", .SheetId = 1UI, .Id = book.WorkbookPart.GetIdOfPart(sheet)}))
        End Using
        ' The letter has only the fixed text 3年1組 and no merge fields, so even work equal to the
        ' answer gives 1.
        Dim work = Letter("生徒名簿_bp.xlsx", Para("3年1組"))
        Assert.Equal(1, Program.Verify("Verifier5_7_3", work, work, Nothing))
    End Sub

End Class
