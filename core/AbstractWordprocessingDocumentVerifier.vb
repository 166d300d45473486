Imports DocumentFormat.OpenXml.Packaging

''' <summary>
''' 作業ファイル（受験者の .docx）を解答ファイルと比べて、問題の正誤を検証する基底クラスです。
''' </summary>
Public MustInherit Class AbstractWordprocessingDocumentVerifier

    ''' <summary>受験者が提出した作業ファイル</summary>
    Protected ReadOnly Property WorkDocument As WordprocessingDocument

    ''' <summary>解答ファイル</summary>
    Protected ReadOnly Property AnswerDocument As WordprocessingDocument

    ''' <summary>作業ファイルの状態を持つ Word（試験プログラムが渡します）</summary>
    Public Property WorkOfficeManager As Word16Manager

    ''' <summary>検証する問題（試験プログラムが渡します）</summary>
    Public Property TaskRow As TaskRow

    ''' <summary>実テストで <see cref="VerifyInnerMistake"/> も合格を要するか</summary>
    Protected Overridable ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' 両ファイルを読み取り専用で開き、検証します。
    ''' </summary>
    ''' <returns>終了コード：0 正解、1 不正解、2 検証用ファイルなし、3 提出ファイルなし、9 その他エラー</returns>
    Public Function Verify(workFilePath As String, answerFilePath As String) As Integer
        If Not File.Exists(answerFilePath) Then Return 2
        If Not File.Exists(workFilePath) Then Return 3
        Try
            Using work As New WordprocessingDocument(workFilePath), answer As New WordprocessingDocument(answerFilePath)
                _WorkDocument = work
                _AnswerDocument = answer
                Dim result As Boolean
                If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice Then
                    result = VerifyInner()
                Else
                    result = VerifyRealInner() AndAlso (Not IsNeedMistakeCheckAtReal OrElse VerifyInnerMistake())
                End If
                Return If(result, 0, 1)
            End Using
        Catch ex As Exception
            LogUtility.WriteException(ex, TraceEventType.Error, Me.GetType().Name)
            Return 9
        Finally
            _WorkDocument = Nothing
            _AnswerDocument = Nothing
        End Try
    End Function

    ''' <summary>問題に固有の正解検証（練習モード）</summary>
    Protected MustOverride Function VerifyInner() As Boolean

    ''' <summary>テスト本番プログラムにより実行される検証。既定では <see cref="VerifyInner"/> と同じです。</summary>
    Protected Overridable Function VerifyRealInner() As Boolean
        Return VerifyInner()
    End Function

    ''' <summary>文書の外（ユーザー設定など）の誤操作の検証。既定では合格です。</summary>
    Protected Overridable Function VerifyInnerMistake() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' 属性値を比べます。両方ないときは同じ、片方だけないときは違うとします。
    ''' </summary>
    ''' <param name="defaultValue">値のない側に代わりに使う値</param>
    Protected Function IsSameVal_OpenXmlSimpleType(Of T As OpenXmlSimpleType)(work As T, answer As T, Optional defaultValue As T = Nothing) As Boolean
        If work Is Nothing Then work = defaultValue
        If answer Is Nothing Then answer = defaultValue
        If work Is Nothing OrElse answer Is Nothing Then Return work Is answer
        Return String.Equals(work.InnerText, answer.InnerText)
    End Function

    ''' <summary>
    ''' 子要素のない要素を属性で比べます。両方ないときは同じ、片方だけないときは違うとします。
    ''' </summary>
    Protected Function IsSameVal_OpenXmlLeafElement(Of T As OpenXmlLeafElement)(work As T, answer As T) As Boolean
        If work Is Nothing OrElse answer Is Nothing Then Return work Is answer
        Dim workAttributes = work.GetAttributes()
        Dim answerAttributes = answer.GetAttributes()
        Return workAttributes.Count = answerAttributes.Count AndAlso
            workAttributes.All(Function(w) answerAttributes.Any(Function(a) a.NamespaceUri = w.NamespaceUri AndAlso a.LocalName = w.LocalName AndAlso a.Value = w.Value))
    End Function

    ''' <summary>値を比べます（<see cref="IsSameVal_OpenXmlSimpleType"/> と同じ規則）。</summary>
    Protected Function IsSameValue(Of T As OpenXmlSimpleType)(work As T, answer As T) As Boolean
        Return IsSameVal_OpenXmlSimpleType(work, answer)
    End Function

    ''' <summary>要素内の文字列（w:t）を連結して返します。</summary>
    Protected Function GetText(element As OpenXmlElement) As String
        Return String.Concat(element.Descendants(Of Text)().Select(Function(t) t.Text))
    End Function

    ''' <summary>
    ''' スタイルが文書内で使われているかを返します。
    ''' </summary>
    ''' <param name="paragraphs">このスタイルを使ってよい段落。ここでの使用は数えません。</param>
    Protected Function IsUsedStyle(document As WordprocessingDocument, style As Style, Optional paragraphs As IEnumerable(Of Paragraph) = Nothing) As Boolean
        Dim allowed As New HashSet(Of Paragraph)(If(paragraphs, Enumerable.Empty(Of Paragraph)()))
        Dim styleId As String = style.StyleId?.Value
        Dim styleReferences = {"pStyle", "rStyle", "tblStyle"}
        For Each reference In document.Body.Descendants().Where(Function(e) styleReferences.Contains(e.LocalName))
            If reference.GetAttributes().FirstOrDefault(Function(a) a.LocalName = "val").Value <> styleId Then Continue For
            If Not reference.Ancestors(Of Paragraph)().Any(Function(p) allowed.Contains(p)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>リレーションシップ ID のヘッダーを返します。ないときは Nothing。</summary>
    Protected Function GetHeader(document As WordprocessingDocument, relationshipId As String) As Header
        Return TryCast(GetPart(document, relationshipId), HeaderPart)?.Header
    End Function

    ''' <summary>リレーションシップ ID のフッターを返します。ないときは Nothing。</summary>
    Protected Function GetFooter(document As WordprocessingDocument, relationshipId As String) As Footer
        Return TryCast(GetPart(document, relationshipId), FooterPart)?.Footer
    End Function

    Private Shared Function GetPart(document As WordprocessingDocument, relationshipId As String) As OpenXmlPart
        Return document.Document.MainDocumentPart.Parts.FirstOrDefault(Function(p) p.RelationshipId = relationshipId)?.OpenXmlPart
    End Function

End Class
