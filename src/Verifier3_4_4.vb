' Grades a document-protection task by comparing the work document against the answer document and
' returning False at the first mismatch. The checks run in this order: the lock flags on latent
' style exceptions, the protection Enforcement and Formatting values, the absence of several
' settings elements, and then the run font sizes of the paragraph found by TargetText. The answer
' document supplies only reference values. The work document's DocumentProtection must exist
' before anything else is read.
Imports System.Linq
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Verifier3_4_4
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_4_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>対象段落内のテキスト</summary>
    Private Const TargetText As String = "医食同源について"

    ''' <summary>
    '''   総合検証を行います。
    ''' </summary>
    ''' <returns>
    '''   検証OKならtrue、NGならfalse。
    ''' </returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        'documentProtectionパーツをチェック
        Dim workDocumentProtection = Me.WorkDocument.Settings.DocumentProtection
        ' Without a documentProtection element the task cannot have been done, and later steps
        ' read its Enforcement, Formatting and Edit, so this check comes first.
        If (workDocumentProtection Is Nothing) Then
            Return False
        End If
        Dim answerDocumentProtection = Me.AnswerDocument.Settings.DocumentProtection

        '作業中のスタイル定義部分をチェック
        Dim workStyles = Me.WorkDocument.StyleDefinitionsPart.Styles
        Dim answerStyles = Me.AnswerDocument.StyleDefinitionsPart.Styles

        Dim workLatentStyleExceptionInfos = workStyles.LatentStyles.Descendants(Of LatentStyleExceptionInfo)()
        Dim answerLatentStyleExceptionInfos = answerStyles.LatentStyles.Descendants(Of LatentStyleExceptionInfo)()

        'リッチテキスト書式のスタイル一覧は選択不可にする
        For index = 0 To workLatentStyleExceptionInfos.Count - 1 Step 1
            Dim styleName As String = workLatentStyleExceptionInfos.ElementAtOrDefault(index).Name

            ' Styles are matched across the two documents by Name alone, and FirstOrDefault takes
            ' the first answer entry with that name.
            Dim targetAnswerStyle = answerLatentStyleExceptionInfos.Where(Function(n) styleName.Equals(n.Name)).FirstOrDefault

            '解答データに無ければ評価しない
            If (targetAnswerStyle Is Nothing) Then
                Continue For
            End If

            ' Each listed name must carry a Locked attribute that holds a value, and any other
            ' name that also exists in the answer must carry no Locked attribute at all. For
            ' example, a work entry "heading 1" without Locked fails, and so does an unlisted
            ' style that has Locked present.
            Select Case styleName
                Case "Normal",
                    "heading 1",
                    "heading 2",
                    "heading 3",
                    "toc 1",
                    "toc 2",
                    "header", "footer", "caption", "footnote reference", "footnote text", "endnote reference",
                    "endnote text", "Title", "Hyperlink", "Subtitle",
                    "Default Paragraph Font", "HTML Top of Form", "HTML Bottom of Form", "Normal Table", "No List",
                    "Table Grid", "Revision", "TOC Heading",
                    "Grid Table 2 Accent 5", "Grid Table 3 Accent 5", "Grid Table 6 Colorful Accent 5"

                    If (workLatentStyleExceptionInfos.ElementAtOrDefault(index).Locked Is Nothing) Then
                        Return False
                    Else
                        If (workLatentStyleExceptionInfos.ElementAtOrDefault(index).Locked.HasValue = False) Then
                            Return False
                        End If
                    End If

                Case Else
                    If (workLatentStyleExceptionInfos.ElementAtOrDefault(index).Locked IsNot Nothing) Then
                        Return False
                    End If
            End Select
        Next


        '文書の保護ロックについてチェック
        If (Not workDocumentProtection.Enforcement.Value.Equals(answerDocumentProtection.Enforcement.Value)) Then
            ' Protection must be switched on or off exactly as in the answer.
            Return False
        End If

        '編集の種類についてチェック
        If (Not workDocumentProtection.Formatting.Value.Equals(answerDocumentProtection.Formatting.Value)) Then
            Return False
        End If

        '自動でスタイルを変更するかのセクションは削除されていること
        If (Me.WorkDocument.Settings.AutoFormatOverride IsNot Nothing) Then
            ' AutoFormatOverride, StyleLockThemesPart and StyleLockStylesPart must all be absent
            ' from the work settings, and the presence of any one of them fails the task.
            Return False
        End If

        'テンプレートのテーマは適用してはいけない
        If (Me.WorkDocument.Settings.StyleLockThemesPart IsNot Nothing) Then
            Return False
        End If

        'テンプレートのスタイルは適用してはいけない
        If (Me.WorkDocument.Settings.StyleLockStylesPart IsNot Nothing) Then
            Return False
        End If

        '文書の保護（書式設定の制限だけであり、制限のセクションは作成しないこと）
        If (Me.WorkDocument.Settings.DocumentProtection.Edit IsNot Nothing) Then
            '制限なしの場合はnothingになるので、文字列では無いかで判定している
            Return False
        End If

        '対象段落の取得
        Dim workParagraph = Me.WorkDocument.GetParagraph(TargetText, True, False, True)
        ' If the work document lacks the target paragraph, the font-size check has nothing to
        ' compare.
        If (workParagraph Is Nothing) Then
            Return False
        End If
        Dim answerParagraph = Me.AnswerDocument.GetParagraph(TargetText, True, False, True)

        'フォントサイズ
        Dim workRuns = workParagraph.Elements(Of Run)()
        If (workRuns Is Nothing) Then
            Return False
        End If
        Dim answerRuns = answerParagraph.Elements(Of Run)()
        ' Equal run counts let the loop below pair runs by position, so a paragraph split into a
        ' different number of runs fails even when its text matches.
        If (workRuns.Count <> answerRuns.Count()) Then
            Return False
        End If

        '総合対象文字分ループ
        For i = 0 To answerRuns.Count - 1 Step 1
            Dim workRunProperties = workRuns.ElementAtOrDefault(i).RunProperties
            Dim answerRunProperties = answerRuns.ElementAtOrDefault(i).RunProperties

            ' For each run, both the FontSize and the FontSizeComplexScript children of its
            ' properties must match the answer run at the same index, compared with the base-class
            ' leaf-element helper.
            If (Not IsSameVal_OpenXmlLeafElement(workRunProperties.GetFirstChild(Of FontSize)(), answerRunProperties.GetFirstChild(Of FontSize)())) Then
                Return False
            End If
            If (Not IsSameVal_OpenXmlLeafElement(workRunProperties.GetFirstChild(Of FontSizeComplexScript)(), answerRunProperties.GetFirstChild(Of FontSizeComplexScript)())) Then
                Return False
            End If

        Next

        ' This is reached only when every check above has passed.
        Return True

    End Function

End Class
