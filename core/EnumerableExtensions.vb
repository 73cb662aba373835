Imports System.Runtime.CompilerServices

Namespace Core

    Public Module EnumerableExtensions

        ''' <summary>
        ''' 要素の位置を返します。見つからない場合は -1
        ''' </summary>
        <Extension()>
        Public Function IndexOf(Of T)(source As IEnumerable(Of T), item As T) As Integer
            Dim index As Integer = 0
            For Each element As T In source
                ' Object.Equals treats two Nothing values as equal and otherwise uses the
                ' element's own Equals, so a Nothing item finds the first Nothing element.
                If Object.Equals(element, item) Then
                    Return index
                End If
                index += 1
            Next
            Return -1
        End Function

    End Module

End Namespace
