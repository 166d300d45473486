' Compares a work document with the answer document in two stages and returns False at the first
' mismatch. First it takes the paragraph just above the fourth body table in each document. The
' work paragraph must carry a simple field with the answer's instruction, end in a run reading
' AnswerText and have keep-with-next set. Then it starts at the paragraph after the one matched by
' MokujiText and gathers the consecutive hyperlink paragraphs with GetMokujiParagraphs. Both lists
' are compared pairwise on paragraph-mark formatting, tab stops through IsSameTabs and hyperlink
' text.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Validation
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging

Public Class Verifier4_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const AnswerText As String = "：カテゴリーの一覧"
    Private Const MokujiText As String = "参考資料"

    Protected Overrides Function VerifyInner() As Boolean

        Dim wPara As Paragraph
        Dim aPara As Paragraph
        Dim wSimpleField As SimpleField
        Dim aSimpleField As SimpleField


        ' ElementAtOrDefault(3) is zero-based, so this is the fourth table in the document.
        Dim wtable As Table = Me.WorkDocument.GetTables().ElementAtOrDefault(3)
        ' IndexOf counts only the direct children of Body, so wIdx - 1 is the sibling just above
        ' the table; a table at child 5 gives the paragraph at child 4.
        Dim wIdx As Integer = Me.WorkDocument.Body.ChildElements.IndexOf(Of OpenXmlElement)(wtable)
        wPara = CType(Me.WorkDocument.Body.ChildElements(wIdx - 1), Paragraph)

        Dim atable As Table = Me.AnswerDocument.GetTables().ElementAtOrDefault(3)
        Dim aIdx As Integer = Me.AnswerDocument.Body.ChildElements.IndexOf(Of OpenXmlElement)(atable)
        aPara = CType(Me.AnswerDocument.Body.ChildElements(aIdx - 1), Paragraph)

        '検証

        wSimpleField = wPara.Descendants(Of SimpleField)().FirstOrDefault

        aSimpleField = aPara.Descendants(Of SimpleField)().FirstOrDefault

        ' A work paragraph without any simple field fails before the instruction is compared.
        If wSimpleField Is Nothing Then Return False
        '命令文
        If Not IsSameVal_OpenXmlSimpleType(wSimpleField.Instruction, aSimpleField.Instruction, Nothing) Then Return False

        '文字
        Dim wLastRun As Run = wPara.Descendants(Of Run)().LastOrDefault
        ' Only the last run is tested, and it must equal AnswerText exactly; text in earlier runs,
        ' such as the field's result, is not checked here.
        If wLastRun.InnerText.Equals(AnswerText) = False Then Return False

        Dim wPPro As ParagraphProperties = wPara.ParagraphProperties
        If wPPro Is Nothing Then Return False
        ' Only the presence of KeepNext is required; its value attribute is not read.
        If wPPro.KeepNext Is Nothing Then Return False

        ' NextSibling(Of Paragraph) skips any non-paragraph siblings, so the list starts at the
        ' first paragraph after the one matched by MokujiText.
        Dim wMPara As Paragraph = Me.WorkDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)
        Dim aMPara As Paragraph = Me.AnswerDocument.GetParagraph(MokujiText, False, False, True) _
                                     .NextSibling(Of Paragraph)

        If wMPara Is Nothing Then Return False

        Dim wContentParagraphs As IEnumerable(Of Paragraph) = GetMokujiParagraphs(wMPara)
        Dim aContentParagraphs As IEnumerable(Of Paragraph) = GetMokujiParagraphs(aMPara)
        ' Equal counts keep the positional indexing into aContentParagraphs within range in the
        ' loop below.
        If wContentParagraphs.Count <> aContentParagraphs.Count Then Return False

        For wIdxMokuji As Integer = 0 To wContentParagraphs.Count - 1
            Dim wContentParagraph As Paragraph = wContentParagraphs(wIdxMokuji)
            Dim wContentParagraphProperties As ParagraphProperties = wContentParagraph.ParagraphProperties
            ' The null-conditional makes a paragraph with no ParagraphProperties fail the same way
            ' as one with no paragraph-mark run properties.
            Dim wMarkRPro As ParagraphMarkRunProperties = wContentParagraphProperties?.ParagraphMarkRunProperties
            If wMarkRPro Is Nothing Then Return False

            Dim aContentParagraph As Paragraph = aContentParagraphs(wIdxMokuji)
            Dim aContentParagraphProperties As ParagraphProperties = aContentParagraph.ParagraphProperties
            Dim aMarkRPro As ParagraphMarkRunProperties = aContentParagraphProperties.ParagraphMarkRunProperties
            '太字
            If IsSameVal_OpenXmlLeafElement(wMarkRPro.GetFirstChild(Of Bold), aMarkRPro.GetFirstChild(Of Bold)) = False Then
                Return False
            End If
            If IsSameVal_OpenXmlLeafElement(wMarkRPro.GetFirstChild(Of BoldComplexScript), aMarkRPro.GetFirstChild(Of BoldComplexScript)) = False Then
                Return False
            End If
            '大文字
            If IsSameVal_OpenXmlLeafElement(wMarkRPro.GetFirstChild(Of Caps), aMarkRPro.GetFirstChild(Of Caps)) = False Then
                Return False
            End If
            '小型英大文字
            If IsSameVal_OpenXmlLeafElement(wMarkRPro.GetFirstChild(Of SmallCaps), aMarkRPro.GetFirstChild(Of SmallCaps)) = False Then
                Return False
            End If
            'サイズ
            If IsSameVal_OpenXmlLeafElement(wMarkRPro.GetFirstChild(Of FontSize), aMarkRPro.GetFirstChild(Of FontSize)) = False Then
                Return False
            End If

            If IsSameTabs(wContentParagraphProperties.Tabs, aContentParagraphProperties.Tabs) = False Then
                Return False
            End If
            'タイトル
            Dim wText As String = GetText(wContentParagraph.GetFirstChild(Of Hyperlink))
            Dim aText As String = GetText(aContentParagraph.GetFirstChild(Of Hyperlink))
            If wText.Equals(aText) = False Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>目次に含まれる段落のリストを取得します。</summary>
    Private Function GetMokujiParagraphs(ByVal startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        Dim result As New List(Of Paragraph)
        Dim currentParagraph As Paragraph = startParagraph
        ' The loop stops at the first paragraph with no direct-child Hyperlink, so an empty list
        ' is returned when startParagraph itself has none.
        While currentParagraph.GetFirstChild(Of Hyperlink)() IsNot Nothing
            result.Add(currentParagraph)
            currentParagraph = currentParagraph.NextSibling(Of Paragraph)
        End While
        Return result
    End Function

    ''' <summary>タブの設定が同じであればTrue</summary>
    Private Function IsSameTabs(ByVal work As Tabs, ByVal answer As Tabs) As Boolean
        ' When both sides have no tabs, they count as equal; when only one side has none, they differ.
        If work Is Nothing OrElse answer Is Nothing Then Return work Is answer
        ' Tab stops are paired by position, so the same stops in a different order fail; only Val
        ' and Leader are compared, not the tab position.
        Dim wTabStop As IEnumerable(Of TabStop) = work.Elements(Of TabStop)
        Dim aTabStop As IEnumerable(Of TabStop) = answer.Elements(Of TabStop)
        If wTabStop.Count <> aTabStop.Count Then Return False

        For i As Integer = 0 To wTabStop.Count - 1
            If IsSameVal_OpenXmlSimpleType(wTabStop(i).Val, aTabStop(i).Val, Nothing) = False Then Return False
            If IsSameVal_OpenXmlSimpleType(wTabStop(i).Leader, aTabStop(i).Leader, Nothing) = False Then Return False
        Next

        Return True
    End Function


End Class
