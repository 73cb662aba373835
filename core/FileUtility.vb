Namespace Core

    ''' <summary>
    ''' ファイル操作の補助
    ''' </summary>
    Public NotInheritable Class FileUtility

        Private Sub New()
        End Sub

        ''' <summary>
        ''' ファイルを削除します。読み取り専用なら解除してから削除し、ないファイルは何もしません
        ''' </summary>
        Public Shared Sub DeleteFile(file As IO.FileInfo)
            ' FileInfo.Exists reflects the file when the FileInfo was created or last refreshed,
            ' not necessarily the file right now.
            If Not file.Exists Then
                Return
            End If
            ' FileInfo.Delete throws UnauthorizedAccessException on a read-only file, so the
            ' attribute is cleared before deleting.
            If file.IsReadOnly Then
                file.IsReadOnly = False
            End If
            file.Delete()
        End Sub

    End Class

End Namespace
