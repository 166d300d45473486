Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 検証手順34-1
''' </summary>
Public Class Verifier2_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' スタイル名
    ''' </summary>
    Private Const TargetStyleName As String = "List Paragraph"
    ' ４．スタイル「List Paragraph」の段落前間隔が原典の設定通りに変更されているか
    ' <xsd:element name="spacing" type="CT_Spacing" minOccurs="0"/>
    ' <xsd:attribute name="before" type="s:ST_TwipsMeasure" use="optional"/>
    ' <xsd:attribute name="beforeLines" type="ST_DecimalNumberOrPercent" use="optional"/>

    ' ５．スタイルの段落後間隔の設定が削除されているか
    ' <xsd:attribute name="after" type="s:ST_TwipsMeasure" use="optional"/>
    ' <xsd:attribute name="afterLines" type="ST_DecimalNumberOrPercent" use="optional"/>

    ' ６．スタイル「List Paragraph」の段落の書体「イタリック」設定項目が、「オン」となっているか
    ' <xsd:element name="i" type="CT_OnOff" minOccurs="0"/>
    ''' <summary>
    ''' 検証を実行して結果を返す
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' The style is looked up by its name, not its id.
        Dim styleW = WorkDocument.GetStyleByName(TargetStyleName)
        If styleW Is Nothing Then Return False

        Dim styleA = AnswerDocument.GetStyleByName(TargetStyleName)

        Dim para_pro_w = styleW.StyleParagraphProperties


        If para_pro_w Is Nothing Then Return False
        Dim para_pro_a = styleA.StyleParagraphProperties
        Dim pw = para_pro_w.SpacingBetweenLines
        Dim pa = para_pro_a.SpacingBetweenLines

        If pw Is Nothing Then Return False

        ' Both before (twips) and beforeLines (hundredths of a line) must equal the answer's. For
        ' example, before=240 is 12 pt and beforeLines=100 is one line.
        If IsSameValue(pw.Before, pa.Before) = False Then Return False
        If IsSameValue(pw.BeforeLines, pa.BeforeLines) = False Then Return False
        ' after and afterLines must be absent, not merely zero, so after="0" fails.
        If pw.After IsNot Nothing Then Return False
        If pw.AfterLines IsNot Nothing Then Return False

        Dim run_pro_w = styleW.StyleRunProperties
        If run_pro_w Is Nothing Then Return False
        ' The presence of the i element is enough, and its val is not read.
        If run_pro_w.Italic Is Nothing Then Return False

        Return True

    End Function

End Class
