' Verifies the list that follows the MokujiText heading paragraph, starting from the paragraph
' after the heading in each document. IsSame_nomal gathers the consecutive paragraphs that have a
' Hyperlink child through GetMokujiParagraphs_nomal and requires exactly two in the work document.
' Each one's paragraph mark formatting is checked against fixed expectations, its tab stops
' against the answer paragraph at the same index through IsSameTabs, and its text against a fixed
' pattern for that index.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Text.RegularExpressions

Public Class Verifier5_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MokujiText As String = "表の一覧"


    Protected Overrides Function VerifyInner() As Boolean
        '■ Check
        '・フィールドとして正しく挿入されていることを確認する（フィールドが見つかり次第、反応すること）
        '・先=メモリ=Normal

        '見出し段落一つ進める
        Dim workMokujiStartParagaph As Paragraph = Me.WorkDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)

        '正解文書の目次は必ずTOC形式なので問題なし
        Dim answerMokujiStartParagaph As Paragraph = Me.AnswerDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)


        ' Only the work start paragraph is tested for Nothing; the answer is assumed to contain
        ' the heading and a following paragraph.
        If workMokujiStartParagaph Is Nothing Then
            '目次の項目がない場合
            Return False
        End If

        '作業の目次と正解の目次が全く同じかチェックする
        '正解Normal
        If Not Me.IsSame_nomal(workMokujiStartParagaph, answerMokujiStartParagaph) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Pairs work and answer paragraphs by index, so the answer list must hold at least as many
    ''' paragraphs as the work list; the first failing check returns False.
    ''' </summary>
    Private Function IsSame_nomal(workMokujiStartParagaph As Paragraph, answerMokujiStartParagaph As Paragraph) As Boolean

        Dim workMokujiParagraphs As IEnumerable(Of Paragraph) = GetMokujiParagraphs_nomal(workMokujiStartParagaph)
        Dim answerMokujiParagraphs As IEnumerable(Of Paragraph) = GetMokujiParagraphs_nomal(answerMokujiStartParagaph)
        ' The count must be exactly two, so three hyperlink paragraphs fail here even if the first
        ' two would pass.
        If workMokujiParagraphs.Count <> 2 Then
            'nomalの場合は１回置換であり、２段落であることは確定
            Return False
        End If

        For i = 0 To workMokujiParagraphs.Count - 1

            'スタイル内容は固定のため、先=メモリ=standard document
            Dim workPhra As Paragraph = workMokujiParagraphs.ElementAtOrDefault(i)
            ' Work paragraphs must carry ParagraphProperties with ParagraphMarkRunProperties and a
            ' FontSize, because these are dereferenced without checks.
            Dim workPhraPro As ParagraphProperties = workPhra.ParagraphProperties

            Dim answerPhra As Paragraph = answerMokujiParagraphs.ElementAtOrDefault(i)
            Dim answerPhraPro As ParagraphProperties = answerPhra.ParagraphProperties


            'ParagraphPropertiesルーツの調査 

            'ParagraphMarkのルーツも完全な固定
            Dim Work_parapromark As ParagraphMarkRunProperties = workPhraPro.ParagraphMarkRunProperties

            'ボールドチェック（ない）
            Dim workBold As Bold = Work_parapromark.Descendants(Of Bold).FirstOrDefault
            ' Descendants means nested elements count too, and only presence is tested, so a Bold
            ' whose Val is false still fails.
            Dim workBoldCs As BoldComplexScript = Work_parapromark.Descendants(Of BoldComplexScript).FirstOrDefault
            If workBold IsNot Nothing Then Return False
            If workBoldCs IsNot Nothing Then Return False

            'Caps(ある）
            Dim workCaps As Caps = Work_parapromark.Descendants(Of Caps).FirstOrDefault
            Dim workSmallCaps As SmallCaps = Work_parapromark.Descendants(Of SmallCaps).FirstOrDefault

            ' Caps must exist in some form; its Val is not inspected.
            If workCaps Is Nothing Then Return False
            If workSmallCaps IsNot Nothing Then Return False

            'Fontsizeはok
            Dim workFontSize As FontSize = Work_parapromark.Descendants(Of FontSize).FirstOrDefault

            ' FontSize is in half-points, so "21" means 10.5 pt; the comparison is on the string
            ' value.
            If workFontSize.Val.Value <> "21" Then
                Return False
            End If

            'タブ確認
            If Not Me.IsSameTabs(workPhraPro.Tabs, answerPhraPro.Tabs) Then
                Return False
            End If

            '本文確認
            Select Case i
                Case 0
                    ' The pattern is unanchored and matched against InnerText, which joins visible
                    ' text and field-code text with no separator. So the caption must be followed
                    ' directly by the instruction text " PAGEREF _Toc", and any bookmark suffix
                    ' after it is accepted.
                    If Not Regex.IsMatch(workPhra.InnerText, "表 1海外のおもな株式市場 PAGEREF _Toc") Then
                        Return False
                    End If
                Case 1
                    If Not Regex.IsMatch(workPhra.InnerText, "表 2国内株の取引手数料の例 PAGEREF _Toc") Then
                        Return False
                    End If
            End Select

        Next

        'すべてのチェックがパスした場合
        Return True

    End Function

    ''' <summary>
    ''' Collects paragraphs from startParagraph onward while each has a Hyperlink as a direct child.
    ''' A hyperlink nested deeper is not seen, and a start paragraph without one yields an empty
    ''' list.
    ''' </summary>
    Private Function GetMokujiParagraphs_nomal(startParagraph As Paragraph) As IEnumerable(Of Paragraph)

        Dim result As New List(Of Paragraph)()
        Dim current As Paragraph = startParagraph

        'HYPERLINKがあるパラグラフがなくなるまで行う
        While (current.GetFirstChild(Of Hyperlink)() IsNot Nothing)
            result.Add(current)
            current = current.NextSibling(Of Paragraph)()
        End While

        Return result
    End Function

    Private Function GetMokujiParagraphs_DoNotTrack(startParagraph As Paragraph) As IEnumerable(Of Paragraph)

        Dim result As New List(Of Paragraph)()
        Dim current As Paragraph = startParagraph

        'HYPERLINKがあるパラグラフがなくなるまで行う
        While (current.InnerText.Contains("HYPERLINK \l "))
            result.Add(current)
            current = current.NextSibling(Of Paragraph)()
        End While

        Return result
    End Function

    ''' <summary>
    ''' Compares tab stops in document order by Val and Leader through IsSameVal_OpenXmlSimpleType;
    ''' two absent Tabs elements count as equal.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean

        If (work Is Nothing) AndAlso (answer Is Nothing) Then
            Return True
        End If

        Dim wTabStops As IEnumerable(Of TabStop) = work.Elements(Of TabStop)()
        Dim aTabStops As IEnumerable(Of TabStop) = answer.Elements(Of TabStop)()

        ' A differing count, for example one tab stop against two, fails before any stop is
        ' compared.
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
                If Not Me.IsSameVal_OpenXmlSimpleType(wTabStop.Leader, aTabStop.Leader, Nothing) Then
                    Return False
                End If
            Next
            '全てのチェックがパスしている場合
            Return True
        End If

    End Function

End Class
