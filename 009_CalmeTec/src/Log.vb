' Writes timestamped lines to a text log file whose folder, name and on/off switch come from the
' LogSettings section of an XML settings file. LoadLogSettings fills Active, LogPath,
' LogApplicationName and FilenameWithNow. CreateLog builds the file name from those settings,
' opens the file for appending and keeps the writer in LogFile. WriteLog opens the log on its
' first call and then appends one line per call. The settings can also be assigned through the
' properties before the first WriteLog; no file is read then, as long as LogPath is not empty.
Imports System.IO.StreamWriter
Imports System.IO
Imports System.Xml
Imports System.Reflection.Assembly
Imports System.Windows.Forms

Public Class Log

#Region " * * * * * * * * * ATTRIBUTES * * * * * * * * * "
    ''' <summary>
    ''' Writer shared by CreateLog and WriteLog. It stays Nothing until CreateLog opens a file.
    ''' </summary>
    Private LogFile As StreamWriter
#End Region

#Region " * * * * * * * * * PROPERTIERS * * * * * * * * * "

    Private m_Active As Boolean
    Public Property Active() As Boolean
        Set(ByVal value As Boolean)
            m_Active = value
        End Set
        Get
            Return m_Active
        End Get
    End Property

    Private m_LogPath As String
    Public Property LogPath() As String
        Set(ByVal value As String)
            m_LogPath = value
        End Set
        Get
            Return m_LogPath
        End Get
    End Property

    Private m_LogApplicationName As String
    Public Property LogApplicationName() As String
        Set(ByVal value As String)
            m_LogApplicationName = value
        End Set
        Get
            Return m_LogApplicationName
        End Get
    End Property

    Private m_FilenameWithNow As Boolean
    Public Property FilenameWithNow() As Boolean
        Set(ByVal value As Boolean)
            m_FilenameWithNow = value
        End Set
        Get
            Return m_FilenameWithNow
        End Get
    End Property

#End Region

#Region " * * * * * * * * * PROCEDURES * * * * * * * * * "

    ''' <summary>
    ''' With no settings file nothing is read here; CreateLog reads the default file later if
    ''' LogPath is still empty.
    ''' </summary>
    Public Sub New(Optional ByVal SettingsFile As String = "")

        If (SettingsFile <> "") Then
            LoadLogSettings(SettingsFile)
        End If

    End Sub

    ''' <summary>
    ''' Reads the LogSettings children of ApplicationSettings from SettingsFile, or from
    ''' ApplicationSettings.xml next to the assembly containing this class when no file is given. It
    ''' returns True whenever it completes. A missing file, a missing element, or text that CBool
    ''' cannot convert raises an exception instead of returning False.
    ''' </summary>
    Public Function LoadLogSettings(Optional ByVal SettingsFile As String = "") As Boolean
        Dim Settings As Boolean = False

        Dim fiSettings As FileInfo
        If (SettingsFile = "") Then
            ' ToString on this instance gives the type's full name, which leads to its assembly;
            ' CodeBase is a file URI, so it is turned into a local path.
            Dim Percorso As String = New Uri(GetAssembly(Type.GetType(ToString())).CodeBase).LocalPath
            ' Removing the file name leaves the folder with its trailing separator, so the
            ' settings file name can be appended directly.
            Percorso = Replace(Percorso, Path.GetFileName(Percorso), "")
            fiSettings = New System.IO.FileInfo(Percorso & "ApplicationSettings.xml")
        Else
            fiSettings = New System.IO.FileInfo(SettingsFile)
        End If

        Dim doc As New XmlDocument
        ' With no resolver, external DTDs and entities referenced by the file are not fetched.
        doc.XmlResolver = Nothing
        doc.Load(fiSettings.FullName)

        For Each node As XmlNode In doc("ApplicationSettings")("LogSettings")

            ' Element names match regardless of case, so Active and ACTIVE both set Active; any
            ' other child element is ignored.
            Select Case UCase(node.Name)

                Case Is = "ACTIVE"
                    Active = CBool(node.InnerText)

                Case Is = "LOGPATH"
                    LogPath = node.InnerText

                Case Is = "LOGAPPLICATIONNAME"
                    LogApplicationName = node.InnerText

                Case Is = "FILENAMEWITHNOW"
                    FilenameWithNow = CBool(node.InnerText)

            End Select

        Next

        Settings = True

        doc = Nothing
        fiSettings = Nothing

        Return Settings

    End Function

    ''' <summary>
    ''' Funzione di Creazione del file di Log 
    ''' </summary>
    ''' <returns>Restituisce il file Log pronto per gli accodamenti</returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' da richiamare all'avvio dell'applicazione e poi accodare alla variabile 
    ''' restituita tutti gli altri messaggi
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function CreateLog() As StreamWriter
        Dim LOG As StreamWriter

        Dim NomeFileLog As String = ""

        Dim ExceprionError As Exception

        ' An empty LogPath means no settings were loaded or assigned yet, so the default settings
        ' file is read first.
        If LogPath = "" Then
            If Not LoadLogSettings() Then
                Return Nothing
            End If
        End If

        If Not Active Then
            Return Nothing
        End If

        ' CreateDirectory also creates any missing parent folders.
        If Not Directory.Exists(LogPath) Then
            Directory.CreateDirectory(LogPath)
        End If

        If LogApplicationName <> "" Then
            NomeFileLog = LogPath & "\" & LogApplicationName & " - Log"
        Else
            NomeFileLog = LogPath & "\Log"
        End If

        If FilenameWithNow Then
            ' Date and short time follow the current culture; '/' and ':' become '.' because
            ' neither may appear in a file name.
            Dim lsData As String = Replace(Date.Today, "/", ".")
            Dim lsOra As String = Replace(Now.ToShortTimeString, ":", ".")

            NomeFileLog = NomeFileLog & " - " & lsData & " " & lsOra
        End If

        NomeFileLog = NomeFileLog & ".txt"

        ' Both branches end by creating the file when it is absent or appending to it when it
        ' exists.
        If Not File.Exists(NomeFileLog) Then
            LOG = New StreamWriter(NomeFileLog)
        Else
            LOG = New StreamWriter(NomeFileLog, True)
        End If

        ' A failure while writing the header is ignored, and the writer is still stored and
        ' returned.
        Try
            LOG.WriteLine()
            LOG.WriteLine("    -------------------")
            LOG.WriteLine(Now & " --->  Avvio Log")
        Catch ExceprionError
        End Try

        ' AutoFlush pushes each later WriteLine to disk at once, so lines already written are not
        ' held in the buffer if the writer is never closed.
        LOG.AutoFlush = True
        LogFile = LOG

        ' Lets the UI thread process pending window messages before returning.
        Application.DoEvents()

        Return LOG

    End Function

    ''' <summary>
    ''' Scrive in un File di testo un messaggio di errore o di Log
    ''' </summary>
    ''' <param name="RoutineName">Nome della Routine dove viene generato l'Error od Evento</param>
    ''' <param name="EventDescription">Descrizione dell'Evento</param>
    ''' <param name="ErrorDescription">Descrizione dell'Errore</param>
    ''' <returns>Restituisce ZERO se non ci sono stati problemi, Err.Number se si è verificato un problema</returns>
    ''' <remarks>
    ''' Solo la variabile RoutineName deve obbligatoriamente essere esplicitata
    ''' </remarks>
    Public Function WriteLog(Optional ByVal RoutineName As String = "", Optional ByVal EventDescription As String = "", Optional ByVal ErrorDescription As String = "") As Integer

        Dim lsError As String = ""
        Dim lnRetVal As Integer

        Try

            lnRetVal = 0

            ' The first call opens the log. CreateLog returns Nothing when logging is inactive.
            If LogFile Is Nothing Then
                If CreateLog() Is Nothing Then
                    lnRetVal = -1
                End If
            End If

            ' With logging inactive the call reports success and writes nothing, even after
            ' CreateLog returned Nothing.
            If Not Active Then
                Return 0
            End If

            lsError = Now.Date.ToString & " " & Now.TimeOfDay.ToString

            ' Example: RoutineName Load with ErrorDescription x gives '<date> <time> - Nome
            ' Routine: Load -  - Errore : x'; each empty part is left out.
            If RoutineName <> "" Then
                lsError = lsError & " - Nome Routine: " & RoutineName & " - "
            End If

            If EventDescription <> "" Then
                lsError = lsError & " - Evento : " & EventDescription & " - "
            End If

            If ErrorDescription <> "" Then
                lsError = lsError & " - Errore : " & ErrorDescription
            End If

            LogFile.WriteLine(lsError)

        Catch ex As Exception
            ' Err.Number holds the VB error number mapped from the caught exception, so the caller
            ' gets a non-zero value instead of the exception.
            lnRetVal = Err.Number
        End Try

        Return lnRetVal

    End Function
#End Region

End Class
