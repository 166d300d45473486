' Verifies a custom theme colour scheme by comparing the work document's theme with the answer's.
' The scheme name must match, and so must the RGB hex values of the two dark colours, the two
' light colours, the six accents, the hyperlink colour and the followed-hyperlink colour. Each
' comparison uses the base-class IsSameVal_OpenXmlSimpleType helper, and the first mismatch
' returns False.
Imports DocumentFormat.OpenXml.Drawing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier3_6_2
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_6_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    '''   総合検証を行います。
    ''' </summary>
    ''' <returns>
    '''   検証OKならtrue、NGならfalse。
    ''' </returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        'テーマをチェック
        Dim workTheme = Me.WorkDocument.Document.MainDocumentPart.ThemePart.Theme

        ' A missing theme or missing ThemeElements on the work side fails before any colour is
        ' read.
        If (workTheme Is Nothing) Then
            Return False
        End If

        Dim workThemeElements = workTheme.ThemeElements

        If (workThemeElements Is Nothing) Then
            Return False
        End If

        Dim answerTheme = Me.AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
        Dim answerThemeElements = answerTheme.ThemeElements

        'テーマ色と名前
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Name, answerThemeElements.ColorScheme.Name, Nothing)) Then
            ' The scheme name must match too, so a correct set of colours saved under a different
            ' name still fails.
            Return False
        End If

        'テキスト/背景 - 濃色1
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Dark1Color.RgbColorModelHex?.Val, answerThemeElements.ColorScheme.Dark1Color.RgbColorModelHex?.Val, Nothing)) Then
            ' For Dark1 and Light1, the null-conditional ?. passes Nothing instead of reading Val
            ' when the colour has no RgbColorModelHex child, for example when it is defined as a
            ' system colour.
            Return False
        End If

        'テキスト/背景 - 濃色2
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Dark2Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Dark2Color.RgbColorModelHex.Val, Nothing)) Then
            ' Dark2 and the slots after it are read directly as RgbColorModelHex.Val, so each is
            ' compared as an RGB hex string.
            Return False
        End If

        'テキスト/背景 - 淡色1
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Light1Color.RgbColorModelHex?.Val, answerThemeElements.ColorScheme.Light1Color.RgbColorModelHex?.Val, Nothing)) Then
            Return False
        End If

        'テキスト/背景 - 淡色2
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Light2Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Light2Color.RgbColorModelHex.Val, Nothing)) Then
            Return False
        End If

        'アクセント1
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent1Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent1Color.RgbColorModelHex.Val, Nothing)) Then
            ' Accent1 through Accent6 are compared one by one in order, and the first accent that
            ' differs ends the check.
            Return False
        End If

        'アクセント2
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent2Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent2Color.RgbColorModelHex.Val, Nothing)) Then
            Return False
        End If

        'アクセント3
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent3Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent3Color.RgbColorModelHex.Val, Nothing)) Then
            Return False
        End If

        'アクセント4
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent4Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent4Color.RgbColorModelHex.Val, Nothing)) Then
            Return False
        End If

        'アクセント5
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent5Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent5Color.RgbColorModelHex.Val, Nothing)) Then
            Return False
        End If

        'アクセント6
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent6Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent6Color.RgbColorModelHex.Val, Nothing)) Then
            Return False
        End If

        'ハイパーリンク
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Hyperlink.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Hyperlink.RgbColorModelHex.Val, Nothing)) Then
            ' The hyperlink and followed-hyperlink colours belong to the same scheme and must
            ' match as well.
            Return False
        End If

        '表示済みのハイパーリンク
        If (Not Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.FollowedHyperlinkColor.RgbColorModelHex.Val, answerThemeElements.ColorScheme.FollowedHyperlinkColor.RgbColorModelHex.Val, Nothing)) Then
            Return False
        End If

        ' This is reached only when the name and all twelve colour slots match.
        Return True
    End Function

End Class
