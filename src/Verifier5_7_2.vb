' Opens a building blocks template from the user's Documents folder read-only and searches its
' glossary part for a document part named by QuickPartsName. The check passes when that part's
' properties place it in the custom watermark gallery and give it page behavior.
' GetBuildingBlocksInfo is Friend Shared and supplies the path used here.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core
Imports System.IO

Public Class Verifier5_7_2

    Inherits AbstractWordprocessingDocumentVerifier

    Private Const BuildingBlocksFileName As String = "Mogi5_Building Blocks.dotx"
    Private Const QuickPartsName As String = "さくら背面"

    Protected Overrides Function VerifyInner() As Boolean

        ' A missing file fails here before Open is attempted.
        If Not GetBuildingBlocksInfo.Exists() Then Return False
        Using wDoc As WordprocessingDocument = WordprocessingDocument.Open(GetBuildingBlocksInfo.FullName, False)
            If wDoc Is Nothing Then Return False
            If wDoc.MainDocumentPart Is Nothing Then Return False
            ' Building blocks are stored in the glossary document part, not in the main body.
            If wDoc.MainDocumentPart.GlossaryDocumentPart Is Nothing Then Return False
            If wDoc.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then Return False
            ' Finds the first DocPartName whose Val equals QuickPartsName; the AndAlso guard skips
            ' names with no Val before Value is read.
            Dim tDocPartName As DocumentFormat.OpenXml.Wordprocessing.DocPartName _
                = wDoc.MainDocumentPart.GlossaryDocumentPart.RootElement. _
                Descendants(Of DocumentFormat.OpenXml.Wordprocessing.DocPartName).Where(Function(n) n.Val IsNot Nothing AndAlso _
                                                                                        n.Val.Value = QuickPartsName).FirstOrDefault()
            If tDocPartName Is Nothing Then Return False
            ' Walks up from the name element to its enclosing DocPartProperties, which holds the
            ' category and the behaviors.
            Dim tDocPartProperties As DocumentFormat.OpenXml.Wordprocessing.DocPartProperties = _
            tDocPartName.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.DocPartProperties).FirstOrDefault
            If tDocPartProperties Is Nothing Then Return False
            'ギャラリーはユーザー設定の透かし
            Dim category As DocumentFormat.OpenXml.Wordprocessing.Category = tDocPartProperties.Category
            If Not category.Gallery.Val.Value.Equals(DocumentFormat.OpenXml.Wordprocessing.DocPartGalleryValues.CustomWatermark) Then Return False
            'ページ
            Dim behavior As DocumentFormat.OpenXml.Wordprocessing.Behavior = tDocPartProperties.Behaviors. _
                Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Behavior).FirstOrDefault()
            If Not behavior.Val.Value.Equals(DocumentFormat.OpenXml.Wordprocessing.DocPartBehaviorValues.Page) Then Return False
        End Using
        Return True

    End Function

    Friend Shared Function GetBuildingBlocksInfo() As FileInfo

        ' Joins MyDocuments with BuildingBlocksFileName without checking existence; the caller
        ' tests Exists.
        Return New FileInfo(Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments, System.Environment.SpecialFolderOption.None), BuildingBlocksFileName))

    End Function

End Class
