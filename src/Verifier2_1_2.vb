' Checks that no paragraph-level section break remains in the body. It also checks that two
' headings each carry a page break, and that the two paragraphs before each heading read the same
' as in the answer document. IsSameStyle handles each heading, finding it in both documents by
' text and comparing by position among body paragraphs.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 検証手順33-2
''' </summary>
Public Class Verifier2_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    ' 1 セクション区切りが残っていないこと
    ' 2 「ワインの保存」の段落にページ区切りがあり、直前の段落が原典と同じであること
    ' 3 「図表目次」の段落にページ区切りがあり、直前の段落が原典と同じであること

    ''' <summary>
    ''' 検証を実行して結果を返す
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim index As Integer = -1

        For i As Integer = 0 To WorkDocument.Body.Elements().Count() - 1
            Dim element = WorkDocument.Body.Elements()(i)
            If TypeOf element Is Paragraph Then
                Dim para = DirectCast(element, Paragraph)

                ' セクション区切りが残っていないか
                If para.Elements(Of ParagraphProperties)().Where(Function(r) r.Elements(Of SectionProperties)().Count() = 1).Count() = 1 Then
                    index = i
                    Exit For
                End If

            End If
        Next

        If index <> -1 Then Return False

        ' ２．「ワインの保存」の段落を検証
        If IsSameStyle("ワインの保存") = False Then Return False

        ' ３．「図表目次」の段落を検証
        If IsSameStyle("図表目次") = False Then Return False

        Return True
    End Function

    Private Function IsSameStyle(targetText As String) As Boolean
        Dim workPara = WorkDocument.GetParagraph(targetText, False, True, True)
        If workPara Is Nothing Then Return False

        Dim workParaIndex = WorkDocument.Body.Elements(Of Paragraph)().IndexOf(workPara)
        Dim ansPara = AnswerDocument.GetParagraph(targetText, False, True, True)
        Dim ansParaIndex = AnswerDocument.Body.Elements(Of Paragraph)().IndexOf(ansPara)

        ' A run counts when it carries exactly one page-type break, and the heading paragraph
        ' needs at least one such run.
        Dim pageBreakRunCount = workPara.Elements(Of Run)().Where(Function(r)
                                                                  Return r.Elements(Of Break)().Where(Function(br)
                                                                                                          Return br.Type.Value = BreakValues.Page
                                                                                                      End Function).Count() = 1
                                                              End Function).Count()

        ' ページ区切りがあるか
        If pageBreakRunCount = 0 Then Return False

        ' With i of 1 and 2, a work heading at paragraph position 10 has its paragraphs at
        ' positions 9 and 8 compared by inner text with the two paragraphs just before the answer
        ' heading.
        For i As Integer = 1 To 2
            Dim paraW = WorkDocument.Body.Elements(Of Paragraph)().ElementAt(workParaIndex - i)
            Dim paraA = AnswerDocument.Body.Elements(Of Paragraph)().ElementAt(ansParaIndex - i)
            If paraW.InnerText.Equals(paraA.InnerText) = False Then Return False
        Next

        Return True
    End Function

End Class
