''' <summary>
''' 問題ごとの Word の設定を扱う作業の基底クラスです。
''' </summary>
Public MustInherit Class SettingsWorkerBase

    ''' <summary>ユーザーの Normal.dotm</summary>
    Public Shared Function GetNormalDotmInfo() As FileInfo
        Return New FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Normal.dotm"))
    End Function

    ''' <summary>ユーザーのクイック スタイル セットのフォルダー</summary>
    Public Shared Function GetRoamingQuickStylesPath() As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "QuickStyles"))
    End Function

End Class
