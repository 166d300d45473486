' Compares a worked Word document with an answer document on default font settings, then inspects
' the user's normal.dotm template and one target paragraph. VerifyInner reads the work document's
' docDefaults run properties and requires East Asian and ASCII fonts to be set. It then compares
' fonts, colour attributes and font size with the answer's. Next it opens the normal.dotm file
' located by SettingsWorkerBase read-only and scans its font table. Finally it requires that no
' run of the paragraph holding TargetText carries its own font size. Any failed step returns False
' at once, so True needs every step to pass.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Word2019 Ex
''' </summary>
''' <remarks>
''' テーマフォントを「MS ゴシック」に変更
''' すべてのフォント サイズを 12 ポイント
''' </remarks>
Public Class Verifier1_2_1
    Inherits AbstractWordprocessingDocumentVerifier
    '「材料9個分　1個143kcal、塩分0.4g」の文字列
    Private Const TargetText As String = "材料9個分　1個143kcal、塩分0.4g"

    ''' <summary>
    ''' 対象の文字をチェックする
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        'A1-1-1
        Dim tStyles = WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim tDocDefaults = tStyles.DocDefaults
        Dim runPropertiesDefault = tDocDefaults.RunPropertiesDefault
        ' Without docDefaults run properties there is no default font to compare, so the check
        ' fails here before any field of it is read.
        If runPropertiesDefault Is Nothing Then
            Return False
        End If

        Dim runPropertiesBaseStyle = runPropertiesDefault.RunPropertiesBaseStyle
        ' Both the East Asian and ASCII font slots must be set explicitly in the work document
        ' before either is compared with the answer.
        If runPropertiesBaseStyle.RunFonts.EastAsia Is Nothing Then
            Return False
        End If

        If runPropertiesBaseStyle.RunFonts.Ascii Is Nothing Then
            Return False
        End If

        Dim aStyles = AnswerDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim aDocDefaults = aStyles.DocDefaults
        Dim aRunPropertiesDefault = aDocDefaults.RunPropertiesDefault
        Dim aRunPropertiesBaseStyle = aRunPropertiesDefault.RunPropertiesBaseStyle
        If IsSameVal_OpenXmlSimpleType(runPropertiesBaseStyle.RunFonts.EastAsia, aRunPropertiesBaseStyle.RunFonts.EastAsia, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(runPropertiesBaseStyle.RunFonts.Ascii, aRunPropertiesBaseStyle.RunFonts.Ascii, Nothing) = False Then
            Return False
        End If

        ' Theme colour, theme tint and colour value are compared as three separate attributes, so
        ' all three must agree with the answer, not just one.
        If IsSameVal_OpenXmlSimpleType(runPropertiesBaseStyle.Color.ThemeColor, aRunPropertiesBaseStyle.Color.ThemeColor, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(runPropertiesBaseStyle.Color.ThemeTint, aRunPropertiesBaseStyle.Color.ThemeTint, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(runPropertiesBaseStyle.Color.Val, aRunPropertiesBaseStyle.Color.Val, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(runPropertiesBaseStyle.FontSize.Val, aRunPropertiesBaseStyle.FontSize.Val, Nothing) = False Then
            Return False
        End If

        ' Any italic element in the default run properties fails the check, whatever its value.
        If runPropertiesBaseStyle.Italic IsNot Nothing Then
            Return False
        End If

        '全部チェックし終わったらnormal.dotmでダイアログを開いても適用されているか確認
        If Not SettingsWorkerBase.GetNormalDotmInfo().Exists Then
            Return False
        End If

        ' The template is opened read-only, and the Using block disposes the package on each
        ' Return inside it as well as on normal exit.
        Using normalDotm As WordprocessingDocument = WordprocessingDocument.Open(SettingsWorkerBase.GetNormalDotmInfo().FullName, False)
            If normalDotm Is Nothing Then
                Return False
            End If

            If normalDotm.MainDocumentPart Is Nothing Then
                Return False
            End If

            ' A font entry whose name equals the literal below fails the check, so the template's
            ' font table must not list that name at all.
            For Each fnt As Font In normalDotm.MainDocumentPart.FontTablePart.Fonts
                'パス：/word/fontTable.xml//w:font/w:name
                If fnt.Name.Value.Equals("ＭＳ ゴシック") Then
                    Return False
                End If
            Next
        End Using

        'A1-1-2
        Dim tRuns = WorkDocument.GetParagraph(TargetText, False, False, True).Descendants(Of Run)
        If tRuns Is Nothing Then
            Return False
        End If

        ' Font size has to come from styles or defaults: a run-level size element on any run of
        ' the target paragraph fails the check.
        For Each run As Run In tRuns
            '指定のテキストに対し、runのプロパティにフォントサイズの指定があれば、誤り
            If run.RunProperties IsNot Nothing AndAlso run.RunProperties.FontSize IsNot Nothing Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
