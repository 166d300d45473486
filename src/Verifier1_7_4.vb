' Checks a Word document's header for a drop-down list content control that holds exactly three
' items in a fixed order, returning False at the first mismatch and True when all three match.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 検証再現32-1
''' </summary>
Public Class Verifier1_7_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 検証を実行して結果を返す
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' １．ヘッダーのドロップダウンリストのコンテンツコントロールに項目が３つあるか
        Dim headerRef = WorkDocument.Body.Descendants(Of SectionProperties)().LastOrDefault().Elements(Of HeaderReference)().FirstOrDefault()
        ' The header reference comes from the last section properties in the body, and only its
        ' first header reference is followed, so headers of other sections or other header types
        ' are not examined.
        Dim headerElement = GetHeader(WorkDocument, headerRef?.Id.Value)
        Dim headerSdtBlock = headerElement?.Elements(Of SdtBlock)().FirstOrDefault()
        Dim sdtProps = headerSdtBlock?.SdtProperties
        Dim dropDownList = sdtProps?.Elements(Of SdtContentDropDownList)().FirstOrDefault()

        ' A missing header, content control or drop-down list leaves dropDownList as Nothing
        ' through the null-conditional chain, which fails here just like a wrong item count.
        If dropDownList Is Nothing OrElse dropDownList.Count() <> 3 Then Return False

        Dim i As Integer = 0
        For Each item As ListItem In dropDownList

            ' Position 0 passes unchecked when the item has display text and otherwise needs the
            ' prompt value; positions 1 and 2 need both display text and value to match.
            Select Case i
                Case 0
                    ' 最初の項目の値が「アイテムを選択してください。」か確認する。
                    If item.DisplayText IsNot Nothing Then Exit Select
                    If CStr(item.Value) <> "アイテムを選択してください。" Then Return False
                Case 1
                    ' 次の項目の表示名と値が「発表用」か確認する。
                    If CStr(item.DisplayText) <> "発表用" OrElse CStr(item.Value) <> "発表用" Then
                        Return False
                    End If
                Case 2
                    ' 次の項目の表示名と値が「配布資料」か確認する。
                    If CStr(item.DisplayText) <> "配布資料" OrElse CStr(item.Value) <> "配布資料" Then
                        Return False
                    End If
            End Select
            i += 1
        Next

        Return True

    End Function

End Class
