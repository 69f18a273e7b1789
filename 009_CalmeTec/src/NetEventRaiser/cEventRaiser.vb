Namespace NetEventRaiser
''' <summary>
''' cEventRaiser
''' </summary>
''' <remarks></remarks>
Public Class cEventRaiser
	''' <summary>
	''' Holds the settings used by RaiseEv, which writes MessageString to Log with TypeEvent under
	''' SourceName.
	''' </summary>
	Private m_MachineName As String
	Private m_Log As String
	Private m_SourceName As String
	Private m_NetWorkName As String
	Private m_MessageString As String
	Private m_TypeEvent As System.Diagnostics.EventLogEntryType
	Private m_IdEvent As Integer
	''' <summary>
	''' Imposta o restituisce impostazioni per il computer sul quale術 memorizzato il log 
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property MachineName() As String
		Set(ByVal Value As String)

			m_MachineName = Value

		End Set
		Get
			Return m_MachineName
		End Get
	End Property
	''' <summary>
	''' Imposta o restituisce il Log  in cui scrivere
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
	''' Imposta o restituisce le impostazioni per la sorgente utilizzata dall不pplicazione per scrivere nel log.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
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
	''' Imposta o restituisce netwotk name il nome del dominio, per cui deve essere visualizzato l弖lenco delle macchine connesse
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
	''' Imposta o restituisce la stringa di descrizione dell뵢vento.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks>La propriet MessageString deve essere un valore contenuto nella Stringa specificata. La maggior parte dei messaggi e delle definizioni di evento contiene uno o pi segnaposto. Il numero di stringhe richiesto dipende da quale descrizione di evento 
	''' </remarks>
	Public Property MessageString() As String
		Set(ByVal Value As String)

			m_MessageString = Value

		End Set
		Get
			Return m_MessageString
		End Get
	End Property
	''' <summary>
	''' Imposta o restituisce il tipo di evento che si vuole registrare.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property TypeEvent() As System.Diagnostics.EventLogEntryType
		Set(ByVal Value As System.Diagnostics.EventLogEntryType)

			m_TypeEvent = Value

		End Set
		Get
			Return m_TypeEvent
		End Get
	End Property
	''' <summary>
	''' Imposta o restituisce l단dentificatore dell쥒ento, destinato a codificare lo scopo specifico dell단stanza dell쥒ento (ovvero uno specifico messaggio di evento).
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property IdEvent() As Integer
		Set(ByVal Value As Integer)

			m_IdEvent = Value

		End Set
		Get
			Return m_IdEvent
		End Get
	End Property
	''' <summary>
	''' Scrive nel log 
	''' </summary>
	''' <remarks></remarks>
	Public Sub RaiseEv()

		' The source is registered first if missing, then one entry is written.
		Using eventLog As New System.Diagnostics.EventLog

				'log che dovr欜ssere creato
			With eventLog


				' The source must be registered under this same log; writing through a source bound to
				' another log throws.
				.Log = Log 'nome del FILE!!! NON del LOG (deve essere uno fra "Application", "System", e "Security", a meno che non esista un file di log personalizzato perso creato)!

				'Macchina sulla quale scrivere l弖va nel log
				.MachineName = MachineName


				' controlla che la stringa specificata che rappresenta il nome dell不pplicazione o
				'dell弖ngresso nella categoria di registro sul computer tramite cui術no scritti gli eventi 
				'esiste prima scrittura nel log

				If (eventLog.SourceExists(SourceName, MachineName) = False) Then

					'Crea nuovo log 
					Dim Ev2Log As New cEventObject
					' InserNewLog registers the source and also writes its own "Creazione Log" entry,
					' so a first call can add that entry before this message.
					Ev2Log.MachineName = MachineName
					Ev2Log.SourceName = SourceName
					Ev2Log.Log = Log
					Ev2Log.InserNewLog()

				End If

				'SourceName dell不pplicazione in cui si desidera memorizzare la riga di evento
				.Source = SourceName
				'Routine di Scrittura 
				.WriteEntry(MessageString, TypeEvent)

			End With
		End Using


	End Sub
End Class
End Namespace
