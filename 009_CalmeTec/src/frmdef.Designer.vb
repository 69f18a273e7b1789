<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmDef
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lstSource As System.Windows.Forms.ListBox
    Friend WithEvents lblFiltra As System.Windows.Forms.Label
    Friend WithEvents cmdChiudi As System.Windows.Forms.Button
    Friend WithEvents cboLog As System.Windows.Forms.ComboBox
    Friend WithEvents cboNM As System.Windows.Forms.ComboBox
    Friend WithEvents lnlNM As System.Windows.Forms.Label
    Friend WithEvents cmdApri As System.Windows.Forms.Button
    Friend WithEvents lblDominio As System.Windows.Forms.Label
    Friend WithEvents txtDominio As System.Windows.Forms.TextBox
    Friend WithEvents GrpDestinazione As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSfoglia As System.Windows.Forms.Button
    Friend WithEvents txtFileName As System.Windows.Forms.TextBox
    Friend WithEvents lblFile As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lstSource = New System.Windows.Forms.ListBox
        Me.lblFiltra = New System.Windows.Forms.Label
        Me.cboLog = New System.Windows.Forms.ComboBox
        Me.cmdApri = New System.Windows.Forms.Button
        Me.cmdChiudi = New System.Windows.Forms.Button
        Me.cboNM = New System.Windows.Forms.ComboBox
        Me.lnlNM = New System.Windows.Forms.Label
        Me.lblDominio = New System.Windows.Forms.Label
        Me.txtDominio = New System.Windows.Forms.TextBox
        Me.GrpDestinazione = New System.Windows.Forms.GroupBox
        Me.cmdSfoglia = New System.Windows.Forms.Button
        Me.txtFileName = New System.Windows.Forms.TextBox
        Me.lblFile = New System.Windows.Forms.Label
        Me.GrpDestinazione.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstSource
        '
        Me.lstSource.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lstSource.Location = New System.Drawing.Point(24, 112)
        Me.lstSource.Name = "lstSource"
        Me.lstSource.Size = New System.Drawing.Size(304, 121)
        Me.lstSource.TabIndex = 2
        '
        'lblFiltra
        '
        Me.lblFiltra.Location = New System.Drawing.Point(24, 85)
        Me.lblFiltra.Name = "lblFiltra"
        Me.lblFiltra.Size = New System.Drawing.Size(64, 16)
        Me.lblFiltra.TabIndex = 1
        Me.lblFiltra.Text = "Contenitore"
        '
        'cboLog
        '
        Me.cboLog.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLog.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cboLog.Location = New System.Drawing.Point(86, 82)
        Me.cboLog.Name = "cboLog"
        Me.cboLog.Size = New System.Drawing.Size(242, 21)
        Me.cboLog.TabIndex = 1
        '
        'cmdApri
        '
        Me.cmdApri.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdApri.Location = New System.Drawing.Point(344, 15)
        Me.cmdApri.Name = "cmdApri"
        Me.cmdApri.Size = New System.Drawing.Size(80, 32)
        Me.cmdApri.TabIndex = 3
        Me.cmdApri.Text = "&Apri"
        '
        'cmdChiudi
        '
        Me.cmdChiudi.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdChiudi.Location = New System.Drawing.Point(344, 55)
        Me.cmdChiudi.Name = "cmdChiudi"
        Me.cmdChiudi.Size = New System.Drawing.Size(80, 32)
        Me.cmdChiudi.TabIndex = 4
        Me.cmdChiudi.Text = "&Chiudi"
        '
        'cboNM
        '
        Me.cboNM.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNM.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cboNM.Location = New System.Drawing.Point(86, 48)
        Me.cboNM.Name = "cboNM"
        Me.cboNM.Size = New System.Drawing.Size(242, 21)
        Me.cboNM.TabIndex = 0
        '
        'lnlNM
        '
        Me.lnlNM.Location = New System.Drawing.Point(24, 53)
        Me.lnlNM.Name = "lnlNM"
        Me.lnlNM.Size = New System.Drawing.Size(64, 16)
        Me.lnlNM.TabIndex = 5
        Me.lnlNM.Text = "Macchina"
        '
        'lblDominio
        '
        Me.lblDominio.Location = New System.Drawing.Point(24, 16)
        Me.lblDominio.Name = "lblDominio"
        Me.lblDominio.Size = New System.Drawing.Size(64, 16)
        Me.lblDominio.TabIndex = 7
        Me.lblDominio.Text = "Dominio"
        '
        'txtDominio
        '
        Me.txtDominio.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtDominio.Location = New System.Drawing.Point(86, 16)
        Me.txtDominio.Name = "txtDominio"
        Me.txtDominio.Size = New System.Drawing.Size(242, 21)
        Me.txtDominio.TabIndex = 6
        Me.txtDominio.Text = ""
        '
        'GrpDestinazione
        '
        Me.GrpDestinazione.Controls.Add(Me.cmdSfoglia)
        Me.GrpDestinazione.Controls.Add(Me.txtFileName)
        Me.GrpDestinazione.Controls.Add(Me.lblFile)
        Me.GrpDestinazione.Location = New System.Drawing.Point(8, 256)
        Me.GrpDestinazione.Name = "GrpDestinazione"
        Me.GrpDestinazione.Size = New System.Drawing.Size(408, 61)
        Me.GrpDestinazione.TabIndex = 5
        Me.GrpDestinazione.TabStop = False
        Me.GrpDestinazione.Text = "Destinazione"
        Me.GrpDestinazione.Visible = False
        '
        'cmdSfoglia
        '
        Me.cmdSfoglia.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdSfoglia.Location = New System.Drawing.Point(374, 24)
        Me.cmdSfoglia.Name = "cmdSfoglia"
        Me.cmdSfoglia.Size = New System.Drawing.Size(24, 21)
        Me.cmdSfoglia.TabIndex = 1
        Me.cmdSfoglia.Text = "..."
        '
        'txtFileName
        '
        Me.txtFileName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtFileName.Location = New System.Drawing.Point(45, 24)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(320, 21)
        Me.txtFileName.TabIndex = 0
        Me.txtFileName.Text = ""
        '
        'lblFile
        '
        Me.lblFile.Location = New System.Drawing.Point(12, 27)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(22, 16)
        Me.lblFile.TabIndex = 3
        Me.lblFile.Text = "File"
        '
        'FrmDef
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(434, 256)
        Me.ControlBox = False
        Me.Controls.Add(Me.GrpDestinazione)
        Me.Controls.Add(Me.txtDominio)
        Me.Controls.Add(Me.lblDominio)
        Me.Controls.Add(Me.cboNM)
        Me.Controls.Add(Me.lnlNM)
        Me.Controls.Add(Me.cmdChiudi)
        Me.Controls.Add(Me.cmdApri)
        Me.Controls.Add(Me.cboLog)
        Me.Controls.Add(Me.lblFiltra)
        Me.Controls.Add(Me.lstSource)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FrmDef"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Apri Log"
        Me.GrpDestinazione.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
