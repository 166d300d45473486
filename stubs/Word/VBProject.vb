' Part of the Word stand-in (see Application.vb): the VBA project of a document, as the VBA editor's
' object model (Microsoft.Vbe.Interop) shows it. It is read from the document's vbaProject.bin: the
' compound file through OpenMcdf, the dir stream and module streams through the compression that
' the VBA file format [MS-OVBA] defines.
Imports DocumentFormat.OpenXml.Packaging
Imports OpenMcdf

Namespace Global.Microsoft.Vbe.Interop

    Public Class VBProject

        ''' <summary>
        ''' This is a List indexed from 0, with no lookup by name, unlike the VBA editor's
        ''' VBComponents collection, which counts from 1 and also takes a component name.
        ''' </summary>
        Public ReadOnly Property VBComponents As New List(Of VBComponent)

        Friend Sub New(fileName As String)
            ' The file is read whatever the trust setting, unlike Word, where VBProject cannot be
            ' reached unless access to the VBA project object model is trusted.
            Using package = WordprocessingDocument.Open(fileName, False)
                Dim part = package.MainDocumentPart.VbaProjectPart
                ' A document with no VBA project part gives no components here, while in Word
                ' every document's project has at least its ThisDocument module.
                If part Is Nothing Then Return
                Dim data As New MemoryStream()
                Using stream = part.GetStream()
                    stream.CopyTo(data)
                End Using
                data.Position = 0
                Using root = RootStorage.Open(data, StorageModeFlags.None)
                    ReadModules(root.OpenStorage("VBA"))
                End Using
            End Using
        End Sub

        ''' <summary>dir ストリームのモジュール一覧から、各モジュールのソースを読みます。</summary>
        Private Sub ReadModules(vba As Storage)
            Dim dir = Decompress(ReadAll(vba, "dir"), 0)
            Dim encoding = Text.Encoding.Default
            Dim name = "", streamName = "", offset = 0
            Dim position = 0
            While position < dir.Length
                Dim id = BitConverter.ToUInt16(dir, position)
                Dim size = BitConverter.ToInt32(dir, position + 2)
                position += 6
                ' PROJECTVERSION: its size field is reserved (4), and 6 bytes follow.
                If id = &H9 Then size = 6
                Select Case id
                    Case &H3 ' PROJECTCODEPAGE
                        encoding = Text.Encoding.GetEncoding(BitConverter.ToUInt16(dir, position))
                    Case &H19 ' MODULENAME
                        name = encoding.GetString(dir, position, size)
                    Case &H1A ' MODULESTREAMNAME
                        streamName = encoding.GetString(dir, position, size)
                    Case &H31 ' MODULEOFFSET
                        offset = BitConverter.ToInt32(dir, position)
                    Case &H2B ' MODULE terminator
                        Dim source = encoding.GetString(Decompress(ReadAll(vba, streamName), offset))
                        VBComponents.Add(New VBComponent(name, New CodeModule(source)))
                End Select
                position += size
            End While
        End Sub

        Private Shared Function ReadAll(storage As Storage, name As String) As Byte()
            Using stream = storage.OpenStream(name), data As New MemoryStream()
                stream.CopyTo(data)
                Return data.ToArray()
            End Using
        End Function

        ''' <summary>[MS-OVBA] 2.4.1 の圧縮されたコンテナーを展開します。</summary>
        Friend Shared Function Decompress(data As Byte(), start As Integer) As Byte()
            If data(start) <> 1 Then Throw New InvalidDataException("Not a compressed VBA container.")
            Dim result As New List(Of Byte)
            Dim position = start + 1
            While position < data.Length
                Dim header = BitConverter.ToUInt16(data, position)
                Dim chunkEnd = Math.Min(data.Length, position + (header And &HFFF) + 3)
                position += 2
                Dim chunkStart = result.Count
                If (header And &H8000) = 0 Then
                    result.AddRange(data.Skip(position).Take(4096))
                    position += 4096
                    Continue While
                End If
                While position < chunkEnd
                    Dim flags = data(position)
                    position += 1
                    For bit = 0 To 7
                        If position >= chunkEnd Then Exit For
                        If (flags >> bit And 1) = 0 Then
                            result.Add(data(position))
                            position += 1
                        Else
                            Dim token = CInt(BitConverter.ToUInt16(data, position))
                            position += 2
                            Dim bitCount = 4
                            While (1 << bitCount) < result.Count - chunkStart
                                bitCount += 1
                            End While
                            Dim length = (token And (&HFFFF >> bitCount)) + 3
                            Dim copyFrom = result.Count - ((token >> (16 - bitCount)) + 1)
                            For i = 0 To length - 1
                                result.Add(result(copyFrom + i))
                            Next
                        End If
                    Next
                End While
            End While
            Return result.ToArray()
        End Function

    End Class

    Public Class VBComponent

        Friend Sub New(name As String, codeModule As CodeModule)
            Me.Name = name
            Me.CodeModule = codeModule
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property CodeModule As CodeModule

    End Class

    ''' <summary>モジュールのソース。VBA エディターと同じく Attribute 行は見せません。</summary>
    Public Class CodeModule

        Private ReadOnly _lines As String()

        Friend Sub New(source As String)
            _lines = source.Split({vbCrLf}, StringSplitOptions.None).
                Where(Function(l) Not l.StartsWith("Attribute ")).ToArray()
            If _lines.Length > 0 AndAlso _lines.Last() = "" Then _lines = _lines.Take(_lines.Length - 1).ToArray()
        End Sub

        Public ReadOnly Property CountOfLines As Integer
            Get
                Return _lines.Length
            End Get
        End Property

        ''' <summary>StartLine（1 から）から Count 行を CRLF でつないで返します。</summary>
        Public Function Lines(StartLine As Integer, Count As Integer) As String
            Return String.Join(vbCrLf, _lines, StartLine - 1, Count)
        End Function

    End Class

End Namespace
