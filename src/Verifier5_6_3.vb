' Checks that the first paragraph of the default header of the work document's last section shows
' the document title through a TITLE field, either left aligned or with no alignment set.
' VerifyInner tries IsSame_Pattern, which accepts a simple field, and falls back to
' IsSame_Pattern2. IsSame_Pattern2 accepts a complex field whose runs between its begin and end
' characters spell TitleFieldText. GetRuns selects those runs and GetRunsText joins their text.
Imports Zalrovan.Mos.Mos2019.Core
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Linq.Expressions
Imports System.Text

Imports DocumentFormat.OpenXml.Wordprocessing


''' <summary>
''' 問題「6-3」の検証を行う機能を提供します。
''' </summary>
Public Class Verifier5_6_3
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Private Const TitleFieldInstruction As String = "TITLE   \* MERGEFORMAT"
    Private Const TitleText As String = "家庭菜園のすすめ"
    ''' <summary>
    ''' Instruction text followed by the field result, as a paragraph's InnerText reads for a
    ''' complex TITLE field.
    ''' </summary>
    Private Const TitleFieldText As String = " TITLE   \* MERGEFORMAT 家庭菜園のすすめ"

    Protected Overrides Function VerifyInner() As Boolean

        '条件1/2:（ドキュメントタイトル）に関する検証
        '-------------------------------------------------------------------------------------------

        If Me.IsSame_Pattern = False Then
            '該当データが無ければ、パターン2を捜査
            If Me.IsSame_Pattern2 = False Then Return False
        End If

        Return True

    End Function

    Private Function IsSame_Pattern() As Boolean

        '※パターン1　、文書のプロパティでタイトルが１行の場合該当

        Dim sectionProps = Me.WorkDocument.Body.Descendants(Of SectionProperties).LastOrDefault
        ' The last sectPr in the body belongs to the final section, and only its default header
        ' reference is used.
        Dim headerRef = sectionProps.Elements(Of HeaderReference).FirstOrDefault(Function(hr) hr.Type.Value = HeaderFooterValues.Default)
        If headerRef Is Nothing Then Return False

        Dim targetHeader = Me.GetHeader(Me.WorkDocument, headerRef.Id.Value)
        ' Only the header's first top-level paragraph is examined.
        Dim headerParagraph = targetHeader.Elements(Of Paragraph).FirstOrDefault

        ' When the instruction is not in the text, a fldSimple carrying it in its instr attribute
        ' is required. The text test below then demands exactly TitleText, which a paragraph whose
        ' text holds the instruction cannot meet.
        If (headerParagraph.InnerText.Contains(TitleFieldInstruction)) = False Then
            'フィールドが含まれるか確認する
            Dim field = headerParagraph.Descendants(Of SimpleField).FirstOrDefault
            If field Is Nothing Then Return False
            If (field.Instruction.InnerText.Contains(TitleFieldInstruction)) = False Then Return False
        End If

        'ドキュメントのタイトル：家庭菜園のすすめ
        '元の文書のタイトルがそのまま表示される
        If (headerParagraph.InnerText.Equals(TitleText)) = False Then Return False

        '配置：左揃え
        '既定の配置がそのまま適用される

        If headerParagraph.ParagraphProperties?.Justification Is Nothing Then
        Else
            ' A missing justification is accepted as the default left alignment; an explicit one
            ' must be Left, so center fails.
            If headerParagraph.ParagraphProperties.Justification.Val.Value.Equals(JustificationValues.Left) = False Then Return False
        End If

        Return True

    End Function

    Private Function IsSame_Pattern2() As Boolean

        ' パターン2
        ' 文書のプロパティでタイトルが２行以上の場合該当

        Dim sectionProps = Me.WorkDocument.Body.Descendants(Of SectionProperties).LastOrDefault
        Dim headerRef = sectionProps.Elements(Of HeaderReference).FirstOrDefault(Function(hr) hr.Type.Value = HeaderFooterValues.Default)
        If headerRef Is Nothing Then Return False

        Dim targetHeader = Me.GetHeader(Me.WorkDocument, headerRef.Id.Value)
        Dim headerParagraph = targetHeader.Elements(Of Paragraph).FirstOrDefault

        ' Only the runs strictly between the begin and end field characters are used, so the
        ' instruction and result runs must together spell TitleFieldText.
        Dim runs = GetRuns(headerParagraph)
        ' Nothing means no begin or no end field character was found in the paragraph.
        If runs Is Nothing Then Return False
        ' Do the runs that represent the fields have the right form?
        If GetRunsText(runs).Equals(TitleFieldText) = False Then Return False

        'ドキュメントのタイトル：家庭菜園のすすめ[改行]
        '元の文書のタイトルがそのまま表示される
        If headerParagraph.InnerText.Equals(TitleFieldText) = False Then Return False


        '配置：左揃え
        '既定の配置がそのまま適用される

        If headerParagraph.ParagraphProperties?.Justification Is Nothing Then
        Else
            If headerParagraph.ParagraphProperties.Justification.Val.Value.Equals(JustificationValues.Left) = False Then Return False
        End If

        Return True

    End Function

    Private Function GetRuns(targetParagraph As Paragraph) As IEnumerable(Of Run)

        ' Get the runs between the field's begin and end characters.
        Dim runs = targetParagraph.Descendants(Of Run)
        ' Only the first fldChar in each run is looked at, and the first begin and first end in
        ' the paragraph bound the field.
        Dim beginRun = runs.FirstOrDefault(Function(r) Not (r.Descendants(Of FieldChar).FirstOrDefault Is Nothing) AndAlso
                           (r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin))

        If beginRun Is Nothing Then Return Nothing

        Dim beginIndex = runs.IndexOf(beginRun)
        Dim endRun = targetParagraph.Descendants(Of Run).FirstOrDefault(Function(r) Not (r.Descendants(Of FieldChar).FirstOrDefault Is Nothing) AndAlso
                           (r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.End))

        If endRun Is Nothing Then Return Nothing

        Dim endIndex = runs.IndexOf(endRun)

        ' Runs [begin, " TITLE   \* MERGEFORMAT ", separate, 家庭菜園のすすめ, end] give beginIndex 0 and
        ' endIndex 4, so runs 1 to 3 are kept and joined into TitleFieldText. The sequence is lazy
        ' and is evaluated only when GetRunsText iterates it.
        Return runs.Where(Function(r) beginIndex < runs.IndexOf(r) AndAlso runs.IndexOf(r) < endIndex)

    End Function

    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String

        Dim Builder = New StringBuilder()
        For Each runItem In Runs
            Dim run_text = runItem.InnerText
            ' Runs without text add nothing; fldChar-only runs such as the separate marker
            ' contribute an empty piece.
            If run_text Is Nothing Then Continue For
            Builder.Append(run_text)
        Next

        Return Builder.ToString

    End Function

End Class
