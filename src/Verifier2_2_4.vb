' Grades a style task by comparing style definitions in the work document with those in the answer
' document. The three styles in StyleNames must exist and carry run properties, and those
' properties must serialize to exactly the same XML as the answer's. Each of the 23 styles in
' IncorrectStyleNames must also exist and match the answer's whole inner XML, so any change to
' those other styles fails the task. The first failed check returns False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' タスク2-2-4 検証クラス
''' </summary>
Public Class Verifier2_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 検証対象のスタイル
    ''' </summary>
    Private Shared ReadOnly StyleNames As New List(Of String) From {
        "heading 1",
        "見出し 1 (文字)",
        "材料"
    }
    ''' <summary>
    ''' 解答と同じであることを検証するスタイル
    ''' </summary>
    Private Shared ReadOnly IncorrectStyleNames As New List(Of String) From {
        "Normal",
        "Default Paragraph Font",
        "Normal Table",
        "No List",
        "caption",
        "footnote text",
        "脚注文字列 (文字)",
        "footnote reference",
        "annotation reference",
        "annotation text",
        "コメント文字列 (文字)",
        "annotation subject",
        "コメント内容 (文字)",
        "Balloon Text",
        "吹き出し (文字)",
        "No Spacing",
        "行間詰め (文字)",
        "header",
        "ヘッダー (文字)",
        "footer",
        "フッター (文字)",
        "Title",
        "表題 (文字)"
    }

    ''' <summary>
    ''' 検証処理を行います。
    ''' </summary>
    ''' <returns> 検証結果を返します（TRUE:正解/FALSE:不正解）</returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' ==================================================================================
        ' 指定されたスタイルが正しく設定されていることを検証する
        ' ==================================================================================
        For Each StyleName As String In StyleNames

            ' ----------------------------------------------------------------------------------
            ' 1) ワークファイル・解答ファイル双方で「スタイル名」のスタイルを取得する
            ' ----------------------------------------------------------------------------------
            ' ワークファイル
            Dim WorkStyle As Style = WorkDocument.GetStyleByName(StyleName)
            ' A listed style missing from the work document fails at once. All three StyleNames
            ' entries are checked before any IncorrectStyleNames entry. The OuterXml comparison
            ' below is a plain string comparison, so the same formatting written with a different
            ' attribute order, or with one extra child element, counts as different.
            If WorkStyle Is Nothing Then Return False

            ' 解答ファイル
            Dim AnswerStyle As Style = AnswerDocument.GetStyleByName(StyleName)

            ' ----------------------------------------------------------------------------------
            ' 2) 対象となるスタイルの「文字の書式」の設定を検証する
            ' ----------------------------------------------------------------------------------
            ' スタイル内部にStyleRunProperties要素自体の存在しない場合、「書式なし」なので「不正解」
            If WorkStyle.StyleRunProperties Is Nothing Then Return False

            ' 解答ファイルのスタイルにある文字の書式とOuterXmlで一致するかを検証
            If Not WorkStyle.StyleRunProperties.OuterXml.Equals(AnswerStyle.StyleRunProperties.OuterXml) Then Return False

        Next

        ' ==================================================================================
        ' Verifier2_2_4.IncorrectStyleNames のスタイルが解答と一致していることを検証する
        ' ==================================================================================

        For Each StyleName As String In IncorrectStyleNames

            ' ----------------------------------------------------------------------------------
            ' 1) ワークファイル・解答ファイル双方で「スタイル名」のスタイルを取得する
            ' ----------------------------------------------------------------------------------
            ' ワークファイル
            Dim WorkStyle As Style = WorkDocument.GetStyleByName(StyleName)
            ' Every style in this second list must also be present. InnerXml holds only the
            ' style's child elements, such as name, basedOn, pPr and rPr. The attributes on the
            ' style element itself, such as its id or type, are not part of the comparison.
            If WorkStyle Is Nothing Then Return False

            ' 解答ファイル
            Dim AnswerStyle As Style = AnswerDocument.GetStyleByName(StyleName)

            ' スタイル（WorkStyle.InnerXml) が解答のスタイル（AnswerStyle.InnerXml)と一致しているかを検証する
            If Not WorkStyle.InnerXml.Equals(AnswerStyle.InnerXml) Then Return False
        Next

        ' Reached only when all 3 formatted styles and all 23 other styles have matched the answer
        ' document.
        Return True

    End Function

End Class
