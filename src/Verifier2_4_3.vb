' Verifies a building-blocks template kept in the user's Personal folder, not the work document.
' VerifyInner gets the path from GetBuildingBlocksInfo, opens the file read-only and walks down to
' the root of the glossary document part. It then finds the first doc part whose name equals
' PartName and checks its category, gallery, insertion behavior and body text in that order. Each
' check returns False at the first mismatch. True is returned only after the Using block has
' closed the file.
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Checks the building-blocks template in the user's Documents folder. It needs a block named
''' PartName in category CategoryName, in the document-parts gallery, inserted as content
''' only, with body text equal to InnerText.
''' </summary>
Public Class Verifier2_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' This name is combined with the Personal special folder path by GetBuildingBlocksInfo; it is
    ''' never looked up relative to the work document.
    ''' </summary>
    Const BuildingBlocksFileName As String = "Mogi2_Building Blocks.dotx"
    ' 利用する文書パーツ情報
    Const InnerText As String = "東京都港区青山一丁目ＸＸ番ワード電機株式会社代表取締役社長　淀川　親太"
    Const PartName As String = "署名"
    Const CategoryName As String = "全般"

    Protected Overrides Function VerifyInner() As Boolean
        If Not GetBuildingBlocksInfo.Exists Then
            Return False
        End If

        ' The second argument False opens the package read-only, so inspecting the template never
        ' changes it.
        Using document = WordprocessingDocument.Open(GetBuildingBlocksInfo.FullName, False)
            ' 文書構造をチェック
            If document Is Nothing Then
                Return False
            End If

            If document.MainDocumentPart Is Nothing Then
                Return False
            End If
            If document.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
                Return False
            End If
            If document.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                Return False
            End If
            If document Is Nothing Then
                Return False
            End If
            If document.MainDocumentPart Is Nothing Then
                Return False
            End If
            If document.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
                Return False
            End If
            If document.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                Return False
            End If

            ' 文書パーツが追加されていて、必要な情報を保持していることを確認する
            Dim name As DocPartName = document.MainDocumentPart.GlossaryDocumentPart.RootElement.Descendants(Of DocPartName).Where(
                Function(n) If(n.Val Is Nothing, False, n.Val.Value = PartName)).FirstOrDefault
            ' Nothing here means no glossary entry carries PartName. The lambda above treats an
            ' entry without a Val attribute as a non-match instead of dereferencing it. Only the
            ' first match in document order is checked further.
            If name Is Nothing Then
                Return False
            End If

            ' The name element sits inside the part's properties, so the nearest DocPartProperties
            ' ancestor gives the category of this same block.
            Dim prop As DocPartProperties = name.Ancestors(Of DocPartProperties).FirstOrDefault
            If prop Is Nothing Then
                Return False
            End If
            Dim category As Category = prop.Category
            If category Is Nothing Then
                Return False
            End If
            ' String.Equals here is an ordinal, case-sensitive comparison, so the category text
            ' must match exactly.
            If Not CategoryName.Equals(category.Name.Val.Value) Then
                Return False
            End If
            ' A block saved with the right name and category but in any other gallery, such as
            ' AutoText, fails here.
            If category.Gallery.Val.Value <> DocPartGalleryValues.DocumentPart Then
                Return False
            End If

            ' Climbs further to the enclosing DocPart, which holds both the behavior settings and
            ' the body checked below.
            Dim part As DocPart = name.Ancestors(Of DocPart).FirstOrDefault
            If part Is Nothing Then
                Return False
            End If

            Dim behaviour As Behavior = part.Descendants(Of Behavior).FirstOrDefault
            If behaviour Is Nothing Then
                Return False
            End If

            ' Only the first Behavior under the part is examined. It must be Content, meaning the
            ' block is inserted as content only rather than as its own paragraph or page.
            If behaviour.Val.Value <> DocPartBehaviorValues.Content Then
                Return False
            End If

            ' InnerText joins the text of every run in the body with no separator between
            ' paragraphs, so the expected constant has its lines run together.
            Dim PartInnerText As String = part.DocPartBody.InnerText
            If Not PartInnerText.Equals(InnerText) Then
                Return False
            End If


        End Using

        Return True
    End Function

    ''' <summary>
    ''' SpecialFolderOption.None returns the folder path without creating it. Whether the file
    ''' exists is left to the caller's Exists check.
    ''' </summary>
    Friend Shared Function GetBuildingBlocksInfo() As FileInfo
        Return New FileInfo(Path.Combine(Environment.GetFolderPath(
                               Environment.SpecialFolder.Personal,
                               Environment.SpecialFolderOption.None),
                               BuildingBlocksFileName))
    End Function
End Class
