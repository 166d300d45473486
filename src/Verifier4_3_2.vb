' Checks that selected parts of the work document match the answer document: two paragraphs
' located by text, four section-property children, the "heading 1" style, and the paragraph-mark
' font size inside a text box. VerifyInner runs these groups in that order and returns False on
' the first missing element or mismatch. Each element is looked up and null-checked in the work
' document first, then compared with its answer counterpart by inner text or inner XML. The text
' box check reads only the work document and compares against a fixed value.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' This is the text used to find the paragraph whose first run holds the text box.
    ''' </summary>
    Private Const TextBoxVal = "山野沢少年自然の家山野沢市三吉１２３４－５"

    ''' <summary>
    ''' These are the paragraphs whose full inner text must be identical in both documents.
    ''' </summary>
    Private Shared ReadOnly TargetTexts As New List(Of String) From {
        "最新版" _
        , "食事代、寝具（シーツ・枕カバー）クリーニング代、活動教材等の実費のみ必要となります。（金額は税抜き税込み価格です。消費税が加算されます。）"
    }

    'スタイル
    Shared ReadOnly StyleNames As List(Of String) = New List(Of String) From
    {
        "heading 1"
    }

    Protected Overrides Function VerifyInner() As Boolean
        'ページ設定
        For Each targetText In TargetTexts
            ' The same flags are passed for both documents, so both searches locate paragraphs by
            ' the same rules.
            Dim workParagraph = WorkDocument.GetParagraph(targetText, True, False, True)
            If workParagraph Is Nothing Then
                Return False
            End If
            Dim answerParagraph = AnswerDocument.GetParagraph(targetText, True, False, True)
            ' The comparison is exact and case-sensitive, so any change to the paragraph text,
            ' including spacing, fails.
            If Not answerParagraph.InnerText.Equals(workParagraph.InnerText) Then
                Return False
            End If
        Next

        Dim workSectionProperties = WorkDocument.GetSectionProperties()
        If workSectionProperties Is Nothing Then
            Return False
        End If
        Dim answerSectionProperties = AnswerDocument.GetSectionProperties()

        ' All four children must exist in the work document before their XML is compared with the
        ' answer document's.
        If workSectionProperties.GetFirstChild(Of HeaderReference) Is Nothing Then
            Return False
        End If
        If workSectionProperties.GetFirstChild(Of FooterReference) Is Nothing Then
            Return False
        End If
        If workSectionProperties.GetFirstChild(Of PageBorders) Is Nothing Then
            Return False
        End If
        If workSectionProperties.GetFirstChild(Of SectionPropertiesChange) Is Nothing Then
            Return False
        End If

        ' Only the first element of each type is compared, and the comparison uses its inner XML
        ' as a plain string.
        If Not answerSectionProperties.GetFirstChild(Of HeaderReference).InnerXml.Equals(workSectionProperties.GetFirstChild(Of HeaderReference).InnerXml) Then
            Return False
        End If
        If Not answerSectionProperties.GetFirstChild(Of FooterReference).InnerXml.Equals(workSectionProperties.GetFirstChild(Of FooterReference).InnerXml) Then
            Return False
        End If
        If Not answerSectionProperties.GetFirstChild(Of PageBorders).InnerXml.Equals(workSectionProperties.GetFirstChild(Of PageBorders).InnerXml) Then
            Return False
        End If
        If Not answerSectionProperties.GetFirstChild(Of SectionPropertiesChange).InnerXml.Equals(workSectionProperties.GetFirstChild(Of SectionPropertiesChange).InnerXml) Then
            Return False
        End If

        'スタイル
        '日付について記述がある場合は除外する
        For Each styleName In StyleNames
            Dim workStyle = WorkDocument.GetStyleByName(styleName)
            If workStyle Is Nothing Then
                Return False
            End If
            Dim answerStyle = AnswerDocument.GetStyleByName(styleName)
            ' Each match runs from w:date= up to the nearest following Z because of the lazy .+?.
            ' This removes revision timestamps so that equal styles edited at different times
            ' still compare equal. Both sides are stripped the same way, so any leftover quotes
            ' still line up.
            Dim answerStyleXmlWithoutDates = System.Text.RegularExpressions.Regex.Replace(answerStyle.InnerXml, "w:date=.+?Z", "")
            Dim workStyleXmlWithoutDates = System.Text.RegularExpressions.Regex.Replace(workStyle.InnerXml, "w:date=.+?Z", "")
            If Not answerStyleXmlWithoutDates.Equals(workStyleXmlWithoutDates) Then
                Return False
            End If
        Next

        'テキストボックスのフォント
        Dim TextboxParagraph = WorkDocument.GetParagraph(TextBoxVal, True, False, True)
        If TextboxParagraph Is Nothing Then
            Return False
        End If
        ' The path to the text box is fixed: first run, AlternateContent, its Fallback branch,
        ' Picture, VML Shape, then VML TextBox. Content under the Choice branch is not examined.
        Dim TextboxRun = TextboxParagraph.GetFirstChild(Of Run)()
        If TextboxRun Is Nothing Then
            Return False
        End If
        Dim TextboxAC = TextboxRun.GetFirstChild(Of AlternateContent)
        If TextboxAC Is Nothing Then
            Return False
        End If
        Dim TextboxACFallback = TextboxAC.GetFirstChild(Of AlternateContentFallback)
        If TextboxACFallback Is Nothing Then
            Return False
        End If
        Dim textBox = TextboxACFallback.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.Picture)().GetFirstChild(Of DocumentFormat.OpenXml.Vml.Shape)().GetFirstChild(Of DocumentFormat.OpenXml.Vml.TextBox)()
        If textBox Is Nothing Then
            Return False
        End If
        Dim textBoxContent = textBox.GetFirstChild(Of TextBoxContent)()
        If textBoxContent Is Nothing Then
            Return False
        End If
        ' Only the first paragraph inside the text box is inspected.
        Dim contentParagraph = textBoxContent.GetFirstChild(Of Paragraph)()
        Dim textBoxParagraphProperties = contentParagraph.ParagraphProperties
        ' Null-conditional access carries a missing properties element forward as Nothing instead
        ' of throwing an error.
        Dim paragraphMarkRunProps = textBoxParagraphProperties?.ParagraphMarkRunProperties
        Dim paragraphMarkFontSize = paragraphMarkRunProps?.GetFirstChild(Of FontSize)()
        ' The paragraph mark's font size is compared with the literal "28", not with the answer
        ' document.
        If paragraphMarkFontSize?.Val <> "28" Then
            Return False
        End If

        Return True
    End Function
End Class
