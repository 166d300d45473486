' Compares the theme of the work document with the theme of the answer document and passes only
' when the color scheme matches. VerifyInner reads each document's theme part and returns False if
' the work theme or its elements are missing. It then compares the scheme name and ten RGB color
' slots one at a time through IsSameVal_OpenXmlSimpleType. The first mismatch returns False, so
' later slots are not examined.
Imports DocumentFormat.OpenXml.Drawing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        '請求されたテーマの検証
        Dim workTheme = WorkDocument.Document.MainDocumentPart.ThemePart.Theme
        ' If the work document has no theme, the check fails here instead of raising an error on
        ' the member access below.
        If workTheme Is Nothing Then
            Return False
        End If

        Dim workThemeElements = workTheme.ThemeElements
        If workThemeElements Is Nothing Then
            Return False
        End If

        '回答されたテーマの検証
        Dim answerTheme = AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
        Dim answerThemeElements = answerTheme.ThemeElements

        'テーマの色
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Name, answerThemeElements.ColorScheme.Name) Then
            Return False
        End If
        ' The slots are compared by hex RGB value in a fixed order: Dark2, Light2, Accent1 to
        ' Accent6, Hyperlink, then FollowedHyperlink. Dark1 and Light1 are not part of the
        ' comparison.
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Dark2Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Dark2Color.RgbColorModelHex.Val) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Light2Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Light2Color.RgbColorModelHex.Val) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent1Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent1Color.RgbColorModelHex.Val) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent2Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent2Color.RgbColorModelHex.Val) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent3Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent3Color.RgbColorModelHex.Val) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent4Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent4Color.RgbColorModelHex.Val) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent5Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent5Color.RgbColorModelHex.Val) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Accent6Color.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Accent6Color.RgbColorModelHex.Val) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Hyperlink.RgbColorModelHex.Val, answerThemeElements.ColorScheme.Hyperlink.RgbColorModelHex.Val) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.FollowedHyperlinkColor.RgbColorModelHex.Val, answerThemeElements.ColorScheme.FollowedHyperlinkColor.RgbColorModelHex.Val) Then
            Return False
        End If

        ' This line is reached only when the name and all ten compared slots matched.
        Return True
    End Function

End Class
