' Checks that a paragraph was pasted at a later position in the work document with its formatting
' kept. VerifyInner first confirms that the paragraph after the BeforeParagraphText match still
' reads TargetParagraphText. It then takes the paragraph after TargetPasteBeforeParagraphText and
' requires that its text equal TargePasteText, that its paragraph style ID match the paragraph
' above, and that each run carry Bold and a 24 font size. Finally, the paragraph after the pasted
' one must contain TargetPasteAfterParagraphText and have no numbering; any failed check returns
' False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>3_7_1検証クラス</summary>
Public Class Verifier3_7_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>対象前段落</summary>
    Private Const BeforeParagraphText As String = "食物摂取の目安となる"
    ''' <summary>対象段落テキスト</summary>
    Private Const TargetParagraphText As String = "一日に必要なカロリー量は、年齢、性別、生活パターンによって異なりますが、ここでは割り出し方の一例を紹介します。"
    ''' <summary>貼り付け対象</summary>
    Private Const TargePasteText As String = "一日に必要なカロリー量を計算する"

    ''' <summary>貼り付け対象前テキスト</summary>
    Private Const TargetPasteBeforeParagraphText As String = "生活パターンから体重1kgあたりに必要なカロリー値を確認する"
    ''' <summary>貼り付け対象後テキスト</summary>
    Private Const TargetPasteAfterParagraphText As String = "● 標準体重の計算 ＝＞ "

    ''' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean

        ' 対象段落に移動できること
        Dim targetParagraph As Paragraph = MyBase.WorkDocument.GetParagraph(BeforeParagraphText, True, False, True)?.NextSibling(Of Paragraph)()

        ' 対象段落を検索し、そこから1つ下の段落（貼り付け元段落）
        If targetParagraph Is Nothing OrElse Not targetParagraph.InnerText.Equals(TargetParagraphText) Then Return False

        ' 貼り付け先段落が存在すること
        Dim beforeParagraph As Paragraph = MyBase.WorkDocument.GetParagraph(TargetPasteBeforeParagraphText, False, False, True)

        '貼り付け対象先段落を検索
        Dim targetPasteParagraph As Paragraph = beforeParagraph?.NextSibling(Of Paragraph)()

        ' 検索した段落が貼り付け対象段落と同一なら
        If targetPasteParagraph Is Nothing OrElse Not targetPasteParagraph.InnerText.Equals(TargePasteText) Then Return False

        ' 段落の書式が同じであること
        If Not Me.IsSameVal_OpenXmlSimpleType(Of StringValue)(
            beforeParagraph.ParagraphProperties?.ParagraphStyleId?.Val,
            targetPasteParagraph.ParagraphProperties?.ParagraphStyleId?.Val,
            Nothing) Then

            ' The pasted paragraph must share the paragraph style of the paragraph directly above
            ' it, so a paste that brought in a different style fails here.
            Return False
        End If

        ' 貼り付け対象段落のランを検索
        Dim targetPasteRuns As IEnumerable(Of Run) = targetPasteParagraph.Descendants(Of Run)()

        ' Descendants also reaches runs nested inside hyperlinks or other containers, and a
        ' paragraph with no runs passes this loop without any check.
        For Each run In targetPasteRuns
            Dim runProp As RunProperties = run.RunProperties

            ' Only the presence of a Bold element is tested, not its value; a run with no
            ' RunProperties also fails through the null-conditional.
            If runProp?.Bold Is Nothing Then
                Return False
            Else
                ' サイズは12で取り込まれているはず
                If runProp.FontSize Is Nothing OrElse runProp.FontSize.Val.Value.Equals("24") = False Then
                    ' FontSize is stored in half-points, so "24" means 12 pt; the value is
                    ' compared as an exact string, so "24.0" or a missing Val does not match.
                    Return False
                End If
            End If
        Next

        ' 貼り付けた段落の1つ下の段落に文章があるはず
        Dim nextParagraph As Paragraph = targetPasteParagraph.NextSibling(Of Paragraph)()

        ' 段落が存在しており、かつ箇条書きが設定されていない
        If nextParagraph.InnerText.Contains(TargetPasteAfterParagraphText) = False OrElse
                nextParagraph.ParagraphProperties?.GetFirstChild(Of NumberingProperties)() IsNot Nothing Then
            ' The next paragraph must hold the expected text and carry no numbering.
            Return False
        End If

        ' Reached only when the source paragraph, pasted paragraph, run formatting and following
        ' paragraph all passed.
        Return True
    End Function
End Class
