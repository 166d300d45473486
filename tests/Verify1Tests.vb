''' <summary>模擬試験 1 の検証：Word のふつうに保存する形（rPr のないラン、ない要素）で落ちないこと</summary>
Public Class Verify1Tests

    Private Shared Function Plain(text As String) As Paragraph
        ' The run has no rPr and the paragraph has no pPr, as Word saves plain text.
        Return New Paragraph(New Run(New Text(text)))
    End Function

    Private Shared Function Sized(text As String) As Paragraph
        ' Font sizes are in half-points, so 40 is 20 pt, the size the macro below sets.
        Return New Paragraph(New Run(New RunProperties(New FontSize With {.Val = "40"}, New FontSizeComplexScript With {.Val = "40"}), New Text(text)))
    End Function

    <Fact>
    Public Sub MacroTaskWithoutMacroOrRunProperties()
        ' Each call builds new elements, because an element can sit in only one document tree and
        ' this body goes into several saved files.
        Dim body = Function() New Body(Sized("秋のクルーズ懇親会のご案内"), Plain("日時"))
        Dim macro = "Sub 表題()" & vbCrLf & "'" & vbCrLf & "' 表題 Macro" & vbCrLf & "'" & vbCrLf & "'" & vbCrLf &
            "    Selection.Font.Size = 20" & vbCrLf & "    Selection.Font.Name = ""HGP創英角ﾎﾟｯﾌﾟ体""" & vbCrLf & "End Sub" & vbCrLf
        Dim answer = Save(body())
        ' The .docm carries the recorded macro. Save writes no VBA project part, so the second
        ' file has no modules in the VBProject stub, and Verify gives 1 for it against the same
        ' answer.
        Assert.Equal(0, Program.Verify("Verifier1_1_1", SaveMacroDocument(body(), macro), answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier1_1_1", Save(body()), answer, Nothing))
    End Sub

    <Fact>
    Public Sub DateFieldWithoutMergeFormat()
        ' The author field is a w:fldSimple and the date field is the five runs of a complex
        ' field; only the date instruction differs between work and answer.
        Dim document = Function(instruction As String) Save(New Body(
            New Paragraph(New Run(New Text("文：")), New SimpleField(New Run(New Text("山田 太郎"))) With {.Instruction = " AUTHOR  \* MERGEFORMAT "}),
            New Paragraph({New Run(New Text("作成日："))}.Concat(FieldRuns(instruction, "2019年5月")))))
        ' The work lacks the \* MERGEFORMAT switch that the answer has, and Verify gives 1.
        Assert.Equal(1, Program.Verify("Verifier1_6_2", document(" CREATEDATE  \@ ""yyyy年M月"" "), document(" CREATEDATE  \@ ""yyyy年M月""  \* MERGEFORMAT "), Nothing))
    End Sub

    <Fact>
    Public Sub DropDownListInHeader()
        Dim withHeader = Function(header As Header)
                             ' The body ends with an empty sectPr, so a header reference can be
                             ' appended to it.
                             Dim path = Save(New Body(Plain("本文"), New SectionProperties()))
                             ' Passing Nothing gives a document with no header part at all.
                             If header Is Nothing Then Return path
                             ' The saved file is reopened for editing. The header part's
                             ' relationship id goes into a default HeaderReference, and the change
                             ' is written when the package is disposed.
                             Using doc = Packaging.WordprocessingDocument.Open(path, True)
                                 Dim part = doc.MainDocumentPart.AddNewPart(Of Packaging.HeaderPart)()
                                 part.Header = header
                                 doc.MainDocumentPart.Document.Body.GetFirstChild(Of SectionProperties)().Append(New HeaderReference With {.Type = HeaderFooterValues.Default, .Id = doc.MainDocumentPart.GetIdOfPart(part)})
                             End Using
                             Return path
                         End Function
        Dim dropDown = Function(second As String, third As String) New Header(New SdtBlock(
            New SdtProperties(New SdtContentDropDownList({"アイテムを選択してください。", second, third}.Select(Function(item, i) New ListItem With {.DisplayText = item, .Value = If(i = 0, "", item)}))),
            New SdtContentBlock(Plain("発表用"))))
        Dim answer = withHeader(dropDown("発表用", "配布資料"))
        ' The answer lists 発表用 and 配布資料. A list with other items, no header, or a header with no
        ' content control each gives 1.
        Assert.Equal(1, Program.Verify("Verifier1_7_4", withHeader(dropDown("発表", "配布")), answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier1_7_4", withHeader(Nothing), answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier1_7_4", withHeader(New Header(Plain("ヘッダー"))), answer, Nothing))
    End Sub

    <Fact>
    Public Sub NormalStyleParagraphsWithoutRunProperties()
        ' Seven paragraphs with style id "1" come first, then five paragraphs built by the given
        ' function. The only style is a default Normal with id "a", italic and accent-1 colour.
        Dim document = Function(paragraph As Func(Of String, Paragraph)) Save(New Body(
            {"フィギュアスケートの世界", "ジャンプの種類", "前向きに飛ぶジャンプ：アクセル", "エッジジャンプ：サルコウとループ", "ジャンプへのコース取り", "曲線的なコースを取るもの", "ジャンプの基礎点"}.
                Select(Function(text) Para(text, New ParagraphStyleId With {.Val = "1"})).Concat(
            {"踏み切りは前向きか、後ろ向きか", "エッジで踏み切るか、トウで突いて飛ぶか", "左右どちらの足か、またエッジを使って踏み切るか", "回転数が多い", "難しいとされているジャンプ"}.Select(paragraph))),
            New Styles(New Style(New StyleName With {.Val = "Normal"}, New StyleRunProperties(New Italic(), New ItalicComplexScript(), New Color With {.Val = "2F5496", .ThemeColor = ThemeColorValues.Accent1})) With {
                .Type = StyleValues.Paragraph, .StyleId = "a", .Default = True}))
        Dim answer = document(Function(text) New Paragraph(New Run(New RunProperties(New RunFonts With {.Hint = FontTypeHintValues.EastAsia}), New Text(text))))
        ' Each of the answer's five paragraphs has an rPr holding only an East Asian font hint.
        ' The work's paragraphs have no rPr but justified paragraph properties, and Verify still
        ' gives 0.
        Assert.Equal(0, Program.Verify("Verifier1_6_1", document(Function(text) Para(text, New Justification With {.Val = JustificationValues.Both})), answer, Nothing))
    End Sub

    <Fact>
    Public Sub FormattingRestrictionMissing()
        ' Normal is locked in the latent styles, and the protection goes into the settings part.
        Dim document = Function(title As Paragraph, protection As DocumentProtection) Save(New Body(title),
            New Styles(New LatentStyles(New LatentStyleExceptionInfo With {.Name = "Normal", .Locked = True})), New Settings(protection))
        Dim formatting = Function() New DocumentProtection With {.Formatting = True, .Enforcement = True}
        Dim answer = document(Sized("簡単に作れる！ロールパンのレシピ"), formatting())
        ' Read-only editing protection in place of the formatting restriction gives 1.
        Assert.Equal(1, Program.Verify("Verifier1_2_4", document(Sized("簡単に作れる！ロールパンのレシピ"), New DocumentProtection With {.Edit = DocumentProtectionValues.ReadOnly, .Enforcement = True}), answer, Nothing))
        ' The right protection with a title that lacks the 20 pt size also gives 1.
        Assert.Equal(1, Program.Verify("Verifier1_2_4", document(Plain("簡単に作れる！ロールパンのレシピ"), formatting()), answer, Nothing))
    End Sub

    <Fact>
    Public Sub PastedLinkWithoutBold()
        Dim pasted = "～『フィルム一眼』と『デジタル一眼』の違いについてまとめてみました～"
        ' Only the bold on the pasted paragraph differs, and Verify gives 1.
        Dim answer = Save(New Body(Plain("銀塩一眼レフとデジタル一眼レフの違い"), New Paragraph(New Run(New RunProperties(New Bold()), New Text(pasted)))))
        Assert.Equal(1, Program.Verify("Verifier1_7_2", Save(New Body(Plain("銀塩一眼レフとデジタル一眼レフの違い"), Plain(pasted))), answer, Nothing))
    End Sub

    ''' <summary>まとめの次の段落に、リンクした Excel のオブジェクト</summary>
    Private Shared Function Task1_7_3(locked As String, codes As String) As String
        ' locked and codes become the o:LockedField and o:FieldCodes of the linked object.
        Return Save(New Body(Para("まとめ"), New Paragraph(LinkedObjectRun(locked, codes))))
    End Function

    <Fact>
    Public Sub LinkedObjectKeepsLinkSettings()
        Dim answer = Task1_7_3("false", "\f 0")
        ' The answer against itself gives 0; locking the link, or adding \r to the field codes,
        ' gives 1.
        Assert.Equal(0, Program.Verify("Verifier1_7_3", answer, answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier1_7_3", Task1_7_3("true", "\f 0"), answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier1_7_3", Task1_7_3("false", "\f 0 \r"), answer, Nothing))
    End Sub

End Class
