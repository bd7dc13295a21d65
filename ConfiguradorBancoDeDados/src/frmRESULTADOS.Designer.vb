<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRESULTADOS
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.dgvRESULTADOS = New System.Windows.Forms.DataGridView()
        Me.colCOMANDO = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDESCRICAO = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnFECHAR = New Galnelia.ControlsNet.secBOTAO()
        CType(Me.dgvRESULTADOS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvRESULTADOS
        '
        Me.dgvRESULTADOS.AllowUserToAddRows = False
        Me.dgvRESULTADOS.AllowUserToDeleteRows = False
        Me.dgvRESULTADOS.Anchor = CType(15, System.Windows.Forms.AnchorStyles)
        Me.dgvRESULTADOS.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCOMANDO, Me.colDESCRICAO})
        Me.dgvRESULTADOS.Location = New System.Drawing.Point(12, 12)
        Me.dgvRESULTADOS.Name = "dgvRESULTADOS"
        Me.dgvRESULTADOS.ReadOnly = True
        Me.dgvRESULTADOS.RowHeadersVisible = False
        Me.dgvRESULTADOS.Size = New System.Drawing.Size(660, 390)
        Me.dgvRESULTADOS.TabIndex = 0
        '
        'colCOMANDO
        '
        Me.colCOMANDO.HeaderText = "Comando"
        Me.colCOMANDO.Name = "colCOMANDO"
        Me.colCOMANDO.Width = 380
        '
        'colDESCRICAO
        '
        Me.colDESCRICAO.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDESCRICAO.HeaderText = "Descrição"
        Me.colDESCRICAO.Name = "colDESCRICAO"
        '
        'btnFECHAR
        '
        Me.btnFECHAR.Anchor = CType(10, System.Windows.Forms.AnchorStyles)
        Me.btnFECHAR.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnFECHAR.Location = New System.Drawing.Point(597, 410)
        Me.btnFECHAR.Name = "btnFECHAR"
        Me.btnFECHAR.Size = New System.Drawing.Size(75, 25)
        Me.btnFECHAR.TabIndex = 1
        Me.btnFECHAR.Text = "Fechar"
        '
        'frmRESULTADOS
        '
        Me.CancelButton = Me.btnFECHAR
        Me.ClientSize = New System.Drawing.Size(684, 445)
        Me.Controls.Add(Me.dgvRESULTADOS)
        Me.Controls.Add(Me.btnFECHAR)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(235, 240, 246)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!)
        Me.ForeColor = System.Drawing.Color.FromArgb(83, 85, 100)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Name = "frmRESULTADOS"
        Me.Text = "Resultados"
        CType(Me.dgvRESULTADOS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub
    Friend WithEvents dgvRESULTADOS As System.Windows.Forms.DataGridView
    Friend WithEvents colCOMANDO As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDESCRICAO As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnFECHAR As Galnelia.ControlsNet.secBOTAO
End Class
