' Compares the table-of-figures entries that follow a heading in the work document with the same
' entries in the answer document. GetMokujiParagraphs gathers both lists, which are then paired by
' position. The counts must match, and each pair must agree on selected paragraph-mark formatting,
' first-run theme fonts, tab stops and hyperlink text. IsSameTabs compares tab stops, and the
' shared IsSameVal helpers compare single elements and attributes.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 検証手順33-4
''' </summary>
Public Class Verifier2_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    ' １．目次が原典とほぼ同じ内容に戻されているか
    Private Const MokujiText As String = "図表目次"

    ''' <summary>
    ''' 検証を実行して結果を返す
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' 目次の各段落の書式と内容が原典と同じか
        Dim paraWork = WorkDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)()
        Dim paraAnswer = AnswerDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)()
        ' Only the work side is tested for a missing start paragraph; the answer document is
        ' expected to hold the heading and its entries.
        If paraWork Is Nothing Then Return False

        Dim list1 = GetMokujiParagraphs(paraWork)
        Dim list2 = GetMokujiParagraphs(paraAnswer)

        ' A differing number of entries fails before any formatting is read, so the loop can index
        ' both lists with the same i.
        If list1.Count() <> list2.Count() Then Return False

        For i As Integer = 0 To list1.Count() - 1
            ' 段落記号の文字書式が原典と同じか
            Dim p1 = list1(i)
            Dim p1Props = p1.ParagraphProperties
            Dim p1CharFont = p1Props.ParagraphMarkRunProperties

            Dim p2 = list2(i)
            Dim p2Props = p2.ParagraphProperties
            Dim p2CharFont = p2Props.ParagraphMarkRunProperties

            If Not IsSameVal_OpenXmlLeafElement(p1CharFont.GetFirstChild(Of Bold)(), p2CharFont.GetFirstChild(Of Bold)()) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(p1CharFont.GetFirstChild(Of BoldComplexScript)(), p2CharFont.GetFirstChild(Of BoldComplexScript)()) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(p1CharFont.GetFirstChild(Of Caps)(), p2CharFont.GetFirstChild(Of Caps)()) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(p1CharFont.GetFirstChild(Of SmallCaps)(), p2CharFont.GetFirstChild(Of SmallCaps)()) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(p1CharFont.GetFirstChild(Of FontSize)(), p2CharFont.GetFirstChild(Of FontSize)()) Then
                Return False
            End If

            ' The font check runs only when the work entry has a direct run. That run must have no
            ' ASCII theme font, while its East Asian and high ANSI theme fonts must match those of
            ' the answer's first run.
            If p1.Elements(Of Run)().FirstOrDefault() IsNot Nothing Then
                Dim run1Fonts = p1.Elements(Of Run)().FirstOrDefault().RunProperties.RunFonts
                Dim run2Fonts = p2.Elements(Of Run)().FirstOrDefault().RunProperties.RunFonts

                If run1Fonts.AsciiTheme IsNot Nothing Then Return False
                If Not IsSameVal_OpenXmlSimpleType(run1Fonts.EastAsiaTheme, run2Fonts.EastAsiaTheme, Nothing) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(run1Fonts.HighAnsiTheme, run2Fonts.HighAnsiTheme, Nothing) Then Return False


            End If

            ' タブ位置
            If Not IsSameTabs(p1Props.Tabs, p2Props.Tabs) Then Return False

            Dim workLinkText = GetText(p1.GetFirstChild(Of Hyperlink)())
            Dim answerLinkText = GetText(p2.GetFirstChild(Of Hyperlink)())

            If workLinkText.Equals(answerLinkText) = False Then Return False

        Next
        Return True
    End Function

    ''' <summary>
    ''' Collects consecutive sibling paragraphs from startParagraph while each has a hyperlink as a
    ''' direct child. The first paragraph without one ends the list and is left out.
    ''' </summary>
    Private Function GetMokujiParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        Dim result As New List(Of Paragraph)
        Dim currentParagraph = startParagraph

        While currentParagraph.GetFirstChild(Of Hyperlink)() IsNot Nothing
            result.Add(currentParagraph)
            currentParagraph = currentParagraph.NextSibling(Of Paragraph)()
        End While

        Return result

    End Function

    ''' <summary>
    ''' Two missing tab collections count as equal and one missing as different. Otherwise stops are
    ''' paired in document order and compared on alignment and leader only; positions are not
    ''' compared.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean
        If work Is Nothing AndAlso answer Is Nothing Then Return True
        If work Is Nothing OrElse answer Is Nothing Then Return False

        Dim tabsW = work.Elements(Of TabStop)()
        Dim tabsA = answer.Elements(Of TabStop)()

        If tabsW.Count() <> tabsA.Count() Then Return False

        For i As Integer = 0 To tabsW.Count() - 1
            Dim tabW = tabsW(i)
            Dim tabA = tabsA(i)
            If Not IsSameVal_OpenXmlSimpleType(tabW.Val, tabA.Val, Nothing) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(tabW.Leader, tabA.Leader, Nothing) Then Return False
        Next
        Return True
    End Function

End Class
