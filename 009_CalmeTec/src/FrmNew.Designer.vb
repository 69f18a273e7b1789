<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmNew
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents lblFiltra As System.Windows.Forms.Label
    Friend WithEvents cmdChiudi As System.Windows.Forms.Button
    Friend WithEvents cboLog As System.Windows.Forms.ComboBox
    Friend WithEvents cboNM As System.Windows.Forms.ComboBox
    Friend WithEvents lnlNM As System.Windows.Forms.Label
    Friend WithEvents cmdApri As System.Windows.Forms.Button
    Friend WithEvents lblDominio As System.Windows.Forms.Label
    Friend WithEvents txtDominio As System.Windows.Forms.TextBox
    Friend WithEvents txtSource As System.Windows.Forms.TextBox
    Friend WithEvents lblSource As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblFiltra = New System.Windows.Forms.Label
        Me.cboLog = New System.Windows.Forms.ComboBox
        Me.cmdApri = New System.Windows.Forms.Button
        Me.cmdChiudi = New System.Windows.Forms.Button
        Me.cboNM = New System.Windows.Forms.ComboBox
        Me.lnlNM = New System.Windows.Forms.Label
        Me.lblDominio = New System.Windows.Forms.Label
        Me.txtDominio = New System.Windows.Forms.TextBox
        Me.txtSource = New System.Windows.Forms.TextBox
        Me.lblSource = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblFiltra
        '
        Me.lblFiltra.Location = New System.Drawing.Point(24, 93)
        Me.lblFiltra.Name = "lblFiltra"
        Me.lblFiltra.Size = New System.Drawing.Size(72, 16)
        Me.lblFiltra.TabIndex = 1
        Me.lblFiltra.Text = "Contenitore"
        '
        'cboLog
        '
        Me.cboLog.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cboLog.Location = New System.Drawing.Point(99, 90)
        Me.cboLog.Name = "cboLog"
        Me.cboLog.Size = New System.Drawing.Size(228, 21)
        Me.cboLog.TabIndex = 1
        '
        'cmdApri
        '
        Me.cmdApri.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdApri.Location = New System.Drawing.Point(344, 8)
        Me.cmdApri.Name = "cmdApri"
        Me.cmdApri.Size = New System.Drawing.Size(80, 32)
        Me.cmdApri.TabIndex = 3
        Me.cmdApri.Text = "&Crea"
        '
        'cmdChiudi
        '
        Me.cmdChiudi.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdChiudi.Location = New System.Drawing.Point(344, 48)
        Me.cmdChiudi.Name = "cmdChiudi"
        Me.cmdChiudi.Size = New System.Drawing.Size(80, 32)
        Me.cmdChiudi.TabIndex = 4
        Me.cmdChiudi.Text = "&Chiudi"
        '
        'cboNM
        '
        Me.cboNM.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNM.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cboNM.Location = New System.Drawing.Point(99, 48)
        Me.cboNM.Name = "cboNM"
        Me.cboNM.Size = New System.Drawing.Size(228, 21)
        Me.cboNM.TabIndex = 0
        '
        'lnlNM
        '
        Me.lnlNM.Location = New System.Drawing.Point(24, 53)
        Me.lnlNM.Name = "lnlNM"
        Me.lnlNM.Size = New System.Drawing.Size(72, 16)
        Me.lnlNM.TabIndex = 5
        Me.lnlNM.Text = "Macchina"
        '
        'lblDominio
        '
        Me.lblDominio.Location = New System.Drawing.Point(24, 16)
        Me.lblDominio.Name = "lblDominio"
        Me.lblDominio.Size = New System.Drawing.Size(72, 16)
        Me.lblDominio.TabIndex = 7
        Me.lblDominio.Text = "Dominio"
        '
        'txtDominio
        '
        Me.txtDominio.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtDominio.Location = New System.Drawing.Point(99, 16)
        Me.txtDominio.Name = "txtDominio"
        Me.txtDominio.Size = New System.Drawing.Size(228, 21)
        Me.txtDominio.TabIndex = 5
        Me.txtDominio.Text = ""
        '
        'txtSource
        '
        Me.txtSource.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtSource.Location = New System.Drawing.Point(99, 121)
        Me.txtSource.Name = "txtSource"
        Me.txtSource.Size = New System.Drawing.Size(228, 21)
        Me.txtSource.TabIndex = 2
        Me.txtSource.Text = ""
        '
        'lblSource
        '
        Me.lblSource.Location = New System.Drawing.Point(24, 123)
        Me.lblSource.Name = "lblSource"
        Me.lblSource.Size = New System.Drawing.Size(72, 16)
        Me.lblSource.TabIndex = 9
        Me.lblSource.Text = "Applicazione"
        '
        'FrmNew
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(432, 168)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtSource)
        Me.Controls.Add(Me.txtDominio)
        Me.Controls.Add(Me.lblSource)
        Me.Controls.Add(Me.lblDominio)
        Me.Controls.Add(Me.cboNM)
        Me.Controls.Add(Me.lnlNM)
        Me.Controls.Add(Me.cmdChiudi)
        Me.Controls.Add(Me.cmdApri)
        Me.Controls.Add(Me.cboLog)
        Me.Controls.Add(Me.lblFiltra)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FrmNew"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Nuovo Log"
        Me.ResumeLayout(False)

    End Sub
#End Region

End Class
