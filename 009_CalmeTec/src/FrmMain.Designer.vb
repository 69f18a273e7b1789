Partial Class FrmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents Tipo As System.Windows.Forms.ColumnHeader
    Friend WithEvents Data As System.Windows.Forms.ColumnHeader
    Friend WithEvents Ora As System.Windows.Forms.ColumnHeader
    Friend WithEvents Origine As System.Windows.Forms.ColumnHeader
    Friend WithEvents Categoria As System.Windows.Forms.ColumnHeader
    Friend WithEvents Evento As System.Windows.Forms.ColumnHeader
    Friend WithEvents Utente As System.Windows.Forms.ColumnHeader
    Friend WithEvents Computer As System.Windows.Forms.ColumnHeader
    Friend WithEvents LvwEvents As System.Windows.Forms.ListView
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents MnuNew As System.Windows.Forms.MenuItem
    Friend WithEvents MnuOpen As System.Windows.Forms.MenuItem
    Friend WithEvents MainMnu As System.Windows.Forms.MainMenu
    Friend WithEvents MnuCrediti As System.Windows.Forms.MenuItem
    Friend WithEvents stbpLog As System.Windows.Forms.StatusBarPanel
    Friend WithEvents stbpMachineName As System.Windows.Forms.StatusBarPanel
    Friend WithEvents stbpSource As System.Windows.Forms.StatusBarPanel
    Friend WithEvents stbStatus As System.Windows.Forms.StatusBarPanel
    Friend WithEvents ImgLst As System.Windows.Forms.ImageList
    Friend WithEvents MnuHelp As System.Windows.Forms.MenuItem
    Public WithEvents stbBottom As System.Windows.Forms.StatusBar
    Friend WithEvents MnuNuLog As System.Windows.Forms.MenuItem
    Friend WithEvents MnuOpenLog As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExitLog As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLineB As System.Windows.Forms.MenuItem
    Friend WithEvents MnuLineA As System.Windows.Forms.MenuItem
    Friend WithEvents MnuDeleteLog As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExport As System.Windows.Forms.MenuItem
    Friend WithEvents MnuEXPEntireLog As System.Windows.Forms.MenuItem
    Friend WithEvents MnuEXPApplication As System.Windows.Forms.MenuItem
    Friend WithEvents MnuEXPCurrentApplication As System.Windows.Forms.MenuItem
    Friend WithEvents MnuClearLogContainer As System.Windows.Forms.MenuItem

    'Richiesto da Progettazione Windows Form.
    'Può essere modificato utilizzando Progettazione Windows Form.
    'Non utilizzare l'editor del codice per modificarlo.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FrmMain))
        Me.LvwEvents = New System.Windows.Forms.ListView()
        Me.Tipo = New System.Windows.Forms.ColumnHeader()
        Me.Data = New System.Windows.Forms.ColumnHeader()
        Me.Ora = New System.Windows.Forms.ColumnHeader()
        Me.Origine = New System.Windows.Forms.ColumnHeader()
        Me.Categoria = New System.Windows.Forms.ColumnHeader()
        Me.Evento = New System.Windows.Forms.ColumnHeader()
        Me.Utente = New System.Windows.Forms.ColumnHeader()
        Me.Computer = New System.Windows.Forms.ColumnHeader()
        Me.ImgLst = New System.Windows.Forms.ImageList(Me.components)
        Me.MainMnu = New System.Windows.Forms.MainMenu()
        Me.mnuFile = New System.Windows.Forms.MenuItem()
        Me.MnuNew = New System.Windows.Forms.MenuItem()
        Me.MnuNuLog = New System.Windows.Forms.MenuItem()
        Me.MnuOpen = New System.Windows.Forms.MenuItem()
        Me.MnuOpenLog = New System.Windows.Forms.MenuItem()
        Me.mnuExport = New System.Windows.Forms.MenuItem()
        Me.MnuEXPCurrentApplication = New System.Windows.Forms.MenuItem()
        Me.MnuEXPApplication = New System.Windows.Forms.MenuItem()
        Me.MnuEXPEntireLog = New System.Windows.Forms.MenuItem()
        Me.MnuLineA = New System.Windows.Forms.MenuItem()
        Me.MnuDeleteLog = New System.Windows.Forms.MenuItem()
        Me.mnuLineB = New System.Windows.Forms.MenuItem()
        Me.mnuExitLog = New System.Windows.Forms.MenuItem()
        Me.MnuHelp = New System.Windows.Forms.MenuItem()
        Me.MnuCrediti = New System.Windows.Forms.MenuItem()
        Me.stbBottom = New System.Windows.Forms.StatusBar()
        Me.stbStatus = New System.Windows.Forms.StatusBarPanel()
        Me.stbpSource = New System.Windows.Forms.StatusBarPanel()
        Me.stbpLog = New System.Windows.Forms.StatusBarPanel()
        Me.stbpMachineName = New System.Windows.Forms.StatusBarPanel()
        Me.MnuClearLogContainer = New System.Windows.Forms.MenuItem()
        CType(Me.stbStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpLog, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpMachineName, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LvwEvents
        '
        Me.LvwEvents.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.LvwEvents.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Tipo, Me.Data, Me.Ora, Me.Origine, Me.Categoria, Me.Evento, Me.Utente, Me.Computer})
        Me.LvwEvents.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LvwEvents.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.LvwEvents.FullRowSelect = True
        Me.LvwEvents.GridLines = True
        Me.LvwEvents.LargeImageList = Me.ImgLst
        Me.LvwEvents.Location = New System.Drawing.Point(0, 0)
        Me.LvwEvents.MultiSelect = False
        Me.LvwEvents.Name = "LvwEvents"
        Me.LvwEvents.Size = New System.Drawing.Size(792, 440)
        Me.LvwEvents.SmallImageList = Me.ImgLst
        Me.LvwEvents.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.LvwEvents.StateImageList = Me.ImgLst
        Me.LvwEvents.TabIndex = 1
        Me.LvwEvents.View = System.Windows.Forms.View.Details
        '
        'Tipo
        '
        Me.Tipo.Text = "Tipo"
        Me.Tipo.Width = 140
        '
        'Data
        '
        Me.Data.Text = "Data"
        Me.Data.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Data.Width = 80
        '
        'Ora
        '
        Me.Ora.Text = "Ora"
        Me.Ora.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Ora.Width = 80
        '
        'Origine
        '
        Me.Origine.Text = "Origine"
        Me.Origine.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Origine.Width = 120
        '
        'Categoria
        '
        Me.Categoria.Text = "Categoria"
        Me.Categoria.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Categoria.Width = 100
        '
        'Evento
        '
        Me.Evento.Text = "Evento"
        Me.Evento.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Utente
        '
        Me.Utente.Text = "Utente"
        Me.Utente.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Utente.Width = 100
        '
        'Computer
        '
        Me.Computer.Text = "Computer"
        Me.Computer.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Computer.Width = 100
        '
        'ImgLst
        '
        Me.ImgLst.ColorDepth = System.Windows.Forms.ColorDepth.Depth16Bit
        Me.ImgLst.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImgLst.ImageStream = CType(resources.GetObject("ImgLst.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgLst.TransparentColor = System.Drawing.Color.Transparent
        '
        'MainMnu
        '
        Me.MainMnu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.MnuHelp})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MnuNew, Me.MnuOpen, Me.mnuExport, Me.MnuLineA, Me.MnuClearLogContainer, Me.MnuDeleteLog, Me.mnuLineB, Me.mnuExitLog})
        Me.mnuFile.MergeType = System.Windows.Forms.MenuMerge.Remove
        Me.mnuFile.Text = "&File"
        '
        'MnuNew
        '
        Me.MnuNew.Index = 0
        Me.MnuNew.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MnuNuLog})
        Me.MnuNew.MergeType = System.Windows.Forms.MenuMerge.MergeItems
        Me.MnuNew.Text = "&Nuovo"
        '
        'MnuNuLog
        '
        Me.MnuNuLog.Index = 0
        Me.MnuNuLog.Text = "Log Applicazione"
        '
        'MnuOpen
        '
        Me.MnuOpen.Index = 1
        Me.MnuOpen.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MnuOpenLog})
        Me.MnuOpen.Text = "&Apri"
        '
        'MnuOpenLog
        '
        Me.MnuOpenLog.Index = 0
        Me.MnuOpenLog.Text = "Log Applicazione"
        '
        'mnuExport
        '
        Me.mnuExport.Index = 2
        Me.mnuExport.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MnuEXPCurrentApplication, Me.MnuEXPApplication, Me.MnuEXPEntireLog})
        Me.mnuExport.Text = "&Esporta"
        '
        'MnuEXPCurrentApplication
        '
        Me.MnuEXPCurrentApplication.Index = 0
        Me.MnuEXPCurrentApplication.Text = "Log Applicazione Corrente"
        '
        'MnuEXPApplication
        '
        Me.MnuEXPApplication.Index = 1
        Me.MnuEXPApplication.Text = "Log Applicazione"
        '
        'MnuEXPEntireLog
        '
        Me.MnuEXPEntireLog.Index = 2
        Me.MnuEXPEntireLog.Text = "Log Contenitore"
        '
        'MnuLineA
        '
        Me.MnuLineA.Index = 3
        Me.MnuLineA.Text = "-"
        '
        'MnuDeleteLog
        '
        Me.MnuDeleteLog.Index = 5
        Me.MnuDeleteLog.Text = "&Cancella Log Applicazione"
        '
        'mnuLineB
        '
        Me.mnuLineB.Index = 6
        Me.mnuLineB.Text = "-"
        '
        'mnuExitLog
        '
        Me.mnuExitLog.Index = 7
        Me.mnuExitLog.Text = "&Chiudi Log"
        '
        'MnuHelp
        '
        Me.MnuHelp.Index = 1
        Me.MnuHelp.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MnuCrediti})
        Me.MnuHelp.MergeType = System.Windows.Forms.MenuMerge.Remove
        Me.MnuHelp.Text = "&?"
        '
        'MnuCrediti
        '
        Me.MnuCrediti.Index = 0
        Me.MnuCrediti.Text = "C&rediti"
        '
        'stbBottom
        '
        Me.stbBottom.AccessibleDescription = "stbBottom"
        Me.stbBottom.AccessibleName = "stbBottom"
        Me.stbBottom.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stbBottom.Location = New System.Drawing.Point(0, 440)
        Me.stbBottom.Name = "stbBottom"
        Me.stbBottom.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.stbStatus, Me.stbpSource, Me.stbpLog, Me.stbpMachineName})
        Me.stbBottom.ShowPanels = True
        Me.stbBottom.Size = New System.Drawing.Size(787, 20)
        Me.stbBottom.TabIndex = 2
        '
        'stbStatus
        '
        Me.stbStatus.Text = "Stato : Pronto"
        Me.stbStatus.Width = 200
        '
        'stbpSource
        '
        Me.stbpSource.Text = "Applicazione :"
        Me.stbpSource.Width = 200
        '
        'stbpLog
        '
        Me.stbpLog.Text = "Contenitore :"
        Me.stbpLog.Width = 200
        '
        'stbpMachineName
        '
        Me.stbpMachineName.Text = "Macchina :"
        Me.stbpMachineName.Width = 200
        '
        'MnuClearLogContainer
        '
        Me.MnuClearLogContainer.Index = 4
        Me.MnuClearLogContainer.Text = "&Pulisci Log Contenitore"
        '
        'FrmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(787, 460)
        Me.Controls.Add(Me.stbBottom)
        Me.Controls.Add(Me.LvwEvents)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMnu
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Visualizzatore Eventi"
        CType(Me.stbStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpLog, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpMachineName, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
