' Has three stages. First it compares the work document's default run fonts and sizes with the
' answer document's. Then it confirms that FontName no longer appears in the font table of the
' Normal template file given by SettingsWorkerBase.GetNormalDotmInfo. Last, it checks that the
' target paragraph's runs carry no direct font size. The default comparisons use
' IsSameVal_OpenXmlSimpleType from the base verifier, and each stage returns False at its first
' mismatch.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetText = "お客様名　御中"
    Const FontName = "HGSｺﾞｼｯｸM"

    Protected Overrides Function VerifyInner() As Boolean

        '作業結果文書の規定のフォントのチェック
        Dim ResStyles As Styles =
            WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim ResDefaults As DocDefaults = ResStyles.DocDefaults
        Dim ResRunProp As RunPropertiesDefault = ResDefaults.RunPropertiesDefault
        If ResRunProp Is Nothing Then
            Return False
        End If
        Dim ResBase As RunPropertiesBaseStyle = ResRunProp.RunPropertiesBaseStyle
        ' The work document's defaults must name an East Asian font explicitly before any
        ' comparison with the answer is made.
        If ResBase.RunFonts.EastAsia Is Nothing Then
            Return False
        End If

        '回答文書の規定のフォントのチェック
        Dim AnsStyles As Styles =
            AnswerDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim AnsDefaults As DocDefaults = AnsStyles.DocDefaults
        Dim AnsRunProp As RunPropertiesDefault = AnsDefaults.RunPropertiesDefault
        Dim AnsBase As RunPropertiesBaseStyle = AnsRunProp.RunPropertiesBaseStyle

        ' The ASCII, high-ANSI and complex-script slots are compared as theme-font references. The
        ' East Asian slot is compared by its literal font name.
        If Not IsSameVal_OpenXmlSimpleType(ResBase.RunFonts.AsciiTheme, AnsBase.RunFonts.AsciiTheme, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(ResBase.RunFonts.EastAsia, AnsBase.RunFonts.EastAsia, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(ResBase.RunFonts.HighAnsiTheme, AnsBase.RunFonts.HighAnsiTheme, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(ResBase.RunFonts.ComplexScriptTheme, AnsBase.RunFonts.ComplexScriptTheme, Nothing) Then
            Return False
        End If

        ' Both the normal and the complex-script sizes are compared. Values are in half-points, so
        ' a value of 21 stands for 10.5 pt.
        If Not IsSameVal_OpenXmlSimpleType(ResBase.FontSize.Val, AnsBase.FontSize.Val, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(ResBase.FontSizeComplexScript.Val, AnsBase.FontSizeComplexScript.Val, Nothing) Then
            Return False
        End If

        ' The defaults must have no italic or underline element at all, whatever the answer
        ' document contains.
        If Not ResBase.Italic Is Nothing Then
            Return False
        End If

        If Not ResBase.Underline Is Nothing Then
            Return False
        End If

        '作業文書の Normal.dotm のフォントの組み込み状態で、作業対象フォントが削除されているかチェック
        If Not SettingsWorkerBase.GetNormalDotmInfo.Exists Then
            Return False
        End If
        Using NormalDocument = WordprocessingDocument.Open(SettingsWorkerBase.GetNormalDotmInfo.FullName, False)
            If NormalDocument Is Nothing Then
                Return False
            End If
            If NormalDocument.MainDocumentPart Is Nothing Then
                Return False
            End If

            ' Any font table entry whose name equals FontName fails the task, so the font must be
            ' absent from the table entirely.
            For Each Font As Font In NormalDocument.MainDocumentPart.FontTablePart.Fonts
                If Font.Name.Value.Equals(FontName) Then
                    Return False
                End If
            Next
        End Using

        '作業文書の対象段落のフォントサイズのチェック
        Dim Runs = WorkDocument.GetParagraph(TargetText, False, False, True).Descendants(Of Run)
        If Runs Is Nothing Then
            Return False
        End If

        ' A run passes if it has no RunProperties or no FontSize in them, leaving its size to come
        ' from the defaults compared above.
        For Each Run As Run In Runs
            If Not Run.RunProperties Is Nothing Then
                If Not Run.RunProperties.FontSize Is Nothing Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function

End Class
