' Confirms that the paragraph matched by TargetText contains a DATE field whose instruction text
' equals AnswerText exactly. VerifyInner finds the paragraph, GetRuns isolates the runs lying
' strictly between the first field-begin marker and the first field-end marker, and
' GetFieldCodeText joins only the field-code text of those runs.
Imports System.Text
Imports DocumentFormat.OpenXml.Office2010.Word
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetText As String = "アンケート回答日：" & " DATE " & " \@ " & """MM/d/yyyy"" " & " \* MERGEFORMAT " '範囲選択された文字列
    Const AnswerText As String = " DATE " & " \@ " & """MM/d/yyyy"" " & " \* MERGEFORMAT " '作成されたﾌｨｰﾙﾄﾞｺｰﾄﾞ

    Protected Overrides Function VerifyInner() As Boolean

        '①選択範囲を含むパラグラフを取得

        Dim ParagraphWork As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim ParagraphAnswer As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)

        If ParagraphWork Is Nothing Then
            Return False
        End If

        '②開始を指定するfield_charを持つRunと終了を指定するfield_charを持つRunを取得してその間にあるRun（配列）を取得する

        Dim WorkRuns As IEnumerable(Of Run) = GetRuns(ParagraphWork)

        '③囲まれたFieldCode要素のテキストを取得する

        Dim WorkText = GetFieldCodeText(WorkRuns)

        If Not WorkText.Equals(AnswerText) Then Return False

        Return True

    End Function

    Private Function GetRuns(paragraph As Paragraph) As IEnumerable(Of Run)

        Dim RunsCollection = paragraph.Descendants(Of Run)          'ﾊﾟﾗｸﾞﾗﾌ内の全てのRunを取得

        '技:1  フィールドの開始（FieldCharType = Begin）を持つ最初のRunを特定

        Dim beginRun As Run

        beginRun = paragraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin)

        If beginRun Is Nothing Then
            Return Nothing
        End If
        Dim beginIndex As Integer = RunsCollection.IndexOf(beginRun)

        '技:2  フィールドの終了（FieldCharType = End）を持つ最初のRunを特定

        Dim endRun As Run

        ' Taking the first End rather than the last limits the check to the first field in the
        ' paragraph. With nested fields, the inner field's End marker would close the range.
        endRun = paragraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.End)

        If endRun Is Nothing Then
            Return Nothing
        End If
        Dim endIndex As Integer = RunsCollection.IndexOf(endRun)        'indexだけ必要

        'フィールドの開始と終了の間にあるRunを選択

        Return RunsCollection.Where(Function(r) beginIndex < RunsCollection.IndexOf(r) AndAlso RunsCollection.IndexOf(r) < endIndex)

    End Function

    Private Function GetFieldCodeText(Runs As IEnumerable(Of Run)) As String

        Dim sb As New StringBuilder

        For Each run In Runs '配列内をeachで回し

            ' Only instruction text is read, so the displayed date never affects the comparison.
            ' Instruction pieces split across runs, such as " DATE " and " \@ ", are joined in
            ' document order to rebuild AnswerText.
            For Each fieldcode In run.Descendants(Of FieldCode)          'FieldCode要素ごとに

                Dim RunFieldCodeInner = fieldcode.InnerText '各FieldCodeのinnertextを

                If RunFieldCodeInner IsNot Nothing Then 'Nothingでない場合にAppend

                    sb.Append(RunFieldCodeInner)
                End If

            Next

        Next

        Return sb.ToString

    End Function

End Class
