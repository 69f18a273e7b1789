<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmEXP
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdChiudi As System.Windows.Forms.Button
    Friend WithEvents cmdEsporta As System.Windows.Forms.Button
    Friend WithEvents GrpDestinazione As System.Windows.Forms.GroupBox
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents txtFileName As System.Windows.Forms.TextBox
    Friend WithEvents cmdSfoglia As System.Windows.Forms.Button
    Friend WithEvents sdlg As System.Windows.Forms.SaveFileDialog
    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdEsporta = New System.Windows.Forms.Button
        Me.cmdChiudi = New System.Windows.Forms.Button
        Me.GrpDestinazione = New System.Windows.Forms.GroupBox
        Me.cmdSfoglia = New System.Windows.Forms.Button
        Me.txtFileName = New System.Windows.Forms.TextBox
        Me.lblFile = New System.Windows.Forms.Label
        Me.sdlg = New System.Windows.Forms.SaveFileDialog
        Me.GrpDestinazione.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdEsporta
        '
        Me.cmdEsporta.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdEsporta.Location = New System.Drawing.Point(401, 16)
        Me.cmdEsporta.Name = "cmdEsporta"
        Me.cmdEsporta.Size = New System.Drawing.Size(80, 32)
        Me.cmdEsporta.TabIndex = 3
        Me.cmdEsporta.Text = "&Esporta"
        '
        'cmdChiudi
        '
        Me.cmdChiudi.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdChiudi.Location = New System.Drawing.Point(401, 56)
        Me.cmdChiudi.Name = "cmdChiudi"
        Me.cmdChiudi.Size = New System.Drawing.Size(80, 32)
        Me.cmdChiudi.TabIndex = 4
        Me.cmdChiudi.Text = "&Chiudi"
        '
        'GrpDestinazione
        '
        Me.GrpDestinazione.Controls.Add(Me.cmdSfoglia)
        Me.GrpDestinazione.Controls.Add(Me.txtFileName)
        Me.GrpDestinazione.Controls.Add(Me.lblFile)
        Me.GrpDestinazione.Location = New System.Drawing.Point(13, 15)
        Me.GrpDestinazione.Name = "GrpDestinazione"
        Me.GrpDestinazione.Size = New System.Drawing.Size(374, 61)
        Me.GrpDestinazione.TabIndex = 5
        Me.GrpDestinazione.TabStop = False
        Me.GrpDestinazione.Text = "Destinazione"
        '
        'cmdSfoglia
        '
        Me.cmdSfoglia.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdSfoglia.Location = New System.Drawing.Point(339, 24)
        Me.cmdSfoglia.Name = "cmdSfoglia"
        Me.cmdSfoglia.Size = New System.Drawing.Size(24, 21)
        Me.cmdSfoglia.TabIndex = 5
        Me.cmdSfoglia.Text = "..."
        '
        'txtFileName
        '
        Me.txtFileName.Location = New System.Drawing.Point(45, 24)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(283, 21)
        Me.txtFileName.TabIndex = 4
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
        'FrmEXP
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(498, 96)
        Me.ControlBox = False
        Me.Controls.Add(Me.GrpDestinazione)
        Me.Controls.Add(Me.cmdChiudi)
        Me.Controls.Add(Me.cmdEsporta)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FrmEXP"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Cancella Log"
        Me.GrpDestinazione.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
