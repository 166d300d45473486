Imports DocumentFormat.OpenXml.Packaging
Imports OpenMcdf
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>テストの入力文書を作ります。</summary>
Friend Module Docs

    ''' <summary>本文と（あれば）スタイルと設定を持つ .docx を一時フォルダーに保存し、そのパスを返します。</summary>
    Public Function Save(body As Body, Optional styles As Styles = Nothing, Optional settings As Settings = Nothing) As String
        ' Each call gets a new GUID-named file in the temp folder, so tests never write over each
        ' other's input; the files stay there after the test.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".docx")
        ' The package is written when the Using block disposes it, so the path is returned only
        ' once the file is complete.
        Using doc = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document)
            Dim main = doc.AddMainDocumentPart()
            main.Document = New Document(body)
            ' The styles and settings parts are added only when given, so a call with just a body
            ' yields a package with only the main part.
            If styles IsNot Nothing Then main.AddNewPart(Of StyleDefinitionsPart)().Styles = styles
            If settings IsNot Nothing Then main.AddNewPart(Of DocumentSettingsPart)().Settings = settings
        End Using
        Return path
    End Function

    ''' <summary>VBA プロジェクト（1 つのモジュール）を持つ .docm を保存し、そのパスを返します。</summary>
    Public Function SaveMacroDocument(body As Body, moduleSource As String) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".docm")
        Dim project As New MemoryStream()
        ' LeaveOpen keeps the MemoryStream usable after the compound file is disposed, so it can
        ' be rewound and fed into the VbaProjectPart further down.
        Using root = RootStorage.Create(project, OpenMcdf.Version.V3, StorageModeFlags.LeaveOpen)
            Dim vba = root.CreateStorage("VBA")
            ' dir: コード ページ 932、モジュール NewMacros（ソースはストリームの先頭から）
            Dim name = System.Text.Encoding.ASCII.GetBytes("NewMacros")
            Dim dir As New List(Of Byte)
            ' Each tuple becomes one record of a 2-byte id, a 4-byte size and the data, the layout
            ' VBProject.ReadModules steps through. The name, stream name and offset records must
            ' come before the &H2B record, because the reader builds the module there from the
            ' values seen so far. The last, empty record matches no case in the reader and is
            ' skipped.
            For Each record In {(&H3, BitConverter.GetBytes(CUShort(932))), (&H19, name), (&H1A, name), (&H31, BitConverter.GetBytes(0)), (&H2B, New Byte() {}), (&H10, New Byte() {})}
                dir.AddRange(BitConverter.GetBytes(CUShort(record.Item1)).Concat(BitConverter.GetBytes(record.Item2.Length)).Concat(record.Item2))
            Next
            Dim compressedDir = Compress(dir.ToArray())
            ' The Attribute line is the one CodeModule drops, so CountOfLines and Lines see only
            ' moduleSource. The bytes use code page 932, the page the dir stream names, so the
            ' reader decodes them back unchanged.
            Dim source = Compress(System.Text.Encoding.GetEncoding(932).GetBytes("Attribute VB_Name = ""NewMacros""" & vbCrLf & moduleSource))
            Using dirStream = vba.CreateStream("dir")
                dirStream.Write(compressedDir, 0, compressedDir.Length)
            End Using
            Using sourceStream = vba.CreateStream("NewMacros")
                sourceStream.Write(source, 0, source.Length)
            End Using
        End Using
        project.Position = 0
        Using doc = WordprocessingDocument.Create(path, WordprocessingDocumentType.MacroEnabledDocument)
            Dim main = doc.AddMainDocumentPart()
            main.Document = New Document(body)
            main.AddNewPart(Of VbaProjectPart)().FeedData(project)
        End Using
        Return path
    End Function

    ''' <summary>[MS-OVBA] 2.4.1 の圧縮コンテナー（1 チャンク、リテラルだけ）</summary>
    Private Function Compress(data As Byte()) As Byte()
        Dim chunk As New List(Of Byte)
        ' Each group of up to 8 bytes is preceded by a flag byte of 0, which tells Decompress that
        ' all its tokens are literals. A short last group leaves flag bits unused, and Decompress
        ' stops at the chunk end before reading them.
        For i = 0 To data.Length - 1 Step 8
            chunk.Add(0)
            chunk.AddRange(data.Skip(i).Take(8))
        Next
        ' The 12-bit field is the chunk size minus 3, counted from the header, so Decompress's end
        ' lands just after the chunk. The &HB000 also sets bit 15, which Decompress needs to take
        ' the compressed path. For 9 input bytes the chunk is 11 bytes and the header is &HB00A.
        ' One chunk holds at most 3640 input bytes.
        Return {CByte(1)}.Concat(BitConverter.GetBytes(CUShort((chunk.Count - 1) Or &HB000))).Concat(chunk).ToArray()
    End Function

    ''' <summary>
    ''' The given elements become the children of pPr; with none, the paragraph still gets an empty
    ''' pPr.
    ''' </summary>
    Public Function Para(text As String, ParamArray properties As OpenXmlElement()) As Paragraph
        Return New Paragraph(New ParagraphProperties(properties), New Run(New Text(text)))
    End Function

    ''' <summary>Word の保存する複合フィールド（begin、instrText、separate、結果、end）のラン</summary>
    Public Function FieldRuns(instruction As String, result As String) As Run()
        Return {New Run(New FieldChar() With {.FieldCharType = FieldCharValues.Begin}), New Run(New FieldCode(instruction)),
            New Run(New FieldChar() With {.FieldCharType = FieldCharValues.Separate}), New Run(New Text(result)),
            New Run(New FieldChar() With {.FieldCharType = FieldCharValues.End})}
    End Function

    ''' <summary>Word の保存するテキスト ボックス：図形（wps）と、同じ段落を持つ VML の代替（mc:Fallback）</summary>
    Public Function TextBoxRun(ParamArray paragraphs As Paragraph()) As Run
        ' The wps shape gets deep copies of the paragraphs because the originals go into the VML
        ' fallback, and an Open XML element can have only one parent.
        Dim shape As New DocumentFormat.OpenXml.Office2010.Word.DrawingShape.WordprocessingShape(
            New DocumentFormat.OpenXml.Office2010.Word.DrawingShape.TextBoxInfo2(New TextBoxContent(paragraphs.Select(Function(p) p.CloneNode(True)))))
        Return New Run(New AlternateContent(
            New AlternateContentChoice(New Drawing(New DW.Anchor(New DW.DocProperties() With {.Id = 9UI, .Name = "テキスト ボックス 9"}, Graphic(shape)))) With {.Requires = "wps"},
            New AlternateContentFallback(New Picture(New Vml.Shape(New Vml.TextBox(New TextBoxContent(paragraphs)))))))
    End Function

    ''' <summary>図のラン：wp:docPr に Word の付けた名前、pic:cNvPr に画像ファイルの名前</summary>
    Public Function PictureRun(name As String, fileName As String, Optional floating As Boolean = False) As Run
        ' The file name goes on pic:cNvPr and the name on wp:docPr; DocumentTests shows GetDrawing
        ' matching either one.
        Dim picture As New DocumentFormat.OpenXml.Drawing.Pictures.Picture(New DocumentFormat.OpenXml.Drawing.Pictures.NonVisualPictureProperties(
            New DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties() With {.Id = 0UI, .Name = fileName}))
        Dim properties As New DW.DocProperties() With {.Id = 1UI, .Name = name}
        ' Floating gives a wp:anchor, otherwise a wp:inline; tests reach the inline one through
        ' the Drawing's Inline property.
        Return New Run(New Drawing(If(floating, CType(New DW.Anchor(properties, Graphic(picture)), OpenXmlElement), New DW.Inline(properties, Graphic(picture)))))
    End Function

    ''' <summary>リンク貼り付けした Excel のオブジェクト（VML の図形と o:OLEObject）のラン</summary>
    Public Function LinkedObjectRun(locked As String, codes As String) As Run
        ' locked and codes go into the markup unescaped, so they must be plain text without XML
        ' special characters; callers pass values such as "false" and "\f 0".
        Dim ole = "<w:object xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" xmlns:v=""urn:schemas-microsoft-com:vml"" xmlns:o=""urn:schemas-microsoft-com:office:office"">" &
            "<v:shapetype id=""_x0000_t75""><v:formulas><v:f eqn=""if lineDrawn pixelLineWidth 0""/></v:formulas></v:shapetype><v:shape id=""_x0000_i1025"" type=""#_x0000_t75""/>" &
            "<o:OLEObject Type=""Link"" ProgID=""Excel.Sheet.12"" ShapeID=""_x0000_i1025"" DrawAspect=""Content"" UpdateMode=""Always""><o:LinkType>EnhancedMetaFile</o:LinkType>" &
            $"<o:LockedField>{locked}</o:LockedField><o:FieldCodes>{codes}</o:FieldCodes></o:OLEObject></w:object>"
        Return New Run(New EmbeddedObject(ole))
    End Function

    Private Function Graphic(content As OpenXmlElement) As A.Graphic
        Return New A.Graphic(New A.GraphicData(content))
    End Function

    ''' <summary>練習モードにします。</summary>
    Public Sub Practice()
        ' This changes the TestManager instance that all tests share. Because test parallelization
        ' is off for the assembly, the change stays in effect for the tests run after it until
        ' something replaces it.
        TestManager.Instance.CurrentTestContent = New PracticeTestContent()
    End Sub

End Module
