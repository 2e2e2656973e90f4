''' <summary>
''' Drives the built program end to end. Each test writes a configuration file and its inputs into a
''' fresh folder, runs the exe under Mono with the configuration name and a password as arguments,
''' then checks what the program left behind. Zips are read back through unzip, so a refused
''' password comes back as Nothing. The last test calls the clipboard manager directly on an STA
''' thread instead of running the program.
''' </summary>
Public Class ArchiviaDocTests

    ' A fresh working folder: under Mono the program's temporary files go to the working folder.
    Private Shared Function NewFolder() As String
        ' The "N" format gives 32 hex digits with no dashes, so each test gets its own folder and
        ' no test sees another's files.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "archivia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Runs the built program under Mono, as a user does, and waits for it to end. With answerMessages
    ' each message box is answered with Enter (xdotool): it opens at the screen's centre, under the pointer.
    Private Shared Sub RunProgram(ByVal workDir As String, ByVal arguments As String, Optional ByVal answerMessages As Boolean = False)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BraraNexAvesArchiviaDoc.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {.WorkingDirectory = workDir, .UseShellExecute = False}
        Using program As Process = Process.Start(info)
            ' Waits up to 60 one-second intervals, about a minute, before giving up.
            For second As Integer = 1 To 60
                If program.WaitForExit(1000) Then Return
                If answerMessages Then Process.Start("xdotool", "key Return").WaitForExit()
            Next
            ' The process is killed before failing, so a stuck program does not outlive the test.
            program.Kill()
            Assert.Fail("the program did not end (a message box waits?)")
        End Using
    End Sub

    ' What `unzip -P` reads from the archive's one entry; Nothing when unzip refuses the password.
    Private Shared Function Unzip(ByVal zipPath As String, ByVal password As String) As String
        ' -p writes the extracted entry to standard output instead of to disk, and -P passes the
        ' password. The quotes keep paths with spaces as single arguments.
        Dim info As New ProcessStartInfo("unzip", "-p -P """ & password & """ """ & zipPath & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using unzipProcess As Process = Process.Start(info)
            Dim text As String = unzipProcess.StandardOutput.ReadToEnd()
            unzipProcess.WaitForExit()
            ' A non-zero exit code, such as for a wrong password, becomes Nothing, which the
            ' Assert.Null checks depend on.
            Return If(unzipProcess.ExitCode = 0, text, Nothing)
        End Using
    End Function

    <Fact>
    Public Sub GivenFile_IsZippedInPercData_WithPasswordFromNome_AndKept()
        Dim dir As String = NewFolder()
        File.WriteAllText(Path.Combine(dir, "doc.txt"), "documento")
        ' The assertions expect the zip in @PERC's folder, under a subfolder named by @DATA, with
        ' its file name taken from @NOME.
        File.WriteAllText(Path.Combine(dir, "CFG.AVE"), "@PERC=" & dir & "/out" & vbLf & "@DATA=2026" & vbLf & "@NOME=DOC001" & vbLf & "@AUTO=" & Path.Combine(dir, "doc.txt") & vbLf)
        RunProgram(dir, "CFG.AVE PAROLA")
        ' passwordKEY("DOC001"): D+34, O+15, C-4, 0-4, 0+15, 1+34
        Assert.Equal("documento", Unzip(Path.Combine(dir, "out", "2026", "DOC001.zip"), "f^?,?S"))
        ' The command-line password must be refused, because the password derived from @NOME is
        ' expected to replace it.
        Assert.Null(Unzip(Path.Combine(dir, "out", "2026", "DOC001.zip"), "PAROLA"))
        ' Archiving is expected to leave the source file in place.
        Assert.True(File.Exists(Path.Combine(dir, "doc.txt")))
    End Sub

    <Fact>
    Public Sub TextFromTmpConfig_IsZippedWithPasswordFromCommandLine()
        Dim dir As String = NewFolder()
        ' This configuration has no @NOME. The lines after @TESTO are the text to archive,
        ' including an empty line that must survive.
        File.WriteAllText(Path.Combine(dir, "nota.tmp"), "@PERC=" & dir & "/out" & vbLf & "@AUTO=" & vbLf & "@TESTO" & vbLf & "prima riga" & vbLf & vbLf & "ab" & vbLf)
        RunProgram(dir, "nota.tmp segreto")
        ' The zip name is expected to be the configuration's name in upper case without its
        ' extension, and the password the argument in upper case. TrimStart drops a leading byte
        ' order mark if the written text begins with one.
        Assert.Equal("prima riga" & vbLf & vbLf & "ab" & vbLf, Unzip(Path.Combine(dir, "out", "NOTA.zip"), "SEGRETO").TrimStart(ChrW(&HFEFF)))
    End Sub

    <Fact>
    Public Sub TextThatCannotBeZipped_IsKept_AndNotReportedArchived()
        Dim dir As String = NewFolder()
        ' A folder already named NOTA.zip prevents the zip file from being created, so the zip
        ' step fails.
        Directory.CreateDirectory(Path.Combine(dir, "out", "NOTA.zip"))
        File.WriteAllText(Path.Combine(dir, "nota.ave"), "@PERC=" & dir & "/out" & vbLf & "@TESTO" & vbLf & "riga" & vbLf)
        ' Enter closes the error box, and would close a box that then said the text was archived.
        RunProgram(dir, "nota.ave segreto", answerMessages:=True)
        ' The text is expected to stay in the working folder as the upper-cased configuration name
        ' plus .TXT.
        Assert.Equal("riga" & vbLf, File.ReadAllText(Path.Combine(dir, "NOTA.AVE.TXT")))
    End Sub

    <Fact>
    Public Sub ImportedCsv_IsSavedTabSeparatedBesideTheZip()
        Dim dir As String = NewFolder()
        ' The two rows use different separators, ';' and ',', and both must end up tab-separated.
        File.WriteAllText(Path.Combine(dir, "dati.csv"), "a;b;c" & vbLf & "1,2,3" & vbLf)
        ' @AUTO holds a relative name here, which is resolved against the working folder.
        File.WriteAllText(Path.Combine(dir, "CFG.AVE"), "@PERC=" & dir & "/out" & vbLf & "@NOME=XLS" & vbLf & "@AUTO=dati.csv" & vbLf & "@IMPOR" & vbLf)
        RunProgram(dir, "CFG.AVE PAROLA")
        Assert.True(File.Exists(Path.Combine(dir, "out", "XLS.zip")))
        Assert.Equal({"a" & vbTab & "b" & vbTab & "c", "1" & vbTab & "2" & vbTab & "3"}, File.ReadAllLines(Path.Combine(dir, "dati.TXT")))
    End Sub

    <Fact>
    Public Sub ConfigWithoutPerc_EndsWithNoZip()
        Dim dir As String = NewFolder()
        File.WriteAllText(Path.Combine(dir, "doc.txt"), "documento")
        File.WriteAllText(Path.Combine(dir, "CFG.AVE"), "@NOME=DOC001" & vbLf & "@AUTO=doc.txt" & vbLf)
        RunProgram(dir, "CFG.AVE PAROLA")
        ' Every subfolder is searched, so a zip written anywhere would fail the test.
        Assert.Empty(Directory.GetFiles(dir, "*.zip", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub ClipboardManager_HandsOnFileOnClipboard_AndAnswersZeroWhenEmpty()
        Dim dir As String = NewFolder()
        Dim file As String = Path.Combine(dir, "copiato.bin")
        IO.File.WriteAllBytes(file, {1, 2, 3})
        Dim answers As New List(Of Integer)
        Dim dropped As New List(Of String)
        Dim droppedBytes As Byte() = Nothing
        ' Clipboard calls in Windows Forms need a single-threaded apartment thread, so the manager
        ' runs on a thread set to STA.
        Dim clipboardThread As New Threading.Thread(
            Sub()
                Dim manager As New BraraNex.Aves.AvesClipboard.Manager()
                AddHandler manager.DroppedByteArrayAvailable, Sub(sender, filename, bytes)
                                                                  dropped.Add(filename)
                                                                  droppedBytes = bytes
                                                              End Sub
                Clipboard.SetFileDropList(New Specialized.StringCollection() From {file})
                ' With the file on the clipboard the answer is 1. After Clear the next call must
                ' answer 0 and raise no event.
                answers.Add(manager.GetClipboard())
                Clipboard.Clear()
                answers.Add(manager.GetClipboard())
            End Sub)
        clipboardThread.SetApartmentState(Threading.ApartmentState.STA)
        clipboardThread.Start()
        ' Join makes sure both lists are complete before the assertions read them.
        clipboardThread.Join()
        Assert.Equal({1, 0}, answers)
        Assert.Equal({file}, dropped)
        Assert.Equal(New Byte() {1, 2, 3}, droppedBytes)
    End Sub

End Class
