Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports CalmeTec.NetEventRaiser

' Mono's WinForms and libgdiplus are not safe on several threads at once: one test at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' The event-log viewer's jobs on Mono's file-backed EventLog, in a folder of each test's own.
Public Class EventLogViewerTests

    Private ReadOnly LogName As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), LogName)

    Public Sub New()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Folder)
    End Sub

    Private Sub Raise(ByVal source As String, ByVal message As String, ByVal type As EventLogEntryType)
        Dim raiser As New cEventRaiser()
        raiser.MachineName = Environment.MachineName
        raiser.Log = LogName
        raiser.SourceName = source
        raiser.MessageString = message
        raiser.TypeEvent = type
        raiser.RaiseEv()
    End Sub

    Private Function Viewer(ByVal source As String) As cEventObject
        Dim ev As New cEventObject()
        ev.MachineName = Environment.MachineName
        ev.Log = LogName
        ev.SourceName = source
        Return ev
    End Function

    <Fact>
    Public Sub RaisedEntriesOfTheSourceShowInTheList()
        Raise("Server", "Partita chiusa", EventLogEntryType.Warning)
        Raise("Altro", "Altro avvio", EventLogEntryType.Information)
        Using lvw As New ListView()
            Viewer("SERVER").EventLoad(lvw)
            ' The source's registration wrote "Creazione Log" first.
            Assert.Equal(New String() {"Creazione Log", "Partita chiusa"}, lvw.Items.Cast(Of ListViewItem)().Select(Function(i) CStr(i.Tag)))
            Dim item As ListViewItem = lvw.Items(1)
            Assert.Equal("Warning", item.Text)
            Assert.Equal(2, item.ImageIndex)
            Assert.Equal("Server", item.SubItems(3).Text)
            Assert.Equal(Environment.MachineName, item.SubItems(7).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExportWritesTheSourceOrTheWholeLog()
        Raise("Server", "Avvio", EventLogEntryType.Error)
        Raise("Altro", "Altro avvio", EventLogEntryType.Information)
        Dim target As String = Path.Combine(Folder, "export.txt")
        Viewer("Server").ExportLog(target)
        Dim lines() As String = File.ReadAllLines(target)
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("Error   Server   ", lines(1))
        Assert.EndsWith("   " & Environment.MachineName & "   Avvio   ", lines(1))
        Viewer("Server").ExportLog(target, True)
        Assert.Equal(4, File.ReadAllLines(target).Length)
        ' The export dialog names its file by the date and time, with no colon of the clock.
        Using dlg As New FrmDef()
            dlg.IdOp = IdOperation.ExportApplication
            dlg.Show()
            Assert.DoesNotContain(":", dlg.txtFileName.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheLogAndDeleteRemovesTheSource()
        Raise("Server", "Avvio", EventLogEntryType.Information)
        Dim ev As cEventObject = Viewer("Server")
        ev.ClearLog()
        Assert.Equal(0, New EventLog(LogName, Environment.MachineName).Entries.Count)
        Assert.True(EventLog.SourceExists("Server", Environment.MachineName))
        ev.DeleteSource()
        Assert.False(EventLog.SourceExists("Server", Environment.MachineName))
    End Sub

    <Fact>
    Public Sub OpenDialogKeepsTheChosenLogAndSource()
        Raise("Server", "Avvio", EventLogEntryType.Information)
        Using dlg As New FrmDef()
            dlg.IdOp = IdOperation.Open
            dlg.Show()
            dlg.cboNM.SelectedIndex = 0
            dlg.cboLog.SelectedItem = LogName
            dlg.lstSource.SelectedItem = "Server"
            dlg.cmdApri.PerformClick()
        End Using
        Assert.Equal(LogName, clEvent.Log)
        Assert.Equal("Server", clEvent.SourceName)
    End Sub

    <Fact>
    Public Sub ViewerOpensAsAnMdiChildWithItsFileMenuMerged()
        Raise("Server", "Avvio", EventLogEntryType.Information)
        clEvent.MachineName = Environment.MachineName
        clEvent.Log = LogName
        clEvent.SourceName = "Server"
        Using host As New Form()
            host.IsMdiContainer = True
            host.Menu = New MainMenu(New MenuItem() {New MenuItem("&File", New MenuItem() {New MenuItem("&Nuovo"), New MenuItem("&Esci")})})
            host.Show()
            cEventManager.Main(host)
            Assert.Equal(2, CType(host.MdiChildren.Single(), FrmMain).LvwEvents.Items.Count)
            Dim fileMenu As MenuItem = host.Menu.MenuItems(0)
            Assert.Equal(New String() {"&Nuovo", "&Apri", "&Esporta", "&Esci", "&Pulisci Log Contenitore", "&Cancella Log Applicazione", "&Chiudi Log"},
                         fileMenu.MenuItems.Cast(Of MenuItem)().Select(Function(m) m.Text))
            Assert.Equal("Log Applicazione", fileMenu.MenuItems(0).MenuItems.Cast(Of MenuItem)().Single().Text)
        End Using
    End Sub

End Class
