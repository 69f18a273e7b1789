''' <summary>
''' Gestione Eventi
''' </summary>
''' <remarks></remarks>
Public Class cError
    ''' <summary>
    ''' All handlers share this one raiser, so Initialize must run before either handler fires;
    ''' until then its machine, log and source are unset.
    ''' </summary>
    Shared ClRaise As New CalmeTec.NetEventRaiser.cEventRaiser

    ''' <summary>
    ''' Inizializza la Classe Raiser
    ''' </summary>
    ''' <param name="MachineName"></param>
    ''' <param name="LogName"></param>
    ''' <param name="SourceName"></param>
    ''' <remarks></remarks>
    Public Shared Sub Initialize(ByVal MachineName As String, ByVal LogName As String, ByVal SourceName As String)
        ClRaise.MachineName = MachineName
        ClRaise.Log = LogName
        ClRaise.SourceName = SourceName
    End Sub
    ''' <summary>
    ''' Carica il Messaggio di Errore e lo scrive nel log
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Shared Sub ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        ' The box is modal, so the log entry is written only after the user closes it.
        System.Windows.Forms.MessageBox.Show(e.Exception.Message & " - " & e.Exception.ToString, "Errore imprevisto", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ClRaise.MessageString = e.Exception.Message
        ClRaise.TypeEvent = EventLogEntryType.Error
        ClRaise.RaiseEv()
    End Sub
    ''' <summary>
    ''' Carica il Messaggio di Errore e lo scrive nel log
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Shared Sub UnhandledExceptionFilter(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        MsgBox(e.ExceptionObject.ToString, MsgBoxStyle.Information, "Errore imprevisto")
        ' Unlike ThreadException, this logs the full ToString text, stack trace included, not just
        ' the message.
        ClRaise.MessageString = e.ExceptionObject.ToString
        ClRaise.TypeEvent = EventLogEntryType.Error
        ClRaise.RaiseEv()
    End Sub
End Class
