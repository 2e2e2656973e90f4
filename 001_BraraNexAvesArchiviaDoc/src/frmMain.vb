''' <summary>
''' Archives one document per run. The command line names a configuration file whose @ directives
''' set the destination folder, the document name, the zip password and the mode. The Load handler
''' then captures a file, text or image from the clipboard, writes it to a temp folder beside the
''' program directory, and zips it into the destination. Load, CopiaFile and the clipboard manager's
''' DroppedByteArrayAvailable handler share state through the fields; that handler is where a
''' dropped file's bytes are written and where destFile and originalFileName are set. A single-token
''' command line instead runs CopiaFile, which only points the drop at a fixed path, and then the
''' program ends.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Window title for every message box, built in Load from the assembly name, the file
    ''' major.minor.private version and the build date, e.g. "Name (1.2.3) yyyy/MM/dd".
    ''' </summary>
    Private m_titoloFinestre As String

    Dim nomeFile As String = ""
    ''' <summary>
    ''' Zip password, taken from the command line after the .AVE name or derived by passwordKEY from
    ''' the document name; it is trimmed before zipping.
    ''' </summary>
    Dim password As String = ""
    Dim flagLocale As Boolean = False
    Dim destFile As String = ""
    ''' <summary>
    ''' Name reported for the first dropped file; while it is non-empty, later drops are ignored.
    ''' </summary>
    Dim originalFileName As String = ""
    Dim m_soloCopia As String = ""

    ''' <summary>
    ''' Declared WithEvents so clipManager_DroppedByteArrayAvailable receives its drops.
    ''' </summary>
    Private WithEvents clipManager As BraraNex.Aves.AvesClipboard.Manager = New BraraNex.Aves.AvesClipboard.Manager

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim myAssembly_Name As System.Reflection.AssemblyName = myAssembly.GetName()
        Dim fileVersionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(myAssembly.Location)

        m_titoloFinestre = myAssembly_Name.Name _
        & " (" & fileVersionInfo.FileMajorPart.ToString() _
        & "." & fileVersionInfo.FileMinorPart.ToString() _
        & "." & fileVersionInfo.FilePrivatePart.ToString() _
        & ") " & GetBuildDateTime(myAssembly).ToString("yyyy/MM/dd")


        Log.Append(900, 0, "frmMain.vb", "frmMain_Load()", 0, "", "Avviato " + m_titoloFinestre)
        Log.Append(900, 0, "frmMain.vb", "frmMain_Load()", 0, "", "Linea comandi='" & Environment.CommandLine & "'")

        Dim linea As String
        Dim nomeDirDest As String
        Dim risposta As Integer
        Dim intIndex As Integer
        Dim argomenti As String = ""
        Dim flagAuto As Boolean, flagMostraMessaggio As Boolean = False
        Dim flagText As Boolean = False
        Dim flagImporta As Boolean = False
        Dim contenuto As String = ""

        Dim tentativiClipboard As Integer
        Dim flagFile As Integer
        Dim flagImmagine As Integer
        Dim righePre As Integer
        linea = ""
        nomeDirDest = ""
        Try

            Dim parametri As Object
            ' Command() is the raw argument string. Splitting gives one element for a single token
            ' and also for no arguments at all, because splitting an empty string yields one empty
            ' element.
            parametri = Split(Command(), " ")
            '' sono stati forniti argomenti
            If UBound(parametri) = 0 Then
                'almeno uno...
                If parametri(0) <> "" Then
                    ' Single-token run: only prepare a copy to the @COPI path. End then stops the
                    ' program whatever the result, so nothing is zipped.
                    Me.CopiaFile(parametri(0))
                End If
                End
            End If

            ' Index 0 is the executable, so arguments start at 1. They are rejoined with single
            ' spaces and upper-cased, so all later matches work on upper case.
            For intIndex = 1 To Environment.GetCommandLineArgs().Length - 1
                argomenti = argomenti & Environment.GetCommandLineArgs(intIndex) & " "
            Next
            argomenti = argomenti.Trim()
            argomenti = argomenti.ToUpper

            'Verifica se è copia, se è Locale o non specificato
            Dim indiceAVE As Integer
            ' ".AVE" is preferred as the name terminator, with ".TMP" as fallback. IndexOf is
            ' zero-based and returns -1 when absent, which fails the > 0 test below.
            If InStr(argomenti, ".AVE") <> 0 Then
                indiceAVE = argomenti.IndexOf(".AVE")
            Else
                indiceAVE = argomenti.IndexOf(".TMP")
            End If
            If argomenti.IndexOf("@LOCALE") > 0 Then
                'LOCALE
                flagLocale = False
                ' InStr is 1-based, and subtracting 2 also drops the space before the tag.
                ' Example: "F.TXT @LOCALE" gives position 7, so the first 5 characters, "F.TXT",
                ' are kept.
                nomeFile = Mid(argomenti, 1, InStr(argomenti, "@LOCALE") - 2)
                Using sr As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(nomeFile)
                    While Not sr.EndOfStream
                        linea = sr.ReadLine()
                        ' Only an @TESTO or @AUTO line supplies content by itself. Otherwise the
                        ' user is asked to copy the document, and the clipboard is cleared first
                        ' so stale content is not picked up by the poll.
                        If linea.ToUpper = "@TESTO" Or linea.StartsWith("@AUTO") Then
                            flagLocale = True
                            Exit While
                        End If
                    End While
                End Using
                If Not flagLocale Then
                    linea = ""
                    Clipboard.Clear()
                    MessageBox.Show("Copia il file che vuoi archiviare", m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                ' Local mode ends up on whatever the scan found, so the long clipboard poll
                ' applies in both cases.
                flagLocale = True
            ElseIf indiceAVE > 0 Then
                ' Example: in "C:\X.AVE PWD", ".AVE" sits at index 4. Mid from position 10 skips
                ' ".AVE" and the space to give "PWD", and the first 8 characters give "C:\X.AVE".
                password = Mid(argomenti, indiceAVE + 6)
                nomeFile = Mid(argomenti, 1, indiceAVE + 4)
            Else
                flagLocale = True
            End If

            ' This pass only looks for an @AVES=LOCALE or @AVES=LOCALENC line; finding one shows
            ' frmMessage modally before the directives are processed.
            Using sr As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(nomeFile)
                While Not sr.EndOfStream
                    linea = sr.ReadLine()
                    If linea = "@AVES=LOCALE" Or linea = "@AVES=LOCALENC" Then
                        flagMostraMessaggio = True
                        Exit While
                    End If
                End While
            End Using
            If flagMostraMessaggio Then
                Dim finestraMsg As frmMessage
                finestraMsg = New frmMessage()
                finestraMsg.NomeFile = nomeFile
                finestraMsg.ShowDialog()
            End If
            linea = ""
            If nomeFile <> "" Then
                Using sr As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(nomeFile)
                    While Not sr.EndOfStream
                        linea = sr.ReadLine()
                        ' Directives match on their first six characters, so any line starting
                        ' with "@TESTO" or "@IMPOR" matches. Lines are processed top to bottom, so
                        ' @DATA= must follow @PERC=, since it appends a subfolder to the folder
                        ' built so far.
                        Select Case Mid(linea, 1, 6)
                            Case "@PERC="
                                nomeDirDest = linea.Substring(6)
                                ' A trailing backslash is ensured so that @DATA= subfolders and
                                ' the zip name can be appended directly.
                                If Not nomeDirDest.EndsWith("\") Then nomeDirDest = nomeDirDest & "\"
                                If Not System.IO.Directory.Exists(nomeDirDest) Then System.IO.Directory.CreateDirectory(nomeDirDest)
                            Case "@NOMD=", "@NOME="
                                nomeFile = linea.Substring(6)
                                ' A later @NOMD=/@NOME= line overrides any password given on the
                                ' command line.
                                password = passwordKEY(nomeFile)
                            Case "@AUTO="
                                ' Auto mode names the file to archive directly. The clipboard loop
                                ' is skipped, no summary box appears, and the file is not deleted
                                ' afterwards.
                                destFile = linea.Substring(6)
                                Clipboard.Clear()
                                flagAuto = True
                            Case "@TESTO"
                                flagText = True
                            Case "@DATA="
                                ' A failure to create the folder is reported and logged but does
                                ' not stop processing.
                                nomeDirDest = nomeDirDest & linea.Substring(6) & "\"
                                If Not System.IO.Directory.Exists(nomeDirDest) Then
                                    Try
                                        System.IO.Directory.CreateDirectory(nomeDirDest)
                                    Catch ex As Exception
                                        MessageBox.Show("Errore in creazione cartella:" & Environment.NewLine & nomeDirDest & Environment.NewLine & Environment.NewLine & ex.Message, m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        Log.Append(900, 0, "frmMain.vb", "frmMain_Load()", 0, "", "Errore in creazione cartella: '" & nomeDirDest & "' - " & ex.Message)
                                    End Try
                                End If
                            Case "@IMPOR"
                                flagImporta = True
                            Case Else
                                ' After @TESTO, every unrecognised line becomes document text
                                ' ending in a line feed; unrecognised lines before @TESTO are
                                ' ignored.
                                If flagText Then
                                    contenuto = contenuto + linea + vbLf
                                End If
                        End Select
                    End While
                End Using
                If flagText Then
                    ' The collected text is written to <temp>\<name>.TXT, which is archived unless
                    ' clipboard capture below replaces destFile.
                    destFile = DG_GetTempPath() + nomeFile + ".TXT"
                    Using sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(destFile, False)
                        sw.Write(contenuto)
                    End Using
                End If



                ' Without a destination folder and a document name there is nothing to archive, so
                ' the program terminates.
                If nomeDirDest = "" Or nomeFile = "" Then End

                linea = ""
                ' Each attempt sleeps 50 ms, so local mode waits about 60000 × 50 ms, roughly 50
                ' minutes, for clipboard content; otherwise the clipboard is checked once.
                If flagLocale Then tentativiClipboard = 60000 Else tentativiClipboard = 1

                If Not flagAuto Then

                    For intIndex = 1 To tentativiClipboard

                        Try
                            ' A result of 1 is treated as a file on the clipboard, whose bytes are
                            ' written by clipManager_DroppedByteArrayAvailable. The sleep and
                            ' DoEvents let pending window messages run before leaving the loop.
                            risposta = clipManager.GetClipboard
                            If risposta = 1 Then
                                'file !!
                                flagFile = 1
                                System.Threading.Thread.Sleep(200)
                                Application.DoEvents()
                                Exit For
                            End If
                        Catch ex As Exception
                            ' A read error is logged and treated like 0, so the text and image
                            ' checks still run on this attempt.
                            Log.Append(900, 0, "frmMain.vb", "frmMain_Load()", 0, "", "Lettura Clipboard, errore: " & ex.Message)
                            risposta = 0
                            flagFile = 0
                        End Try
                        If risposta = 0 Then
                            '' se è un contenuto testuale:
                            If Clipboard.ContainsText() Then
                                linea = Clipboard.GetText()

                                '' se c'è la tag del progetto lo butto via...
                                If linea.StartsWith("@AVES=") Then
                                    My.Computer.Clipboard.Clear()
                                Else
                                    ' Any older temp copy is removed before the clipboard text is
                                    ' saved as <temp>\<name>.TXT; righePre marks text for the
                                    ' summary.
                                    destFile = DG_GetTempPath() + nomeFile + ".TXT"
                                    If IO.File.Exists(destFile) Then
                                        IO.File.Delete(destFile)
                                    End If
                                    Using sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(destFile, False)
                                        sw.Write(linea)
                                    End Using
                                    righePre = 1
                                    Exit For
                                End If
                            End If

                            If Clipboard.ContainsImage() Then
                                Dim img As System.Drawing.Image
                                img = Clipboard.GetImage()
                                ' Images are saved as <temp>\<name>.BMP, replacing any previous
                                ' one.
                                If IO.File.Exists(DG_GetTempPath() & nomeFile & ".BMP") Then
                                    IO.File.Delete(DG_GetTempPath() & nomeFile & ".BMP")
                                End If
                                img.Save(DG_GetTempPath() + nomeFile + ".BMP", System.Drawing.Imaging.ImageFormat.Bmp)
                                flagImmagine = 1
                                destFile = DG_GetTempPath() + nomeFile + ".BMP"
                                Exit For
                            End If

                        End If

                        System.Threading.Thread.Sleep(50)
                        Application.DoEvents()
                    Next
                End If

                If destFile <> "" Then

                    ' The zip name is the destination folder plus the document name without its
                    ' extension. Example: "D:\Arch\" and "DOC1.PDF" give "D:\Arch\DOC1.zip".
                    Dim destFileZip As String = nomeDirDest & IO.Path.GetFileNameWithoutExtension(nomeFile) & ".zip"

                    ' An existing zip is deleted first; if that fails, the error is shown and
                    ' zipping is still attempted.
                    If IO.File.Exists(destFileZip) Then
                        Try
                            IO.File.Delete(destFileZip)
                        Catch ex As Exception
                            Log.Append(900, 0, "frmMain.vb", "frmMain_Load()", 0, "", "Errore cancellazione file: '" & destFileZip & "' - " & ex.Message)
                            MessageBox.Show("Errore cancellazione file:" & Environment.NewLine & destFileZip & Environment.NewLine & Environment.NewLine & ex.Message, m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End Try
                    End If
                    Try

                        ZipManager.ZipFile(destFile, destFileZip, password.Trim)

                    Catch ex As Exception
                        ' A compression failure ends the program without the summary or temp
                        ' cleanup.
                        Log.Append(900, 0, "frmMain.vb", "frmMain_Load()", 0, "", "Errore compressione file: '" & destFile & "' -> '" & destFileZip & "' - " & ex.Message)
                        MessageBox.Show("Errore compressione file:" & Environment.NewLine & destFile & Environment.NewLine & "in" & Environment.NewLine & destFileZip & Environment.NewLine & Environment.NewLine & ex.Message, m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End
                    End Try

                    linea = "Documento archiviato:" & Chr(13) & Chr(10)
                    If flagFile > 0 Then
                        linea = linea & "FILE: " & originalFileName
                    End If
                    If flagImmagine > 0 Then
                        linea &= "IMMAGINE"
                    End If
                    If righePre > 0 Then
                        linea &= "TESTO"
                    End If
                    linea = linea & Chr(13) & Chr(10) & "in " & nomeDirDest
                    If Not flagAuto Then
                        MessageBox.Show(linea, m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                    ClipboardError.Clear()
                    ' The polling loop ignores clipboard text starting with "@AVES=", so a marker
                    ' of this form is never archived as text by a later local run.
                    If flagLocale Then
                        ClipboardError.SetText("@AVES=ARCHIVIA")
                    End If


                    If flagImporta Then
                        ' The import runs before the deletion below, since Excel must still be
                        ' able to open the captured file.
                        importaXLS(destFile)
                    End If

                    ' Temp copies are removed; in auto mode destFile is the @AUTO= path, which is
                    ' left in place.
                    If Not flagAuto Then
                        If IO.File.Exists(destFile) Then
                            IO.File.Delete(destFile)
                        End If
                    End If
                End If
            End If

            Me.Close()
        Catch ex As Exception
            Dim msg As String = "Errore non specificato durante l'operazione di copia:" & Environment.NewLine & _
            ex.Message

            If ex.StackTrace IsNot Nothing Then
                msg = msg & Environment.NewLine & ex.StackTrace
            End If

            MessageBox.Show(msg, m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub


    Private Sub CopiaFile(ByVal NameFileToRead As String)
        ' copia SOLO il file specificato nel file conf
        Dim risposta As Integer
        Dim flagFile As Integer
        Dim linea As String = ""

        Dim stream As IO.StreamReader = New IO.StreamReader(NameFileToRead)


        While Not stream.EndOfStream

            linea = stream.ReadLine()


            If Mid(linea, 1, 5) = "@COPI" Then
                m_soloCopia = Trim(Mid(linea, 7))
            End If

        End While
        stream.Close()


        ' An empty result is only reported; the clipboard is still read, and the drop handler then
        ' falls back to the temp folder.
        If m_soloCopia = "" Then
            MessageBox.Show("Nessun file da copiare.", m_titoloFinestre)
        End If

        Try
            ' As in Load, 1 means a file. Any exception ends the program.
            risposta = Me.clipManager.GetClipboard
            If risposta = 1 Then
                'file !!
                flagFile = 1
                System.Threading.Thread.Sleep(200)
                Application.DoEvents()
            End If
        Catch ex As Exception
            MessageBox.Show("Si è verificato un errore durante la copia del file '" & m_soloCopia & "'." & Environment.NewLine & ex.Message, m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

    End Sub

    ''' <summary>
    ''' Only the first delivered file is written, because originalFileName guards the block; any
    ''' later delivery is ignored.
    ''' </summary>
    Private Sub clipManager_DroppedByteArrayAvailable(ByVal sender As Object, ByVal filename As String, ByVal bytes() As Byte) Handles clipManager.DroppedByteArrayAvailable
        Try
            If originalFileName = "" Then
                originalFileName = filename
                ' The extension is stripped here, and Load later builds the zip name from the
                ' result.
                nomeFile = IO.Path.GetFileNameWithoutExtension(nomeFile)

                If m_soloCopia <> "" Then
                    destFile = m_soloCopia
                Else
                    ' A failure to create the temp folder is reported, but the write is still
                    ' attempted; if that write fails, the outer Catch handles it.
                    Dim tempPath As String = Me.DG_GetTempPath()

                    Try
                        System.IO.Directory.CreateDirectory(tempPath)
                    Catch ex As Exception
                        MessageBox.Show("Impossibile creare la cartella: " & tempPath & Environment.NewLine & _
                                        "Verificare il file " & destFile, m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try

                    destFile = DG_GetTempPath() & IO.Path.GetFileName(originalFileName)
                End If


                ' Deletion failure is only reported, and WriteAllBytes with append False then
                ' overwrites the file anyway.
                If IO.File.Exists(destFile) Then
                    Try
                        IO.File.Delete(destFile)
                    Catch ex As Exception
                        MessageBox.Show("Impossibile eliminare il file di copia temporaneo." & Environment.NewLine & _
                                        "Verificare il file " & destFile, m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

                My.Computer.FileSystem.WriteAllBytes(destFile, bytes, False)
            End If

        Catch ex As Exception
            MessageBox.Show("Errore durante il salvataggio del file temporaneo:" & Environment.NewLine & _
                            "'" & destFile & "'" & Environment.NewLine & _
                            "Impossibile proseguire con l'operazione di copia", m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Clearing destFile makes Load skip zipping.
            destFile = ""
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text after the last / or \, scanning right to left; setting n to 0 ends the loop
    ''' after the step. Example: "C:\t\A.XLS" gives "A.XLS", and a name with no separator is
    ''' returned whole.
    ''' </summary>
    Private Function TrovaNome(ByVal Nome As String) As String
        Dim Stringa As String, Carattere As String

        Stringa = ""
        For n As Integer = Len(Nome) To 1 Step -1
            Carattere = Mid(Nome, n, 1)
            If Carattere = "/" Or Carattere = "\" Then
                n = 0
            Else
                Stringa = Carattere + Stringa
            End If
        Next
        TrovaNome = Stringa
    End Function


    ''' <summary>
    ''' Opens the file in Excel through late-bound COM and saves the active workbook in the temp
    ''' folder under the same base name with .TXT, passing file format code 20 as given.
    ''' </summary>
    Private Sub importaXLS(ByVal FileXLS As String)
        Dim Xl As Object = Nothing
        Dim NomeFileDBase As String

        Try
            Xl = CreateObject("Excel.Application")
            Xl.Workbooks.Open(FileXLS)
            NomeFileDBase = TrovaNome(FileXLS)
            ' The last four characters are dropped, which fits a dot plus a three-letter
            ' extension: "A.XLS" becomes "A.TXT".
            NomeFileDBase = Mid(NomeFileDBase, 1, Len(NomeFileDBase) - 4) & ".TXT" ' per il momento rimane .TXT
            Xl.ActiveWorkbook.SaveAs(DG_GetTempPath() & NomeFileDBase, 20)
        Catch ex As Exception
            MessageBox.Show("Errore " & ex.ToString & vbCrLf & "Impossibile importare i dati.", m_titoloFinestre, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If Xl IsNot Nothing Then
                If Xl.ActiveWorkbook IsNot Nothing Then Xl.ActiveWorkbook.Close(False)
                Xl.Quit()
            End If
            Xl = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Derives the password from the first 15 characters of the name. Each non-blank character is
    ''' upper-cased and shifted by an offset chosen by its 1-based position; blanks add nothing but
    ''' still use up a position. Example: "AB" gives 'A' 65+34 = 99 "c" and 'B' 66+15 = 81 "Q", so
    ''' "cQ".
    ''' </summary>
    Private Function passwordKEY(ByVal file As String) As String
        Dim kCMP As Integer
        Dim chrObj As String
        Dim chrVal As Integer
        Dim strPWD As String

        strPWD = ""
        For i As Integer = 1 To 15

            kCMP = 5
            Select Case i
                Case 3, 4, 8, 11
                    kCMP = -4
                Case 2, 5, 10, 12, 13
                    kCMP = 15
                Case 1, 6, 7, 9, 14, 15
                    kCMP = 34
            End Select

            ' Shorter names give shorter passwords, and an empty name gives "".
            If i > file.Length Then
                Exit For
            End If
            chrObj = file.Substring(i - 1, 1)
            If Not String.IsNullOrEmpty(chrObj.Trim()) Then
                strPWD = strPWD & Chr(Asc(chrObj.ToUpper) + kCMP)
            End If

        Next

        Return strPWD
    End Function

    ''' <summary>
    ''' Returns the parent of the startup folder plus "temp\"; e.g. "C:\App\bin" gives
    ''' "C:\App\temp\". Setting pos to 1 stops the loop at the last backslash, and with no backslash
    ''' the result is "".
    ''' </summary>
    Private Function DG_GetTempPath() As String
        Dim file As String
        Dim pos As Integer
        Dim ultimo_antislash As Integer

        file = System.Windows.Forms.Application.StartupPath
        ultimo_antislash = 0
        For pos = Len(file) To 1 Step -1
            If Mid(file, pos, 1) = "\" Then
                ultimo_antislash = pos
                pos = 1
            End If
        Next
        If ultimo_antislash > 0 Then
            DG_GetTempPath = file.Substring(0, ultimo_antislash) & "temp\"
        Else
            DG_GetTempPath = ""
        End If
    End Function

#Region " Data di compilazione "
    ''' <summary>
    ''' Rebuilds the build time from the assembly version: Build is counted as days after the epoch
    ''' on the next line, and Revision as two-second units. Example: Build 10 and Revision 1800 give
    ''' the epoch plus 10 days and 3600 seconds, i.e. 01:00.
    ''' </summary>
    Public Function GetBuildDateTime(ByRef assem As System.Reflection.Assembly) As DateTime
        ' PER il momento uso la data dell'assembly
        Dim version As Version = assem.GetName().Version
        Dim epoc As DateTime = New DateTime(2000, 1, 1) ' year m-d
        Dim result As DateTime = epoc.AddDays(version.Build).AddSeconds(version.Revision * 2)
        ' One hour is added when daylight saving is in effect at the current time, not at the
        ' build time.
        If System.TimeZone.IsDaylightSavingTime(Now, System.TimeZone.CurrentTimeZone.GetDaylightChanges(Now.Year)) Then _
            result = result.AddHours(1)
        Return result
    End Function
#End Region


End Class
