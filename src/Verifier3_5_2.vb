' Grades a default-font and quick-style-set task. It checks the work document's default run
' properties, the installed Normal.dotm font table, run-level font sizes in one paragraph, and
' whether a saved template file exists. The default East Asian font and the font size are compared
' with the answer document, while Color and Italic must be absent. Normal.dotm is opened read-only
' inside a Using block so that its file handle is released before the remaining checks. The final
' result is simply whether FileName exists in the roaming QuickStyles folder.
Imports System.IO
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier3_5_2
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>対象段落内のテキスト</summary>
    Private Const TargetText As String = "古人が現代人には理解しえない月の美しさを愛していたことが、数多くの書物からも知ることができます。"
    ''' <summary>対象のフォント</summary>
    Private Const TargetFont As String = "メイリオ"
    ''' <summary>ファイル名</summary>
    Private Const FileName As String = "エッセー_bp.dotx"

    ''' <summary>
    '''   総合検証を行います。
    ''' </summary>
    ''' <returns>
    '''   検証OKならtrue、NGならfalse。
    ''' </returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        '既定の書式を取得
        Dim workStyles = Me.WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles

        Dim workDocDefaults = workStyles.DocDefaults
        Dim workRunPropertiesDefault = workDocDefaults.RunPropertiesDefault
        If (workRunPropertiesDefault Is Nothing) Then
            Return False
        End If
        Dim workRunBaseStyle = workRunPropertiesDefault.RunPropertiesBaseStyle

        If (workRunBaseStyle.RunFonts.EastAsia Is Nothing) Then
            '違うテンプレートの場合
            Return False
        End If

        Dim answerStyles = Me.AnswerDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim answerDocDefaults = answerStyles.DocDefaults
        Dim answerRunPropertiesDefault = answerDocDefaults.RunPropertiesDefault
        Dim answerRunBaseStyle = answerRunPropertiesDefault.RunPropertiesBaseStyle

        '念のためチェック
        If (Not Me.IsSameVal_OpenXmlSimpleType(workRunBaseStyle.RunFonts.EastAsia, answerRunBaseStyle.RunFonts.EastAsia, Nothing)) Then
            Return False
        End If

        'テキストフォントのサイズが解答と一致すること
        If (Not Me.IsSameVal_OpenXmlSimpleType(workRunBaseStyle.FontSize.Val, answerRunBaseStyle.FontSize.Val, Nothing)) Then
            Return False
        End If

        'テキストフォントの色が黒 (テーマの色)であること
        If (workRunBaseStyle.Color IsNot Nothing) Then
            ' Color and Italic must be absent from the default run properties rather than set to
            ' some value, so setting black explicitly still fails.
            Return False
        End If

        'テキストフォントのフォント スタイルが斜体ではないこと
        If (workRunBaseStyle.Italic IsNot Nothing) Then
            Return False
        End If

        'テキストフォントのフォント名が「メイリオ」を設定していないこと
        If (Not SettingsWorkerBase.GetNormalDotmInfo().Exists) Then
            '初期状態のNormal.dotmがない場合
            Return False
        End If

        Using normalDocument = WordprocessingDocument.Open(SettingsWorkerBase.GetNormalDotmInfo.FullName, False)
            If (normalDocument Is Nothing) Then
                Return False
            End If
            If (normalDocument.MainDocumentPart Is Nothing) Then
                Return False
            End If

            '初期状態のnormal.dotmのフォントに設定されていないことを確認
            For Each font In normalDocument.MainDocumentPart.FontTablePart.Fonts

                ' Each FontTablePart child is cast to Font and its Name is compared exactly with
                ' TargetFont, so finding メイリオ in the installed template's font table fails the
                ' check.
                If (CType(font, Font).Name.Value.Equals(TargetFont)) Then
                    '初期状態のNormal.dotmにメイリオが入っている場合
                    Return False
                End If
            Next
        End Using

        'ドキュメント内の使用されている残りすべてに設定されていないこと
        Dim workParagraph = Me.WorkDocument.GetParagraph(TargetText, False, False, True)
        If (workParagraph Is Nothing) Then
            '対象テキストが消されている場合
            Return False
        End If
        ' Descendants also covers runs nested inside hyperlinks or other containers, not only
        ' direct children of the paragraph.
        Dim workRunList = workParagraph.Descendants(Of Run)()
        If (workRunList Is Nothing) Then
            Return False
        End If

        ' Runs without RunProperties pass. A run with its own FontSize would override the default
        ' size checked above.
        For Each run In workRunList
            If (run.RunProperties IsNot Nothing) Then
                If (run.RunProperties.FontSize IsNot Nothing) Then
                    '個別にフォントサイズが設定されていた場合
                    Return False
                End If
            End If
        Next

        'ユーザーのテンプレートにクイックスタイルセットを作成されていること
        Dim newQuickStylesFolder = SettingsWorkerBase.GetRoamingQuickStylesPath()
        ' The template must be saved under the exact FileName in the user's roaming QuickStyles
        ' folder, whose path comes from SettingsWorkerBase.
        Dim newQuickStylesDotxFile = New FileInfo(Path.Combine(newQuickStylesFolder.FullName, FileName))

        Return newQuickStylesDotxFile.Exists

    End Function

End Class
