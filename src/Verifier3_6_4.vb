' Checks that a building-blocks template in the user's Documents folder holds a Quick Part entry
' with the expected name, category, gallery and insert behavior. VerifyInner finds the file
' through GetBuildingBlocksInfo and opens it read-only inside a Using block. It then walks the
' glossary document: it finds the DocPartName with the matching value, climbs to its
' DocPartProperties for category and gallery, and to its DocPart for the Behavior element. A
' missing element or mismatching value returns False at once, and the entry's body content is
' never compared.
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>3_6_4検証クラス</summary>
Public Class Verifier3_6_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>組み込みファイル名</summary>
    Private Const BuildingBlocksFileName As String = "Mogi3_Building Blocks.dotx"

    ''' <summary>クイックパーツ名称</summary>
    Private Const QuickPartsName As String = "カルチャー教室"

    ''' <summary>カテゴリ名称</summary>
    Private Const CategoryName As String = "情報"

    ''' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean

        ' GetBuildingBlocksInfo builds a new FileInfo on each call, so a missing template fails
        ' here before any open is attempted.
        If Not GetBuildingBlocksInfo.Exists Then
            ' 組み込みファイルがなければFalseを返却
            Return False
        End If

        ' どうやってもDispose必要なため
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(GetBuildingBlocksInfo.FullName, False)

            ' coverityのためにnullチェック全てに対して行います

            If doc Is Nothing Then
                Return False
            End If

            If doc.MainDocumentPart Is Nothing Then
                Return False
            End If

            ' Quick Parts are stored in the glossary document part under the main part, so a
            ' template without one has no entries to inspect.
            If doc.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
                Return False
            End If

            If doc.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                Return False
            End If

            ' 組み込み文章のパートを調査
            Dim targetName As DocPartName = doc.MainDocumentPart.GlossaryDocumentPart.RootElement.Descendants(Of DocPartName)().Where(
                Function(n)
                    ' Entries with no name value are skipped, and only the first entry whose name
                    ' equals QuickPartsName exactly is examined.
                    Return n.Val IsNot Nothing AndAlso n.Val.Value = QuickPartsName
                End Function).FirstOrDefault()

            If targetName Is Nothing Then
                Return False
            End If

            ' カテゴリ名称とギャラリー調査
            Dim partProperties As DocPartProperties = targetName.Ancestors(Of DocPartProperties).FirstOrDefault()
            ' The name element sits inside docPartPr, so the nearest DocPartProperties ancestor
            ' holds this entry's own category and gallery.
            If partProperties Is Nothing Then
                Return False
            End If

            Dim category As Category = partProperties.Category
            If category Is Nothing Then
                Return False
            End If

            ' The category name is compared with a case-sensitive String.Equals.
            If Not CategoryName.Equals(category.Name.Val.Value) Then
                Return False
            End If

            ' 表示するギャラリーも一応確認する
            If category.Gallery.Val.Value <> DocPartGalleryValues.DocumentPart Then
                ' An entry filed under a different gallery fails even when its name and category
                ' match.
                Return False
            End If

            ' 挿入する形態調査
            Dim docPart As DocPart = targetName.Ancestors(Of DocPart).FirstOrDefault()

            If docPart Is Nothing Then
                Return False
            End If

            ' Behavior is taken from anywhere under the DocPart, and the first one found wins.
            Dim behavior As Behavior = docPart.Descendants(Of Behavior).FirstOrDefault()
            If behavior Is Nothing Then
                Return False
            End If

            ' 挿入方法は内容のみを確認
            If behavior.Val.Value <> DocPartBehaviorValues.Content Then
                ' Content is the insert-content-only option, so Paragraph or Page behaviors fail
                ' here.
                Return False
            End If

            ' 保存した文章パーツの中身は検証しない。
        End Using

        Return True
    End Function

    ''' <summary>組み込みファイル情報を取得</summary>
    Friend Shared Function GetBuildingBlocksInfo() As FileInfo
        ' Joins the Personal special folder (the user's Documents folder) with the fixed template
        ' name; being Friend Shared, other code in the assembly can locate the same file without
        ' an instance.
        Return New FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), BuildingBlocksFileName))
    End Function
End Class
