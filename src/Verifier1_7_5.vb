' Checks that the paragraph after the one holding the target text keeps its lines together, and
' that change tracking is switched on in the document settings.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 検証再現32-2
''' </summary>
Public Class Verifier1_7_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetParagraphText As String = "ゴミの写り込み"

    ''' <summary>
    ''' 検証を実行して結果を返す
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' １．「ゴミの写り込み」の次の段落が、段落内で改ページが行われない設定にされているか
        Dim nextParagraph = WorkDocument.GetParagraph(TargetParagraphText, False, True, True).NextSibling(Of Paragraph)()
        If nextParagraph Is Nothing Then Return False
        Dim paraProperties = nextParagraph.ParagraphProperties

        ' The presence of the keepLines element is what counts; its on/off value is not read.
        If paraProperties Is Nothing OrElse paraProperties.KeepLines Is Nothing Then Return False

        ' ２．変更履歴の記録が行われるように設定されているか
        Dim documentSettings = WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings

        If documentSettings Is Nothing Then Return False

        ' Only the first trackRevisions child of the settings is looked up, and finding it is
        ' enough to pass.
        Dim trackChanges = documentSettings.Elements(Of TrackRevisions)().FirstOrDefault()

        ' <xsd:element name="trackRevisions" type="CT_OnOff" minOccurs="0" maxOccurs="1"/>
        If trackChanges Is Nothing Then Return False

        Return True

    End Function

End Class
