' Verifies a theme task by comparing the font scheme of the work document's theme with the answer
' document's. The scheme names must match first. Then the Latin and East Asian typefaces are
' compared for the major font and then the minor font, and the first mismatch returns False. Null
' checks cover only the work side's theme, theme elements, and major and minor fonts. The answer
' theme and every Latin and East Asian font entry on both sides are assumed present.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier1_6_4 テーマを設定する
''' </summary>
Public Class Verifier1_6_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 検定を実行します。
    ''' </summary>
    ''' <returns>実行結果を返します。</returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' Reached through MainDocumentPart.ThemePart, so the work document must have a theme part
        ' before this Theme null check can run.
        Dim workTheme = WorkDocument.Document.MainDocumentPart.ThemePart.Theme
        If workTheme Is Nothing Then
            Return False
        End If
        Dim workThemeElements = workTheme.ThemeElements()
        If workThemeElements Is Nothing Then
            Return False
        End If
        Dim answerTheme = AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
        Dim answerThemeElements = answerTheme.ThemeElements()

        Dim workFontScheme = workThemeElements.FontScheme
        Dim ansFontScheme = answerThemeElements.FontScheme

        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workFontScheme.Name, ansFontScheme.Name, Nothing) Then
            Return False
        End If

        ' Major fonts are the theme's heading fonts; the minor fonts compared below are its body
        ' fonts.
        Dim workMajorFont = workFontScheme.MajorFont
        Dim ansMajorFont = ansFontScheme.MajorFont
        If workMajorFont Is Nothing Then
            Return False
        End If
        If Not IsSameValue(Of StringValue)(workMajorFont.LatinFont.Typeface, ansMajorFont.LatinFont.Typeface) Then
            Return False
        End If
        If Not IsSameValue(Of StringValue)(workMajorFont.EastAsianFont.Typeface, ansMajorFont.EastAsianFont.Typeface) Then
            Return False
        End If

        Dim workMinorFont = workFontScheme.MinorFont
        Dim ansMinorFont = ansFontScheme.MinorFont
        If workMinorFont Is Nothing Then
            Return False
        End If
        If Not IsSameValue(Of StringValue)(workMinorFont.LatinFont.Typeface, ansMinorFont.LatinFont.Typeface) Then
            Return False
        End If
        If Not IsSameValue(Of StringValue)(workMinorFont.EastAsianFont.Typeface, ansMinorFont.EastAsianFont.Typeface) Then
            Return False
        End If

        Return True
    End Function

End Class
