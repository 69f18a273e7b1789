''' <summary>
''' Holds machine, log, source and domain names as plain fields; each method reads them when called,
''' so set them first.
''' </summary>
Public Class cEventObject
    Public m_MachineName As String
    Public m_Log As String
    Public m_SourceName As String
    Public m_NetWorkName As String
    ''' <summary>
    ''' Imposta o restituisce impostazioni per了accesso al Log dellい
    ''' </summary>
    ''' <value>Solo la macchina che contiene log o sorgenti da visualizzare</value>
    ''' <returns>Restituisce  Solo la macchina che contiene log o sorgenti attuali</returns>
    ''' <remarks>Esempio : MIO_COMPUTER, #localhost# </remarks>
    Public Property MachineName() As String
        Set(ByVal Value As String)

            m_MachineName = Value

        End Set
        Get
            Return m_MachineName
        End Get
    End Property
    ''' <summary>
    ''' Imposta la categoria del log (Application, Security, System, etc.)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Log() As String
        Set(ByVal Value As String)

            m_Log = Value

        End Set
        Get
            Return m_Log
        End Get
    End Property
    ''' <summary>
    ''' Imposta o restituisce  source per l擄ccesso al Log 
    ''' </summary>
    ''' <value> nome dell不pplicazione o dell弖ngresso nella categoria di registro sul computer tramite cui术en scritti gli eventi</value>
    ''' <returns>restituisce il nome dell不pplicazione o dell弖ngresso nella categoria di registro sul computer tramite cui術no scritti gli eventi</returns>
    ''' <remarks></remarks>
    Public Property SourceName() As String
        Set(ByVal Value As String)

            m_SourceName = Value

        End Set
        Get
            Return m_SourceName
        End Get
    End Property
    ''' <summary>
    ''' netwotk name il nome del dominio, per cui deve essere visualizzato l弖lenco delle macchine collegate
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NetWorkName() As String
        Set(ByVal Value As String)

            m_NetWorkName = Value

        End Set
        Get
            Return m_NetWorkName
        End Get
    End Property
    ''' <summary>
    ''' Cerca il log 
    ''' </summary>
    ''' <param name="lvw"></param>
    ''' <remarks></remarks>
    Public Sub EventLoad(ByVal lvw As System.Windows.Forms.ListView)
        Dim EventLog As New System.Diagnostics.EventLog
        ' Returns before the list is cleared, so an empty log, machine or source name leaves the
        ' previous items on screen.
        If (Log = "" Or MachineName = "" Or SourceName = "") Then Exit Sub
        Dim sLog As System.Diagnostics.EventLogEntry

        lvw.Items.Clear()
        EventLog.Log = Log
        EventLog.MachineName = MachineName
        For Each sLog In EventLog.Entries
            ' Sources are compared without regard to case.
            If (UCase(sLog.Source) = UCase(SourceName)) Then
                LvwAddEventItem(lvw, sLog)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Aggiunge l弖tem al ListView
    ''' </summary>
    ''' <param name="lvw"></param>
    ''' <param name="Entry"></param>
    ''' <remarks></remarks>
    Public Sub LvwAddEventItem(ByVal lvw As System.Windows.Forms.ListView, ByVal Entry As System.Diagnostics.EventLogEntry)

        ' This instance is replaced by the item that Add returns.
        Dim _Item As New System.Windows.Forms.ListViewItem

        'aggiunge l弖tem al ListView

        _Item = lvw.Items.Add(Entry.EntryType.ToString)


        'Nella collezione ImageList del controllo ListView, la icona dell不vviso 
        'occupa il primo posto perciに da ad essa il valore 0

        Select Case Entry.EntryType

			'Avviso 
            Case EventLogEntryType.Information
                ' Indexes 0, 1 and 2 must follow the ImageList order Information, Error, Warning;
                ' audit entries get no index set here.
                _Item.ImageIndex = 0

			'Errore
            Case EventLogEntryType.Error
                _Item.ImageIndex = 1

			'Attenzione
            Case EventLogEntryType.Warning
                _Item.ImageIndex = 2

        End Select

        ' No column holds the message, so it rides in Tag and CallProperty reads it back as the
        ' description.
        _Item.Tag = Entry.Message 'imposta il messaggio dell渦vento

		'Inserisce le propriet del log nei Subitems (Raggruppamenti)
		_Item.SubItems.Add(Entry.TimeGenerated.Date)
		' Seconds are dropped and fields zero-padded, e.g. 9:05:41 gives "09:05".
		_Item.SubItems.Add(Entry.TimeGenerated.Hour.ToString("00") + ":" + Entry.TimeGenerated.Minute.ToString("00"))
		_Item.SubItems.Add(Entry.Source)
		_Item.SubItems.Add(Entry.Category)
		' Subitem order (date, time, source, category, id, user, machine) is what CallProperty
		' reads by index 1 to 7; change both together.
		_Item.SubItems.Add(Entry.InstanceId)
		_Item.SubItems.Add(Entry.UserName)
		_Item.SubItems.Add(Entry.MachineName)
	End Sub
    ''' <summary>
    ''' Richiama le proprieta del Log nelle sue singole voci
    ''' </summary>
    ''' <param name="EventItem"></param>
    ''' <remarks></remarks>
    Public Sub CallProperty(ByVal EventItem As System.Windows.Forms.ListViewItem)

        Dim fprop As New FrmProperty

        With fprop

            .lblTipoVal.Text = EventItem.Text
            ' Index 0 is the item text (the entry type); subitems 1 to 7 follow the order set in
            ' LvwAddEventItem.
            .lblDataVal.Text = EventItem.SubItems(1).Text
            .lblOraVal.Text = EventItem.SubItems(2).Text
            .lblOrigineVal.Text = EventItem.SubItems(3).Text
            .lblCategoriaVal.Text = EventItem.SubItems(4).Text
            .lblIdEVentVal.Text = EventItem.SubItems(5).Text
            .lblUtenteVal.Text = EventItem.SubItems(6).Text
            .lblComputerVal.Text = EventItem.SubItems(7).Text
            .txtDescrizioneVal.Text = EventItem.Tag

        End With

		' Blocks until the dialog closes, then releases the form.
		fprop.ShowDialog()
		fprop.Dispose()
    End Sub
    ''' <summary>
    ''' Registers SourceName under Log on MachineName; if the source already exists it only shows a
    ''' message and writes nothing.
    ''' </summary>
    Public Sub InserNewLog()

        Dim EventLog As New System.Diagnostics.EventLog
        EventLog.Log = Log

        'controlla se esiste
        If (EventLog.SourceExists(SourceName, MachineName) = True) Then
            MsgBox("Esiste già una definizione del log per questa applicazione.", MsgBoxStyle.Information, "Log esistente")
            Exit Sub
        End If

        Dim esrcdata As System.Diagnostics.EventSourceCreationData
        esrcdata = New System.Diagnostics.EventSourceCreationData(SourceName, Log)
        esrcdata.MachineName = MachineName

        'Else crea source log e scrive nel registro eventi
        EventLog.CreateEventSource(esrcdata)
        EventLog.WriteEntry(SourceName, "Creazione Log", EventLogEntryType.Information)

    End Sub
    ''' <summary>
    ''' Popola il ComboBox parametrizzato con i log presenti sulla macchina selezionata
    ''' </summary>
    ''' <param name="cbo"></param>
    ''' <remarks></remarks>
    Public Sub PopolaCboLog(ByVal cbo As System.Windows.Forms.ComboBox)

        Dim i As Int64
        Dim ellog() As System.Diagnostics.EventLog

        cbo.Items.Clear()

        ' Lists every log on MachineName; the combo is cleared first so repeated calls do not
        ' duplicate entries.
        ellog = System.Diagnostics.EventLog.GetEventLogs(MachineName)

        ' With no logs UBound is -1 and the loop does not run.
        For i = 0 To UBound(ellog)
            cbo.Items.Add(ellog(i).Log)
        Next


    End Sub

    ''' <summary>
    ''' Popola la listbox parametrizzato con le sorgenti presenti sul log selezionato
    ''' </summary>
    ''' <param name="lst"></param>
    ''' <remarks></remarks>
    Public Sub PopolaLstSource(ByVal lst As System.Windows.Forms.ListBox)

        Dim eventLog As New System.Diagnostics.EventLog
        Dim sLog As System.Diagnostics.EventLogEntry
        Dim sOldSource As String

        eventLog.Log = Log
        eventLog.MachineName = MachineName
        sOldSource = ""

        lst.Items.Clear()

		For Each sLog In eventLog.Entries

			' Consecutive entries from the same source skip the SourceExists lookup; FindString
			' stops a source that reappears later from being added twice.
			If (UCase(sOldSource) <> UCase(sLog.Source)) Then

				'pes la propriet Source non sempre coincide con il proprio nome. Controlla se pu essere aperto tramite il proprio nome
				If (EventLog.SourceExists(sLog.Source, MachineName) = True) Then

					' Updated only when the source exists, so a source that cannot be opened is
					' checked again on every entry.
					sOldSource = sLog.Source

					If (lst.FindString(sOldSource) < 0) Then
						lst.Items.Add(sOldSource)
					End If

				End If

			End If

		Next
		' Sorting is switched on after filling, so the list is ordered once at the end.
		lst.Sorted = True
	End Sub
    ''' <summary>
    ''' Cancella la source specificata
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DeleteSource()
        Dim EventLog As New System.Diagnostics.EventLog

        ' A missing source is a no-op.
        If (EventLog.SourceExists(SourceName, MachineName)) Then
            System.Diagnostics.EventLog.DeleteEventSource(SourceName, MachineName)
        End If

        EventLog.Dispose()
    End Sub
    ''' <summary>
    ''' Esporta sul file di testo (entireLog = True) l'intero log 
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="EntireLog"></param>
    ''' <remarks></remarks>
    Public Sub ExportLog(ByVal FileName As String, Optional ByVal EntireLog As Boolean = False)

        Dim EventLog As New System.Diagnostics.EventLog(Log, MachineName)
        Dim Item As EventLogEntry = Nothing
        ' CreateText overwrites an existing file with the same name.
        Dim oWriter As System.IO.StreamWriter = System.IO.File.CreateText(FileName)

        EventLog.Log = Log
        EventLog.MachineName = MachineName

		'Scrive l'intera contenuto del log specificato
		For Each Item In EventLog.Entries
			' EntireLog writes every entry whatever its source; otherwise only entries whose
			' source matches, ignoring case.
			If ((UCase(Item.Source) = UCase(SourceName)) Or (EntireLog = True)) Then
				oWriter.WriteLine(GetEntryInfo(Item))
			End If
		Next

		oWriter.Close()
		EventLog.Dispose()
		If Item IsNot Nothing Then Item.Dispose()

	End Sub
    ''' <summary>
    ''' Restituisce un stringa con i dettagli dell'evento
    ''' </summary>
    ''' <param name="Entry"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEntryInfo(ByVal Entry As EventLogEntry) As String

        ' 200 is only the starting capacity; the builder grows for longer messages.
        Dim BufferString As New System.Text.StringBuilder(200)


		' One line per entry, fields separated by three spaces.
		BufferString.Append(Entry.EntryType.ToString)
		BufferString.Append("   ")
		BufferString.Append(Entry.Source)
		BufferString.Append("   ")
		BufferString.Append(Entry.Category)
		BufferString.Append("   ")
		BufferString.Append(Entry.InstanceId)
		BufferString.Append("   ")
		BufferString.Append(Entry.UserName)
		BufferString.Append("   ")
		BufferString.Append(Entry.MachineName)
		BufferString.Append("   ")
		BufferString.Append(Entry.Message)
		BufferString.Append("   ")

		Return BufferString.ToString

	End Function
    ''' <summary>
    ''' Elimina tutti gli eventi del log specificato
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearLog()

        ' Clear empties the whole log, entries from every source, not just SourceName.
        Dim EventLog As New System.Diagnostics.EventLog(Log, MachineName)

        EventLog.MachineName = MachineName
        EventLog.Log = Log
        EventLog.Clear()

    End Sub
    ''' <summary>
    ''' Popola il combobox con una lista dei computer appartenenti alla rete.
    ''' </summary>
    ''' <param name="cbo"></param>
    ''' <remarks></remarks>
    Public Sub PopolaCboMachineName(ByVal cbo As System.Windows.Forms.ComboBox)

        Dim i As Integer
        Dim BufferCollection As New Microsoft.VisualBasic.Collection

        ' Collection indexes start at 1, so the loop runs 1 to Count.
        BufferCollection = GetMachineNames()

        cbo.Items.Clear()

        For i = 1 To BufferCollection.Count

            cbo.Items.Add(BufferCollection.Item(i))

        Next

        cbo.Sorted = True

    End Sub
    ''' <summary>
    ''' Restituisce una lista dei computer appartenenti alla rete.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMachineNames() As Microsoft.VisualBasic.Collection

        Dim d As New System.DirectoryServices.DirectoryEntry("LDAP://" + NetWorkName)
        Dim sResult As System.DirectoryServices.SearchResult
        Dim s As New System.DirectoryServices.DirectorySearcher(d)
        GetMachineNames = New Microsoft.VisualBasic.Collection


		' Only computer objects are returned.
		s.Filter = "(objectClass=computer)"

		Try
			For Each sResult In s.FindAll
				' Entry names have the form "CN=HOST"; stripping the prefix leaves "HOST".
				GetMachineNames.Add(sResult.GetDirectoryEntry.Name.ToString.Replace("CN=", ""))
			Next
		Catch ex As Exception
			' On any failure the result keeps names already added and gains the local machine
			' name, so it is never empty.
			GetMachineNames.Add(System.Environment.MachineName)
		End Try

    End Function

End Class
