' Three verifiers each compare a work document with an answer document through VerifyInner, using
' the WorkDocument and AnswerDocument and the comparison helpers inherited from
' AbstractWordprocessingDocumentVerifier. Verifier4_1_2 finds the paragraph after a heading and
' matches its field code text. It then matches the item paragraphs that follow it and the
' paragraph properties of a named style. Verifier4_1_3 matches the run of hyperlinked paragraphs
' after another heading. Verifier4_1_4 checks the language set on one run of the work document
' alone.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Text

''' <summary>
''' タスク4-1-2
''' </summary>
Public Class Verifier4_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Heading text searched in both documents; the paragraph right after it is the one holding the
    ''' field whose code is compared.
    ''' </summary>
    Private Const SakuinText As String = "索引"
    Private Const StyleName As String = "index heading"

    ''' <summary>
    ''' Checks run in a fixed order and return False at the first mismatch: field code text, item
    ''' paragraph count, each item's mark formatting, tabs and text, and finally the named style.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim target = Me.WorkDocument.GetParagraph(SakuinText, False, False, True).NextSibling(Of Paragraph)
        Dim answer = Me.AnswerDocument.GetParagraph(SakuinText, False, False, True).NextSibling(Of Paragraph)

        If target Is Nothing Then Return False

        ' PAGEREF codes are left out of both sides, so only the other field instructions must
        ' match exactly.
        Dim targetText = GetCombinedInstrText(target)
        Dim answerText = GetCombinedInstrText(answer)

        If Not targetText.Equals(answerText) Then Return False


        ' Item paragraphs start one paragraph after target, not at target itself.
        Dim targetList = GetSakuinParagraphs(target)
        Dim answerList = GetSakuinParagraphs(answer)

        ' An empty work list fails even when the answer list is also empty.
        If targetList.Count = 0 Then Return False
        If targetList.Count <> answerList.Count Then Return False

        For i = 0 To targetList.Count - 1

            Dim tp As Paragraph = targetList(i)
            Dim tpp As ParagraphProperties = tp.ParagraphProperties
            Dim tmrp As ParagraphMarkRunProperties = tpp?.ParagraphMarkRunProperties
            ' A work paragraph with no properties or no paragraph mark run properties fails
            ' outright.
            If tmrp Is Nothing Then Return False

            Dim ap As Paragraph = answerList(i)
            Dim app As ParagraphProperties = ap.ParagraphProperties
            Dim amrp As ParagraphMarkRunProperties = app.ParagraphMarkRunProperties

            If Not Me.IsSameVal_OpenXmlLeafElement(tmrp.GetFirstChild(Of Bold), amrp.GetFirstChild(Of Bold)) Then Return False
            If Not Me.IsSameVal_OpenXmlLeafElement(tmrp.GetFirstChild(Of BoldComplexScript), amrp.GetFirstChild(Of BoldComplexScript)) Then Return False
            If Not Me.IsSameVal_OpenXmlLeafElement(tmrp.GetFirstChild(Of Caps), amrp.GetFirstChild(Of Caps)) Then Return False
            If Not Me.IsSameVal_OpenXmlLeafElement(tmrp.GetFirstChild(Of SmallCaps), amrp.GetFirstChild(Of SmallCaps)) Then Return False
            If Not Me.IsSameVal_OpenXmlLeafElement(tmrp.GetFirstChild(Of FontSize), amrp.GetFirstChild(Of FontSize)) Then Return False
            ' Besides the five single checks, the mark run properties must serialize to identical
            ' XML, so any extra child element also causes a failure.
            If Not tmrp.InnerXml.Equals(amrp.InnerXml) Then Return False
            If Not IsSameTabs(tpp.Tabs, app.Tabs) Then Return False

            ' String.Equals is used so that two Nothing texts count as equal.
            If Not String.Equals(GetText(tp), GetText(ap)) Then Return False

        Next

        Dim styleWork As Style = Me.WorkDocument.GetStyleByName(StyleName)

        If styleWork Is Nothing Then Return False

        Dim answerStyle As Style = Me.AnswerDocument.GetStyleByName(StyleName)

        ' Only the style's paragraph properties are compared, as serialized XML; run properties of
        ' the style are not checked.
        If Not answerStyle.StyleParagraphProperties.InnerXml.Equals(styleWork.StyleParagraphProperties.InnerXml) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' ドキュメントノードからInstrTextを取得する
    ''' </summary>
    Private Function GetCombinedInstrText(ByVal rootNode As OpenXmlElement) As String
        Dim fieldCodes = rootNode.Descendants(Of FieldCode)()

        Dim builder As New StringBuilder()

        For Each instr As FieldCode In fieldCodes
            ' Each code containing PAGEREF anywhere is skipped; the rest are joined in document
            ' order with no separator, e.g. codes " INDEX " and " PAGEREF a " give " INDEX ".
            If Not instr.InnerText.Contains("PAGEREF") Then builder.Append(instr.InnerText)
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' 索引項目の段落のリストを取得する
    ''' </summary>
    ''' <param name="startParagraph">検索開始段落</param>
    ''' <returns>段落のリスト</returns>
    Private Function GetSakuinParagraphs(ByVal startParagraph As Paragraph) As IEnumerable(Of Paragraph)

        Dim result As New List(Of Paragraph)

        Dim currentParagraph = startParagraph.NextSibling(Of Paragraph)

        ' Collection stops at the first paragraph that has no Text descendant, or whose first
        ' FieldChar is an end marker; that stopping paragraph is not included.
        Do Until (currentParagraph.Descendants(Of Text).FirstOrDefault Is Nothing) OrElse _
            ((currentParagraph.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing) AndAlso (currentParagraph.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.[End]))

            result.Add(currentParagraph)
            currentParagraph = currentParagraph.NextSibling(Of Paragraph)

        Loop

        Return result
    End Function

    ''' <summary>
    ''' TABプロパティが等しいか判定する
    ''' </summary>
    ''' <param name="work">WorkDocument側</param>
    ''' <param name="answer">AnswerDocument側</param>
    ''' <returns>TABプロパティが等しい場合はTrueを返す</returns>
    Private Function IsSameTabs(ByVal work As Tabs, ByVal answer As Tabs) As Boolean

        ' Both Nothing gives True; exactly one Nothing gives False.
        If work Is Nothing OrElse answer Is Nothing Then Return work Is answer

        Dim workTabStopList = work.Elements(Of TabStop)()
        Dim answerTabStopList = answer.Elements(Of TabStop)()

        ' Tab stops are paired by position in the list, so the same stops in a different order do
        ' not match.
        If workTabStopList.Count <> answerTabStopList.Count Then Return False

        For i = 0 To workTabStopList.Count - 1

            Dim workTabStop = workTabStopList(i)
            Dim answerTabStop = answerTabStopList(i)

            ' Only alignment (Val) and leader are compared; the tab stop position is not part of
            ' the check.
            If Not Me.IsSameVal_OpenXmlSimpleType(workTabStop.Val, answerTabStop.Val, Nothing) Then Return False

            If Not Me.IsSameVal_OpenXmlSimpleType(workTabStop.Leader, answerTabStop.Leader, Nothing) Then Return False

        Next

        Return True
    End Function

