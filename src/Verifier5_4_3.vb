' Checks that the style ツアー名 in the work document matches the answer's, and that each listed
' paragraph has the same run layout and run styles as in the answer. VerifyInner first compares
' the styles with IsSameStyle. It then finds each TargetTexts paragraph in both documents and
' pairs their direct child runs by position. Any difference ends the check with False.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing


Public Class Verifier5_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyle As String = "ツアー名"
    Private Shared ReadOnly TargetTexts As New List(Of String) From {"　御中", "３月のおすすめツアー", "ワード旅行では、毎月おすすめの観光スポットを満載したツアーを企画しています。", "お得意様だけに、いち早く情報をお届けしております。お申し込みはお早めにどうぞ！", "名城めぐりツアー", "国宝の4つの城『姫路城・彦根城・松本城・犬山城』をめぐるツアー"}

    ''' <summary>
    ''' 検証内容（<see cref="AbstractVerifier.VerificationItems"/>）をひとつひとつ検証します。
    ''' </summary>
    ''' <returns>検証に成功した場合、true。失敗した場合、false。</returns>
    ''' <remarks>
    ''' <para>★<see cref="AbstractVerifier.VerificationItems"/>にすでに<see cref="VerificationItem"/>が登録されている場合、それらの検証に成功したときにtrueを返してください。</para>
    ''' <para>★<see cref="VerificationItem"/>を登録されていない場合、独自の検証を行ってください。</para>
    ''' </remarks>
    Protected Overrides Function VerifyInner() As Boolean
        ' A work document without this style fails at once, before the answer style is read.
        Dim WorkStyle As Style = WorkDocument.GetStyle(TargetStyle)
        If WorkStyle Is Nothing Then Return False
        Dim AnswerStyle As Style = AnswerDocument.GetStyle(TargetStyle)
        If Not IsSameStyle(WorkStyle, AnswerStyle) Then Return False
        For Each TargetText As String In TargetTexts
            Dim WorkParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
            If WorkParagraph Is Nothing Then Return False
            Dim AnswerParagraph As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
            ' Elements takes only direct child runs, so runs nested inside hyperlinks or simple
            ' fields are not counted.
            Dim WorkRuns As IEnumerable(Of Run) = WorkParagraph.Elements(Of Run)()
            Dim AnswerRuns As IEnumerable(Of Run) = AnswerParagraph.Elements(Of Run)()
            ' Run counts must agree exactly, so splitting or merging runs fails even when the text
            ' is the same; runs are then paired by index.
            If Not WorkRuns.Count = AnswerRuns.Count Then Return False
            For i As Integer = 0 To AnswerRuns.Count - 1
                If (WorkRuns(i).RunProperties Is Nothing) Xor (AnswerRuns(i).RunProperties Is Nothing) Then Return False
                ' Runs without properties on both sides are skipped; otherwise only the character
                ' style w:rStyle is compared, so direct formatting such as bold on a run is not
                ' checked.
                If (WorkRuns(i).RunProperties Is Nothing) AndAlso (AnswerRuns(i).RunProperties Is Nothing) Then Continue For
                If Not IsSameVal_OpenXmlLeafElement(Of RunStyle)(WorkRuns(i).RunProperties.RunStyle, AnswerRuns(i).RunProperties.RunStyle) Then Return False
            Next
        Next
        Return True

    End Function

    ''' <summary>
    ''' Compares name, italic presence and color. When both styles have run properties but neither
    ''' has a Color element, the result is False, so such styles pass only if both carry w:color
    ''' with matching Val, ThemeColor and ThemeTint.
    ''' </summary>
    Private Function IsSameStyle(ByVal workStyle As Style, ByVal answerStyle As Style) As Boolean
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleName.Val, answerStyle.StyleName.Val) Then Return False
        If (workStyle.StyleRunProperties Is Nothing) Xor (answerStyle.StyleRunProperties Is Nothing) Then Return False
        If answerStyle.StyleRunProperties Is Nothing AndAlso answerStyle.StyleRunProperties Is Nothing Then Return True
        If (workStyle.StyleRunProperties.Italic Is Nothing) Xor (answerStyle.StyleRunProperties.Italic Is Nothing) Then Return False
        If (workStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Xor (answerStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Then Return False
        If (workStyle.StyleRunProperties.Color Is Nothing) Xor (answerStyle.StyleRunProperties.Color Is Nothing) Then Return False
        If (workStyle.StyleRunProperties.Color Is Nothing) AndAlso (answerStyle.StyleRunProperties.Color Is Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.Val, answerStyle.StyleRunProperties.Color.Val) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(workStyle.StyleRunProperties.Color.ThemeColor, answerStyle.StyleRunProperties.Color.ThemeColor) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.ThemeTint, answerStyle.StyleRunProperties.Color.ThemeTint) Then Return False
        Return True
    End Function
End Class
