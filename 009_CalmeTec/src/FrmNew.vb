''' <summary>
''' Creates a new log and source on a chosen machine through the shared clEvent object. Each handler
''' saves clEvent's network, machine, log or source settings, sets them from the form, calls
''' clEvent, then restores them, so clEvent keeps its earlier selection after this form closes.
''' </summary>
Public Class FrmNew

    Private Sub cmdChiudi_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

    Private Sub FrmDelete_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        clEvent.PopolaCboMachineName(cboNM)
        txtDominio.Text = clEvent.NetWorkName
        cboNM.Text = clEvent.MachineName
        cboLog.Text = clEvent.Log
    End Sub

    Private Sub cmdApri_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdApri.Click
        ' The machine must be chosen from the list, because SelectedItem is Nothing for typed
        ' text; log and source must not be empty.
        If cboNM.SelectedItem Is Nothing Or cboLog.Text = "" Or txtSource.Text = "" Then
            MsgBox("Per definire un nuovo log è necessario inserire un nome macchina, un log contenitore e un'applicazione.", MsgBoxStyle.Information, "Mancata selezione")
            Exit Sub
        End If

        ' Saves clEvent's current settings so they can be put back after the insert.
        Dim myNWName, myMachine, myLog, mySource As String
        myNWName = clEvent.NetWorkName
        myMachine = clEvent.MachineName
        myLog = clEvent.Log
        mySource = clEvent.SourceName

        clEvent.NetWorkName = txtDominio.Text
        clEvent.MachineName = cboNM.SelectedItem
        clEvent.Log = cboLog.Text
        clEvent.SourceName = txtSource.Text
        clEvent.InserNewLog()
        MsgBox("Inserimento effettuato con successo.", MsgBoxStyle.Information, "operazione riuscita")

        clEvent.NetWorkName = myNWName
        clEvent.MachineName = myMachine
        clEvent.Log = myLog
        clEvent.SourceName = mySource

        Me.Close()
    End Sub

    Private Sub cboNM_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboNM.SelectedIndexChanged
        If cboNM.SelectedItem Is Nothing Then
            Exit Sub
        End If
        ' PopolaCboLog reads clEvent.MachineName, so the selected machine is set only for this
        ' call.
        Dim myMachine As String = clEvent.MachineName
        clEvent.MachineName = cboNM.SelectedItem
        clEvent.PopolaCboLog(cboLog)
        clEvent.MachineName = myMachine
    End Sub

    Private Sub txtDominio_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDominio.Validated
        ' PopolaCboMachineName lists machines for clEvent.NetWorkName, so the typed domain is
        ' applied only for this call.
        Dim myNWName As String = clEvent.NetWorkName
        clEvent.NetWorkName = txtDominio.Text
        clEvent.PopolaCboMachineName(cboNM)
        clEvent.NetWorkName = myNWName
    End Sub

End Class
