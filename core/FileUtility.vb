''' <summary>試験で使うファイルとフォルダーの場所</summary>
Public Class FileUtility

    ''' <summary>試験の素材ファイルを配置する場所（ドキュメント フォルダー）のファイル</summary>
    Public Shared Function ResourceFileInDocument(file As FileInfo) As FileInfo
        Return New FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), file.Name))
    End Function

    ''' <summary>Word.officeUI（リボンとクイック アクセス ツール バーのユーザー設定）のフォルダー</summary>
    Public Shared Function GetOfficeUiSettingsDirectory() As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Office"))
    End Function

End Class

''' <summary>ログの書き出し（Trace へ）</summary>
Public Class LogUtility

    Public Shared Sub WriteException(ex As Exception, eventType As TraceEventType, message As String)
        Trace.WriteLine($"{eventType}: {message}: {ex}")
    End Sub

End Class
