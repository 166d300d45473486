' Checks an index task in two parts. The first paragraph found for TargetText must hold an XE
' field code with the expected reading. The generated index must also match the answer document
' line for line. VerifyInner builds field-code text with GetFieldCodeText and locates the
' SakuinText heading in both documents. It then uses GetSakuinParagraphs to collect the index body
' after each heading and pairs those paragraphs by position, so both count and order must agree.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Text
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_6_1
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetText = "ランニングコスト"

    ''' <summary>
    ''' The expected code keeps its leading and trailing spaces and doubled quotes. The XE
    ''' instruction must therefore match character for character, including the reading after the \y
    ''' switch.
    ''' </summary>
    Const AnswerText = " XE ""ランニングコスト"" \y ""らんにんぐこすと"" "
    Const SakuinText = "索引"

    Protected Overrides Function VerifyInner() As Boolean
        Dim Paras As IEnumerable(Of Paragraph) = WorkDocument.GetParagraphs(TargetText, True, False, True)
        If Paras Is Nothing Then
            Return False
        End If

        ' Contains rather than Equals lets other field codes share the paragraph, since
        ' GetFieldCodeText concatenates them all.
        If Not GetFieldCodeText(Paras(0)).Contains(AnswerText) Then
            Return False
        End If

        ' A second paragraph whose field-code text equals AnswerText exactly fails the check.
        If Not Paras(1) Is Nothing Then
            If AnswerText.Equals(GetFieldCodeText(Paras(1))) Then
                Return False
            End If
        End If

        ' This takes the paragraph after the heading. GetSakuinParagraphs then skips one more
        ' before collecting, so the index body starts two paragraphs below the heading.
        Dim WorkSakuinStartPara As Paragraph = WorkDocument.GetParagraph(SakuinText, False, False, True)?.NextSibling(Of Paragraph)
        Dim AnsSakuinStartPara As Paragraph = AnswerDocument.GetParagraph(SakuinText, False, False, True).NextSibling(Of Paragraph)
        If WorkSakuinStartPara Is Nothing Then
            Return False
        End If

        Dim WorkSakuin As IEnumerable(Of Paragraph) = GetSakuinParagraphs(WorkSakuinStartPara)
        Dim AnsSakuin As IEnumerable(Of Paragraph) = GetSakuinParagraphs(AnsSakuinStartPara)
        If WorkSakuin.Count = 0 Then
            Return False
        End If

        If Not WorkSakuin.Count = AnsSakuin.Count Then
            Return False
        End If

        For i As Integer = 0 To WorkSakuin.Count - 1
            Dim WorkPara As Paragraph = WorkSakuin(i)
            Dim AnsPara As Paragraph = AnsSakuin(i)
            If Not String.Equals(GetText(WorkPara), GetText(AnsPara)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Joins the FieldCode text of the direct-child runs in order. A field split across several
    ''' runs, e.g. " XE " followed by the quoted term, is rebuilt into a single string.
    ''' </summary>
    Private Function GetFieldCodeText(paragraph As Paragraph) As String
        Dim Code As StringBuilder = New StringBuilder()
        For Each run As Run In paragraph.Elements(Of Run)()
            If Not run.GetFirstChild(Of FieldCode) Is Nothing Then
                Code.Append(run.GetFirstChild(Of FieldCode).Text)
            End If
        Next
        Return Code.ToString
    End Function

    Private Function GetSakuinParagraphs(ByVal startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        Dim Sakuin As New List(Of Paragraph)()
        Dim CurrentPara As Paragraph = startParagraph
        CurrentPara = CurrentPara.NextSibling(Of Paragraph)()
        ' Collection stops at the first paragraph that has no Text descendant, or whose first
        ' FieldChar is an End marker. Neither stopping paragraph is included.
        Do Until CurrentPara.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text).FirstOrDefault Is Nothing OrElse
                                (Not CurrentPara.Descendants(Of FieldChar).FirstOrDefault Is Nothing AndAlso
                                  CurrentPara.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.End)
            Sakuin.Add(CurrentPara)
            CurrentPara = CurrentPara.NextSibling(Of Paragraph)()
        Loop

        Return Sakuin
    End Function

End Class
