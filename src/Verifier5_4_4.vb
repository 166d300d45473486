' Checks that the drawing in the paragraph after a fixed anchor paragraph carries the expected
' figure caption and sits at the same vertical offset as in the answer document. VerifyInner finds
' the anchor paragraph in both the work and answer documents and steps to the next sibling
' paragraph. It takes the first drawing there, reads the caption from the drawing's first inner
' paragraph, and then compares the vertical position offsets. GetDrawingbyName is a separate
' lookup by shape name that VerifyInner does not call.
Imports System
Imports System.Linq

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Spreadsheet

Imports Zalrovan.Mos.Mos2019.Core


''' <summary>
''' 問題「6-4-4」の検証を行う機能を提供します。
''' </summary>
Public Class Verifier5_4_4
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractWordprocessingDocumentVerifier


    Private Const TargetNextText As String = "締切日：出発日の20日前まで"      '検索テキスト（Next）

    ''' <summary>
    ''' Expected caption as the caption paragraph's InnerText reads it, with the SEQ field
    ''' instruction and its result joined together.
    ''' </summary>
    Private Const TargetText As String = "図  SEQ 図 \* ARABIC 1：姫路城"       '検索テキスト





    Protected Overrides Function VerifyInner() As Boolean

        '作業フォルダの対象段落を抽出
        Dim workNextParagraph = Me.WorkDocument.GetParagraph(TargetNextText, True, False, True).NextSibling(Of Paragraph)
        If workNextParagraph Is Nothing Then Return False

        '解答フォルダの対象段落を抽出
        Dim answerNextParagraph = Me.AnswerDocument.GetParagraph(TargetNextText, True, False, True).NextSibling(Of Paragraph)


        '図形描画の検証（作業フォルダ・解答フォルダ）
        Dim workDrawing = workNextParagraph.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).FirstOrDefault
        Dim answerDrawing = answerNextParagraph.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).FirstOrDefault
        If workDrawing Is Nothing Then Return False

        '図のパラグラフを順検索し、対象テキストの検索
        Dim workCaptionParagraph = workDrawing.Descendants(Of Paragraph).FirstOrDefault
        Dim answerCaptionParagraph = answerDrawing.Descendants(Of Paragraph).FirstOrDefault

        ' The work caption only has to be a substring of TargetText, so a caption reading just
        ' "1：姫路城" also passes.
        If workCaptionParagraph Is Nothing Then Return False

        '段落内テキストの比較
        If TargetText.Contains(workCaptionParagraph.InnerText) = False Then Return False


        '図の垂直ポジション比較（作業と解答）
        Dim workVerticalPosition = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition).FirstOrDefault
        ' Offsets are compared as text, so equal EMU values pass and any difference fails; a
        ' missing work offset yields Nothing and fails.
        Dim answerVerticalPosition = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition).FirstOrDefault

        'オフセット値の比較
        If answerVerticalPosition.PositionOffset.InnerText.Equals(workVerticalPosition?.PositionOffset?.InnerText) = False Then Return False


        '全ての品質基準が合格なので結果Trueを返す
        Return True

    End Function

    ''' <summary>
    ''' ドキュメント上の図形を名前付き（オブジェクト選択ウィンドウ）で抽出する
    ''' </summary>
    ''' <param name="document">検索対象のドキュメント</param>
    ''' <param name="name">図形名</param>
    ''' <returns>対象の図形</returns>
    Public Function GetDrawingbyName(document As WordprocessingDocument, name As String) As DocumentFormat.OpenXml.Wordprocessing.Drawing

        Dim foundDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = Nothing

        '全てのドキュメント内の図形を列挙する
        For Each drawing In document.Body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)

            Dim docProps = drawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties).FirstOrDefault

            If docProps Is Nothing Then Continue For

            ' The match on the docPr name is exact and case-sensitive, and the first matching
            ' drawing in document order is returned; Nothing is returned when none matches.
            If name.Equals(CStr(docProps.Name)) Then
                '一致する場合、該当の図形を対象とする
                foundDrawing = drawing
                Exit For
            End If

        Next

        Return foundDrawing

    End Function

End Class
