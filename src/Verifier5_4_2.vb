' Checks that the work document's first block-level content control is a plain-text control with
' multiLine set to true. Its first paragraph must begin with three runs matching AnswerTexts in
' order: the first line's text, an empty-text run holding a line break, and the second line's
' text.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_4_2
    Inherits AbstractWordprocessingDocumentVerifier
    Private Shared ReadOnly AnswerTexts As New List(Of String) From {"お問い合わせは⇒ワード旅行株式会社", "", "★担当：虎辺留太郎"}

    ''' <summary>
    ''' 検証内容（<see cref="AbstractVerifier.VerificationItems"/>）をひとつひとつ検証します。
    ''' </summary>
    ''' <returns>検証に成功した場合、true。失敗した場合、false。</returns>
    ''' <remarks>
    ''' <para>★<see cref="AbstractVerifier.VerificationItems"/>にすでに<see cref="VerificationItem"/>が登録されている場合、それらの検証に成功したときにtrueを返してください。</para>
    ''' <para>★<see cref="VerificationItem"/>を登録されていない場合、独自の検証を行ってください。</para>
    ''' </remarks>
    Protected Overrides Function VerifyInner() As Boolean
        Dim contentControl As SdtBlock = WorkDocument.Body.Descendants(Of SdtBlock).FirstOrDefault()
        If contentControl Is Nothing Then Return False
        Dim contentControlProperties As SdtProperties = contentControl.SdtProperties
        If contentControlProperties Is Nothing Then Return False
        Dim SdtContentText As SdtContentText = contentControlProperties.Elements(Of SdtContentText).FirstOrDefault()
        If SdtContentText Is Nothing Then
            Return False
        End If
        ' An absent multiLine attribute fails instead of being read as false.
        If SdtContentText.MultiLine Is Nothing Then
            Return False
        End If
        If Not SdtContentText.MultiLine.Value Then Return False
        Dim SdtContent As SdtContentBlock = contentControl.Elements(Of SdtContentBlock).FirstOrDefault()
        If SdtContent Is Nothing Then Return False
        Dim Paragraph As Paragraph = SdtContent.Elements(Of Paragraph)().FirstOrDefault()
        Dim Runs As IEnumerable(Of Run) = Paragraph.Descendants(Of Run)()
        If Not AnswerTexts(0).Equals(Runs(0)?.InnerText) Then Return False
        ' Runs are taken by position in Descendants order, so the break must sit in its own run
        ' between the two text runs; that run's InnerText is empty because w:br carries no text.
        If Not AnswerTexts(1).Equals(Runs(1)?.InnerText) Then Return False
        Dim TargetBreakElement As Break = Runs(1).Descendants(Of Break)().FirstOrDefault()
        If TargetBreakElement Is Nothing Then Return False
        If Not AnswerTexts(2).Equals(Runs(2)?.InnerText) Then Return False
        Return True
    End Function
End Class
