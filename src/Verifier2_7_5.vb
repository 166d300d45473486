' Checks an index task: the paragraph right after the 索引 paragraph must hold the same field
' instructions as in the answer document, and the entries that follow must match the answer
' paragraph for paragraph. GetCombinedInstrText joins all FieldCode text under a paragraph except
' PAGEREF codes. GetSakuinParagraphs collects the entry paragraphs after the field paragraph until
' a stopping paragraph, and IsSameTabs compares tab stops. Each entry pair is compared on
' paragraph-mark formatting, tab stops and text, in that order.
Imports System.Text
Imports Zalrovan.Mos.Mos2019.Core
Imports Zalrovan.Mos.Mos2019.Core.EnumerableExtensions
Imports Zalrovan.Mos.Mos2019.Core.OpenXmlExtensions
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 索引が作成されていること
'''     「索引」の段落が、作成される索引が始まる段落と書式が異なっていること
'''     「索引」の段落の直後の段落が自動作成される索引になっていること
''' </summary>
Public Class Verifier2_7_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const SakuinText As String = "索引"

    Protected Overrides Function VerifyInner() As Boolean
        '3．索引の段落
        '「索引」の段落の直後の段落が自動作成される索引であればOK
        Dim workSakuinPara As Paragraph = WorkDocument.GetParagraph(SakuinText, False, False, True)?.NextSibling(Of Paragraph)
        ' The answer side has no ?., so the answer document must contain the heading and a
        ' paragraph after it.
        Dim answerSakuinPara As Paragraph = AnswerDocument.GetParagraph(SakuinText, False, False, True).NextSibling(Of Paragraph)
        '直後に段落があるか
        If workSakuinPara Is Nothing Then
            Return False
        End If

        ' Both sides pass through the same filter and are joined without separators, so the
        ' comparison is on the remaining instruction text as one string.
        Dim workInstrText As String = GetCombinedInstrText(workSakuinPara)
        Dim answerInstrText As String = GetCombinedInstrText(answerSakuinPara)
        '回答に想定されるフィールドコードと一致しないならNG
        If Not workInstrText.Equals(answerInstrText) Then
            Return False
        End If

        '索引項目用段落群
        Dim workSakuinParas As IEnumerable(Of Paragraph) = GetSakuinParagraphs(workSakuinPara)
        Dim answerSakuinParas As IEnumerable(Of Paragraph) = GetSakuinParagraphs(answerSakuinPara)
        '作成された索引がないならば0件となるので、この場合NG
        If workSakuinParas.Count = 0 Then
            Return False
        End If
        '段落の数が異なっているならば違う索引を指定しているのでNG
        If Not workSakuinParas.Count = answerSakuinParas.Count Then
            Return False
        End If

        ' Entries are paired by position; the counts are already equal, so indexing both lists
        ' stays in range.
        For i As Integer = 0 To workSakuinParas.Count - 1
            '段落マーク書式、タブが異なっているならばNG
            Dim workPara As Paragraph = workSakuinParas(i)
            Dim workParagraphProperties As ParagraphProperties = workPara.ParagraphProperties
            ' Missing ParagraphProperties or missing mark run properties become an empty set, so
            ' two paragraphs that both lack them compare equal.
            Dim workMarkProper As ParagraphMarkRunProperties = If(workParagraphProperties?.ParagraphMarkRunProperties, New ParagraphMarkRunProperties())
            Dim answerPara As Paragraph = answerSakuinParas(i)
            Dim answerParagraphProperties As ParagraphProperties = answerPara.ParagraphProperties
            Dim answerMarkProper As ParagraphMarkRunProperties = If(answerParagraphProperties?.ParagraphMarkRunProperties, New ParagraphMarkRunProperties())
            ' Bold, BoldComplexScript, Caps, SmallCaps and FontSize are compared element by
            ' element before the whole mark is compared.
            If Not IsSameVal_OpenXmlLeafElement(Of Bold)(workMarkProper.GetFirstChild(Of Bold), answerMarkProper.GetFirstChild(Of Bold)) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlLeafElement(Of BoldComplexScript)(workMarkProper.GetFirstChild(Of BoldComplexScript), answerMarkProper.GetFirstChild(Of BoldComplexScript)) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlLeafElement(Of Caps)(workMarkProper.GetFirstChild(Of Caps), answerMarkProper.GetFirstChild(Of Caps)) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlLeafElement(Of SmallCaps)(workMarkProper.GetFirstChild(Of SmallCaps), answerMarkProper.GetFirstChild(Of SmallCaps)) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlLeafElement(Of FontSize)(workMarkProper.GetFirstChild(Of FontSize), answerMarkProper.GetFirstChild(Of FontSize)) Then
                Return False
            End If
            ' The whole mark XML must then match as a string, which also covers any other property
            ' and any difference in child order or attribute text.
            If Not workMarkProper.InnerXml.Equals(answerMarkProper.InnerXml) Then
                Return False
            End If
            ' Tabs come from the paragraph properties, not the mark, and Nothing is passed through
            ' when the properties are absent.
            If Not IsSameTabs(workParagraphProperties?.Tabs, answerParagraphProperties?.Tabs) Then
                Return False
            End If
            '段落中のテキスト要素が異なっているならばNG
            If Not String.Equals(GetText(workPara), GetText(answerPara)) Then
                Return False
            End If
        Next

        Return True
    End Function

    '指定要素以下の「PAGEREF」以外のFieldCode要素の値をすべて取得変数に代入する
    Private Function GetCombinedInstrText(rootNode As OpenXmlElement) As String
        Dim fieldCodes As IEnumerable(Of FieldCode) = rootNode.Descendants(Of FieldCode)
        Dim builder As New StringBuilder
        For Each field As FieldCode In fieldCodes
            '"PAGEREF TOKYO \h"などの要素がある場合、飛び先が書類ごとに変わるのでNG
            If Not field.InnerText.Contains("PAGEREF") Then
                builder.Append(field.InnerText)
            End If
        Next
        Return builder.ToString
    End Function

    '「索引」段落の直後から「索引項目用」段落の取得
    Private Function GetSakuinParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        Dim returnList As New List(Of Paragraph)
        Dim para As Paragraph = startParagraph
        ' Collection starts after the field paragraph, so the paragraph holding the field
        ' instruction is not itself an entry.
        para = para.NextSibling(Of Paragraph)
        '別の目次・索引が開始(Field()という値を取得可能な状態){(目次・索引)の場合}が見つかる、もしくは最後まで見ても{Field()}がない場合はnothingになるので、件数は合ってない
        While Not (para.Descendants(Of Text).FirstOrDefault Is Nothing OrElse
                (para.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso para.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.[End]))
            ' The loop stops at the first paragraph with no Text descendant, or at one whose first
            ' FieldChar is an End. With entries A and B followed by the field's closing paragraph,
            ' two entries are returned.
            returnList.Add(para)
            para = para.NextSibling(Of Paragraph)
        End While

        Return returnList
    End Function

    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean
        ' Returns True when both sides lack tabs, and False when only one side does.
        If work Is Nothing And answer Is Nothing Then
            Return True
        End If
        If work Is Nothing Or answer Is Nothing Then
            Return False
        End If

        Dim workTabs As IEnumerable(Of TabStop) = work.Elements(Of TabStop)
        Dim workTabsCount As Integer = workTabs.Count
        Dim answerTabs As IEnumerable(Of TabStop) = answer.Elements(Of TabStop)

        ' Tab stop counts must match before the stops are compared position by position.
        If Not workTabsCount = answerTabs.Count Then
            Return False
        End If

        For childNo As Integer = 0 To workTabsCount - 1
            Dim workTab As TabStop = workTabs.ElementAtOrDefault(childNo)
            Dim answerTab As TabStop = answerTabs.ElementAtOrDefault(childNo)

            '属性が異なっていたらNG
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopValues))(workTab.Val, answerTab.Val, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopLeaderCharValues))(workTab.Leader, answerTab.Leader, Nothing) Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
