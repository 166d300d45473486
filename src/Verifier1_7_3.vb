' Verifies an embedded-object task by finding the paragraph located by the heading text in each
' document, moving to the next Paragraph sibling, and taking the last EmbeddedObject inside it.
' The work object must contain VML LinkType, LockedField and FieldCodes elements, and the last of
' each is used. The LockedField and FieldCodes text must equal the answer object's. Finally, the
' Formula elements of both objects must agree in count and, pairwise in document order, in value.
' Only work-side lookups are null-checked, so the answer document must contain the same structure.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Vml.Office
Imports DocumentFormat.OpenXml.Vml

Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier1_7_3 Excel のオブジェクトを Word に埋め込む
''' </summary>
Public Class Verifier1_7_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const AfterParagraphText1 As String = "まとめ"
    Private Const AfterParagraphText2 As String = "まとめ"

    ''' <summary>
    ''' 検定を実行します。
    ''' </summary>
    ''' <returns>実行結果を返します。</returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workParaText As String = ""
        Dim answerParaText As String = ""
        If TestManager.Instance().CurrentTestContent.TestMode = TestMode.Sample Then
            workParaText = AfterParagraphText1
            answerParaText = AfterParagraphText2
        Else
            workParaText = AfterParagraphText1
            answerParaText = AfterParagraphText2
        End If

        Dim workParagraph = WorkDocument.GetParagraph(workParaText, False, True, True)
        If workParagraph Is Nothing Then
            Return False
        End If

        Dim answerParagraph = AnswerDocument.GetParagraph(answerParaText, False, True, True)
        ' NextSibling(Of Paragraph) skips non-paragraph siblings such as tables and takes the
        ' first later Paragraph at the same level.
        Dim workNextParagraph = workParagraph.NextSibling(Of Paragraph)
        If workNextParagraph Is Nothing Then
            Return False
        End If

        Dim answerNextParagraph = answerParagraph.NextSibling(Of Paragraph)
        ' LastOrDefault picks the last embedded object when the paragraph holds several.
        Dim workObject = workNextParagraph.Descendants(Of EmbeddedObject).LastOrDefault()
        If workObject Is Nothing Then
            Return False
        End If

        Dim answerObject = answerNextParagraph.Descendants(Of EmbeddedObject).LastOrDefault()
        Dim workLink = workObject.Descendants(Of LinkType).LastOrDefault()
        If workLink Is Nothing Then
            Return False
        End If

        Dim answerLink = answerObject.Descendants(Of LinkType).LastOrDefault()
        If workLink.Equals(System.Windows.Forms.DataFormats.EnhancedMetafile) Then
            Return False
        End If

        Dim workLF = workObject.Descendants(Of LockedField).LastOrDefault()
        If workLF Is Nothing Then
            Return False
        End If

        Dim answerLF = answerObject.Descendants(Of LockedField).LastOrDefault()
        ' The text comparison is exact and case-sensitive.
        If Not workLF.Text.Equals(answerLF.Text) Then
            Return False
        End If

        Dim workFC = workObject.Descendants(Of FieldCodes).LastOrDefault()
        If workFC Is Nothing Then
            Return False
        End If

        Dim answerFC = answerObject.Descendants(Of FieldCodes).LastOrDefault()
        If Not workFC.Text.Equals(answerFC.Text) Then
            Return False
        End If
        Dim workFormulas = workObject.Descendants(Of Formula)()
        If workFormulas Is Nothing Then
            Return False
        End If
        Dim answerFormulas = answerObject.Descendants(Of Formula)()
        ' Equal counts keep the indexed loop below in range for both sequences; with no formulas,
        ' the loop does not run.
        If Not workFormulas.Count() = answerFormulas.Count() Then
            Return False
        End If

        For i As Integer = 0 To answerFormulas.Count - 1
            If Not IsSameVal_OpenXmlLeafElement(Of Formula)(workFormulas(i), answerFormulas(i)) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