End Class

''' <summary>
''' タスク4-1-3
''' </summary>
Public Class Verifier4_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Heading text; its next paragraph is the first hyperlinked item.
    ''' </summary>
    Private Const MokujiText As String = "画像の一覧"

    Protected Overrides Function VerifyInner() As Boolean

        Dim target = Me.WorkDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)
        Dim answer = Me.AnswerDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)

        If target Is Nothing Then
            Return False
        End If

        ' Hyperlinkを含む段落のリストを求める
        Dim targetList = GetMokujiParagraphs(target)
        ' Unlike Verifier4_1_2, the lists here begin at the paragraph right after the heading.
        Dim answerList = GetMokujiParagraphs(answer)

        ' When both lists are empty, the loop is skipped and the check passes.
        If targetList.Count <> answerList.Count Then Return False

        For i = 0 To targetList.Count - 1

            Dim tp As Paragraph = targetList(i)
            Dim tpp As ParagraphProperties = tp.ParagraphProperties
            Dim tmrp As ParagraphMarkRunProperties = tpp?.ParagraphMarkRunProperties
            If tmrp Is Nothing Then Return False

            Dim ap As Paragraph = answerList(i)
            Dim app As ParagraphProperties = ap.ParagraphProperties
            Dim amrp As ParagraphMarkRunProperties = app.ParagraphMarkRunProperties

            If Not Me.IsSameVal_OpenXmlLeafElement(tmrp.GetFirstChild(Of Bold), amrp.GetFirstChild(Of Bold)) Then Return False
            If Not Me.IsSameVal_OpenXmlLeafElement(tmrp.GetFirstChild(Of BoldComplexScript), amrp.GetFirstChild(Of BoldComplexScript)) Then Return False
            If Not Me.IsSameVal_OpenXmlLeafElement(tmrp.GetFirstChild(Of Caps), amrp.GetFirstChild(Of Caps)) Then Return False
            If Not Me.IsSameVal_OpenXmlLeafElement(tmrp.GetFirstChild(Of SmallCaps), amrp.GetFirstChild(Of SmallCaps)) Then Return False
            If Not Me.IsSameVal_OpenXmlLeafElement(tmrp.GetFirstChild(Of FontSize), amrp.GetFirstChild(Of FontSize)) Then Return False
            ' No whole-XML comparison is made here, so mark properties beyond the five checked
            ' ones may differ.
            If Not IsSameTabs(tpp.Tabs, app.Tabs) Then Return False

            ' Only the text of the first Hyperlink child is compared; text outside it, such as a
            ' trailing page number, is ignored.
            Dim textLinkWork = Me.GetText(tp.GetFirstChild(Of Hyperlink))
            Dim textLinkAnswer = Me.GetText(ap.GetFirstChild(Of Hyperlink))

            If Not textLinkWork.Equals(textLinkAnswer) Then Return False

        Next

        Return True
    End Function

    ''' <summary>
    ''' 目次項目の段落リストを求める
    ''' </summary>
    ''' <param name="startParagraph">検索を開始する段落</param>
    ''' <returns>目次項目の段落リスト(startParagraphを含む)</returns>
    Private Function GetMokujiParagraphs(ByVal startParagraph As Paragraph) As IEnumerable(Of Paragraph)

        Dim result As New List(Of Paragraph)

        Dim currentParagraph = startParagraph

        ' GetFirstChild looks only at direct children, so a paragraph whose hyperlink is nested
        ' deeper ends the list.
        Do While currentParagraph.GetFirstChild(Of Hyperlink)() IsNot Nothing
            result.Add(currentParagraph)
            currentParagraph = currentParagraph.NextSibling(Of Paragraph)
        Loop

        Return result
    End Function

    ''' <summary>
    ''' TABプロパティが等しいか判定する
    ''' </summary>
    ''' <param name="work">WorkDocument側</param>
    ''' <param name="answer">AnswerDocument側</param>
    ''' <returns>TABプロパティが等しい場合はTrueを返す</returns>
    Private Function IsSameTabs(ByVal work As Tabs, ByVal answer As Tabs) As Boolean

        If work Is Nothing OrElse answer Is Nothing Then Return work Is answer

        Dim workTabStopList = work.Elements(Of TabStop)()
        Dim answerTabStopList = answer.Elements(Of TabStop)()

        If workTabStopList.Count <> answerTabStopList.Count Then Return False

        For i = 0 To workTabStopList.Count - 1

            Dim workTabStop = workTabStopList(i)
            Dim answerTabStop = answerTabStopList(i)

            If Not Me.IsSameVal_OpenXmlSimpleType(workTabStop.Val, answerTabStop.Val, Nothing) Then Return False

            If Not Me.IsSameVal_OpenXmlSimpleType(workTabStop.Leader, answerTabStop.Leader, Nothing) Then Return False

        Next

        Return True
    End Function
End Class

''' <summary>
''' タスク4-1-4
''' </summary>
Public Class Verifier4_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The run text must equal this value exactly, with the whole word in a single Text element.
    ''' </summary>
    Private Const TargetRunText As String = "Salep"

    Protected Overrides Function VerifyInner() As Boolean

        ' Only the first paragraph returned is searched for the run.
        Dim targetList = Me.WorkDocument.GetParagraphs(TargetRunText, True, False, True)
        Dim targetRuns = targetList(0).Descendants(Of Run)()

        ' A run qualifies only if its first direct Text element matches, so a word split across
        ' several runs is not found.
        Dim workRun = targetRuns.Where(Function(r) r.Elements(Of Text).FirstOrDefault IsNot Nothing AndAlso TargetRunText.Equals(r.Elements(Of Text).FirstOrDefault.Text)).FirstOrDefault
        If workRun Is Nothing Then Return False

        ' 言語
        Dim workLanguage As Languages = workRun.Descendants(Of Languages)().FirstOrDefault
        ' Languages is taken from anywhere under the run, in practice its run properties; a run
        ' with no language setting fails.
        If workLanguage Is Nothing Then Return False

        ' 回答ファイル側は"tr-TR"という文字列値なので、マニュアルで比較
        If Not "tr-TR".Equals(workLanguage.Val?.Value) Then Return False

        ' Reached only when Val equals the fixed culture string; EastAsia and Bidi on the same
        ' element are not checked, and the answer document is never read.
        Return True
    End Function
End Class
