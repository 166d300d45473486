Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' タスク2-2-2 検証クラス
''' </summary>
Public Class Verifier2_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 回答テキスト
    ''' </summary>
    Private Const AnswerText As String = "：実験結果"

    ''' <summary>
    ''' 図を識別する図名
    ''' </summary>
    Private Const TargetDraw As String = "Picture 3"

    ''' <summary>
    ''' 検証処理を行います。
    ''' </summary>
    ''' <returns>検証結果を返します（True:正解/False:不正解）</returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' =================================================================================
        ' 図を識別する
        ' =================================================================================
        Dim TargetPatagraph = CType(WorkDocument.GetDrawing(TargetDraw).Parent.Parent, Paragraph)
        ' The picture's paragraph is taken as Parent.Parent of the drawing, and the cast
        ' throws if that ancestor is not a Paragraph. Its position among the body's direct
        ' children finds the caption.
        Dim TargetIndex = WorkDocument.Body.ChildElements.IndexOf(TargetPatagraph)
        ' The caption is the body element right after the picture's paragraph. If that element
        ' is a table or anything other than a Paragraph, there is no caption.
        Dim TargetNextPara = TryCast(WorkDocument.Body.ChildElements(TargetIndex + 1), Paragraph)
        If TargetNextPara Is Nothing Then Return False
        ' The same lookup in the answer document gives the caption whose field instruction is
        ' the expected one.
        Dim AnswerPatagraph = CType(AnswerDocument.GetDrawing(TargetDraw).Parent.Parent, Paragraph)
        Dim AnswerIndex = AnswerDocument.Body.ChildElements.IndexOf(AnswerPatagraph)
        Dim AnswerNextPara = CType(AnswerDocument.Body.ChildElements(AnswerIndex + 1), Paragraph)

        ' =================================================================================
        ' 図番号がフィールドで設定されていることを検証する
        ' =================================================================================
        ' ワークドキュメント:フィールド取得
        Dim Field = TargetNextPara.Descendants(Of SimpleField).FirstOrDefault()
        ' 解答ドキュメント:フィールド取得
        Dim AnswerField = AnswerNextPara.Descendants(Of SimpleField).FirstOrDefault()

        ' ワークドキュメントにフィールドが存在しない場合、「不正解」
        If Field Is Nothing Then Return False

        ' 設定されているフィールドの Instruction が解答ファイルと異なる場合、「不正解」
        If Not Me.IsSameVal_OpenXmlSimpleType(Field.Instruction, AnswerField.Instruction, Nothing) Then Return False

        ' =================================================================================
        ' キャプションのテキストを検証する
        ' =================================================================================
        ' 段落内の最後のランを取得
        Dim LastRun = TargetNextPara.Descendants(Of Run)().LastOrDefault()
        ' 最後のランのテキストが回答テキストかを検証する
        If Not LastRun.InnerText.Equals(AnswerText) Then Return False

        ' Only the first simple field's instruction and the text of the last run are checked.
        ' Text before the last run is not compared.
        Return True

    End Function

End Class
