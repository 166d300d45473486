' Holds two graders. Verifier2_4_1 finds the paragraph holding a merge field and collects the runs
' strictly between the complex field's begin and end markers. It requires their joined text to
' equal the field instruction followed by the displayed value, then requires the whole paragraph
' text to equal the answer's. Verifier2_4_2 finds a heading paragraph and requires a rendered page
' break inside it with no pageBreakBefore. It fails if the paragraph's own properties contain
' keepNext, keepLines, widowControl or suppressAutoHyphens.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' タスク2-4-1 検証クラス
''' </summary>
Public Class Verifier2_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 対象の段落を識別するテキスト
    ''' </summary>
    Private Const TargetText As String = "株主 MERGEFIELD 氏名"

    ''' <summary>
    ''' 回答テキスト
    ''' </summary>
    Private Const AnswerText As String = " MERGEFIELD 氏名 成海佳世"


    ''' <summary>
    ''' 検証処理を行います。
    ''' </summary>
    ''' <returns> 検証結果を返します（TRUE:正解/FALSE:不正解）</returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' =================================================================================
        ' 段落を識別する
        ' =================================================================================
        Dim Paragraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        ' The answer paragraph is looked up with the same text and the same flags, so both
        ' documents are compared at the same place.
        If Paragraph Is Nothing Then Return False
        ' 回答の入っている段落を取得する
        Dim AnswerParagraph = AnswerDocument.GetParagraph(TargetText, True, False, True)

        ' =================================================================================
        ' すべてのRunを回収取得する
        ' =================================================================================
        ' 段落内からすべてのRunを回収する
        Dim Runs As IEnumerable(Of Run) = GetRuns(Paragraph)
        ' GetRuns returns Nothing when the paragraph has no begin or no end marker. A merge field
        ' stored as a simple field, or typed as plain text, therefore fails here.
        If Runs Is Nothing Then Return False

        ' =================================================================================
        ' Runのテキストを検証する
        ' =================================================================================
        Dim RunsText = GetRunsText(Runs)
        ' スペースまで区切っている(MERGEFIELD で文字列が入っているため）
        If Not RunsText.Equals(AnswerText) Then Return False

        ' =================================================================================
        ' 全体のテキストを検証
        ' =================================================================================
        ' ワークファイルの段落内のテキストと解答ドキュメントのテキストが異なる場合は「不正解」
        If Not Paragraph.InnerText.Equals(AnswerParagraph.InnerText) Then Return False

        ' Both checks must pass: the field's own text, and the paragraph's full text, which
        ' catches changes outside the field.
        Return True

    End Function

    ''' <summary>
    ''' 対象の段落内からフィールドを構成するランの集合を返します。
    ''' </summary>
    ''' <param name="paragraph">対象とする段落</param>
    ''' <returns></returns>
    Private Function GetRuns(paragraph As Paragraph) As IEnumerable(Of Run)
        '==============================================================
        ' 対象ファイルの段落内から以下を抽出する
        ' (1)段落に含まれるRun要素すべて
        ' (2)(1)の中で“フィールドの開始(begin)”を含むRun要素
        ' (3)(1)の中で“フィールドの終了(end)”を含むRun要素
        '  “(2)と(3)の要素の間にあるRunすべて” がフィールドを構成するRun
        '==============================================================
        ' 段落に含まれる要素すべを取得する
        Dim R1 = paragraph.Descendants(Of Run)()

        ' 対象段落内から"フィールドの開始(begin)" を構成する"FieldChar"の存在する index を取得する
        ' FieldCharプロパティのFieldCharTypeプロパティが"FieldCharValues.begin"
        Dim R2 = paragraph.Descendants(Of Run)()
        ' Finds the first run, in document order, whose first FieldChar is a begin marker. Only
        ' the first FieldChar inside each run is examined.
        Dim StartRun = R2.FirstOrDefault(
            Function(r)
                ' Thanks to AndAlso, runs with no FieldChar are skipped before FieldCharType is
                ' read.
                Return (r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing _
                    AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin)
            End Function)

        ' Without a begin marker there is no complex field. The caller treats the Nothing result
        ' as a failure.
        If StartRun Is Nothing Then Return Nothing

        ' R1, R2 and R3 are the same query over the same paragraph. An index taken from R1
        ' therefore lines up with the runs found through R2 and R3.
        Dim StartIndex = R1.IndexOf(StartRun)

        ' “フィールドの終了(end)” の存在する index を取得する
        ' FieldCharプロパティのFieldCharTypeプロパティが"FieldCharValues.End"
        Dim R3 = paragraph.Descendants(Of Run)()
        ' With several fields in the paragraph, the first begin marker is paired with the first
        ' end marker.
        Dim EndRun = R3.FirstOrDefault(
            Function(r)
                Return (r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing _
                    AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.[End])
            End Function)

        ' A begin marker with no end marker in this paragraph also gives Nothing.
        If EndRun Is Nothing Then Return Nothing

        Dim EndIndex = R1.IndexOf(EndRun)

        ' 対象段落内のRun要素で2要素のindex範囲内にあるものを抽出
        Dim MergeFieldRuns As IEnumerable(Of Run) = R1.Where(Function(r) StartIndex < R1.IndexOf(r) AndAlso R1.IndexOf(r) < EndIndex)

        ' Both bounds are exclusive, so the begin and end runs are dropped while the instruction,
        ' separate and result runs are kept. For example, runs [begin][" MERGEFIELD 氏名
        ' "][separate]["成海佳世"][end] sit at indices 0 to 4, and indices 1 to 3 are returned. The
        ' query is deferred and calls IndexOf for every run, so its cost grows with the square of
        ' the run count.
        Return MergeFieldRuns
    End Function

    ''' <summary>
    ''' 対象のランの集合から指定されたテキストを連結して返します。
    ''' </summary>
    ''' <param name="Runs">抽出元のRun要素の集合</param>
    ''' <returns></returns>
    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String

        ' StringBuilder作成
        Dim sb As New System.Text.StringBuilder

        ' Enumerating here is what runs the deferred query from GetRuns.
        For Each item As Run In Runs
            ' タグ内部のテキストを取得
            Dim InnerText = item.InnerText

            ' Texts are appended in document order with no separator. Spacing must therefore come
            ' from the runs themselves, such as the trailing space of the instruction.
            If InnerText IsNot Nothing Then
                sb.Append(InnerText)
            End If
        Next

        ' 結果を文字列で返す
        Return sb.ToString()
    End Function

End Class

''' <summary>
''' タスク2-4-2 検証クラス
''' </summary>
Public Class Verifier2_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 対象の段落を識別するテキスト
    ''' </summary>
    Private Const TargetText As String = "配当金のお支払いについてのお知らせ"


    ''' <summary>
    ''' 検証処理を行います。
    ''' </summary>
    ''' <returns> 検証結果を返します（TRUE:正解/FALSE:不正解）</returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' 段落を識別する
        Dim Paragraph = WorkDocument.GetParagraph(TargetText, False, True, True)

        ' =================================================================================
        ' 段落の直前への改ページの挿入状況を検証する
        ' =================================================================================
        ' 文字列が含まれているパラグラフから「LastRenderedPageBreak」を検索する
        ' 存在しない場合は「不正解」
        Dim LRPageBreak As LastRenderedPageBreak = Paragraph.Descendants(Of LastRenderedPageBreak)().FirstOrDefault()
        ' Word writes lastRenderedPageBreak where a page began in its last layout. Finding one in
        ' this paragraph shows that a page boundary fell within it.
        If LRPageBreak Is Nothing Then Return False

        ' 同じパラグラフ内に「pageBreakBefore」が存在する場合は「不正解」
        Dim PageBreakBefore = Paragraph.ParagraphProperties?.PageBreakBefore
        ' A paragraph that starts its page through the pageBreakBefore property is rejected. The
        ' page break has to come from some other means.
        If PageBreakBefore IsNot Nothing Then Return False

        ' =================================================================================
        ' 「次の段落と分離しない」の設定状況を検証する
        ' =================================================================================
        ' 文字列が含まれているパラグラフから「keepNext」を検索する
        ' 存在した場合は「不正解」
        Dim KeepNext As KeepNext = Paragraph.ParagraphProperties?.Descendants(Of KeepNext)().FirstOrDefault()
        ' Only the paragraph's own properties are searched, so a setting inherited from a style is
        ' not seen. A paragraph with no properties passes through the null-conditional operator.
        If KeepNext IsNot Nothing Then Return False

        ' =================================================================================
        ' 「段落中では分離しない」の設定状況を検証する
        ' =================================================================================
        ' 文字列が含まれているパラグラフから「keepLines」を検索する
        ' 存在した場合は「不正解」
        Dim KeepLines As KeepLines = Paragraph.ParagraphProperties?.Descendants(Of KeepLines)().FirstOrDefault()
        ' This uses the same rule as keepNext: keepLines set directly on the paragraph fails.
        If KeepLines IsNot Nothing Then Return False

        ' =================================================================================
        ' 「最終行の文字数を保つ」の設定状況を検証する
        ' =================================================================================
        ' 文字列が含まれているパラグラフから「widowControl」を検索する
        ' 存在した場合は「不正解」
        Dim WidowControl As WidowControl = Paragraph.ParagraphProperties?.Descendants(Of WidowControl)().FirstOrDefault()
        ' Presence alone fails. Even a widowControl element that turns the setting off is
        ' rejected.
        If WidowControl IsNot Nothing Then Return False


        ' =================================================================================
        ' 「ハイフネーションをしない」の設定状況を検証する
        ' =================================================================================
        ' 文字列が含まれているパラグラフから「suppressAutoHyphens」を検索する
        ' 存在した場合は「不正解」
        Dim SuppressAutoHyphens As SuppressAutoHyphens = Paragraph.ParagraphProperties?.Descendants(Of SuppressAutoHyphens)().FirstOrDefault()
        ' As with the checks above, any suppressAutoHyphens element in the paragraph properties
        ' fails, whatever its value.
        If SuppressAutoHyphens IsNot Nothing Then Return False


        ' Passes only when the rendered page break is present and none of the five properties is
        ' set directly on the paragraph.
        Return True
    End Function

End Class
