' Compares the theme colour scheme of the work document with the answer document's. VerifyInner
' requires the work theme and its theme elements to exist. It then compares the scheme name and
' each of the twelve scheme slots in a fixed order, returning False on the first mismatch. Dark 1,
' Dark 2, Light 2, the six accents and both hyperlink colours are read as hex RGB values, while
' Light 1 is read as a system colour value.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Word2019 Ex
''' </summary>
''' <remarks>
''' テーマの色のアクセント 6 を変更
''' </remarks>
Public Class Verifier1_2_2
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' 対象の文字をチェックする
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        'A1-2-2
        Dim workTheme = WorkDocument.Document.MainDocumentPart.ThemePart.Theme
        ' Only the work side is null-checked; the answer theme and its elements are read without a
        ' check.
        If workTheme Is Nothing Then
            Return False
        End If

        Dim workThemeElement = workTheme.ThemeElements
        If workThemeElement Is Nothing Then
            Return False
        End If

        Dim ansTheme = AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
        Dim ansThemeElement = ansTheme.ThemeElements

        ' The scheme name is compared first, so a scheme with matching colours but a different
        ' name still fails.
        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Name, ansThemeElement.ColorScheme.Name, Nothing) = False Then
            '名称が違った
            Return False
        End If

        ' Each of these comparisons reads the slot through its RgbColorModelHex child on both
        ' sides, so both documents must store the slot in that form.
        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Dark1Color.RgbColorModelHex.Val, ansThemeElement.ColorScheme.Dark1Color.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Dark2Color.RgbColorModelHex.Val, ansThemeElement.ColorScheme.Dark2Color.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        ' Light 1 is the one slot read through SystemColor rather than RgbColorModelHex, so both
        ' documents must store it as a system colour.
        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Light1Color.SystemColor.Val, ansThemeElement.ColorScheme.Light1Color.SystemColor.Val, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Light2Color.RgbColorModelHex.Val, ansThemeElement.ColorScheme.Light2Color.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent1Color.RgbColorModelHex.Val, ansThemeElement.ColorScheme.Accent1Color.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent2Color.RgbColorModelHex.Val, ansThemeElement.ColorScheme.Accent2Color.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent3Color.RgbColorModelHex.Val, ansThemeElement.ColorScheme.Accent3Color.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent4Color.RgbColorModelHex.Val, ansThemeElement.ColorScheme.Accent4Color.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent5Color.RgbColorModelHex.Val, ansThemeElement.ColorScheme.Accent5Color.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        ' Accent 6 is compared like the other accents, and the other eleven slots must also still
        ' equal the answer, so altering any extra theme colour fails.
        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent6Color.RgbColorModelHex.Val, ansThemeElement.ColorScheme.Accent6Color.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Hyperlink.RgbColorModelHex.Val, ansThemeElement.ColorScheme.Hyperlink.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.FollowedHyperlinkColor.RgbColorModelHex.Val, ansThemeElement.ColorScheme.FollowedHyperlinkColor.RgbColorModelHex.Val, Nothing) = False Then
            Return False
        End If

        ' Reached only when the name and all twelve slots match the answer.
        Return True
    End Function

End Class
