Imports DocumentFormat.OpenXml.Vml

''' <summary>検証クラスが頼る文書の検索と比較の規則</summary>
Public Class DocumentTests

    <Fact>
    Public Sub GetParagraphFlags()
        Dim field As New Paragraph(New Run(New Text("株主")), New Run(New FieldCode(" MERGEFIELD 氏名 ")), New Run(New Text("様")))
        Dim boxed As New Paragraph(New Run(New Picture(New Shape(New TextBox(New TextBoxContent(Para("枠内の文字")))))))
        Dim cell As New Table(New TableRow(New TableCell(Para("表の見出し"))))
        Using doc As New WordprocessingDocument(Save(New Body(Para("見出し"), cell, field, boxed, Para("見出しの後"))))
            Assert.Equal("見出し", doc.GetParagraph("見出し", False, True, True).InnerText)
            Assert.Equal("見出し", doc.GetParagraph("見出", True, True, True).InnerText)
            Assert.Equal(2, doc.GetParagraphs("見出し", True, True, True).Count())
            Assert.Null(doc.GetParagraph("表の見出し", False, True, True))
            Assert.NotNull(doc.GetParagraph("表の見出し", False, False, True))
            Assert.NotNull(doc.GetParagraph("株主 MERGEFIELD 氏名 様", False, True, True))
            Assert.NotNull(doc.GetParagraph("株主様", False, True, False))
            Assert.Null(doc.GetParagraph("株主様", False, True, True))
            ' テキスト ボックスを持つ段落ではなく、ボックス内の段落
            Assert.IsType(Of TextBoxContent)(doc.GetParagraph("枠内", True, False, True).Parent)
        End Using
    End Sub

    <Fact>
    Public Sub GetStyleMatchesIdOrName()
        Dim style As New Style(New StyleName() With {.Val = "重要用語"}) With {.StyleId = "a8"}
        Using doc As New WordprocessingDocument(Save(New Body(), New Styles(style)))
            Assert.NotNull(doc.GetStyle("a8"))
            Assert.NotNull(doc.GetStyle("重要用語"))
            Assert.NotNull(doc.GetStyleByName("重要用語"))
            Assert.Null(doc.GetStyleByName("a8"))
        End Using
    End Sub

    <Fact>
    Public Sub IndexOfCountsFromZero()
        Dim children = New Body(Para("a"), New Table(), Para("b")).ChildElements
        Assert.Equal(1, children.IndexOf(Of OpenXmlElement)(children(1)))
        Assert.Equal(-1, children.IndexOf(Para("a")))
        Assert.Equal(1, New Dictionary(Of String, String) From {{"x", ""}, {"y", ""}}.Keys.IndexOf("y"))
    End Sub

    ''' <summary>Protected な比較をそのまま呼ぶ検証クラス</summary>
    Private Class CompareVerifier
        Inherits AbstractWordprocessingDocumentVerifier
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
            Return IsUsedStyle(WorkDocument, WorkDocument.GetStyle(style), allowedTexts.Select(Function(t) WorkDocument.GetParagraph(t, False, True, True)))
        End Function
    End Class

    <Fact>
    Public Sub IsSameValComparesPresenceAndValue()
        Dim verifier As New CompareVerifier()
        Assert.True(verifier.SameValue(Nothing, Nothing))
        Assert.False(verifier.SameValue("a", Nothing))
        Assert.False(verifier.SameValue("a", "b"))
        Assert.True(verifier.SameValue("a", "a"))
        Assert.True(verifier.SameElement(Nothing, Nothing))
        Assert.False(verifier.SameElement(New Bold(), Nothing))
        Assert.False(verifier.SameElement(New Bold(), New Bold() With {.Val = False}))
        Assert.True(verifier.SameElement(New Bold() With {.Val = False}, New Bold() With {.Val = False}))
    End Sub

    <Fact>
    Public Sub IsUsedStyleSkipsAllowedParagraphs()
        Dim styles As New Styles(New Style(New StyleName() With {.Val = "社名"}) With {.StyleId = "a1"})
        Dim doc = Save(New Body(Para("一", New ParagraphStyleId() With {.Val = "a1"}), Para("二")), styles)
        Dim verifier As New CompareVerifier()
        Dim results As New List(Of Boolean)
        verifier.Check = Function(v)
                             results.Add(v.Used("社名"))
                             results.Add(v.Used("社名", "一"))
                             Return True
                         End Function
        Practice()
        Assert.Equal(0, verifier.Verify(doc, doc))
        Assert.Equal({True, False}, results)
    End Sub

End Class
