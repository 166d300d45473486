' Verifies a paragraph-style task by comparing the work document with the answer document in three
' stages, returning False at the first failure. The "Normal" style must exist in the work document
' and match the answer's according to IsSameStyle. Each TargetTexts paragraph must then exist with
' an unstyled first run. Finally, each CheckPointTexts paragraph must carry the same paragraph
' style id as the answer paragraph with the same text. The answer document is never null-checked,
' so it must contain the style and every check-point paragraph.
Imports System.Collections.Generic

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier1_6_1 段落のスタイルを適用する
''' </summary>
Public Class Verifier1_6_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Style id looked up in both documents; if the work document lacks it, verification fails at
    ''' once.
    ''' </summary>
    Private Const TargetStyle As String = "Normal"

    ''' <summary>
    ''' The first run of each paragraph found by these texts must carry no character style.
    ''' </summary>
    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String) From
        {
            "踏み切りは前向きか、後ろ向きか",
            "エッジで踏み切るか、トウで突いて飛ぶか",
            "左右どちらの足か、またエッジを使って踏み切るか",
            "回転数が多い",
            "難しいとされているジャンプ"
        }

    ''' <summary>
    ''' Paragraphs whose ParagraphStyleId must equal the answer paragraph's; a missing work
    ''' paragraph, or one with no paragraph properties, fails the check.
    ''' </summary>
    Private Shared ReadOnly CheckPointTexts As List(Of String) = New List(Of String) From
        {
            "フィギュアスケートの世界",
            "ジャンプの種類",
            "前向きに飛ぶジャンプ：アクセル",
            "エッジジャンプ：サルコウとループ",
            "ジャンプへのコース取り",
            "曲線的なコースを取るもの",
            "ジャンプの基礎点"
        }

    ''' <summary>
    ''' 検定を実行します。
    ''' </summary>
    ''' <returns>実行結果を返します。</returns>
    Protected Overrides Function VerifyInner() As Boolean

        Dim style = WorkDocument.GetStyle(TargetStyle)
        If (style Is Nothing) Then
            Return False
        End If
        Dim answerStyle = AnswerDocument.GetStyle(TargetStyle)
        If (Not IsSameStyle(style, answerStyle)) Then
            Return False
        End If

        For Each txt As String In TargetTexts
            Dim paragraph = WorkDocument.GetParagraph(txt, True, False, True)
            If paragraph Is Nothing Then
                Return False
            End If
            ' Only the paragraph's first run is inspected; a run without run properties carries
            ' no character style.
            Dim runProperty = paragraph.GetFirstChild(Of Run)()?.RunProperties
            If runProperty Is Nothing Then
                Continue For
            End If
            Dim runStyle = runProperty.RunStyle
            ' Any RunStyle element fails, whatever style it names.
            If (runStyle IsNot Nothing) Then
                Return False
            End If
        Next

        For Each txt As String In CheckPointTexts
            Dim workParagraph = WorkDocument.GetParagraph(txt, False, False, True)
            If workParagraph Is Nothing Then
                Return False
            End If
            Dim answerParagraph = AnswerDocument.GetParagraph(txt, False, False, True)

            Dim paraPro = workParagraph.ParagraphProperties
            If paraPro Is Nothing Then
                Return False
            Else

                ' The answer paragraph must have ParagraphProperties; either style id may be
                ' Nothing when passed to the shared comparer.
                If Not IsSameVal_OpenXmlLeafElement(Of ParagraphStyleId)(paraPro.ParagraphStyleId, answerParagraph.ParagraphProperties.ParagraphStyleId) Then
                    Return False
                End If

            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Compares the style name and selected run properties. Italic and ItalicComplexScript are
    ''' compared only for presence, and Color must be present on both sides and agree on Val,
    ''' ThemeColor and ThemeTint.
    ''' </summary>
    Private Function IsSameStyle(workStyle As Style, answerStyle As Style) As Boolean
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleName.Val, answerStyle.StyleName.Val, Nothing) Then
            Return False
        End If

        ' Xor is True when exactly one side has run properties, so a presence mismatch fails
        ' before any property is read.
        If workStyle.StyleRunProperties Is Nothing Xor answerStyle.StyleRunProperties Is Nothing Then
            Return False
        ElseIf answerStyle.StyleRunProperties Is Nothing AndAlso answerStyle.StyleRunProperties Is Nothing Then
            Return True
        End If

        ' Only presence is compared, so an Italic switched off on one side and on on the other
        ' still passes here.
        If workStyle.StyleRunProperties.Italic Is Nothing Xor answerStyle.StyleRunProperties.Italic Is Nothing Then
            Return False
        End If

        If workStyle.StyleRunProperties.ItalicComplexScript Is Nothing Xor answerStyle.StyleRunProperties.ItalicComplexScript Is Nothing Then
            Return False
        End If

        If workStyle.StyleRunProperties.Color Is Nothing Xor answerStyle.StyleRunProperties.Color Is Nothing Then
            Return False
        ElseIf workStyle.StyleRunProperties.Color Is Nothing AndAlso answerStyle.StyleRunProperties.Color Is Nothing Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.Val, answerStyle.StyleRunProperties.Color.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(workStyle.StyleRunProperties.Color.ThemeColor, answerStyle.StyleRunProperties.Color.ThemeColor, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.ThemeTint, answerStyle.StyleRunProperties.Color.ThemeTint, Nothing) Then
            Return False
        End If

        Return True
    End Function

End Class
