Imports DocumentFormat.OpenXml.Vml

''' <summary>検証クラスが頼る文書の検索と比較の規則</summary>
Public Class DocumentTests

    <Fact>
    Public Sub GetParagraphFlags()
        Dim field As New Paragraph({New Run(New Text("株主"))}.Concat(FieldRuns(" MERGEFIELD 氏名 ", "«氏名»")).Concat({New Run(New Text("様"))}))
        Dim revised As New Paragraph(New Run(New Text("税")), New DeletedRun(New Run(New DeletedText("抜き"))), New InsertedRun(New Run(New Text("込み"))))
        Dim boxed As New Paragraph(New Run(New Text("所在地")), TextBoxRun(Para("一行目"), Para("二行目")))
        Dim cell As New Table(New TableRow(New TableCell(Para("表の見出し"))))
        Using doc As New WordprocessingDocument(Save(New Body(Para("見出し"), cell, field, revised, boxed, Para("見出しの後"))))
            Assert.Equal("見出し", doc.GetParagraph("見出し", False, True, True).InnerText)
            Assert.Equal("見出し", doc.GetParagraph("見出", True, True, True).InnerText)
            ' A partial match with tables left out finds "見出し" and "見出しの後" but not the table's
            ' "表の見出し", which gives 2.
            Assert.Equal(2, doc.GetParagraphs("見出し", True, True, True).Count())
            Assert.Null(doc.GetParagraph("表の見出し", False, True, True))
            Assert.NotNull(doc.GetParagraph("表の見出し", False, False, True))
            ' 複合フィールド：表示文字列でも、フィールド コードを含む文字列（最後の引数が True のとき）でも
            Assert.NotNull(doc.GetParagraph("株主«氏名»様", False, True, True))
            Assert.NotNull(doc.GetParagraph("株主 MERGEFIELD 氏名 «氏名»様", False, True, True))
            ' Without field codes the paragraph reads "株主«氏名»様", which does not contain the code
            ' text.
            Assert.Null(doc.GetParagraph("株主 MERGEFIELD 氏名", True, True, False))
            ' 変更履歴の削除文字列は InnerText にだけある
            Assert.NotNull(doc.GetParagraph("税抜き込み", False, True, True))
            ' With the last flag off, the deleted "抜き" is dropped and the paragraph reads "税込み".
            Assert.Null(doc.GetParagraph("税抜き込み", False, True, False))
            Assert.NotNull(doc.GetParagraph("税込み", False, True, False))
            ' テキスト ボックスの行は、ボックス内の段落より先に、アンカーの段落で見つかる（代替の VML は数えない）
            Assert.IsType(Of Body)(doc.GetParagraph("一行目二行目", True, False, False).Parent)
            Assert.IsType(Of Body)(doc.GetParagraph("所在地一行目二行目", False, False, False).Parent)
            ' Leaving out text boxes also drops the box lines from the anchor paragraph's own
            ' text, so an exact "所在地" matches it.
            Assert.IsType(Of Body)(doc.GetParagraph("所在地", False, True, False).Parent)
            ' Only an exact match on a single box line reaches a paragraph inside the box.
            Assert.IsType(Of TextBoxContent)(doc.GetParagraph("二行目", False, False, False).Parent)
        End Using
    End Sub

    <Fact>
    Public Sub GetDrawingByFileNameOrCaption()
        Dim captionBox = New Paragraph(TextBoxRun(Para("イメージ 1：完成")), PictureRun("図 2", "pan.jpg", True))
        Using doc As New WordprocessingDocument(Save(New Body(New Paragraph(PictureRun("図 1", "お茶の木.JPG")), Para("図 A：手順"), captionBox)))
            Assert.Equal("図 1", doc.GetDrawing("お茶の木.JPG").Inline.DocProperties.Name.Value)
            Assert.Equal("図 1", doc.GetDrawing("図 1").Inline.DocProperties.Name.Value)
            ' Names match whole, either the file name on pic:cNvPr or the name on wp:docPr, so
            ' "pan" does not find "pan.jpg".
            Assert.Null(doc.GetDrawing("pan"))
            ' 図表番号のテキスト ボックスと同じ段落の図、図表番号だけの段落なら前の段落の図
            Assert.Equal("pan.jpg", doc.GetDrawingByText("イメージ 1").Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties)().Single().Name.Value)
            Assert.NotNull(doc.GetDrawingByText("図 A").Inline)
        End Using
    End Sub

    <Fact>
    Public Sub GetStyleMatchesIdOrName()
        Dim style As New Style(New StyleName() With {.Val = "重要用語"}) With {.StyleId = "a8"}
        Using doc As New WordprocessingDocument(Save(New Body(), New Styles(style)))
            ' GetStyle accepts either the style id "a8" or the name; GetStyleByName accepts the
            ' name only.
            Assert.NotNull(doc.GetStyle("a8"))
            Assert.NotNull(doc.GetStyle("重要用語"))
            Assert.NotNull(doc.GetStyleByName("重要用語"))
            Assert.Null(doc.GetStyleByName("a8"))
        End Using
    End Sub

    <Fact>
    Public Sub IndexOfCountsFromZero()
        Dim children = New Body(Para("a"), New Table(), Para("b")).ChildElements
        ' IndexOf finds by identity: the same child gives its zero-based position, while a new
        ' paragraph with equal content gives -1.
        Assert.Equal(1, children.IndexOf(Of OpenXmlElement)(children(1)))
        Assert.Equal(-1, children.IndexOf(Para("a")))
        Assert.Equal(1, New Dictionary(Of String, String) From {{"x", ""}, {"y", ""}}.Keys.IndexOf("y"))
    End Sub

    ''' <summary>Protected な比較をそのまま呼ぶ検証クラス</summary>
    Private Class CompareVerifier
        Inherits AbstractWordprocessingDocumentVerifier
        ''' <summary>
        ''' VerifyInner calls Check, so a test sets it before calling Verify and runs its own
        ''' asserts inside the verifier while WorkDocument is in place.
        ''' </summary>
        Public Check As Func(Of CompareVerifier, Boolean)

        Protected Overrides Function VerifyInner() As Boolean
            Return Check(Me)
        End Function

        Public Function SameValue(work As StringValue, answer As StringValue) As Boolean
            Return IsSameVal_OpenXmlSimpleType(work, answer, Nothing)
        End Function

        Public Function SameElement(work As Bold, answer As Bold) As Boolean
            Return IsSameVal_OpenXmlLeafElement(work, answer)
        End Function

        Public Function Used(style As String, ParamArray allowedTexts As String()) As Boolean
            ' Each allowed text is looked up by exact match, with tables and boxes left out and
            ' field codes read. The paragraphs found are passed to IsUsedStyle as the ones where
            ' using the style is allowed.
            Return IsUsedStyle(WorkDocument, WorkDocument.GetStyle(style), allowedTexts.Select(Function(t) WorkDocument.GetParagraph(t, False, True, True)))
        End Function
    End Class

    <Fact>
    Public Sub IsSameValComparesPresenceAndValue()
        Dim verifier As New CompareVerifier()
        ' Two absent values count as the same; one absent value never matches a present one.
        Assert.True(verifier.SameValue(Nothing, Nothing))
        Assert.False(verifier.SameValue("a", Nothing))
        Assert.False(verifier.SameValue("a", "b"))
        Assert.True(verifier.SameValue("a", "a"))
        Assert.True(verifier.SameElement(Nothing, Nothing))
        Assert.False(verifier.SameElement(New Bold(), Nothing))
        ' The comparison goes by the attribute as written: a Bold with no val differs from one
        ' whose val is false.
        Assert.False(verifier.SameElement(New Bold(), New Bold() With {.Val = False}))
        Assert.True(verifier.SameElement(New Bold() With {.Val = False}, New Bold() With {.Val = False}))
    End Sub

    <Fact>
    Public Sub IsUsedStyleSkipsAllowedParagraphs()
        Dim styles As New Styles(New Style(New StyleName() With {.Val = "社名"}) With {.StyleId = "a1"})
        ' Only "一" carries style a1, named 社名; "二" has no style.
        Dim doc = Save(New Body(Para("一", New ParagraphStyleId() With {.Val = "a1"}), Para("二")), styles)
        Dim verifier As New CompareVerifier()
        Dim results As New List(Of Boolean)
        verifier.Check = Function(v)
                             results.Add(v.Used("社名"))
                             ' With "一" allowed, no other paragraph uses the style, so this call
                             ' gives False.
                             results.Add(v.Used("社名", "一"))
                             Return True
                         End Function
        Practice()
        ' The same file serves as work and answer; Check returns True and Verify gives 0.
        Assert.Equal(0, verifier.Verify(doc, doc))
        Assert.Equal({True, False}, results)
    End Sub

End Class
