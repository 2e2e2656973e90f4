''' <summary>
''' Zips one file under its own name, with the traditional zip password when one is given.
''' </summary>
Public NotInheritable Class ZipManager

    Public Shared Sub ZipFile(ByVal source As String, ByVal zipPath As String, ByVal password As String)
        Using zip As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(IO.File.Create(zipPath))
            If password <> "" Then zip.Password = password
            zip.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(IO.Path.GetFileName(source)))
            Using input As IO.FileStream = IO.File.OpenRead(source)
                input.CopyTo(zip)
            End Using
        End Using
    End Sub

End Class
