' Compares styles between the work and answer documents in two passes. For each name in
' StyleNames, the run properties must match as outer XML. Each name in IncorrectStyleNames must
' keep identical inner XML. A name missing from the work document fails immediately, and the first
' difference returns False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    Shared ReadOnly StyleNames As List(Of String) = New List(Of String) From
    {
        "Normal" _
        , "heading 1" _
        , "見出し 1 (文字)" _
        , "heading 2" _
        , "見出し 2 (文字)"
    }
    ''' <summary>
    ''' These styles must stay exactly as in the answer document, so any edit to them fails.
    ''' </summary>
    Shared ReadOnly IncorrectStyleNames As List(Of String) = New List(Of String) From
    {
        "見出し 3 (文字)" _
        , "Table Grid" _
        , "Subtle Reference" _
        , "副題 (文字)" _
        , "表題 (文字)" _
        , "Hyperlink"
    }

    Protected Overrides Function VerifyInner() As Boolean

        For Each styleName In StyleNames
            Dim workStyle = WorkDocument.GetStyleByName(styleName)
            If workStyle Is Nothing Then
                Return False
            End If

            Dim answerStyle = AnswerDocument.GetStyleByName(styleName)
            ' A style without run properties fails here, before the answer side is consulted.
            If workStyle.StyleRunProperties Is Nothing Then
                Return False
            End If
            If Not workStyle.StyleRunProperties.OuterXml.Equals(answerStyle.StyleRunProperties.OuterXml) Then
                Return False
            End If
        Next

        'スタイルが変わっていないか検証
        For Each incorrectStyle In IncorrectStyleNames
            Dim workStyle = WorkDocument.GetStyleByName(incorrectStyle)
            If workStyle Is Nothing Then
                Return False
            End If

            Dim answerStyle = AnswerDocument.GetStyleByName(incorrectStyle)
            ' The whole style body is compared, so a change to any property of these styles fails.
            If Not answerStyle.InnerXml.Equals(workStyle.InnerXml) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
