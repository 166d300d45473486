Imports Microsoft.Win32

''' <summary>Word 16 のレジストリ値（HKCU\Software\Microsoft\Office\16.0\Word）</summary>
Public Class WordRegistry(Of T)

    Private Const WordKey As String = "Software\Microsoft\Office\16.0\Word\"

    Public Shared ReadOnly VBAWarnings As New WordRegistry(Of T)("Security", "VBAWarnings")
    Public Shared ReadOnly AccessVBOM As New WordRegistry(Of T)("Security", "AccessVBOM")
    Public Shared ReadOnly DeveloperTools As New WordRegistry(Of T)("Options", "DeveloperTools")
    Public Shared ReadOnly AutosaveInterval As New WordRegistry(Of T)("Options", "AutosaveInterval")
    Public Shared ReadOnly KeepUnsavedChanges As New WordRegistry(Of T)("Options", "KeepUnsavedChanges")
    Public Shared ReadOnly DrawInkTab As New WordRegistry(Of T)("Options", "DrawInkTab")

    Private ReadOnly _keyName As String
    Private ReadOnly _valueName As String

    Private Sub New(subKey As String, valueName As String)
        _keyName = WordKey & subKey
        _valueName = valueName
    End Sub

    ''' <summary>現在の値を読みます。値がないときは T の既定値です。</summary>
    Public Function GetRegistoryInfo() As RegistoryInfo(Of T)
        Using key = Registry.CurrentUser.OpenSubKey(_keyName)
            Dim value = key?.GetValue(_valueName)
            Return New RegistoryInfo(Of T)(If(value Is Nothing, Nothing, CType(value, T)))
        End Using
    End Function

    Public Sub SetValueToRegistry(value As T)
        Using key = Registry.CurrentUser.CreateSubKey(_keyName)
            key.SetValue(_valueName, value)
        End Using
    End Sub

End Class

''' <summary>レジストリから読んだ値</summary>
Public Class RegistoryInfo(Of T)

    Public Sub New(value As T)
        Me.Value = value
    End Sub

    Public ReadOnly Property Value As T

End Class
