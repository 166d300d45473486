' Checks that the theme saved with the work document uses the same font scheme as the answer
' document. It reads the Theme from each document's theme part and compares the font scheme name.
' It then compares the Latin and East Asian typefaces of the major (heading) fonts and the minor
' (body) fonts in turn. The first mismatch returns False.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>3_7_3検証クラス</summary>
Public Class Verifier3_7_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean

        ' テーマを追加して保存したものがパートにあること
        Dim sourceTheme As DocumentFormat.OpenXml.Drawing.Theme =
            MyBase.WorkDocument.Document.MainDocumentPart.ThemePart.Theme

        ' A work document whose theme part has no Theme or no ThemeElements fails before any font
        ' is read.
        If sourceTheme Is Nothing Then Return False

        Dim sourceThemeElements As DocumentFormat.OpenXml.Drawing.ThemeElements = sourceTheme.ThemeElements
        If sourceThemeElements Is Nothing Then Return False

        Dim answerTheme As DocumentFormat.OpenXml.Drawing.Theme =
            MyBase.AnswerDocument.Document.MainDocumentPart.ThemePart.Theme

        Dim answerThemeElements As DocumentFormat.OpenXml.Drawing.ThemeElements = answerTheme.ThemeElements

        Dim sourceFont As DocumentFormat.OpenXml.Drawing.FontScheme = sourceThemeElements.FontScheme
        Dim answerFont As DocumentFormat.OpenXml.Drawing.FontScheme = answerThemeElements.FontScheme

        ' The font scheme names are compared first through the base helper, with Nothing passed as
        ' its third argument.
        If Not MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.StringValue)(sourceFont.Name, answerFont.Name, Nothing) Then
            Return False
        End If

        ' フォントスキームオプションを元に戻すことで判断する
        ' StringValue型（PCXから）
        Dim sourceMajorFont As DocumentFormat.OpenXml.Drawing.MajorFont = sourceFont.MajorFont
        Dim answerMajorFont As DocumentFormat.OpenXml.Drawing.MajorFont = answerFont.MajorFont

        ' Major fonts are the theme's heading fonts; their Latin and East Asian typefaces must
        ' each equal the answer's.
        If sourceMajorFont Is Nothing Then Return False

        If Not MyBase.IsSameValue(Of DocumentFormat.OpenXml.StringValue)(
            sourceMajorFont.LatinFont.Typeface,
            answerMajorFont.LatinFont.Typeface) Then

            Return False
        End If

        If Not MyBase.IsSameValue(Of DocumentFormat.OpenXml.StringValue)(
            sourceMajorFont.EastAsianFont.Typeface,
            answerMajorFont.EastAsianFont.Typeface) Then

            Return False
        End If

        ' StringValue型（PCXから）
        Dim sourceMinorFont As DocumentFormat.OpenXml.Drawing.MinorFont = sourceFont.MinorFont
        Dim answerMinorFont As DocumentFormat.OpenXml.Drawing.MinorFont = answerFont.MinorFont

        ' Minor fonts are the theme's body fonts and go through the same two typeface comparisons
        ' as the major fonts.
        If sourceMinorFont Is Nothing Then Return False

        If Not MyBase.IsSameValue(Of DocumentFormat.OpenXml.StringValue)(
            sourceMinorFont.LatinFont.Typeface,
            answerMinorFont.LatinFont.Typeface) Then

            Return False
        End If

        If Not MyBase.IsSameValue(Of DocumentFormat.OpenXml.StringValue)(
            sourceMinorFont.EastAsianFont.Typeface,
            answerMinorFont.EastAsianFont.Typeface) Then

            Return False
        End If
        ' Complex-script typefaces and theme colors are not compared, so only the checks above
        ' decide the result.
        Return True
    End Function
End Class
