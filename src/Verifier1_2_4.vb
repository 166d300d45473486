' Checks document protection, per-style locking in latent styles, and run font sizes in the title
' paragraph against the answer document. VerifyInner first walks the work document's latent style
' exceptions. It requires a locked attribute on a fixed list of style names and forbids one on
' every other name. It then compares protection enforcement and formatting with the answer and
' requires several settings elements to be absent. Finally it pairs the runs of the paragraph
' containing TargetText with the answer's runs by position and compares their font size elements.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Word2019 Ex
''' </summary>
''' <remarks>
''' 文書の保護を設定する
''' </remarks>
Public Class Verifier1_2_4
    Inherits AbstractWordprocessingDocumentVerifier
    '「簡単に作れる！ロールパンのレシピ」の文字列
    Private Const TargetText As String = "簡単に作れる！ロールパンのレシピ"

    ''' <summary>
    ''' 対象の文字をチェックする
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        'A1-2-4
        '文書の保護設定内に'正しく'書き込みがされているか
        Dim tDocProtection As DocumentProtection = WorkDocument.Settings.DocumentProtection
        ' Without a documentProtection element in settings there is nothing to compare, so the
        ' check fails before the styles are inspected.
        If tDocProtection Is Nothing Then
            Return False
        End If

        Dim aDocProtection As DocumentProtection = AnswerDocument.Settings.DocumentProtection

        'latentStyles内のlockedタグの階層を条件として指定
        Dim tStyles As Styles = WorkDocument.StyleDefinitionsPart.Styles
        Dim aStyles As Styles = AnswerDocument.StyleDefinitionsPart.Styles

        'styles.xml//w:latentStylesの子要素にある
        'w:lsdException/@w:nameの値と各要素の配置が一致していればOK
        Dim tLatentStyleExceptionInfo = tStyles.LatentStyles.Descendants(Of LatentStyleExceptionInfo)()
        Dim aLatentStyleExceptionInfo = aStyles.LatentStyles.Descendants(Of LatentStyleExceptionInfo)()

        For i As Integer = 0 To tLatentStyleExceptionInfo.Count - 1
            Dim tName As String = tLatentStyleExceptionInfo(i).Name

            ' Exceptions are matched by name, not position; a work exception with no same-named
            ' answer exception is skipped rather than failing.
            Dim answerException = aLatentStyleExceptionInfo.Where(Function(n) tName.Equals(n.Name)).FirstOrDefault()

            If answerException Is Nothing Then
                '該当項目なし。チェック必須ではないためスキップ
                Continue For
            End If

            Select Case tName
                ' For these names the locked attribute must be present with a value; whether that
                ' value is true or false is not checked.
                Case "Normal", "List Bullet", "heading 3", "header", "footer", "caption", "Default Paragraph Font", "HTML Top of Form", "HTML Bottom of Form", "Normal Table", "No List", "Table Grid", "Revision"
                    'locked属性がある場合は、true/false問わず存在するかを確認
                    If tLatentStyleExceptionInfo(i).Locked Is Nothing OrElse tLatentStyleExceptionInfo(i).Locked.HasValue = False Then
                        Return False
                    End If
                Case Else
                    '上記以外のスタイルにlocked属性があれば誤り
                    If tLatentStyleExceptionInfo(i).Locked IsNot Nothing Then
                        Return False
                    End If
            End Select
        Next

        '処理の都合上上記の段階でfalseが返っている可能性があるので
        '満たすべき要件がすべて出そろった段階でないと確定的なtrueは返せない

        If tDocProtection.Enforcement.Value.Equals(aDocProtection.Enforcement.Value) = False Then
            '文書の保護が無効になっていた
            Return False
        End If

        ' A missing formatting attribute fails; when it is present, its value must equal the
        ' answer's.
        If tDocProtection.Formatting Is Nothing OrElse tDocProtection.Formatting.Value.Equals(aDocProtection.Formatting.Value) = False Then
            '編集の種類が異なっていた
            Return False
        End If

        ' None of the next four items may be present in the work settings: the auto-format
        ' override, the two style-lock flags, or an edit restriction on documentProtection.
        If WorkDocument.Settings.AutoFormatOverride IsNot Nothing Then
            Return False
        End If

        If WorkDocument.Settings.StyleLockThemesPart IsNot Nothing Then
            Return False
        End If

        If WorkDocument.Settings.StyleLockStylesPart IsNot Nothing Then
            Return False
        End If

        If WorkDocument.Settings.DocumentProtection.Edit IsNot Nothing Then
            Return False
        End If

        Dim tParagraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If tParagraph Is Nothing Then
            Return False
        End If

        Dim aParagraph = AnswerDocument.GetParagraph(TargetText, True, False, True)

        Dim tRuns = tParagraph.Elements(Of Run)()
        If tRuns Is Nothing Then
            Return False
        End If

        Dim aRuns = aParagraph.Elements(Of Run)()

        ' Runs are paired by index below, so the work paragraph must have exactly as many runs as
        ' the answer paragraph.
        If tRuns.Count <> aRuns.Count Then
            Return False
        End If

        For i As Integer = 0 To aRuns.Count - 1
            ' If substitutes an empty RunProperties for a run that has none, so both sides go
            ' through the same comparison without a null check.
            Dim tRunProperty = If(tRuns(i).RunProperties, New RunProperties())
            Dim aRunProperty = If(aRuns(i).RunProperties, New RunProperties())

            ' A run without run properties has no size. The size and the
            ' complex-script size must both match the answer.
            If IsSameVal_OpenXmlLeafElement(tRunProperty.GetFirstChild(Of FontSize), aRunProperty.GetFirstChild(Of FontSize)) = False Then
                Return False
            End If

            If IsSameVal_OpenXmlLeafElement(tRunProperty.GetFirstChild(Of FontSizeComplexScript), aRunProperty.GetFirstChild(Of FontSizeComplexScript)) = False Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
