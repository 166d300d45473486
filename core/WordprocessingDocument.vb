''' <summary>
''' 文書のラッパーを置くモジュールです。OpenXml の同名クラスと並べて Imports したファイルでは、OpenXml のほうが優先されます。
''' </summary>
Public Module WordprocessingDocuments

    ''' <summary>
    ''' 読み取り専用で開いた Word 文書と、その検索機能です。
    ''' </summary>
    Public Class WordprocessingDocument
        Implements IDisposable

        Public Sub New(path As String)
            Document = Packaging.WordprocessingDocument.Open(path, False)
        End Sub

        ''' <summary>開いたパッケージ</summary>
        Public ReadOnly Property Document As Packaging.WordprocessingDocument

        Public ReadOnly Property Body As Body
            Get
                Return Document.MainDocumentPart.Document.Body
            End Get
        End Property

        Public ReadOnly Property StyleDefinitionsPart As Packaging.StyleDefinitionsPart
            Get
                Return Document.MainDocumentPart.StyleDefinitionsPart
            End Get
        End Property

        ''' <summary>文書の設定（w:settings）</summary>
        Public ReadOnly Property Settings As DocumentSettings
            Get
                Return New DocumentSettings(Document.MainDocumentPart.DocumentSettingsPart?.Settings)
            End Get
        End Property

        ''' <summary>文書順のすべての段落</summary>
        Public ReadOnly Property Paragraphs As IEnumerable(Of ParagraphItem)
            Get
                Return GetParagraphs().Select(Function(p) New ParagraphItem(p))
            End Get
        End Property

        ''' <summary>文書順のすべての段落（表やテキスト ボックス内のものも含む）</summary>
        Public Function GetParagraphs() As IEnumerable(Of Paragraph)
            Return Body.Descendants(Of Paragraph)()
        End Function

        ''' <summary>
        ''' 文字列に合う段落をすべて文書順に返します（テキスト ボックスを持つ段落は、ボックス内の段落より先）。
        ''' 段落の文字列は、段落そのものの表示文字列、アンカーされたテキスト ボックスを含めた表示文字列、
        ''' withFieldCode のときは InnerText（フィールド コードや削除された文字列も含む）の 3 つで、どれかが合えば返します。
        ''' </summary>
        ''' <param name="partialMatch">True: 段落の文字列が text を含む。False: 全体が一致する。</param>
        ''' <param name="bodyLevelOnly">True: 本文直下の段落だけ。False: 表やテキスト ボックス内の段落も。</param>
        ''' <param name="withFieldCode">段落の InnerText とも比べるか</param>
        Public Function GetParagraphs(text As String, partialMatch As Boolean, bodyLevelOnly As Boolean, withFieldCode As Boolean) As IEnumerable(Of Paragraph)
            Dim candidates = If(bodyLevelOnly, Body.Elements(Of Paragraph)(), Body.Descendants(Of Paragraph)())
            Return candidates.Where(Function(p) IsMatch(p, text, partialMatch, withFieldCode))
        End Function

        ''' <summary>文字列に合う最初の段落を返します。ないときは Nothing。引数は <see cref="GetParagraphs(String, Boolean, Boolean, Boolean)"/> と同じです。</summary>
        Public Function GetParagraph(text As String, partialMatch As Boolean, bodyLevelOnly As Boolean, withFieldCode As Boolean) As Paragraph
            Return GetParagraphs(text, partialMatch, bodyLevelOnly, withFieldCode).FirstOrDefault()
        End Function

        Private Shared Function IsMatch(paragraph As Paragraph, text As String, partialMatch As Boolean, withFieldCode As Boolean) As Boolean
            Return GetParagraphTexts(paragraph, withFieldCode).Any(Function(t) If(partialMatch, t.Contains(text), t = text))
        End Function

        ''' <summary>段落そのものの表示文字列、テキスト ボックス（mc:Fallback の同じ内容は除く）を含めた表示文字列、withFieldCode のときは InnerText</summary>
        Private Shared Function GetParagraphTexts(paragraph As Paragraph, withFieldCode As Boolean) As IEnumerable(Of String)
            Dim shown = paragraph.Descendants(Of Text)().
                Select(Function(t) (t.Text, Within:=t.Ancestors().TakeWhile(Function(a) a IsNot paragraph).ToList())).
                Where(Function(t) Not t.Within.OfType(Of AlternateContentFallback)().Any()).ToList()
            Dim texts As New List(Of String) From {
                String.Concat(shown.Where(Function(t) Not t.Within.OfType(Of Paragraph)().Any()).Select(Function(t) t.Text)),
                String.Concat(shown.Select(Function(t) t.Text))}
            If withFieldCode Then texts.Add(paragraph.InnerText)
            Return texts
        End Function

        Public Function GetStyles() As IEnumerable(Of Style)
            Return StyleDefinitionsPart.Styles.Elements(Of Style)()
        End Function

        ''' <summary>スタイル名（w:name）で探します。ないときは Nothing。</summary>
        Public Function GetStyleByName(name As String) As Style
            Return GetStyles().FirstOrDefault(Function(s) s.StyleName?.Val?.Value = name)
        End Function

        ''' <summary>スタイル ID またはスタイル名で探します。ないときは Nothing。</summary>
        Public Function GetStyle(name As String) As Style
            Return GetStyles().FirstOrDefault(Function(s) s.StyleId?.Value = name OrElse s.StyleName?.Val?.Value = name)
        End Function

        ''' <summary>名前（wp:docPr の name、または pic:cNvPr の name、つまり挿入した画像ファイルの名前）で図を探します。</summary>
        Public Function GetDrawing(name As String) As Drawing
            Return Body.Descendants(Of Drawing)().FirstOrDefault(Function(d) d.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties)().Any(Function(p) p.Name?.Value = name) OrElse
                d.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties)().Any(Function(p) p.Name?.Value = name))
        End Function

        ''' <summary>
        ''' 図表番号の文字列から図を探します。文字列を持つ段落（テキスト ボックスを持つ段落が先）の図のうち、
        ''' その文字列を入れたテキスト ボックスでない最初の図を、なければ前の段落の図を返します。
        ''' </summary>
        Public Function GetDrawingByText(text As String) As Drawing
            Dim paragraph = GetParagraph(text, True, False, False)
            If paragraph Is Nothing Then Return Nothing
            Dim drawing = paragraph.Descendants(Of Drawing)().FirstOrDefault(Function(d) Not d.Descendants(Of Paragraph)().Any(Function(p) IsMatch(p, text, True, False)))
            Return If(drawing, paragraph.PreviousSibling(Of Paragraph)()?.Descendants(Of Drawing)().FirstOrDefault())
        End Function

        ''' <summary>文書順のすべての表</summary>
        Public Function GetTables() As IEnumerable(Of Table)
            Return Body.Descendants(Of Table)()
        End Function

        ''' <summary>本文の最後のセクションの設定。ないときは Nothing。</summary>
        Public Function GetSectionProperties() As SectionProperties
            Return Body.Elements(Of SectionProperties)().LastOrDefault()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Document.Dispose()
        End Sub

        ''' <summary>段落の一覧の 1 項目</summary>
        Public Class ParagraphItem
            Public Sub New(source As Paragraph)
                Me.Source = source
            End Sub

            Public ReadOnly Property Source As Paragraph
        End Class

        ''' <summary>文書の設定（w:settings）の読み取り</summary>
        Public Class DocumentSettings
            Public Sub New(base As DocumentFormat.OpenXml.Wordprocessing.Settings)
                Me.Base = base
            End Sub

            Public ReadOnly Property Base As DocumentFormat.OpenXml.Wordprocessing.Settings

            Public ReadOnly Property DocumentProtection As DocumentProtection
                Get
                    Return Base?.GetFirstChild(Of DocumentProtection)()
                End Get
            End Property

            Public ReadOnly Property AutoFormatOverride As AutoFormatOverride
                Get
                    Return Base?.GetFirstChild(Of AutoFormatOverride)()
                End Get
            End Property

            Public ReadOnly Property StyleLockThemesPart As StyleLockThemesPart
                Get
                    Return Base?.GetFirstChild(Of StyleLockThemesPart)()
                End Get
            End Property

            Public ReadOnly Property StyleLockStylesPart As StyleLockStylesPart
                Get
                    Return Base?.GetFirstChild(Of StyleLockStylesPart)()
                End Get
            End Property

            Public ReadOnly Property TrackRevisions As TrackRevisions
                Get
                    Return Base?.GetFirstChild(Of TrackRevisions)()
                End Get
            End Property
        End Class

    End Class

End Module
