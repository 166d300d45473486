' Holds two graders. Verifier2_3_1 passes when the work document's settings part contains an
' autoHyphenation element. Verifier2_3_2 compares the theme font scheme with the answer document.
' It checks the scheme name first, then the Latin and East Asian typefaces of the major font, then
' those of the minor font. Every comparison returns False at the first difference.
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' タスク2-3-1 検証クラス
''' </summary>
Public Class Verifier2_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 属性名
    ''' </summary>
    Private Const ATName As String = "autoHyphenation"

    ''' <summary>
    ''' 検証処理を行います。
    ''' </summary>
    ''' <returns> 検証結果を返します（TRUE:正解/FALSE:不正解）</returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' =================================================================================
        ' 設定項目の存在を検証する
        ' =================================================================================
        ' 文書の設定情報を取得する
        Dim Settings As Settings = WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings

        ' 文書の設定に「ハイフネーション」が存在しない場合、「不正解」
        Dim AutoHyphenation = Settings.Elements(Of AutoHyphenation)().FirstOrDefault()
        ' Only the presence of the element is tested. Its value attribute is never read.
        If AutoHyphenation Is Nothing Then Return False

        ' The pass result depends only on the autoHyphenation element being found.
        Return True
    End Function

End Class

''' <summary>
''' タスク2-3-2 検証クラス
''' </summary>
Public Class Verifier2_3_2
    Inherits AbstractWordprocessingDocumentVerifier


    ''' <summary>
    ''' 検証処理を行います。
    ''' </summary>
    ''' <returns> 検証結果を返します（TRUE:正解/FALSE:不正解）</returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' 文書テーマを取得する
        Dim Theme = WorkDocument.Document.MainDocumentPart.ThemePart.Theme
        ' A theme part with no Theme root fails, since there is no font scheme to compare.
        If Theme Is Nothing Then Return False

        Dim ThemeElements = Theme.ThemeElements
        ' The font scheme lives under ThemeElements, so a theme without them cannot match.
        If ThemeElements Is Nothing Then Return False

        ' The answer document's theme elements are the reference for every comparison that
        ' follows.
        Dim AThemeElements = AnswerDocument.Document.MainDocumentPart.ThemePart.Theme.ThemeElements

        ' The scheme name is compared first. A different theme font set therefore fails before any
        ' typeface is inspected.
        Dim FontScheme As FontScheme = ThemeElements.FontScheme

        ' テーマ:フォントスキームを取得する
        Dim AnswerFontScheme As FontScheme = AThemeElements.FontScheme

        ' フォントスキームの名前を検証
        If Not Me.IsSameVal_OpenXmlSimpleType(FontScheme.Name, AnswerFontScheme.Name, Nothing) Then Return False

        ' FontSchemeのメジャーフォントを検証
        Dim MajorFont As MajorFont = FontScheme.MajorFont
        ' In DrawingML the major font is the heading font. Its Latin typeface and then its East
        ' Asian typeface are each compared with the answer's through IsSameValue.
        Dim AMajorFont As MajorFont = AnswerFontScheme.MajorFont
        ' メジャーフォントの存在を検証する。存在しない場合「不正解」
        If MajorFont Is Nothing Then Return False

        '  メジャーフォント・Latin使用するフォントの名前を検証
        If Not Me.IsSameValue(MajorFont.LatinFont.Typeface, AMajorFont.LatinFont.Typeface) Then Return False

        '  メジャーフォント・EastAsian使用するフォントの名前を検証
        If Not Me.IsSameValue(MajorFont.EastAsianFont.Typeface, AMajorFont.EastAsianFont.Typeface) Then Return False

        ' FontSchemeのマイナーフォント
        Dim MinorFont As MinorFont = FontScheme.MinorFont
        ' The minor font, the body-text font, is checked in the same order: presence first, then
        ' Latin, then East Asian.
        Dim AMinorFont As MinorFont = AnswerFontScheme.MinorFont
        ' マイナーフォントの存在を検証する。存在しない場合「不正解」
        If MinorFont Is Nothing Then Return False

        ' マイナーフォント・Latin使用するフォントの名前を検証
        If Not Me.IsSameValue(MinorFont.LatinFont.Typeface, AMinorFont.LatinFont.Typeface) Then Return False

        ' マイナーフォント・EastAsian使用するフォントの名前を検証
        If Not Me.IsSameValue(MinorFont.EastAsianFont.Typeface, AMinorFont.EastAsianFont.Typeface) Then Return False

        ' Reached only when the scheme name and all four typefaces match the answer.
        Return True

    End Function

End Class
