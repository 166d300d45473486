' Checks that the heading 1 and heading 2 style definitions in the work document match the answer
' document. IsValidStyle1 requires the style to be marked as a primary style and compares its
' paragraph and run property XML with the answer's. IsValidStyle2 first compares basedOn, next
' style, UI priority and unhideWhenUsed through the inherited leaf-element helper, then makes the
' same property XML comparison. VerifyInner runs both helpers on each style and stops at the first
' failure, so the numbered checklist it lists is enforced only through equality with the answer,
' not setting by setting.
Imports System

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Spreadsheet

Imports Zalrovan.Mos.Mos2019.Core


''' <summary>
''' 問題「6-1」の検証を行う機能を提供します。
''' </summary>
Public Class Verifier5_6_1
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        '作業フォルダ内「家庭菜園のすすめ.docx」の（ヘッダーのある）スタイルが標準テンプレート状態のままであることも検査する。
        '作業「問題文書１.docx」の検証(作業・解答統合）
        '1.スタイル：見出し1が作業と解答フォルダ内でそれぞれ「段落にて改ページ」、「次の段落と分離しない」チェックボックスが入っていること。
        '2.スタイル：見出し2 が作業と解答フォルダ内でそれぞれ「蛍光ペンの色：指定なし」「フォントの色：赤」が設定されていること。
        '3.スタイル：見出し2 が作業と解答フォルダ内でそれぞれ「太字」が設定されていること。[MS03-016]
        '4.スタイル：見出し2 が作業と解答フォルダ内でそれぞれ「フォントサイズ：14」が設定されていること。
        '5.スタイル：見出し2 が作業と解答フォルダ内でそれぞれ「取り消し線・二重取り消し線・上付き・下付き・すべて大文字・小さい英字」が設定されていること。
        '6.スタイル：見出し2 が作業と解答フォルダ内でそれぞれ「左：4字」字下げとハンギング字下げを設定していないこと。
        '7.スタイル：見出し2 が作業と解答フォルダ内でそれぞれ「最初の行：3字」字下げとハンギング字下げを設定していないこと。
        '8.スタイル：見出し2 が作業と解答フォルダ内でそれぞれ「次のスタイルを自動的に更新する」チェックが入っていないこと。

        '1.スタイル：見出し1が作業と解答フォルダ内でそれぞれ「段落にて改ページ」、「次の段落と分離しない」チェックボックスが入っていること。
        '-------------------------------------------------------------------------------------------

        If Me.IsValidStyle1("heading 1") = False Then Return False
        ' heading 1 also goes through IsValidStyle2, so its basedOn, next style, priority and
        ' unhideWhenUsed must match the answer as well.
        If Me.IsValidStyle2("heading 1") = False Then Return False

        If Me.IsValidStyle1("heading 2") = False Then Return False
        If Me.IsValidStyle2("heading 2") = False Then Return False

        Return True

    End Function

    ''' <summary>
    ''' 見出し－スタイル検証を行います。
    ''' </summary>
    ''' <param name="StyleName">スタイル</param>
    ''' <returns>検証結果</returns>
    Private Function IsValidStyle1(StyleName As String) As Boolean

        ' Looked up by the name passed in, e.g. "heading 1"; a work document without that style
        ' fails.
        Dim targetStyle = Me.WorkDocument.GetStyleByName(StyleName)
        If targetStyle Is Nothing Then Return False

        '解答フォルダの対象ドキュメントから対象のスタイルを取得
        Dim targetAnswerStyle = Me.AnswerDocument.GetStyleByName(StyleName)

        '-------------------------------------------------------------------------------------------
        '1.スタイルのチェック 
        '-------------------------------------------------------------------------------------------

        'スタイルギャラリーに表示する設定のチェック
        If targetStyle.PrimaryStyle Is Nothing Then Return False

        ' OuterXml is compared as a string, so child order, attributes and every element must
        ' match; a work pPr with <w:keepNext/><w:pageBreakBefore/> fails against an answer holding
        ' only <w:keepNext/>.
        If targetStyle.StyleParagraphProperties.OuterXml.Equals(targetAnswerStyle.StyleParagraphProperties.OuterXml) = False Then Return False
        ' Run properties must match the same way, e.g. a 14-point size appears as <w:sz
        ' w:val="28"/> in half-points and must be identical on both sides.
        If targetStyle.StyleRunProperties.OuterXml.Equals(targetAnswerStyle.StyleRunProperties.OuterXml) = False Then Return False
        '-------------------------------------------------------------------------------------------

        Return True

    End Function

    ''' <summary>
    ''' 見出し－スタイル検証を行います。
    ''' </summary>
    ''' <param name="StyleName">スタイル</param>
    ''' <returns>検証結果</returns>
    Private Function IsValidStyle2(StyleName As String) As Boolean

        Dim targetStyle = Me.WorkDocument.GetStyleByName(StyleName)
        If targetStyle Is Nothing Then Return False

        '解答フォルダの対象ドキュメントから対象のスタイルを取得
        Dim targetAnswerStyle = Me.AnswerDocument.GetStyleByName(StyleName)

        '-------------------------------------------------------------------------------------------
        '2.スタイルのチェック 
        '-------------------------------------------------------------------------------------------

        '基準にするスタイル
        If Me.IsSameVal_OpenXmlLeafElement(Of BasedOn)(targetStyle.BasedOn, targetAnswerStyle.BasedOn) = False Then Return False

        '次のスタイル
        If Me.IsSameVal_OpenXmlLeafElement(Of NextParagraphStyle)(targetStyle.NextParagraphStyle, targetAnswerStyle.NextParagraphStyle) = False Then Return False

        '優先度
        If Me.IsSameVal_OpenXmlLeafElement(Of UIPriority)(targetStyle.UIPriority, targetAnswerStyle.UIPriority) = False Then Return False

        '使用時に表示する
        If Me.IsSameVal_OpenXmlLeafElement(Of UnhideWhenUsed)(targetStyle.UnhideWhenUsed, targetAnswerStyle.UnhideWhenUsed) = False Then Return False

        '-------------------------------------------------------------------------------------------
        '3.書式スタイルのチェック
        '-------------------------------------------------------------------------------------------

        '赤　　　　　　　　　　　　　　　　　　　　　　　'<w:color w:val="FF0000"/>
        '太字　　　　　　　　　　　　　　　　　　　　　　<w:b/><w:bCs/>
        'すべて大文字　　　　　　　　　　　　　　　　　　<w:caps/>
        '余白　　　　　　　　　　　　　　　　　　　　　　w:ind w:left="0" w:hanging="0"
        '方向　　　　　　　　　　　　　　　　　　　　　　w:ind w:firstLine="0”
        'フォントの色：赤　　　　　　　　　　　　　　　　<w:color w:val="FF0000"/>

        If targetStyle.StyleParagraphProperties.OuterXml.Equals(targetAnswerStyle.StyleParagraphProperties.OuterXml) = False Then Return False
        ' The checklist above is covered by this whole-XML equality rather than by individual
        ' tests: red text passes only if the answer's rPr holds the same <w:color w:val="FF0000"/>
        ' in the same position.
        If targetStyle.StyleRunProperties.OuterXml.Equals(targetAnswerStyle.StyleRunProperties.OuterXml) = False Then Return False
        '-------------------------------------------------------------------------------------------

        Return True

    End Function

End Class
