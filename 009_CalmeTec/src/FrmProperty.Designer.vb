<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmProperty
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabEvento As System.Windows.Forms.TabPage
    Friend WithEvents lblData As System.Windows.Forms.Label
    Friend WithEvents lblOra As System.Windows.Forms.Label
    Friend WithEvents lblTipo As System.Windows.Forms.Label
    Friend WithEvents lblComputer As System.Windows.Forms.Label
    Friend WithEvents lblutente As System.Windows.Forms.Label
    Friend WithEvents lblEventID As System.Windows.Forms.Label
    Friend WithEvents lblCategoria As System.Windows.Forms.Label
    Friend WithEvents lblOrigine As System.Windows.Forms.Label
    Friend WithEvents lblIdEVentVal As System.Windows.Forms.Label
    Friend WithEvents lblCategoriaVal As System.Windows.Forms.Label
    Friend WithEvents lblOrigineVal As System.Windows.Forms.Label
    Friend WithEvents lblComputerVal As System.Windows.Forms.Label
    Friend WithEvents lblUtenteVal As System.Windows.Forms.Label
    Friend WithEvents lblTipoVal As System.Windows.Forms.Label
    Friend WithEvents lblOraVal As System.Windows.Forms.Label
    Friend WithEvents lblDataVal As System.Windows.Forms.Label
    Friend WithEvents lblDescrizione As System.Windows.Forms.Label
    Friend WithEvents txtDescrizioneVal As System.Windows.Forms.TextBox
    Friend WithEvents lblOK As System.Windows.Forms.Button
    Friend WithEvents lblAnnulla As System.Windows.Forms.Button
    Friend WithEvents ImgLst As System.Windows.Forms.ImageList
    Friend WithEvents pctTipo As System.Windows.Forms.PictureBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FrmProperty))
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabEvento = New System.Windows.Forms.TabPage
        Me.pctTipo = New System.Windows.Forms.PictureBox
        Me.txtDescrizioneVal = New System.Windows.Forms.TextBox
        Me.lblDescrizione = New System.Windows.Forms.Label
        Me.lblIdEVentVal = New System.Windows.Forms.Label
        Me.lblCategoriaVal = New System.Windows.Forms.Label
        Me.lblOrigineVal = New System.Windows.Forms.Label
        Me.lblComputerVal = New System.Windows.Forms.Label
        Me.lblUtenteVal = New System.Windows.Forms.Label
        Me.lblTipoVal = New System.Windows.Forms.Label
        Me.lblOraVal = New System.Windows.Forms.Label
        Me.lblDataVal = New System.Windows.Forms.Label
        Me.lblEventID = New System.Windows.Forms.Label
        Me.lblCategoria = New System.Windows.Forms.Label
        Me.lblOrigine = New System.Windows.Forms.Label
        Me.lblComputer = New System.Windows.Forms.Label
        Me.lblutente = New System.Windows.Forms.Label
        Me.lblTipo = New System.Windows.Forms.Label
        Me.lblOra = New System.Windows.Forms.Label
        Me.lblData = New System.Windows.Forms.Label
        Me.lblOK = New System.Windows.Forms.Button
        Me.lblAnnulla = New System.Windows.Forms.Button
        Me.ImgLst = New System.Windows.Forms.ImageList(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.TabEvento.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabEvento)
        Me.TabControl1.Location = New System.Drawing.Point(8, 20)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(427, 370)
        Me.TabControl1.TabIndex = 0
        '
        'TabEvento
        '
        Me.TabEvento.Controls.Add(Me.pctTipo)
        Me.TabEvento.Controls.Add(Me.txtDescrizioneVal)
        Me.TabEvento.Controls.Add(Me.lblDescrizione)
        Me.TabEvento.Controls.Add(Me.lblIdEVentVal)
        Me.TabEvento.Controls.Add(Me.lblCategoriaVal)
        Me.TabEvento.Controls.Add(Me.lblOrigineVal)
        Me.TabEvento.Controls.Add(Me.lblComputerVal)
        Me.TabEvento.Controls.Add(Me.lblUtenteVal)
        Me.TabEvento.Controls.Add(Me.lblTipoVal)
        Me.TabEvento.Controls.Add(Me.lblOraVal)
        Me.TabEvento.Controls.Add(Me.lblDataVal)
        Me.TabEvento.Controls.Add(Me.lblEventID)
        Me.TabEvento.Controls.Add(Me.lblCategoria)
        Me.TabEvento.Controls.Add(Me.lblOrigine)
        Me.TabEvento.Controls.Add(Me.lblComputer)
        Me.TabEvento.Controls.Add(Me.lblutente)
        Me.TabEvento.Controls.Add(Me.lblTipo)
        Me.TabEvento.Controls.Add(Me.lblOra)
        Me.TabEvento.Controls.Add(Me.lblData)
        Me.TabEvento.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabEvento.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.TabEvento.Location = New System.Drawing.Point(4, 22)
        Me.TabEvento.Name = "TabEvento"
        Me.TabEvento.Size = New System.Drawing.Size(419, 344)
        Me.TabEvento.TabIndex = 0
        Me.TabEvento.Text = "Evento"
        '
        'pctTipo
        '
        Me.pctTipo.Location = New System.Drawing.Point(280, 115)
        Me.pctTipo.Name = "pctTipo"
        Me.pctTipo.Size = New System.Drawing.Size(60, 45)
        Me.pctTipo.TabIndex = 18
        Me.pctTipo.TabStop = False
        '
        'txtDescrizioneVal
        '
        Me.txtDescrizioneVal.BackColor = System.Drawing.SystemColors.Control
        Me.txtDescrizioneVal.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtDescrizioneVal.Location = New System.Drawing.Point(20, 203)
        Me.txtDescrizioneVal.Multiline = True
        Me.txtDescrizioneVal.Name = "txtDescrizioneVal"
        Me.txtDescrizioneVal.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDescrizioneVal.Size = New System.Drawing.Size(380, 121)
        Me.txtDescrizioneVal.TabIndex = 17
        Me.txtDescrizioneVal.Text = ""
        '
        'lblDescrizione
        '
        Me.lblDescrizione.Location = New System.Drawing.Point(22, 185)
        Me.lblDescrizione.Name = "lblDescrizione"
        Me.lblDescrizione.Size = New System.Drawing.Size(70, 18)
        Me.lblDescrizione.TabIndex = 16
        Me.lblDescrizione.Text = "Descrizione"
        '
        'lblIdEVentVal
        '
        Me.lblIdEVentVal.Location = New System.Drawing.Point(310, 78)
        Me.lblIdEVentVal.Name = "lblIdEVentVal"
        Me.lblIdEVentVal.Size = New System.Drawing.Size(90, 20)
        Me.lblIdEVentVal.TabIndex = 15
        Me.lblIdEVentVal.Text = "ID Evento"
        '
        'lblCategoriaVal
        '
        Me.lblCategoriaVal.Location = New System.Drawing.Point(310, 50)
        Me.lblCategoriaVal.Name = "lblCategoriaVal"
        Me.lblCategoriaVal.Size = New System.Drawing.Size(90, 20)
        Me.lblCategoriaVal.TabIndex = 14
        Me.lblCategoriaVal.Text = "Categoria"
        '
        'lblOrigineVal
        '
        Me.lblOrigineVal.Location = New System.Drawing.Point(310, 20)
        Me.lblOrigineVal.Name = "lblOrigineVal"
        Me.lblOrigineVal.Size = New System.Drawing.Size(90, 20)
        Me.lblOrigineVal.TabIndex = 13
        Me.lblOrigineVal.Text = "Origine"
        '
        'lblComputerVal
        '
        Me.lblComputerVal.Location = New System.Drawing.Point(88, 140)
        Me.lblComputerVal.Name = "lblComputerVal"
        Me.lblComputerVal.Size = New System.Drawing.Size(167, 20)
        Me.lblComputerVal.TabIndex = 12
        Me.lblComputerVal.Text = "Computer"
        '
        'lblUtenteVal
        '
        Me.lblUtenteVal.Location = New System.Drawing.Point(88, 109)
        Me.lblUtenteVal.Name = "lblUtenteVal"
        Me.lblUtenteVal.Size = New System.Drawing.Size(167, 20)
        Me.lblUtenteVal.TabIndex = 11
        Me.lblUtenteVal.Text = "Utente"
        '
        'lblTipoVal
        '
        Me.lblTipoVal.Location = New System.Drawing.Point(88, 78)
        Me.lblTipoVal.Name = "lblTipoVal"
        Me.lblTipoVal.Size = New System.Drawing.Size(97, 20)
        Me.lblTipoVal.TabIndex = 10
        Me.lblTipoVal.Text = "Tipo"
        '
        'lblOraVal
        '
        Me.lblOraVal.Location = New System.Drawing.Point(88, 50)
        Me.lblOraVal.Name = "lblOraVal"
        Me.lblOraVal.Size = New System.Drawing.Size(97, 20)
        Me.lblOraVal.TabIndex = 9
        Me.lblOraVal.Text = "Ora"
        '
        'lblDataVal
        '
        Me.lblDataVal.Location = New System.Drawing.Point(88, 20)
        Me.lblDataVal.Name = "lblDataVal"
        Me.lblDataVal.Size = New System.Drawing.Size(97, 20)
        Me.lblDataVal.TabIndex = 8
        Me.lblDataVal.Text = "Data"
        '
        'lblEventID
        '
        Me.lblEventID.Location = New System.Drawing.Point(240, 78)
        Me.lblEventID.Name = "lblEventID"
        Me.lblEventID.Size = New System.Drawing.Size(60, 20)
        Me.lblEventID.TabIndex = 7
        Me.lblEventID.Text = "ID Evento"
        '
        'lblCategoria
        '
        Me.lblCategoria.Location = New System.Drawing.Point(240, 50)
        Me.lblCategoria.Name = "lblCategoria"
        Me.lblCategoria.Size = New System.Drawing.Size(60, 20)
        Me.lblCategoria.TabIndex = 6
        Me.lblCategoria.Text = "Categoria"
        '
        'lblOrigine
        '
        Me.lblOrigine.Location = New System.Drawing.Point(240, 20)
        Me.lblOrigine.Name = "lblOrigine"
        Me.lblOrigine.Size = New System.Drawing.Size(60, 20)
        Me.lblOrigine.TabIndex = 5
        Me.lblOrigine.Text = "Origine"
        '
        'lblComputer
        '
        Me.lblComputer.Location = New System.Drawing.Point(20, 140)
        Me.lblComputer.Name = "lblComputer"
        Me.lblComputer.Size = New System.Drawing.Size(60, 20)
        Me.lblComputer.TabIndex = 4
        Me.lblComputer.Text = "Computer"
        '
        'lblutente
        '
        Me.lblutente.Location = New System.Drawing.Point(20, 109)
        Me.lblutente.Name = "lblutente"
        Me.lblutente.Size = New System.Drawing.Size(60, 20)
        Me.lblutente.TabIndex = 3
        Me.lblutente.Text = "Utente"
        '
        'lblTipo
        '
        Me.lblTipo.Location = New System.Drawing.Point(20, 78)
        Me.lblTipo.Name = "lblTipo"
        Me.lblTipo.Size = New System.Drawing.Size(60, 20)
        Me.lblTipo.TabIndex = 2
        Me.lblTipo.Text = "Tipo"
        '
        'lblOra
        '
        Me.lblOra.Location = New System.Drawing.Point(20, 50)
        Me.lblOra.Name = "lblOra"
        Me.lblOra.Size = New System.Drawing.Size(60, 20)
        Me.lblOra.TabIndex = 1
        Me.lblOra.Text = "Ora"
        '
        'lblData
        '
        Me.lblData.Location = New System.Drawing.Point(20, 20)
        Me.lblData.Name = "lblData"
        Me.lblData.Size = New System.Drawing.Size(60, 20)
        Me.lblData.TabIndex = 0
        Me.lblData.Text = "Data"
        '
        'lblOK
        '
        Me.lblOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblOK.Location = New System.Drawing.Point(247, 400)
        Me.lblOK.Name = "lblOK"
        Me.lblOK.Size = New System.Drawing.Size(80, 25)
        Me.lblOK.TabIndex = 1
        Me.lblOK.Text = "&Ok"
        '
        'lblAnnulla
        '
        Me.lblAnnulla.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblAnnulla.Location = New System.Drawing.Point(337, 400)
        Me.lblAnnulla.Name = "lblAnnulla"
        Me.lblAnnulla.Size = New System.Drawing.Size(80, 25)
        Me.lblAnnulla.TabIndex = 2
        Me.lblAnnulla.Text = "&Annulla"
        '
        'ImgLst
        '
        Me.ImgLst.ColorDepth = System.Windows.Forms.ColorDepth.Depth16Bit
        Me.ImgLst.ImageSize = New System.Drawing.Size(32, 32)
        Me.ImgLst.ImageStream = CType(resources.GetObject("ImgLst.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgLst.TransparentColor = System.Drawing.Color.Transparent
        '
        'FrmProperty
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(444, 431)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblAnnulla)
        Me.Controls.Add(Me.lblOK)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FrmProperty"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Proprietà - Evento"
        Me.TabControl1.ResumeLayout(False)
        Me.TabEvento.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
