#If OLDVER = 0 Then
Imports System.IO
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
#End If

''' <summary>
''' Grades a building-block task by opening a saved template, finding one glossary entry by name,
''' and checking its category, gallery, insert behavior, body shape and field codes against the
''' answer document's first paragraph.
''' </summary>
Public Class Verifier1_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Resolved against the user's Documents folder by GetBuildingBlocksInfo; a file with any other
    ''' name is never graded.
    ''' </summary>
    Private Const BuildingBlocksFileName As String = "Mogi1_Building Blocks.dotx"

    ''' <summary>
    ''' Grades the building block saved in the template, not the working document.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' Each call to GetBuildingBlocksInfo builds a new FileInfo, so this existence check and
        ' the path used to open the file come from separate instances.
        If Not GetBuildingBlocksInfo.Exists Then
            Return False
        End If

        ' Opened read-only, so grading does not modify the saved template.
        Using template = WordprocessingDocument.Open(GetBuildingBlocksInfo.FullName, False)
            If template Is Nothing Then
                Return False
            End If

            ' Building blocks in a template live in the glossary part under the main document
            ' part, so each level is checked and a missing one fails the grade instead of
            ' throwing.
            If template.MainDocumentPart Is Nothing Then
                Return False
            End If
            If template.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
                Return False
            End If
            If template.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                Return False
            End If

            ' 「ドキュメント のパーツ」の中で、 Val が "補足事項" のものを検索します
            Dim dpn = template.MainDocumentPart.GlossaryDocumentPart.RootElement.Descendants(Of DocPartName).Where(Function(n) n.Val IsNot Nothing AndAlso n.Val.Value = "補足事項").FirstOrDefault
            ' Only the first entry with this name is graded; any later duplicates are ignored.
            If dpn Is Nothing Then
                Return False
            End If

            ' 上位の「ビルディング ブロック プロパティ」を検索します
            Dim bbp = dpn.Ancestors(Of DocPartProperties).FirstOrDefault
            If bbp Is Nothing Then
                Return False
            End If

            '「書式」は「カテゴリ」
            Dim catg = bbp.Category
            ' The category element is read from the same properties block that holds the matched
            ' name, so the category belongs to that entry.
            If catg Is Nothing Then
                Return False
            End If

            '「分類」
            If Not "父母の会".Equals(catg.Name.Val.Value) Then
                Return False
            End If

            '「ギャラリー」
            If catg.Gallery.Val.Value <> DocPartGalleryValues.DocumentPart Then
                Return False
            End If

            ' 上位の「ビルディング ブロック定義」を検索します
            Dim bb = dpn.Ancestors(Of DocPart).FirstOrDefault
            If bb Is Nothing Then
                Return False
            End If

            ' 「挿入オプション」は「内容のみ」
            Dim behav = bb.Descendants(Of Behavior).FirstOrDefault
            If behav Is Nothing Then
                Return False
            End If
            If behav.Val.Value <> DocPartBehaviorValues.Content Then
                Return False
            End If

            ' 「ビルディング ブロック定義」本文
            ' 解答例は段落1つだが、 Word の自動段落追加対応でもOKとする
            If bb.DocPartBody.Elements(Of Paragraph).Count <> 1 Then
                If bb.DocPartBody.Elements(Of Paragraph).Count <> 2 Then
                    Return False
                End If
                If bb.DocPartBody.Elements(Of Paragraph).LastOrDefault.ChildElements.Count <> 0 Then
                    Return False
                End If
            End If

            ' 「ビルディング ブロック定義」本文内の部品数
            Dim drawings = bb.DocPartBody.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)
            ' Descendants counts drawings nested at any depth, so two shapes in separate runs or
            ' paragraphs give a count of 2 and fail.
            If drawings.Count <> 1 Then
                Return False
            End If

            ' 「ビルディング ブロック定義」本文内の field コード
            Dim workInstrText = Me.GetCombinedInstrText(bb.DocPartBody)

            '解答ファイルの先頭段落の field コード
            Dim answerInstrText = Me.GetCombinedInstrText(Me.AnswerDocument.Paragraphs.FirstOrDefault.Source)

            ' The comparison is ordinal and exact, so extra spaces or different switch order in
            ' the field code fail even if the field behaves the same.
            If workInstrText.Equals(answerInstrText) = False Then
                Return False
            End If
        End Using

        ' Reached only after every check inside the Using block passed; leaving the block closes
        ' the template.
        Return True

    End Function

    Private Function GetCombinedInstrText(rootNode As OpenXmlElement) As String

        ' Field code texts are joined in document order with no separator; a node with no field
        ' codes yields an empty string.
        Dim fcs = rootNode.Descendants(Of FieldCode)
        Dim sb As New StringBuilder
        For Each fc In fcs
            sb.Append(fc.InnerText)
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Returns the first Drawing with a rectangle preset geometry, or Nothing if there is none.
    ''' </summary>
    Private Function GetRectangleDrawing(root As OpenXmlElement) As DocumentFormat.OpenXml.Wordprocessing.Drawing

        'Descendantsで正しく該当要素に辿り着き、取得できる。
        For Each nDrawing In root.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)
            ' A drawing counts as soon as any preset geometry beneath it is a rectangle; the loop
            ' returns the first such drawing in document order.
            Dim prstGeom = nDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.PresetGeometry).Where(Function(p) p.Preset.Value = DocumentFormat.OpenXml.Drawing.ShapeTypeValues.Rectangle).FirstOrDefault
            If prstGeom Is Nothing Then
            Else
                Return nDrawing
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Friend and Shared, so other code in the assembly can locate the same template without an
    ''' instance of this verifier.
    ''' </summary>
    Friend Shared Function GetBuildingBlocksInfo() As FileInfo

        ' The template is looked up in the user's Documents folder.
        Return New FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal, Environment.SpecialFolderOption.None), BuildingBlocksFileName))

    End Function

End Class
