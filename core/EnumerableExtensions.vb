Imports System.Runtime.CompilerServices

Public Module EnumerableExtensions

    ''' <summary>要素の 0 から始まる位置を返します。ないときは -1。</summary>
    <Extension>
    Public Function IndexOf(Of T)(source As IEnumerable, item As T) As Integer
        Dim index As Integer = 0
        For Each element In source
            If Object.Equals(element, item) Then Return index
            index += 1
        Next
        Return -1
    End Function

End Module

''' <summary>OpenXml 要素の拡張（いまは使われているものがありません）</summary>
Public Module OpenXmlExtensions
End Module
