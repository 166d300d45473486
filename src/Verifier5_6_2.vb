' Checks a single paragraph in the work document, the one found by TargetText. Its properties must
' contain pageBreakBefore, and its content must contain a lastRenderedPageBreak. Its properties
' must contain none of keepNext, keepLines, widowControl or suppressAutoHyphens. The answer
' document is not consulted.
Imports System
Imports System.Linq

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Spreadsheet

Imports Zalrovan.Mos.Mos2019.Core


''' <summary>
''' 問題「6-2」の検証を行う機能を提供します。
''' </summary>
Public Class Verifier5_6_2
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "人気の野菜"       '検索テキスト

    ''' <summary>
    ''' 問題に固有の正解検証を行います。
    ''' </summary>
    ''' <returns>検証結果</returns>
    Protected Overrides Function VerifyInner() As Boolean

        '「家庭菜園のすすめ.docx」の「人気の野菜」のページに改ページコードが設定されていることを検査する。
        '作業「家庭菜園のすすめ.docx」改ページコードの検証
        '1.作業ファイル「家庭菜園のすすめ.docx」の章「人気の野菜」の段落に「段落前で改ページする」　ｘｍｌタグ w:pageBreakBefore が設定されていること。

        '検証パラグラフの取得
        Dim targetParagraph = Me.WorkDocument.GetParagraph(TargetText, False, False, True)

        '<PageBreakBefore />     ID:null  Val:null　が設定されていること。[MS03-079]
        Dim pageBreakBeforeElement = targetParagraph.ParagraphProperties.PageBreakBefore
        'PageBreakBeforeがない場合、NG
        If pageBreakBeforeElement Is Nothing Then Return False      'PageBreakBefore　が設定されていない


        'LastRenderedPageBreakがない場合、NG
        Dim renderedPageBreak As DocumentFormat.OpenXml.Wordprocessing.LastRenderedPageBreak = targetParagraph.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.LastRenderedPageBreak).FirstOrDefault

        ' Word writes lastRenderedPageBreak where a page began when it last laid out the file, so
        ' this also requires the paragraph to have started a page in the saved layout.
        If renderedPageBreak Is Nothing Then Return False      'LastRenderedPageBreak　が設定されていない




        '条件2:（ワードと一緒に追加される要素群）を検証する

        'KeepNext・KeepLines・WidowControl・SuppressAutoHyphensが無ければOK
        Dim keepNextElement As DocumentFormat.OpenXml.Wordprocessing.KeepNext = targetParagraph.ParagraphProperties.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.KeepNext).FirstOrDefault
        ' Uses Descendants rather than direct children, so these elements also count when they sit
        ' deeper under pPr, such as inside a recorded earlier property set.
        Dim keepLinesElement As DocumentFormat.OpenXml.Wordprocessing.KeepLines = targetParagraph.ParagraphProperties.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.KeepLines).FirstOrDefault
        Dim widowControlElement As WidowControl = targetParagraph.ParagraphProperties.Descendants(Of WidowControl).FirstOrDefault
        Dim suppressAutoHyphensElement As SuppressAutoHyphens = targetParagraph.ParagraphProperties.Descendants(Of SuppressAutoHyphens).FirstOrDefault

        'いずれか１つでもあればNG
        If keepNextElement IsNot Nothing Then Return False
        If keepLinesElement IsNot Nothing Then Return False
        ' Presence alone fails, whatever the value: <w:widowControl w:val="0"/> is rejected just
        ' like <w:widowControl/>.
        If widowControlElement IsNot Nothing Then Return False
        If suppressAutoHyphensElement IsNot Nothing Then Return False


        '全ての品質基準が合格なので結果Trueを返す
        Return True

    End Function

End Class
