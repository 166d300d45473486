' Stand-in for the Jet 4.0 OLE DB provider (System.Data.OleDb), a database engine that can't be had here:
' Mono's System.Data.OleDb is not implemented. Only the members that src/ calls. It reads the .mdb named by
' the connection string's Data Source through Debian's mdbtools (mdb-ver, mdb-export) and answers the
' one-table "SELECT col, ... FROM table WHERE a = 'x' AND b = 'y'" from the file's rows, as text.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class OleDbConnection
    Implements IDisposable

    Public Property ConnectionString As String

    ''' <summary>接続文字列の Data Source（.mdb ファイル）</summary>
    Friend ReadOnly Property DataSource As String
        Get
            Return Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
        End Get
    End Property

    Public Function CreateCommand() As OleDbCommand
        Return New OleDbCommand(Me)
    End Function

    ''' <summary>ファイルが Jet のデータベースとして開けることを確かめます。</summary>
    Public Sub Open()
        ' Only runs mdb-ver to check that the file opens, and keeps no open connection, unlike the
        ' real Open, which opens and holds a connection.
        MdbTools.Run("mdb-ver", DataSource)
    End Sub

    ''' <summary>
    ''' Does nothing here, whereas the real Close closes the open connection.
    ''' </summary>
    Public Sub Close()
    End Sub

    ''' <summary>
    ''' Does nothing, unlike the real Dispose, which also closes the connection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class OleDbCommand
    Implements IDisposable

    Private Shared ReadOnly SelectStatement As New Regex("^\s*SELECT\s+(.+?)\s+FROM\s+\[?([^\s\]]+)\]?(?:\s+WHERE\s+(.+?))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly Condition As New Regex("^\s*\[?([^\s\]=]+)\]?\s*=\s*'((?:[^']|'')*)'\s*$")

    Private ReadOnly _connection As OleDbConnection

    Friend Sub New(connection As OleDbConnection)
        _connection = connection
    End Sub

    Public Property CommandText As String

    ''' <summary>SELECT の結果の行を読みます。</summary>
    Public Function ExecuteReader() As OleDbDataReader
        Dim statement = SelectStatement.Match(CommandText)
        ' Any other statement throws here, where the real provider would run the SQL.
        If Not statement.Success Then Throw New NotSupportedException("The Jet stand-in answers only SELECT ... FROM table [WHERE col = 'value' AND ...]: " & CommandText)
        Dim table = ParseCsv(MdbTools.Run("mdb-export", _connection.DataSource, statement.Groups(2).Value))
        Dim header = table.First()
        Dim columnOf = Function(name As String)
                           Dim index = Array.IndexOf(header, name.Trim().Trim("["c, "]"c))
                           If index < 0 Then Throw New InvalidOperationException($"No column '{name.Trim()}' in table '{statement.Groups(2).Value}'.")
                           Return index
                       End Function
        Dim rows = table.Skip(1)
        If statement.Groups(3).Success Then
            For Each part In Regex.Split(statement.Groups(3).Value, "\s+AND\s+", RegexOptions.IgnoreCase)
                Dim match = Condition.Match(part)
                If Not match.Success Then Throw New NotSupportedException("Unsupported condition: " & part)
                Dim index = columnOf(match.Groups(1).Value)
                Dim value = match.Groups(2).Value.Replace("''", "'")
                ' Rows match by exact, case-sensitive string equality, while Jet compares text
                ' without regard to case by default.
                rows = rows.Where(Function(r) r(index) = value).ToList()
            Next
        End If
        Dim columns = If(statement.Groups(1).Value.Trim() = "*", Enumerable.Range(0, header.Length).ToArray(),
            statement.Groups(1).Value.Split(","c).Select(columnOf).ToArray())
        Return New OleDbDataReader(rows.Select(Function(r) columns.Select(Function(c) CObj(r(c))).ToArray()).ToList())
    End Function

    ''' <summary>mdb-export の CSV（"" で引用符を表す）を行ごとの欄に分けます。</summary>
    Private Shared Function ParseCsv(text As String) As List(Of String())
        Dim rows As New List(Of String())
        Dim fields As New List(Of String)
        Dim field As New StringBuilder()
        Dim quoted = False
        For i = 0 To text.Length - 1
            Dim c = text(i)
            If quoted Then
                If c = """"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                    field.Append(c)
                    i += 1
                ElseIf c = """"c Then
                    quoted = False
                Else
                    field.Append(c)
                End If
            ElseIf c = """"c Then
                quoted = True
            ElseIf c = ","c Then
                fields.Add(field.ToString())
                field.Clear()
            ElseIf c = vbLf Then
                fields.Add(field.ToString())
                field.Clear()
                rows.Add(fields.ToArray())
                fields.Clear()
            ElseIf c <> vbCr Then
                field.Append(c)
            End If
        Next
        Return rows
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

''' <summary>
''' Does not implement IDisposable, unlike the real OleDbDataReader, so it cannot be used in a Using
''' block.
''' </summary>
Public Class OleDbDataReader

    Private ReadOnly _rows As List(Of Object())
    Private _position As Integer = -1

    Friend Sub New(rows As List(Of Object()))
        _rows = rows
    End Sub

    Public Function Read() As Boolean
        _position += 1
        Return _position < _rows.Count
    End Function

    ''' <summary>現在の行の欄の値</summary>
    Default Public ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return _rows(_position)(ordinal)
        End Get
    End Property

End Class

''' <summary>Debian の mdbtools の呼び出し</summary>
Friend Module MdbTools

    ''' <summary>コマンドを実行して標準出力を返します。失敗したときは、その標準エラーで例外にします。</summary>
    Public Function Run(command As String, ParamArray arguments As String()) As String
        Dim start As New ProcessStartInfo(command, String.Join(" ", arguments.Select(Function(a) """" & a.Replace("""", "\""") & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True,
            .StandardOutputEncoding = Encoding.UTF8, .StandardErrorEncoding = Encoding.UTF8}
        Using process = Diagnostics.Process.Start(start)
            Dim errors = process.StandardError.ReadToEndAsync()
            Dim output = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            If process.ExitCode <> 0 Then Throw New InvalidOperationException($"{command}: {errors.Result.Trim()}")
            Return output
        End Using
    End Function

End Module
