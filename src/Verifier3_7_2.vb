' Compares an embedded object pasted into the work document with the matching object in the answer
' document. The anchor label depends on the current test mode, and in each document the paragraph
' after that label is taken and its last EmbeddedObject is used. The work object must have a
' LinkType element, and its LockedField and FieldCodes text must equal the answer's. Every VML
' Formula must match the answer's in count and order, and the OleObject's DrawAspect must be
' Content.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Vml.Office
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing


''' <summary>3_7_2検証クラス</summary>
Public Class Verifier3_7_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>処理対象前段落</summary>
    Private Const AfterParagraphText1 As String = "● カロリー値"
    ''' <summary>
    ''' Same label without the space after the bullet.
    ''' </summary>
    Private Const AfterParagraphText2 As String = "●カロリー値"

    ''' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean
        Dim workAfterParagraphText As String = ""
        Dim answerAfterParagraphText As String = ""
        Dim currentMode As TestMode

        currentMode = TestManager.Instance.CurrentTestContent.TestMode

        ' Classroom mode uses the spaced label and any other mode the unspaced one; in both cases
        ' the work and answer documents are searched with the same label.
        If currentMode = TestMode.Classroom Then
            workAfterParagraphText = AfterParagraphText1
            answerAfterParagraphText = AfterParagraphText1
        Else
            workAfterParagraphText = AfterParagraphText2
            answerAfterParagraphText = AfterParagraphText2
        End If

        ' 対象段落を検索し、そこから1つ上の段落（貼り付け元段落）を取得
        ' そこから次の行の段落（貼り付け元段落）を取得
        If MyBase.WorkDocument.GetParagraph(workAfterParagraphText, True, True, True) Is Nothing Then Return False
        Dim beforeParagraph As Paragraph = MyBase.AnswerDocument.GetParagraph(answerAfterParagraphText, True, True, True)

        ' 処理対象段落の次の段落を取得（貼り付け元段落に対して貼り付け後、1つ後に移動）
        Dim targetParagraph As Paragraph = MyBase.WorkDocument.GetParagraph(workAfterParagraphText, True, True, True).NextSibling(Of Paragraph)()
        ' NextSibling(Of Paragraph) skips sibling elements that are not paragraphs, such as
        ' tables, so the object must sit in the next paragraph after the label, not merely the
        ' next element.
        If targetParagraph Is Nothing Then Return False

        ' 正答段落
        Dim answerTargetParagraph As Paragraph = MyBase.AnswerDocument.GetParagraph(answerAfterParagraphText, True, True, True).NextSibling(Of Paragraph)()

        ' LastOrDefault picks the final embedded object when a paragraph holds several, and the
        ' answer side uses the same rule so the two objects are paired.
        Dim targetObect As EmbeddedObject = targetParagraph.Descendants(Of EmbeddedObject)().LastOrDefault()
        If targetObect Is Nothing Then Return False

        Dim answerObject As EmbeddedObject = answerTargetParagraph.Descendants(Of EmbeddedObject).LastOrDefault()

        ' objectのLinkTypeの値がSystem.Windows.Forms.DataFormats.EnhancedMetafileでないことを（挿入された図が）
        Dim linkTypeEle As DocumentFormat.OpenXml.Vml.Office.LinkType = targetObect.Descendants(Of DocumentFormat.OpenXml.Vml.Office.LinkType)().LastOrDefault()
        ' A work object without any LinkType element fails before the other properties are read.
        If linkTypeEle Is Nothing Then Return False

        Dim linkTypeEle3 As DocumentFormat.OpenXml.Vml.Office.LinkType = answerObject.Descendants(Of DocumentFormat.OpenXml.Vml.Office.LinkType).LastOrDefault()
        If linkTypeEle.Equals(System.Windows.Forms.DataFormats.EnhancedMetafile) Then Return False

        ' lockedFieldの値が表示されたメタファイルを編集するときは図を編集不可にするにチェック（true）を外す。
        Dim lockFieldEle As LockedField = targetObect.Descendants(Of LockedField).LastOrDefault()
        If lockFieldEle Is Nothing Then Return False

        Dim answerLockedField As LockedField = answerObject.Descendants(Of LockedField).LastOrDefault()
        ' LockedField text is compared as an exact, case-sensitive string against the answer
        ' object's.
        If Not lockFieldEle.Text.Equals(answerLockedField.Text) Then Return False

        ' FieldCodesの値を確認
        Dim workFieldCodes As FieldCodes = targetObect.Descendants(Of FieldCodes).LastOrDefault()
        If workFieldCodes Is Nothing Then Return False

        Dim answerFieldCodes As FieldCodes = answerObject.Descendants(Of FieldCodes).LastOrDefault()
        ' Field codes must match the answer's text exactly, including spacing.
        If Not workFieldCodes.Text.Equals(answerFieldCodes.Text) Then Return False

        ' 正答のFormulaとすべて一致
        Dim formulaEles As IEnumerable(Of DocumentFormat.OpenXml.Vml.Formula) = targetObect.Descendants(Of DocumentFormat.OpenXml.Vml.Formula)()
        If formulaEles Is Nothing Then Return False
        Dim answerFormulas As IEnumerable(Of DocumentFormat.OpenXml.Vml.Formula) = answerObject.Descendants(Of DocumentFormat.OpenXml.Vml.Formula)()
        ' Count enumerates both sequences; the formulas are then compared position by position, so
        ' the same set in a different order fails.
        If formulaEles.Count <> answerFormulas.Count Then Return False
        For i = 0 To answerFormulas.Count - 1
            ' Each pair is compared with the base helper IsSameVal_OpenXmlLeafElement, and the
            ' first differing pair ends the check.
            If Me.IsSameVal_OpenXmlLeafElement(formulaEles.ElementAtOrDefault(i), answerFormulas.ElementAtOrDefault(i)) = False Then
                Return False
            End If
        Next

        ' DrawAspectの値を確認
        Dim oleEle As OleObject = targetObect.GetFirstChild(Of OleObject)()
        Dim oleEleAnswer As OleObject = answerObject.GetFirstChild(Of OleObject)()
        ' DrawAspect is checked against the fixed Content value, not against the answer object, so
        ' an object displayed as an icon fails.
        If Not OleDrawAspectValues.Content.Equals(oleEle.DrawAspect.Value) Then
            Return False
        End If

        ' Reached only after the link type, locked field, field codes, formulas and draw aspect
        ' all passed.
        Return True
    End Function

End Class
