Imports DocumentFormat.OpenXml.Packaging

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>テストの入力文書を作ります。</summary>
Friend Module Docs

    ''' <summary>本文と（あれば）スタイルと設定を持つ .docx を一時フォルダーに保存し、そのパスを返します。</summary>
    Public Function Save(body As Body, Optional styles As Styles = Nothing, Optional settings As Settings = Nothing) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".docx")
        Using doc = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document)
            Dim main = doc.AddMainDocumentPart()
            main.Document = New Document(body)
            If styles IsNot Nothing Then main.AddNewPart(Of StyleDefinitionsPart)().Styles = styles
            If settings IsNot Nothing Then main.AddNewPart(Of DocumentSettingsPart)().Settings = settings
        End Using
        Return path
    End Function

    Public Function Para(text As String, ParamArray properties As OpenXmlElement()) As Paragraph
        Return New Paragraph(New ParagraphProperties(properties), New Run(New Text(text)))
    End Function

    ''' <summary>練習モードにします。</summary>
    Public Sub Practice()
        TestManager.Instance.CurrentTestContent = New PracticeTestContent()
    End Sub

End Module
