' Passes when a quick style set file named FileName exists in the roaming QuickStyles folder
' returned by SettingsWorkerBase. No document content is read.
Imports System.IO
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    'クイックスタイルセットのファイル名
    Const FileName As String = "日本茶_bp.dotx"


    Protected Overrides Function VerifyInner() As Boolean
        'C:\Users\<ユーザー名>\AppData\Roaming\Microsoft\QuickStyles のフォルダを参照
        Dim folderPath = SettingsWorkerBase.GetRoamingQuickStylesPath()

        Dim fileInfo As FileInfo = New FileInfo(Path.Combine(folderPath.FullName, FileName))

        'クイックスタイルセットの存在確認
        Return fileInfo.Exists

    End Function
End Class
