' Checks that the サブタイトル and Normal styles in the work document still agree with the answer
' document. Each style goes through IsValidStyle1 and then IsValidStyle2, and the first failure
' stops the run. IsValidStyle1 requires a PrimaryStyle element and compares paragraph and run
' properties as serialized XML. IsValidStyle2 compares BasedOn, the next-paragraph style and
' UIPriority, rejects any UnhideWhenUsed element and then repeats the XML comparison.
#If OLDVER = 0 Then
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
#End If

Public Class Verifier1_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        If Not IsValidStyle1("サブタイトル") Then
            Return False
        End If
        If Not IsValidStyle2("サブタイトル") Then
            Return False
        End If
        If Not IsValidStyle1("Normal") Then
            Return False
        End If
        If Not IsValidStyle2("Normal") Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' A style missing from the work document fails immediately; the answer style is looked up only
    ''' afterwards.
    ''' </summary>
    Private Function IsValidStyle1(StyleName As String) As Boolean

        Dim workDocStyle = Me.WorkDocument.GetStyleByName(StyleName)
        If workDocStyle Is Nothing Then
            Return False
        End If

        Dim answerDocStyle = Me.AnswerDocument.GetStyleByName(StyleName)

        'スタイル内「段落」「文字」の校閲

        ' 「段落」内の書式変更検出
        If workDocStyle.PrimaryStyle Is Nothing Then
            Return False
        End If

        ' OuterXml is compared as exact strings, so any added, removed or changed child element or
        ' attribute in the paragraph properties counts as a change.
        If workDocStyle.StyleParagraphProperties.OuterXml.Equals(answerDocStyle.StyleParagraphProperties.OuterXml) = False Then
            Return False
        End If

        ' 「文字」内の書式変更検出
        If workDocStyle.StyleRunProperties IsNot Nothing Then
            If workDocStyle.StyleRunProperties.OuterXml.Equals(answerDocStyle.StyleRunProperties.OuterXml) = False Then
                Return False
            End If
        End If

        Return True

    End Function

    Private Function IsValidStyle2(StyleName As String) As Boolean

        Dim workDocStyle = Me.WorkDocument.GetStyleByName(StyleName)
        If workDocStyle Is Nothing Then
            Return False
        End If

        Dim answerDocStyle = Me.AnswerDocument.GetStyleByName(StyleName)


        '基準スタイル
        If IsSameVal_OpenXmlLeafElement(workDocStyle.BasedOn, answerDocStyle.BasedOn) = False Then
            Return False
        End If

        '次の段落のスタイル
        If IsSameVal_OpenXmlLeafElement(workDocStyle.NextParagraphStyle, answerDocStyle.NextParagraphStyle) = False Then
            Return False
        End If

        '優先度
        If IsSameVal_OpenXmlLeafElement(workDocStyle.UIPriority, answerDocStyle.UIPriority) = False Then
            Return False
        End If

        'スタイルの使用時に表示しない
        If workDocStyle.UnhideWhenUsed IsNot Nothing Then
            Return False
        End If

        'スタイル内「段落」「文字」の校閲

        ' 「段落」内の書式変更検出
        If workDocStyle.StyleParagraphProperties.OuterXml.Equals(answerDocStyle.StyleParagraphProperties.OuterXml) = False Then
            Return False
        End If

        ' 「文字」内の書式変更検出
        If workDocStyle.StyleRunProperties IsNot Nothing Then
            If workDocStyle.StyleRunProperties.OuterXml.Equals(answerDocStyle.StyleRunProperties.OuterXml) = False Then
                Return False
            End If
        End If

        Return True

    End Function

End Class
