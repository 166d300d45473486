' Verifies a section-break task by inspecting the paragraph directly before the first table in the
' work document body. That paragraph's last run must read exactly AnswerText, and its properties
' must include KeepNext.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier1_6_3 次ページ罫線なしセクション区切りを追加する
''' </summary>
Public Class Verifier1_6_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const AnswerText As String = "：ジャンプの得点"

    ''' <summary>
    ''' 検定を実行します。
    ''' </summary>
    ''' <returns>実行結果を返します。</returns>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workTable = WorkDocument.GetTables()(0)
        Dim wIndex As Integer = WorkDocument.Body.ChildElements.IndexOf(workTable)
        ' If the table is the body's first child, the index becomes -1; if the preceding element
        ' is not a Paragraph, CType throws InvalidCastException.
        Dim preWorkParagraph = CType(WorkDocument.Body.ChildElements(wIndex - 1), Paragraph)

        Dim answerTable = AnswerDocument.GetTables()(0)
        Dim aIndex As Integer = AnswerDocument.Body.ChildElements.IndexOf(answerTable)
        Dim preAnswerParagraph = CType(AnswerDocument.Body.ChildElements(aIndex - 1), Paragraph)

        ' Only the last run is matched, so text split across runs passes only when the final run
        ' holds all of AnswerText.
        Dim rn = preWorkParagraph.Descendants(Of Run).LastOrDefault()
        If rn Is Nothing Then
            Return False
        End If
        If Not rn.InnerText.Equals(AnswerText) Then
            Return False
        End If
        Dim pPr = preWorkParagraph.ParagraphProperties
        If pPr Is Nothing Then
            Return False
        End If
        ' Only the presence of KeepNext is tested, not its value.
        Dim knext = pPr.KeepNext
        If knext Is Nothing Then
            Return False
        End If

        Return True

    End Function


End Class
