' Dialog for exporting the event log to a text file: the path box starts with a time-stamped name
' in the application folder, can be replaced through the save dialog, and is passed to
' clEvent.ExportLog on export.
Option Explicit On

Public Class FrmEXP
    Inherits System.Windows.Forms.Form

#Region " Codice generato da Progettazione Windows Form "

    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        'Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent

    End Sub

#End Region

    Private Sub cmdChiudi_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

    Private Sub FrmDelete_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The current time is turned into text using regional formatting, and its slashes and
        ' colons become dots, because Windows forbids those characters in file names.
        Me.txtFileName.Text = Application.StartupPath & "\LogEvent" & Replace(Replace(Now, "/", "."), ":", ".") & ".txt"
    End Sub

    Private Sub cmdSfoglia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSfoglia.Click
        ' The dialog's result is ignored, so only a non-empty FileName replaces the path.
        Me.sdlg.ShowDialog()
        If Me.sdlg.FileName <> "" Then
            Me.txtFileName.Text = Me.sdlg.FileName
        End If
    End Sub

    Private Sub cmdEsporta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEsporta.Click
        ' If ExportLog throws, the success message and Close are skipped.
        clEvent.ExportLog(Me.txtFileName.Text, False)
        MsgBox("Esportazione effettuata con successo.", MsgBoxStyle.Information, "Operazione riuscita")
        Me.Close()
    End Sub
End Class
