' Checks that exactly two paragraphs contain 重要文化財, and that in each one a run whose first Text is
' that word alone carries a double underline.
Imports Zalrovan.Mos.Mos2019.Core
Imports Zalrovan.Mos.Mos2019.Core.EnumerableExtensions
Imports Zalrovan.Mos.Mos2019.Core.OpenXmlExtensions
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' (1) 「重要文化財」に二重下線が設定されていること
''' </summary>
Public Class Verifier2_7_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "重要文化財"

    Protected Overrides Function VerifyInner() As Boolean
        Dim paras As IEnumerable(Of Paragraph) = WorkDocument.GetParagraphs(TargetText, True, False, True)
        ' One, three or more matching paragraphs fail before any formatting is inspected.
        If Not paras.Count = 2 Then
            Return False
        End If

        For Each para In paras
            ' Only the first Text of each run is compared, and the match must be exact, so a run
            ' holding extra characters does not match.
            Dim r As Run = para.Elements(Of Run).Where(
                Function(r2) r2.Elements(Of Text).FirstOrDefault IsNot Nothing AndAlso
                        TargetText.Equals(r2.Elements(Of Text).FirstOrDefault.Text)).FirstOrDefault
            '該当箇所が見つからない場合
            If r Is Nothing Then
                Return False
            End If

            '下線が設定されていたらOK
            Dim rPr As RunProperties = r.RunProperties
            If rPr Is Nothing Then
                Return False
            End If
            ' A missing Underline or Val gives Nothing through the ?. chain, and Nothing never
            ' equals Double.
            If Not UnderlineValues.Double.Equals(rPr.Underline?.Val?.Value) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
