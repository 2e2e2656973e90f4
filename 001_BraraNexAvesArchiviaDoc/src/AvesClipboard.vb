Namespace Global.BraraNex.Aves.AvesClipboard

    ''' <summary>
    ''' Reads the files that the clipboard holds and hands on each one's full path and bytes.
    ''' </summary>
    Public Class Manager

        Public Event DroppedByteArrayAvailable(ByVal sender As Object, ByVal filename As String, ByVal bytes() As Byte)

        ''' <summary>
        ''' 1 when the clipboard holds a file, 0 otherwise.
        ''' </summary>
        Public Function GetClipboard() As Integer
            Dim files As System.Collections.Specialized.StringCollection = Clipboard.GetFileDropList()
            If files Is Nothing OrElse files.Count = 0 Then Return 0
            For Each file As String In files
                RaiseEvent DroppedByteArrayAvailable(Me, file, IO.File.ReadAllBytes(file))
            Next
            Return 1
        End Function

    End Class

End Namespace
