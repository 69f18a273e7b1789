Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports CalmeTec
Imports CalmeTec.NetEventRaiser

' CalmeTec's jobs as a host program calls them, on files it makes in a folder of its own: settings,
' the database (the MariaDB of db/start.sh), log, mail (to a listener of its own), codes, crypto,
' images, then the event-log viewer as an MDI child of a host window, driven through its menus.
Module Program

    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "CalmeTecExample-" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private Const LogName As String = "LorraNor"
    Private Const SourceName As String = "CalmeTecExample"

    Sub Main()
        Directory.CreateDirectory(Work)
        ' Mono's EventLog keeps its logs as files in this folder.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Work, "EventLog"))
        Console.WriteLine("Work folder: " & Work)

        ' XMLSettings on the ApplicationSettings.xml beside CalmeTec.dll, and on a copy of it.
        Console.WriteLine("XMLSettings: DBServer = " & XMLSettings.GetXMLTagValue("DBServer", "DBSettings"))
        Dim settings As String = Path.Combine(Work, "ApplicationSettings.xml")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ApplicationSettings.xml"), settings)
        XMLSettings.SetXMLTagValue("LogPath", "LogSettings", Path.Combine(Work, "Log"), settings)
        Console.WriteLine("XMLSettings: LogPath of the copy = " & XMLSettings.GetXMLTagValue("LogPath", "LogSettings", settings))

        ' MySQLConnection on the DBSettings of ApplicationSettings.xml.
        Dim db As New MySQLConnection()
        Dim id As Integer = db.InsertSQL("Insert into TblTorneoBan (Username) values ('calmetec-example')")
        Console.WriteLine("MySQLConnection: InsertSQL gave id " & id & ", GetDS reads " &
                          db.GetDS("Select Username from TblTorneoBan where TorneoBanID=" & id).Tables(0).Rows(0)(0) &
                          ", ExecuteSQL delete returns " & db.ExecuteSQL("Delete from TblTorneoBan where TorneoBanID=" & id))

        Dim clLog As New Log(settings)
        clLog.WriteLog("Main", "example started")
        Console.WriteLine("Log: " & File.ReadAllText(Directory.GetFiles(Path.Combine(Work, "Log"))(0)).Trim())

        SendMail()

        Console.WriteLine("OTP: " & OTP.GeneraOTP() & " and " & OTP.GeneraOTPWithLenght(12, 4))
        Dim cipher As String = CalmeTec.Crypto.Encrypt("password segreta")
        Console.WriteLine("Crypto: " & cipher & " decrypts to " & CalmeTec.Crypto.Decrypt(cipher))

        Dim photo As String = Path.Combine(Work, "photo.png")
        Using bmp As New Bitmap(800, 600), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.SteelBlue)
            g.FillEllipse(Brushes.Gold, 250, 150, 300, 300)
            bmp.Save(photo, Imaging.ImageFormat.Png)
        End Using
        ImageUtil.ResizeImage(photo, Path.Combine(Work, "resized.jpg"), 200, 200)
        ImageUtil.CropImage(photo, Path.Combine(Work, "cropped.jpg"), 150, 150)
        For Each name As String In New String() {"photo.png", "resized.jpg", "cropped.jpg"}
            Using img As Image = Image.FromFile(Path.Combine(Work, name))
                Console.WriteLine("ImageUtil: " & name & " is " & img.Width & "x" & img.Height)
            End Using
        Next

        EventViewer()
    End Sub

    ' A one-message SMTP listener on the port of App.config's mailSettings; it prints what it gets.
    Private Sub SendMail()
        Dim listener As New TcpListener(IPAddress.Loopback, New System.Net.Mail.SmtpClient().Port)
        listener.Start()
        Dim server As New Thread(Sub()
                                     Using client As TcpClient = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream())
                                         writer.AutoFlush = True
                                         writer.Write("220 localhost" & vbCrLf)
                                         Dim line As String = reader.ReadLine()
                                         Do While line IsNot Nothing
                                             If line.StartsWith("DATA") Then
                                                 writer.Write("354 go on" & vbCrLf)
                                                 line = reader.ReadLine()
                                                 Do Until line = "."
                                                     If line.StartsWith("To:") Or line.StartsWith("Subject:") Then Console.WriteLine("SMTP listener got " & line)
                                                     line = reader.ReadLine()
                                                 Loop
                                                 writer.Write("250 queued" & vbCrLf)
                                             ElseIf line.StartsWith("QUIT") Then
                                                 writer.Write("221 bye" & vbCrLf)
                                                 Exit Do
                                             Else
                                                 writer.Write("250 ok" & vbCrLf)
                                             End If
                                             line = reader.ReadLine()
                                         Loop
                                     End Using
                                 End Sub)
        server.Start()

        Dim clMail As New CalmeTec.Mail()
        clMail.EmailServer = "127.0.0.1"
        clMail.EmailFrom = "server@lorranor.example"
        clMail.EmailTo = "anna@lorranor.example"
        clMail.EmailSubjet = "Benvenuta"
        clMail.EmailBody = "<p>Il tuo codice: " & OTP.GeneraOTPWithLenght(8) & "</p>"
        clMail.IsBodyHtml = True
        clMail.EmailSend()
        server.Join()
        listener.Stop()
        Console.WriteLine("Mail: sent through 127.0.0.1")
    End Sub

