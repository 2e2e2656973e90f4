''' <summary>
''' The clipboard operations that end an archive: when the clipboard refuses, the error is logged
''' and the archive ends normally.
''' </summary>
Public NotInheritable Class ClipboardError

    Public Shared Sub Clear()
        Try
            Clipboard.Clear()
        Catch ex As Exception
            Log.Append(900, 0, "ClipboardError.vb", "Clear()", 0, "", "Pulizia Clipboard, errore: " & ex.Message)
        End Try
    End Sub

    Public Shared Sub SetText(ByVal text As String)
        Try
            Clipboard.SetText(text)
        Catch ex As Exception
            Log.Append(900, 0, "ClipboardError.vb", "SetText()", 0, "", "Scrittura Clipboard, errore: " & ex.Message)
        End Try
    End Sub

End Class
