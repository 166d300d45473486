' Confirms that a building block with the expected name, category, gallery, insertion behavior and
' text was saved to the building blocks template in the user's documents folder. VerifyInner finds
' the template through GetBuildingBlocksInfo and opens it read-only. It then walks down to the
' glossary part's root, finds the doc part by its name and checks that part's properties and body
' in turn. Every failed lookup or mismatch returns False at once, and the Using block closes the
' package on each return from inside it.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports System.IO

Public Class Verifier3_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    Const BuildingBlocksFileName As String = "Mogi3_Building Blocks.dotx"
    Const ExpectedDocPartText As String = "🌸中央公園桜まつり4/1～4/2　10時～22時桜まつりのメインとなる会場は、中央公園エリアです。4/1は小中学校吹奏楽部のパレード、4/2はチャリティライブなどのパフォーマンスショーを開催します。周辺に露店が多数出店し、毎年大変な賑わいです。日没後は公園内の桜を照らすライトアップを楽しめます。"

    ''' <summary>
    ''' 検証メソッド
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        'Building Blocks.dotxがあるか
        If GetBuildingBlocksInfo().Exists = False Then
            Return False
        End If

        'Building Blocks.dotxを開く
        Using BuildingBlocks As WordprocessingDocument = WordprocessingDocument.Open(GetBuildingBlocksInfo().FullName, False)

            '文書ドキュメントの有無確認
            If BuildingBlocks Is Nothing Then
                Return False
            End If

            '文書本体の有無確認
            If BuildingBlocks.MainDocumentPart Is Nothing Then
                Return False
            End If

            'クイックパーツドキュメントの有無確認
            If BuildingBlocks.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
                Return False
            End If

            'クイックパーツのRootElementの有無確認
            If BuildingBlocks.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                Return False
            End If


            '文書ドキュメントの有無確認
            If BuildingBlocks Is Nothing Then
                Return False
            End If

            '文書本体の有無確認
            If BuildingBlocks.MainDocumentPart Is Nothing Then
                Return False
            End If

            'クイックパーツドキュメントの有無確認
            If BuildingBlocks.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
                Return False
            End If

            'クイックパーツのRootElementの有無確認
            If BuildingBlocks.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                Return False
            End If

            'ドキュメントパーツ名の情報を取得
            Dim DocNames = BuildingBlocks.MainDocumentPart.GlossaryDocumentPart.RootElement.Descendants(Of DocPartName)

            '『囲み枠』という名前の DocPartName 要素を取得
            Dim DocName = DocNames.Where(Function(n) n.Val IsNot Nothing AndAlso n.Val.Value = "囲み枠").FirstOrDefault

            '囲み枠のDocPartNameがあるか確認
            If DocName Is Nothing Then
                Return False
            End If

            'AncestorsでDocPartProperties先祖要素を取得
            Dim DocPartProperty = DocName.Ancestors(Of DocPartProperties).FirstOrDefault

            'DocPartPropertiesがあるか確認
            If DocPartProperty Is Nothing Then
                Return False
            End If

            'Category要素を取得
            Dim Category = DocPartProperty.Category

            'Categoryがあるかチェック
            If Category Is Nothing Then
                Return False
            End If

            'カテゴリ名が「全般」か確認
            If Not "全般".Equals(Category.Name.Val.Value) Then
                ' The comparison is an exact ordinal string match, so a category with the same
                ' letters but extra spaces fails.
                Return False
            End If

            'ギャラリーがクイックパーツか確認
            If Not Category.Gallery.Val.Value = DocPartGalleryValues.DocumentPart Then
                ' An entry filed under any other gallery, such as AutoText, fails here even if
                ' everything else matches.
                Return False
            End If

            'DocPart要素を取得
            Dim DocPartRoot = DocName.Ancestors(Of DocPart).FirstOrDefault

            'DocPartがあるか確認
            If DocPartRoot Is Nothing Then
                Return False
            End If

            'Behavior要素を取得
            Dim Behavior = DocPartRoot.Descendants(Of Behavior).FirstOrDefault

            'Behaviorがあるか
            If Behavior Is Nothing Then
                Return False
            End If

            'Behaviorの値が段落か
            If Not Behavior.Val.Value = DocPartBehaviorValues.Paragraph Then
                Return False
            End If

            'クイックパーツに選択範囲と同じテキストが入っているか
            Dim DocPartText = DocPartRoot.DocPartBody.InnerText
            If Not DocPartText.Equals(ExpectedDocPartText) Then
                Return False
            End If

            Return True

        End Using

    End Function

    ''' <summary>
    ''' Building Blocks.dotxのFileInfoを取得する
    ''' </summary>
    Friend Shared Function GetBuildingBlocksInfo() As FileInfo
        ' SpecialFolder.Personal resolves to the user's documents folder, and the template must
        ' sit directly in it. New FileInfo does not require the file to exist, which is why the
        ' caller tests Exists before opening.
        Dim BuildingBlocksPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal, Environment.SpecialFolderOption.None), BuildingBlocksFileName)
        Return New FileInfo(BuildingBlocksPath)
    End Function

End Class