#Region " The event-log viewer "

    ' What to do with each dialog the viewer opens, in order; a timer hands each new modal form to
    ' the next one, as a user would answer it.
    Private ReadOnly Answers As New Queue(Of Action(Of Form))
    Private Answered As Form

    Private Sub EventViewer()
        Dim host As New Form()
        host.Text = "Host"
        host.IsMdiContainer = True
        host.Size = New Size(1000, 600)
        ' The viewer's File items merge into the host's items of the same text; the rest go in at
        ' their own index, or at the end.
        host.Menu = New MainMenu(New MenuItem() {New MenuItem("&File", New MenuItem() {New MenuItem("&Nuovo"), New MenuItem("&Esci", Sub() host.Close())})})
        AddHandler host.Shown, Sub() host.BeginInvoke(New MethodInvoker(Sub()
                                                                            Try
                                                                                Drive(host)
                                                                            Catch ex As Exception
                                                                                Console.WriteLine(ex)
                                                                                Environment.Exit(1)
                                                                            End Try
                                                                        End Sub))
        Dim timer As New System.Windows.Forms.Timer()
        timer.Interval = 200
        AddHandler timer.Tick, AddressOf AnswerDialog
        timer.Start()
        Application.Run(host)
    End Sub

    Private Sub AnswerDialog(ByVal sender As Object, ByVal e As EventArgs)
        If Answers.Count = 0 Then Exit Sub
        Dim top As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        If top Is Answered Or Not top.Modal Or Not top.Visible Then Exit Sub
        Answered = top
        Dim answer As Action(Of Form) = Answers.Dequeue()
        top.BeginInvoke(New MethodInvoker(Sub() answer(top)))
    End Sub

    Private Function Find(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    ' Picks the machine, the log and (when given) the source, as the user does in FrmNew / FrmDef.
    Private Sub Pick(ByVal f As Form, ByVal source As String)
        Find(Of ComboBox)(f, "cboNM").SelectedIndex = 0
        Dim cboLog As ComboBox = Find(Of ComboBox)(f, "cboLog")
        If cboLog.DropDownStyle = ComboBoxStyle.DropDownList Then cboLog.SelectedItem = LogName Else cboLog.Text = LogName
        If source <> "" Then Find(Of ListBox)(f, "lstSource").SelectedItem = source
    End Sub

    Private Sub Answer(ByVal answer As Action(Of Form), Optional ByVal messages As Integer = 0)
        Answers.Enqueue(answer)
        For i As Integer = 1 To messages
            Answers.Enqueue(Sub(box)
                                Console.WriteLine("  message box: " & box.Text)
                                box.Close()
                            End Sub)
        Next
    End Sub

    Private Function Item(ByVal menu As Menu, ByVal ParamArray path() As String) As MenuItem
        For Each text As String In path
            menu = menu.MenuItems.Cast(Of MenuItem)().First(Function(m) m.Text = text)
        Next
        Return CType(menu, MenuItem)
    End Function

    Private Sub Show(ByVal viewer As Form, ByVal title As String)
        Dim lvw As ListView = viewer.Controls.OfType(Of ListView)().First()
        Console.WriteLine(title & ": the viewer lists " & lvw.Items.Count & " entries; " & viewer.Controls.OfType(Of StatusBar)().First().Panels.Cast(Of StatusBarPanel)().Aggregate("", Function(s, p) s & "[" & p.Text & "]"))
        For Each row As ListViewItem In lvw.Items
            Console.WriteLine("  " & String.Join(" | ", row.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text)) & " | " & CStr(row.Tag))
        Next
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

    Private Sub Drive(ByVal host As Form)
        Console.WriteLine("---- The event-log viewer")
        cEventManager.Main(host)
        Dim viewer As Form = host.MdiChildren(0)
        Dim menuFile As MenuItem = host.Menu.MenuItems(0)
        Console.WriteLine("cEventManager.Main(host): '" & viewer.Text & "' is an MDI child; the host's File menu now holds: " &
                          String.Join(", ", menuFile.MenuItems.Cast(Of MenuItem)().Select(Function(m) m.Text)))

        ' File > Nuovo > Log Applicazione: FrmNew registers the source under a new log.
        Answer(Sub(f)
                   Pick(f, "")
                   Find(Of TextBox)(f, "txtSource").Text = SourceName
                   Find(Of Button)(f, "cmdApri").PerformClick()
               End Sub, 1)
        Console.WriteLine("Nuovo > Log Applicazione:")
        Item(menuFile, "&Nuovo", "Log Applicazione").PerformClick()

        ' The program's own events, through cEventRaiser; a second source registers itself.
        Raise(SourceName, "Server avviato", EventLogEntryType.Information)
        Raise(SourceName, "Partita 12 abbandonata", EventLogEntryType.Warning)
        Raise(SourceName, "Database non raggiungibile", EventLogEntryType.Error)
        Raise("LorraNorServer", "Partita 12 chiusa", EventLogEntryType.Information)

        ' File > Apri > Log Applicazione: FrmDef opens the log and source in the viewer.
        Answer(Sub(f)
                   Pick(f, SourceName)
                   Find(Of Button)(f, "cmdApri").PerformClick()
               End Sub)
        Item(menuFile, "&Apri", "Log Applicazione").PerformClick()
        Show(viewer, "Apri")

        ' FrmProperty shows one entry, as a double click on the list does.
        Answer(Sub(f)
                   Console.WriteLine("FrmProperty '" & f.Text & "': " & String.Join(", ", New String() {"lblTipoVal", "lblDataVal", "lblOraVal", "lblOrigineVal", "lblCategoriaVal", "lblIdEVentVal", "lblUtenteVal", "lblComputerVal", "txtDescrizioneVal"}.Select(Function(n) Find(Of Control)(f, n).Text)))
                   f.Close()
               End Sub)
        Dim events As New cEventObject()
        events.CallProperty(viewer.Controls.OfType(Of ListView)().First().Items(2))

        ' File > Esporta: the current source (FrmEXP), a chosen source and the whole log (FrmDef).
        Dim exported As New List(Of String)
        For Each export As String() In New String()() {
                New String() {"Log Applicazione Corrente", "txtFileName", "cmdEsporta", SourceName},
                New String() {"Log Applicazione", "txtFileName", "cmdApri", SourceName},
                New String() {"Log Contenitore", "txtFileName", "cmdApri", ""}}
            Dim target As String = Path.Combine(Work, "export" & exported.Count & ".txt")
            exported.Add(target)
            Answer(Sub(f)
                       If export(2) = "cmdApri" Then Pick(f, export(3))
                       Find(Of TextBox)(f, export(1)).Text = target
                       Find(Of Button)(f, export(2)).PerformClick()
                   End Sub, 1)
            Console.WriteLine("Esporta > " & export(0) & ":")
            Item(menuFile, "&Esporta", export(0)).PerformClick()
            Console.WriteLine("  " & File.ReadAllText(target).Trim().Replace(vbLf, vbLf & "  "))
        Next

        ' File > Pulisci Log Contenitore empties the log; the dialog stays open until Chiudi.
        Answer(Sub(f)
                   Pick(f, "")
                   Find(Of Button)(f, "cmdApri").PerformClick()
                   Find(Of Button)(f, "cmdChiudi").PerformClick()
               End Sub, 1)
        Console.WriteLine("Pulisci Log Contenitore:")
        Item(menuFile, "&Pulisci Log Contenitore").PerformClick()
        Raise(SourceName, "Log pulito", EventLogEntryType.Information)
        Answer(Sub(f)
                   Pick(f, SourceName)
                   Find(Of Button)(f, "cmdApri").PerformClick()
               End Sub)
        Item(menuFile, "&Apri", "Log Applicazione").PerformClick()
        Show(viewer, "A new entry, then Apri")

        ' File > Cancella Log Applicazione deletes the source; the dialog lists the sources left.
        Answer(Sub(f)
                   Pick(f, SourceName)
                   Find(Of Button)(f, "cmdApri").PerformClick()
                   Console.WriteLine("Cancella Log Applicazione: sources left " & Find(Of ListBox)(f, "lstSource").Items.Count &
                                     ", source exists " & EventLog.SourceExists(SourceName))
                   Find(Of Button)(f, "cmdChiudi").PerformClick()
               End Sub)
        Item(menuFile, "&Cancella Log Applicazione").PerformClick()

        Item(menuFile, "&Chiudi Log").PerformClick()
        Console.WriteLine("Chiudi Log: the host has " & host.MdiChildren.Length & " MDI children")
        host.Close()
    End Sub

#End Region

End Module
