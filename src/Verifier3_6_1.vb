' Checks style edits by comparing named styles between the work and answer documents. Styles in
' StyleNames must have run properties whose XML is identical to the answer's, and styles in
' IncorrectStyleNames must have identical inner XML. A style missing from the work document fails
' immediately.
Imports System.Linq
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier3_6_1
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_6_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>フォント指定解除したスタイル一覧</summary>
    Private Shared ReadOnly StyleNames As New List(Of String) From {
        "Strong",
        "イベント",
        "イベント (文字)"
    }

    ''' <summary>「標準」スタイルベース「MOS40」を解除したスタイル一覧</summary>
    Private Shared ReadOnly IncorrectStyleNames As New List(Of String) From {
        "Normal",
        "heading 1",
        "Default Paragraph Font",
        "Normal Table",
        "No List",
        "Table Grid",
        "Grid Table 4 Accent 6",
        "List Paragraph",
        "Intense Quote",
        "引用文 2 (文字)",
        "Grid Table 5 Dark Accent 6",
        "見出し 1 (文字)",
        "Title",
        "表題 (文字)",
        "caption"
       }


    ''' <summary>
    '''   総合検証を行います。
    ''' </summary>
    ''' <returns>
    '''   検証OKならtrue、NGならfalse。
    ''' </returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        For Each name In StyleNames
            Dim workStyle = Me.WorkDocument.GetStyleByName(name)

            If (workStyle Is Nothing) Then
                Return False
            End If

            Dim answerStyle = Me.AnswerDocument.GetStyleByName(name)

            'フォント指定が解除されるスタイルは、段落記号に設定してはいけない
            If (workStyle.StyleRunProperties Is Nothing) Then
                Return False
            Else
                ' The OuterXml comparison is an exact string match, so a different attribute order
                ' or an extra empty element counts as a mismatch.
                If (Not workStyle.StyleRunProperties.OuterXml.Equals(answerStyle.StyleRunProperties.OuterXml)) Then
                    Return False
                End If
            End If

        Next

        For Each name In IncorrectStyleNames
            Dim workStyle = Me.WorkDocument.GetStyleByName(name)

            If (workStyle Is Nothing) Then
                Return False
            End If

            Dim answerStyle = Me.AnswerDocument.GetStyleByName(name)

            '段落番号はそのままで、別のフォントがベースに設定されていないこと。
            If (Not answerStyle.InnerXml.Equals(workStyle.InnerXml)) Then
                ' InnerXml covers every child of the style, such as its name, basedOn and
                ' properties, so any change at all to these styles fails.
                Return False
            End If
        Next

        ' Returns True only after every style in both lists has matched.
        Return True
    End Function

End Class
