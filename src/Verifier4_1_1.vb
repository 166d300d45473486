' Checks that the work document carries a VBA project whose supplementary data registers exactly
' the macros named in MacroNames. The number of Mcd entries must equal the list's count, and each
' entry's macro name must match exactly one name in the list.
Imports DocumentFormat.OpenXml.Office.Word
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>4_1_1検証クラス</summary>
Public Class Verifier4_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>マクロ名称一覧</summary>
    Private Shared ReadOnly MacroNames As List(Of String) = New List(Of String) From {
            "PROJECT.NEWMACROS.拡大太字",
            "PROJECT.NEWMACROS.ドロップキャップ解除"
        }

    ''' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean

        ' マクロが2つ記録されているとのこと
        If MyBase.WorkDocument.Document.MainDocumentPart.VbaProjectPart Is Nothing Then Return False

        ' The registered macro names are read from the VBA data part, where they carry the
        ' PROJECT.NEWMACROS prefix kept in MacroNames.
        Dim suppData As VbaSuppData = MyBase.WorkDocument.Document.MainDocumentPart.VbaProjectPart.VbaDataPart.VbaSuppData

        ' With two names in the list, a document that registers one or three macros fails here.
        If Not MacroNames.Count.Equals(suppData.Mcds.Count) Then Return False

        '登録マクロが設定したマクロ名と同一であること
        For Each element In suppData.Mcds
            Dim macro As Mcd = CType(element, Mcd)
            If Not MacroNames.Where(
                   Function(m)
                       ' The match uses exact string equality on the full prefixed name.
                       Return m = macro.MacroName.Value
                   End Function).Count = 1 Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
