' Compares a work document with an answer document for two Word tasks. Verifier5_3_1 requires the
' work document's default run properties to match the answer and to lack East Asian font, outline
' and italic settings. It then reads the defaults of the local Normal.dotm template, and finally
' requires each answer style to exist in the work document with matching name, italic flags and
' color. Verifier5_3_2 checks that several built-in styles were reset and that a named macro was
' recorded in the work document's VBA project. Each VerifyInner returns False at the first check
' that fails.
Imports Zalrovan.Mos.Mos2019.Core
Imports System.IO
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Shared ReadOnly TargetStyleNames As New List(Of String) From {"heading 1", "heading 2"}

    ''' <summary>
    ''' 検証内容（<see cref="AbstractVerifier.VerificationItems"/>）をひとつひとつ検証します。
    ''' </summary>
    ''' <returns>検証に成功した場合、true。失敗した場合、false。</returns>
    ''' <remarks>
    ''' <para>★<see cref="AbstractVerifier.VerificationItems"/>にすでに<see cref="VerificationItem"/>が登録されている場合、それらの検証に成功したときにtrueを返してください。</para>
    ''' <para>★<see cref="VerificationItem"/>を登録されていない場合、独自の検証を行ってください。</para>
    ''' </remarks>
    Protected Overrides Function VerifyInner() As Boolean
        ' Reads the work document's w:docDefaults run defaults; a missing RunPropertiesDefault
        ' fails the check at once.
        Dim workStylesElement As Styles = WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim workDocDefaults As DocDefaults = workStylesElement.DocDefaults
        Dim workDocDefaultsFonts As RunPropertiesDefault = workDocDefaults.RunPropertiesDefault
        If workDocDefaultsFonts Is Nothing Then Return False
        Dim workDocDefaultsStyle As RunPropertiesBaseStyle = workDocDefaultsFonts.RunPropertiesBaseStyle
        ' The work defaults must leave the East Asian font unset, so the comparison with the
        ' answer below passes only if the answer's value compares equal to an absent one.
        If workDocDefaultsStyle.RunFonts.EastAsia IsNot Nothing Then Return False
        Dim AnswerStylesElement As Styles = AnswerDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim AnswerDocDefaults As DocDefaults = AnswerStylesElement.DocDefaults
        Dim AnswerDocDefaultsFonts As RunPropertiesDefault = AnswerDocDefaults.RunPropertiesDefault
        Dim AnswerDocDefaultsStyle As RunPropertiesBaseStyle = AnswerDocDefaultsFonts.RunPropertiesBaseStyle
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workDocDefaultsStyle.RunFonts.EastAsia, AnswerDocDefaultsStyle.RunFonts.EastAsia) Then Return False
        ' Color?. passes Nothing for each attribute when the Color element is absent, so theme
        ' color, tint and explicit value are still compared when only one side has w:color.
        If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(workDocDefaultsStyle.Color?.ThemeColor, AnswerDocDefaultsStyle.Color?.ThemeColor) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workDocDefaultsStyle.Color?.ThemeTint, AnswerDocDefaultsStyle.Color?.ThemeTint) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workDocDefaultsStyle.Color?.Val, AnswerDocDefaultsStyle.Color?.Val) Then Return False
        ' FontSize is compared as the raw half-point string from w:sz, for example "22" for 11 pt.
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workDocDefaultsStyle.FontSize?.Val, AnswerDocDefaultsStyle.FontSize?.Val) Then Return False
        ' Outline and Italic are tested only for presence: any w:outline or w:i element in the
        ' work defaults fails, whatever its value.
        If workDocDefaultsStyle.Outline IsNot Nothing Then Return False
        If workDocDefaultsStyle.Italic IsNot Nothing Then Return False
        ' The second stage reads the Normal.dotm template located by SettingsWorkerBase; if that
        ' file does not exist, the whole check fails rather than being skipped.
        Dim NormalDotmInfo As FileInfo = SettingsWorkerBase.GetNormalDotmInfo()
        If Not NormalDotmInfo.Exists Then
            Return False
        End If
        ' Opened with isEditable False so the template is only read; the Using block disposes the
        ' package before the style comparison starts.
        Using NormalDotm As WordprocessingDocument = WordprocessingDocument.Open(NormalDotmInfo.FullName, False)
            If NormalDotm Is Nothing Then Return False
            If NormalDotm.MainDocumentPart Is Nothing Then Return False
            Dim StylesElement As Styles = NormalDotm.MainDocumentPart.StyleDefinitionsPart.Styles
            Dim DocDefaults As DocDefaults = StylesElement.DocDefaults
            Dim DocDefaultsFonts As RunPropertiesDefault = DocDefaults.RunPropertiesDefault
            Dim DocDefaultsStyle As RunPropertiesBaseStyle = DocDefaultsFonts.RunPropertiesBaseStyle
            ' The template defaults must have no w:color, and their sizes must differ from the
            ' listed half-point strings ("21" is 10.5 pt, "22" is 11 pt); an absent size element
            ' passes.
            If DocDefaultsStyle.Color IsNot Nothing Then Return False
            If DocDefaultsStyle.FontSize IsNot Nothing Then
                If DocDefaultsStyle.FontSize.Val.Value.Equals("21") Then Return False
            End If
            If DocDefaultsStyle.FontSizeComplexScript IsNot Nothing Then
                If DocDefaultsStyle.FontSizeComplexScript.Val.Value.Equals("22") Then Return False
            End If
        End Using
        ' The comparison is driven from the answer side: each answer style must exist in the work
        ' document under the same name, while styles found only in the work document are ignored.
        For Each ans As Style In AnswerDocument.GetStyles()
            Dim AnswerStyle As Style = AnswerDocument.GetStyleByName(ans.StyleName.Val.Value)
            Dim WorkStyle As Style = WorkDocument.GetStyleByName(ans.StyleName.Val.Value)
            If WorkStyle Is Nothing Then Return False
            If Not IsSameStyle(WorkStyle, AnswerStyle) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Compares only the name, italic presence and color of two styles; bold, size, fonts and
    ''' paragraph properties are not examined. Returns True early when neither style has run
    ''' properties, or when neither has a Color element.
    ''' </summary>
    Private Function IsSameStyle(ByVal workStyle As Style, ByVal answerStyle As Style) As Boolean
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleName.Val, answerStyle.StyleName.Val) Then Return False
        If (workStyle.StyleRunProperties Is Nothing) Xor (answerStyle.StyleRunProperties Is Nothing) Then Return False
        If answerStyle.StyleRunProperties Is Nothing AndAlso answerStyle.StyleRunProperties Is Nothing Then Return True
        ' Italic flags are matched by presence only, so w:i w:val="0" on one side and a bare w:i
        ' on the other count as equal.
        If (workStyle.StyleRunProperties.Italic Is Nothing) Xor (answerStyle.StyleRunProperties.Italic Is Nothing) Then Return False
        If (workStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Xor (answerStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Then Return False
        If (workStyle.StyleRunProperties.Color Is Nothing) Xor (answerStyle.StyleRunProperties.Color Is Nothing) Then Return False
        If (workStyle.StyleRunProperties.Color Is Nothing) AndAlso (answerStyle.StyleRunProperties.Color Is Nothing) Then Return True
        ' Reached only when both styles carry w:color.
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.Val, answerStyle.StyleRunProperties.Color.Val) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(workStyle.StyleRunProperties.Color.ThemeColor, answerStyle.StyleRunProperties.Color.ThemeColor) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.ThemeTint, answerStyle.StyleRunProperties.Color.ThemeTint) Then Return False
        Return True
    End Function
End Class

Public Class Verifier5_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Full macro names, including project and module prefixes, compared ordinally and
    ''' case-sensitively with each Mcd's MacroName.
    ''' </summary>
    Private Shared ReadOnly MacroNames As New List(Of String) From {"PROJECT.NEWMACROS.空白行削除", "PROJECT.NEWMACROS.段落書式"}

    ''' <summary>
    ''' 検証内容（<see cref="AbstractVerifier.VerificationItems"/>）をひとつひとつ検証します。
    ''' </summary>
    ''' <returns>検証に成功した場合、true。失敗した場合、false。</returns>
    ''' <remarks>
    ''' <para>★<see cref="AbstractVerifier.VerificationItems"/>にすでに<see cref="VerificationItem"/>が登録されている場合、それらの検証に成功したときにtrueを返してください。</para>
    ''' <para>★<see cref="VerificationItem"/>を登録されていない場合、独自の検証を行ってください。</para>
    ''' </remarks>
    Protected Overrides Function VerifyInner() As Boolean
        'Normalのフォントサイズが解除されている
        Dim StandardStyle As Style = WorkDocument.GetStyleByName("Normal")
        ' Descendants finds a w:sz anywhere inside the Normal style, in run or paragraph-mark
        ' properties, so any size left on the style fails the check.
        Dim FontSize As FontSize = StandardStyle.Descendants(Of FontSize).FirstOrDefault()
        If FontSize IsNot Nothing Then Return False
        'タイトルの太字を解除されている
        '既定の段落フォントスタイルを解除している
        Dim DefaultStyle As Style = WorkDocument.GetStyleByName("Default Paragraph Font")
        ' Any w:rsid element on these built-in styles fails the check, whatever its value.
        If DefaultStyle.Rsid IsNot Nothing Then Return False
        '箇条書きとし・符号の解除している
        Dim NoListStyle As Style = WorkDocument.GetStyleByName("No List")
        If NoListStyle.Rsid IsNot Nothing Then Return False
        Dim TitleStyle As Style = WorkDocument.GetStyleByName("Title")
        ' Requires an explicit val attribute on Title's w:b: a bare <w:b/> has Val Nothing and
        ' fails, as does a missing style, run properties or bold element through the ?. chain,
        ' while w:b w:val="0" passes.
        If TitleStyle?.StyleRunProperties?.Bold?.Val Is Nothing Then Return False

        'マクロ 空白行削除 の記録
        Dim VbaSuppData As Office.Word.VbaSuppData = WorkDocument.Document.MainDocumentPart.VbaProjectPart?.VbaDataPart?.VbaSuppData
        If VbaSuppData Is Nothing Then Return False
        Dim VBAWarningsInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo()
        Dim macroIndex As Integer = 0
        Dim macroFound As Boolean = False
        ' After the first pass macroIndex stays at 1. The loop passes if the first macro matches
        ' MacroNames(0) or any later macro matches MacroNames(1). With no macros recorded, it
        ' fails.
        For Each mcd As Office.Word.Mcd In VbaSuppData.Mcds
            ' For example, recorded macros in the order 段落書式 then 空白行削除 fail: the first is
            ' compared with 空白行削除 and the second with 段落書式.
            If MacroNames(macroIndex).Equals(mcd.MacroName.Value) Then
                macroFound = True
            End If
            macroIndex = 1
        Next
        If Not macroFound Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Compares the style named 社名 in both documents. BasedOn and PrimaryStyle must agree. The work
    ''' style may hold no paragraph properties, no East Asian font and no complex-script theme font.
    ''' Its Ascii and HighAnsi fonts, color value and size must equal the answer's.
    ''' </summary>
    Private Function IsSameStyle() As Boolean
        Dim workStyle As Style = WorkDocument.GetStyleByName("社名")
        Dim answerStyle As Style = AnswerDocument.GetStyleByName("社名")
        ' Returning Nothing from a Boolean function gives False, so a BasedOn or PrimaryStyle
        ' mismatch fails like the other checks.
        If Not IsSameVal_OpenXmlLeafElement(Of BasedOn)(workStyle.BasedOn, answerStyle.BasedOn) Then Return Nothing
        If Not IsSameVal_OpenXmlLeafElement(Of PrimaryStyle)(workStyle.PrimaryStyle, answerStyle.PrimaryStyle) Then Return Nothing
        If workStyle.StyleParagraphProperties IsNot Nothing Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.RunFonts.Ascii, answerStyle.StyleRunProperties.RunFonts.Ascii) Then Return False
        If workStyle.StyleRunProperties.RunFonts.EastAsia IsNot Nothing Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.RunFonts.HighAnsi, answerStyle.StyleRunProperties.RunFonts.HighAnsi) Then Return False
        If workStyle.StyleRunProperties.RunFonts.ComplexScriptTheme IsNot Nothing Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.Val, answerStyle.StyleRunProperties.Color.Val) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.FontSize.Val, answerStyle.StyleRunProperties.FontSize.Val) Then Return False
        Return True

    End Function
    ''' <summary>
    ''' Rsid presence must agree between the two styles. When both have one, its hex value must
    ''' match; when neither has one, the styles count as equal.
    ''' </summary>
    Private Function IsSameStyle2(ByVal StyleName As String) As Boolean
        Dim workStyle As Style = WorkDocument.GetStyleByName(StyleName)
        Dim answerStyle As Style = AnswerDocument.GetStyleByName(StyleName)
        If (workStyle.Rsid Is Nothing) And (answerStyle.Rsid IsNot Nothing) Then Return False
        If (workStyle.Rsid IsNot Nothing) And (answerStyle.Rsid Is Nothing) Then Return False
        If (workStyle.Rsid IsNot Nothing) And (answerStyle.Rsid IsNot Nothing) Then
            If Not IsSameVal_OpenXmlSimpleType(Of HexBinaryValue)(workStyle.Rsid.Val, answerStyle.Rsid.Val) Then Return False
        End If
        Return True
    End Function
End Class
