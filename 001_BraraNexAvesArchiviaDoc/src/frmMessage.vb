''' <summary>
''' Prompts the user to copy the document to archive and shows the configuration name from NomeFile,
''' which must be set before the form loads; OK closes it.
''' </summary>
Public Class frmMessage

    Public Property NomeFile As String

    Private Sub frmMessage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblMessaggio.Text = "Copia il documento che vuoi archiviare, poi premi OK." & Environment.NewLine & Environment.NewLine & "Configurazione: " & NomeFile
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
