' Reads the footer linked by the first footer reference of the body's first SectionProperties and
' takes that footer's first paragraph. The text of the paragraph's runs that contain MERGEFORMAT
' is joined, and the result must equal the expected CREATEDATE field instruction exactly, spaces
' included.
Imports System.Text
Imports Zalrovan.Mos.Mos2019.Core
Imports Zalrovan.Mos.Mos2019.Core.EnumerableExtensions
Imports Zalrovan.Mos.Mos2019.Core.OpenXmlExtensions
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' (2) エラーチェック
'''     フッターの右端に作成日が設定されていること
'''     書式「yyyy-M-d(aaa)」
''' </summary>
Public Class Verifier2_7_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const AnswerText As String = " CREATEDATE  \@ ""yyyy-M-d(aaa)""  \* MERGEFORMAT "

    Protected Overrides Function VerifyInner() As Boolean
        ' The field is read from the footer linked by the first footer reference of the first
        ' SectionProperties in the body.
        Dim footerRef As FooterReference = WorkDocument.Body.Descendants(Of SectionProperties).FirstOrDefault.Elements(Of FooterReference).FirstOrDefault
        If footerRef Is Nothing Then Return False
        '文書の指定されたIDのフッターを取得
        Dim footer As Footer = GetFooter(WorkDocument, footerRef.Id.Value)

        Dim wordField As SimpleField = footer.Elements(Of Paragraph).FirstOrDefault.Elements(Of SimpleField).FirstOrDefault

        Dim paragraph As Paragraph = footer.Elements(Of Paragraph).FirstOrDefault

        'Run要素の場合
        Dim simpleField As SimpleField = paragraph.Descendants(Of SimpleField).FirstOrDefault
        Dim runs As IEnumerable(Of Run) = paragraph.Descendants(Of Run)
        If runs IsNot Nothing Then
            ' Only runs whose InnerText contains MERGEFORMAT contribute, so the whole instruction
            ' must sit in one run; if it is spread over several runs, the fragments without that
            ' word are dropped and the text no longer matches.
            Dim workText As String = GetRunsText(runs)
            '完成条件が違っていたらFalse
            If Not workText.Equals(AnswerText) Then
                ' The comparison is case-sensitive and space-exact; for example, a single space
                ' where the double space stands before the switch fails.
                Return False
            End If
        End If

        Return True

    End Function

    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String
        Dim builder As New StringBuilder
        For Each r As Run In Runs
            Dim t As String = r.InnerText
            If t IsNot Nothing And t.Contains("MERGEFORMAT") Then
                builder.Append(t)
            End If
        Next
        Return builder.ToString
    End Function
End Class
