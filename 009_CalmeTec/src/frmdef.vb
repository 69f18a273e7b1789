''' <summary>
''' Dialog that lets the user pick a machine, an event log and a source, then opens, deletes a
''' source, exports or clears a log, as chosen by IdOp. It works through the shared clEvent object.
''' On load its current settings fill the controls, and each selection refills the list below it:
''' domain to machines, machine to logs, log to sources. cmdApri copies the selections into clEvent,
''' runs the operation and puts the saved values back. Opening (IdOp 0) and a double click on the
''' source list instead close the form and leave the selections in clEvent. IdOp must be set before
''' the form loads.
''' </summary>
Public Class FrmDef
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Operation code read on load and on cmdApri. Only 0, 2, 4, 5 and 6 are handled; any other
    ''' value keeps the designer captions and layout.
    ''' </summary>
    Public IdOp As Integer
    Private Sub cmdChiudi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub
    Private Sub FrmDelete_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ctrl As Control
        ' The machine list is filled before the saved values are written into the controls.
        clEvent.PopolaCboMachineName(cboNM)
        txtDominio.Text = clEvent.NetWorkName
        cboNM.Text = clEvent.MachineName
        cboLog.Text = clEvent.Log
        lstSource.SelectedItem = clEvent.SourceName
        Select Case IdOp
            Case 0
                Me.Text = "Apri Log"
                cmdApri.Text = "Apri"
            Case 2
                Me.Text = "Cancella Log Applicazione"
                cmdApri.Text = "Cancella"
            Case 4
                Me.Text = "Seleziona applicazione"
                cmdApri.Text = "Esporta"
                ' Slashes and colons from the current date and time are swapped for dots, so they
                ' do not become folder separators or a drive mark in the path.
                txtFileName.Text = Application.StartupPath & "\LogEvent" & Replace(Replace(Now, "/", "."), ":", ".") & ".txt"
                ' The destination group is placed at Top 5. Every other top-level control moves
                ' down 60 pixels below it; the name test skips the group and the three file
                ' controls.
                Me.Height = Me.Height + 60
                GrpDestinazione.Visible = True
                GrpDestinazione.Top = 5
                For Each ctrl In Me.Controls
                    If ctrl.Name <> GrpDestinazione.Name And ctrl.Name <> txtFileName.Name And ctrl.Name <> cmdSfoglia.Name And ctrl.Name <> lblFile.Name Then
                        ctrl.Top = ctrl.Top + 60
                    End If
                Next
            Case 5
                Me.Text = "Seleziona Contenitore"
                cmdApri.Text = "Esporta"
                txtFileName.Text = Application.StartupPath & "\LogEvent" & Replace(Replace(Now, "/", "."), ":", ".") & ".txt"
                ' Unlike case 4, the form shrinks by 60 while the other controls still move down
                ' 60, and the source list is hidden.
                Me.Height = Me.Height - 60
                GrpDestinazione.Visible = True
                GrpDestinazione.Top = 5
                lstSource.Visible = False
                For Each ctrl In Me.Controls
                    If ctrl.Name <> GrpDestinazione.Name And ctrl.Name <> txtFileName.Name And ctrl.Name <> cmdSfoglia.Name And ctrl.Name <> lblFile.Name Then
                        ctrl.Top = ctrl.Top + 60
                    End If
                Next
            Case 6
                Me.Text = "Selezione Contenitore"
                cmdApri.Text = "Pulisci"
                ' Clearing needs no destination and no source, so the form shrinks by 120 with no
                ' controls moved.
                Me.Height = Me.Height - 120
                lstSource.Visible = False
        End Select
    End Sub
    Private Sub cboLog_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLog.SelectedIndexChanged
        Dim NameLogUsed As String
        If cboLog.SelectedItem Is Nothing Then
            Exit Sub
        End If
        ' clEvent.Log is switched only while the sources are listed, then restored. Picking a log
        ' therefore never changes the shared setting by itself.
        NameLogUsed = clEvent.Log
        clEvent.Log = CStr(cboLog.SelectedItem)
        Me.Cursor = Cursors.WaitCursor
        clEvent.PopolaLstSource(lstSource)
        Me.Cursor = Cursors.Arrow
        clEvent.Log = NameLogUsed
    End Sub
    Private Sub cmdApri_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdApri.Click
        Dim NameLogUsed As String
        Dim MachineName As String
        Dim SourceName As String
        Dim NetWorkName As String
        If cboNM.SelectedItem Is Nothing Or cboLog.SelectedItem Is Nothing Then
            MsgBox("Per questa operazione è necessario selezionare un nome macchina, un log contenitore e un'applicazione.", MsgBoxStyle.Information, "Mancata selezione")
            Exit Sub
        End If
        ' Cases 5 and 6 act on the whole log, so they need no source.
        If lstSource.SelectedItem Is Nothing And IdOp <> 5 And IdOp <> 6 Then
            MsgBox("Per questa operazione è necessario selezionare un'applicazione.", MsgBoxStyle.Information, "Mancata selezione")
            Exit Sub
        End If
        ' The current clEvent settings are saved here and written back at the end of the method.
        NetWorkName = clEvent.NetWorkName
        MachineName = clEvent.MachineName
        NameLogUsed = clEvent.Log
        SourceName = clEvent.SourceName
        clEvent.NetWorkName = txtDominio.Text
        clEvent.MachineName = CStr(cboNM.SelectedItem)
        ' The log comes from the combo text, while the machine and source come from the selected
        ' items.
        clEvent.Log = cboLog.Text
        clEvent.SourceName = CStr(lstSource.SelectedItem)
        Select Case IdOp
            Case 0
                ' Opening keeps the chosen log and source, as a double click on the list does.
                Me.Close()
                Exit Sub
            Case 2
                If lstSource.SelectedItem Is Nothing Then
                    Exit Sub
                End If
                clEvent.SourceName = CStr(lstSource.SelectedItems(0))
                ' After the deletion the form stays open, and the source list is refilled so the
                ' deleted source is gone from it.
                clEvent.DeleteSource()
                If cboLog.SelectedItem Is Nothing Then
                    Exit Sub
                End If
                clEvent.PopolaLstSource(lstSource)
            Case 4
                Me.Cursor = Cursors.WaitCursor
                clEvent.ExportLog(txtFileName.Text, False)
                Me.Cursor = Cursors.Arrow
                MsgBox("Esportazione effettuata con successo.", MsgBoxStyle.Information, "Operazione riuscita")
                Me.Close()
            Case 5
                Me.Cursor = Cursors.WaitCursor
                ' Passing True here and False in case 4 is the only difference between the two
                ' exports.
                clEvent.ExportLog(txtFileName.Text, True)
                Me.Cursor = Cursors.Arrow
                MsgBox("Esportazione effettuata con successo.", MsgBoxStyle.Information, "Operazione riuscita")
                Me.Close()
            Case 6
                ' The three built-in logs are refused before ClearLog is called.
                If clEvent.Log = "Application" Or clEvent.Log = "Security" Or clEvent.Log = "System" Then
                    MsgBox("Impossibile cancellare il log di sistema.", MsgBoxStyle.Information, "Errore pulitura")
                    Exit Sub
                End If
                clEvent.ClearLog()
                MsgBox("Pulitura Log :" & clEvent.Log & " effettuata con successo.", MsgBoxStyle.Information, "Operazione riuscita")
        End Select
        ' Cases 2 and 6 keep the form open. The restore leaves clEvent as it was before the click,
        ' and it also runs after Close in cases 4 and 5.
        clEvent.NetWorkName = NetWorkName
        clEvent.MachineName = MachineName
        clEvent.Log = NameLogUsed
        clEvent.SourceName = SourceName
    End Sub
    Private Sub cboNM_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboNM.SelectedIndexChanged
        If cboNM.SelectedItem Is Nothing Then
            Exit Sub
        End If
        ' The machine choice goes into clEvent at once and stays there, unlike the log choice.
        clEvent.MachineName = CStr(cboNM.SelectedItem)
        clEvent.PopolaCboLog(cboLog)
    End Sub
    Private Sub txtDominio_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDominio.Validated
        ' Only the machine list is refilled here. The domain text reaches clEvent only when
        ' cmdApri runs.
        clEvent.PopolaCboMachineName(cboNM)
    End Sub

    Private Sub lstSource_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSource.DoubleClick
        If cboNM.SelectedItem Is Nothing Or cboLog.SelectedItem Is Nothing Or lstSource.SelectedItem Is Nothing Then
            MsgBox("Per visualiazzare il log è necessario selezionare un nome macchina, un log contenitore e un'applicazione.", MsgBoxStyle.Information, "Mancata selezione")
            Exit Sub
        End If
        ' For every IdOp, the selections are kept in clEvent with no restore, the same as opening
        ' in case 0.
        clEvent.Log = cboLog.Text
        clEvent.MachineName = CStr(cboNM.SelectedItem)
        clEvent.SourceName = CStr(lstSource.SelectedItem)
        Me.Close()
    End Sub
End Class
