' Checks only the work document. It must be read-only protected with enforcement on and carry no
' formatting restriction or password salt. It must also hold an editable range for everyone that
' starts in the paragraph with TargetStartText and ends, under the same ID, in the paragraph with
' TargetEndText. Protection settings are checked before the range markers.
Imports System
Imports System.Linq

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Spreadsheet

Imports Zalrovan.Mos.Mos2019.Core


''' <summary>
''' 問題「6-5-1」の検証を行う機能を提供します。
''' </summary>
Public Class Verifier5_5_1
    Inherits AbstractWordprocessingDocumentVerifier


    ''' <summary>
    ''' Includes the MERGEFIELD instruction and the «クラス» result because the paragraph text is
    ''' matched with the field code joined in.
    ''' </summary>
    Private Const TargetStartText As String = "3年 MERGEFIELD クラス «クラス»組"      '検索テキスト（Start）

    Private Const TargetEndText As String = "出席される方の御名前"       '検索テキスト（End）








    Protected Overrides Function VerifyInner() As Boolean


        '作業ファイルの検証
        'ドキュメント保護の検証
        Dim docProtectWork = Me.WorkDocument.Settings.DocumentProtection

        'ドキュメント保護がされていない場合、NG
        If docProtectWork Is Nothing Then Return False

        'ドキュメント保護がされている
        '保護の種類が「読み取り専用」かチェック
        If docProtectWork.Edit.Value.Equals(DocumentProtectionValues.ReadOnly) = False Then Return False

        'ドキュメント保護チェックボックス「保護を適用する」参照チェック・検証
        If Not docProtectWork.Enforcement.Value Then Return False


        'ドキュメント保護の暗号化の検証
        '保護の種類で暗号化の更新・表示が無ければOK
        If docProtectWork.Formatting IsNot Nothing Then Return False
        ' A salt accompanies a protection password hash, so protection applied with a password
        ' fails.
        If docProtectWork.Salt IsNot Nothing Then Return False


        '作業「問題文書01.docx」の編集可能範囲を、指定の段落から検索する
        Dim startParagraph = Me.WorkDocument.GetParagraph(TargetStartText, False, False, True)

        'ID・名前情報の探索・検証
        Dim startPerm = startParagraph.Descendants(Of PermStart).FirstOrDefault

        'IDいずれかの検索に失敗したときNG
        If startPerm Is Nothing Then Return False
        'グループ指定
        If startPerm.EditorGroup.Value.Equals(RangePermissionEditingGroupValues.Everyone) = False Then Return False


        'ドキュメント保護の検証・終わりIDを指定する
        '------------------------------------------------------------------------------------
        Dim endParagraph = Me.WorkDocument.GetParagraph(TargetEndText, True, False, True)


        '終わりのID情報
        Dim endPerm = endParagraph.Descendants(Of PermEnd).FirstOrDefault


        'IDいずれかの検索に失敗したときNG
        If endPerm Is Nothing Then Return False

        'IDが開始範囲と一致しないとき
        If Not startPerm.Id.Equals(endPerm.Id) Then Return False


        '全ての品質基準が合格なので結果Trueを返す
        Return True

    End Function


End Class
