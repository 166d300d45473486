' Verifies the field-built list after the paragraph containing SakuinText by comparing the work
' document with the answer document. The combined field instructions of the start paragraph must
' match, ignoring PAGEREF codes. GetSakuinParagraphs then gathers the entry paragraphs in each
' document, and their counts must match. Each pair is compared by paragraph mark properties, by
' tab stop alignments through IsSameTabs, and by text through GetText, and any mismatch returns
' False at once.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Text

Public Class Verifier5_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const SakuinText As String = "記事協力：日経BP Investment Institute"


    Protected Overrides Function VerifyInner() As Boolean
        '■ Check
        '・フィールドとして正しく挿入されていることを確認する（フィールドが見つかり次第、反応すること）
        '・INDEXオプションを見る
        '・正解=メモリ

        '見出し段落一つ進める
        Dim workSakuinStartParagaph As Paragraph = Me.WorkDocument.GetParagraph(SakuinText, True, False, True).NextSibling(Of Paragraph)
        ' This is not checked for Nothing; the answer document is assumed to contain the same
        ' anchor and a following paragraph.
        Dim answerSakuinStartParagaph As Paragraph = Me.AnswerDocument.GetParagraph(SakuinText, True, False, True).NextSibling(Of Paragraph)

        If workSakuinStartParagaph Is Nothing Then
            '目次の項目がない場合
            Return False
        End If

        'instrが同じかチェックする（PAGEREFフィールドの指定を除去して見る）
        Dim workCombinedInstrString As String = Me.GetCombinedInstrText(workSakuinStartParagaph)
        Dim answerCombinedInstrString As String = Me.GetCombinedInstrText(answerSakuinStartParagaph)
        ' Only field codes inside the start paragraph itself are combined, and the comparison is
        ' exact, so spacing and switch order in the instruction must match the answer.
        If Not workCombinedInstrString.Equals(answerCombinedInstrString) Then
            Return False
        End If

        '正解Normal
        Dim workSakuinParagraphs As IEnumerable(Of Paragraph) = Me.GetSakuinParagraphs(workSakuinStartParagaph)
        Dim answerSakuinParagraphs As IEnumerable(Of Paragraph) = Me.GetSakuinParagraphs(answerSakuinStartParagaph)
        ' A work document with no entry paragraphs fails even if the answer also has none.
        If workSakuinParagraphs.Count = 0 Then
            'nomalの場合は１回置換以上なので０回目の場合はダメ
            Return False
        End If
        If workSakuinParagraphs.Count <> answerSakuinParagraphs.Count Then
            '段落数が一致しない場合
            Return False
        End If

        'y1-n1 の範囲で調べる（複数の索引語があった場合の対応）
        For i = 0 To workSakuinParagraphs.Count - 1

            Dim workPhra As Paragraph = workSakuinParagraphs.ElementAtOrDefault(i)
            Dim workPhraPro As ParagraphProperties = workPhra.ParagraphProperties

            Dim answerPhra As Paragraph = answerSakuinParagraphs.ElementAtOrDefault(i)
            Dim answerPhraPro As ParagraphProperties = answerPhra.ParagraphProperties

            'ParagraphPropertiesルーツの調査 

            'ParagraphMarkのルーツも完全な固定
            Dim Work_parapromark As ParagraphMarkRunProperties = workPhraPro.ParagraphMarkRunProperties
            ' Each property below is compared with the answer paragraph's rather than with a fixed
            ' value. GetFirstChild looks only at direct children of the paragraph mark properties,
            ' and both paragraphs must have these properties.
            Dim anser_parapromark As ParagraphMarkRunProperties = answerPhraPro.ParagraphMarkRunProperties

            '変更のない項目チェック
            If Not Me.IsSameVal_OpenXmlLeafElement(Of Bold)(Work_parapromark.GetFirstChild(Of Bold)(), anser_parapromark.GetFirstChild(Of Bold)()) Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlLeafElement(Of BoldComplexScript)(Work_parapromark.GetFirstChild(Of BoldComplexScript)(), anser_parapromark.GetFirstChild(Of BoldComplexScript)()) Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlLeafElement(Of Caps)(Work_parapromark.GetFirstChild(Of Caps)(), anser_parapromark.GetFirstChild(Of Caps)()) Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlLeafElement(Of SmallCaps)(Work_parapromark.GetFirstChild(Of SmallCaps)(), anser_parapromark.GetFirstChild(Of SmallCaps)()) Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlLeafElement(Of FontSize)(Work_parapromark.GetFirstChild(Of FontSize)(), anser_parapromark.GetFirstChild(Of FontSize)()) Then
                Return False
            End If
            'タブ確認
            If Not Me.IsSameTabs(workPhraPro.Tabs, answerPhraPro.Tabs) Then
                Return False
            End If

            '本文確認
            If Not String.Equals(Me.GetText(workPhra), Me.GetText(answerPhra)) Then
                ' Shared String.Equals is ordinal and case-sensitive.
                Return False
            End If

        Next

        'すべてのチェックがパスした場合
        Return True

    End Function

    ''' <summary>
    ''' Appends the text of every FieldCode under rootNode in document order with no separator, and
    ''' drops any whole code whose text contains PAGEREF (case-sensitive). For example, codes "A", "
    ''' PAGEREF x " and "B" give "AB".
    ''' </summary>
    Private Function GetCombinedInstrText(rootNode As OpenXmlElement) As String

        Dim fieldCodes As IEnumerable(Of FieldCode) = rootNode.Descendants(Of FieldCode)()
        Dim sb As New StringBuilder()

        For Each c As FieldCode In fieldCodes
            If Not c.InnerText.Contains("PAGEREF") Then
                sb.Append(c.InnerText)
            End If
        Next

        Return sb.ToString()

    End Function

    '索引だけを抽出する処理
    Private Function GetSakuinParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)

        ' Starts one paragraph past startParagraph, so entries begin two paragraphs after the
        ' anchor. A paragraph is kept while it has no Text descendant or its first FieldChar is an
        ' End. For following paragraphs [no text], [text with first FieldChar End], [plain text],
        ' the first two are collected and the loop stops at the third.
        Dim result As New List(Of Paragraph)()
        Dim current As Paragraph = startParagraph

        'テキストのない段落、または最初のフィールド文字がフィールド終了の段落が続く間を索引とする
        current = current.NextSibling(Of Paragraph)()
        While (current.Descendants(Of Text)().FirstOrDefault() Is Nothing) OrElse ((current.Descendants(Of FieldChar)().FirstOrDefault() IsNot Nothing) AndAlso current.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.End)
            result.Add(current)
            current = current.NextSibling(Of Paragraph)()
        End While

        Return result

    End Function

    ''' <summary>
    ''' Works like the Verifier5_2_3 version, except that only each tab stop's Val is compared;
    ''' Leader is not.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean

        If (work Is Nothing) AndAlso (answer Is Nothing) Then
            Return True
        End If

        Dim wTabStops As IEnumerable(Of TabStop) = work.Elements(Of TabStop)()
        Dim aTabStops As IEnumerable(Of TabStop) = answer.Elements(Of TabStop)()

        If wTabStops.Count() <> aTabStops.Count() Then
            Return False
        Else
            '内容がすべて一致しているか
            For i = 0 To wTabStops.Count() - 1
                Dim wTabStop = wTabStops.ElementAtOrDefault(i)
                Dim aTabStop = aTabStops.ElementAtOrDefault(i)

                If Not Me.IsSameVal_OpenXmlSimpleType(wTabStop.Val, aTabStop.Val, Nothing) Then
                    Return False
                End If

            Next
            '全てのチェックがパスしている場合
            Return True
        End If

    End Function

End Class
