<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLISTA_DB
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.dgvSERVIDORES = New System.Windows.Forms.DataGridView()
        Me.btnOK = New Galnelia.ControlsNet.secBOTAO()
        Me.btnCANCELAR = New Galnelia.ControlsNet.secBOTAO()
        CType(Me.dgvSERVIDORES, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvSERVIDORES
        '
        Me.dgvSERVIDORES.AllowUserToAddRows = False
        Me.dgvSERVIDORES.AllowUserToDeleteRows = False
        Me.dgvSERVIDORES.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvSERVIDORES.Location = New System.Drawing.Point(12, 12)
        Me.dgvSERVIDORES.MultiSelect = False
        Me.dgvSERVIDORES.Name = "dgvSERVIDORES"
        Me.dgvSERVIDORES.ReadOnly = True
        Me.dgvSERVIDORES.RowHeadersVisible = False
        Me.dgvSERVIDORES.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvSERVIDORES.Size = New System.Drawing.Size(400, 220)
        Me.dgvSERVIDORES.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(256, 240)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        '
        'btnCANCELAR
        '
        Me.btnCANCELAR.Location = New System.Drawing.Point(337, 240)
        Me.btnCANCELAR.Name = "btnCANCELAR"
        Me.btnCANCELAR.Size = New System.Drawing.Size(75, 25)
        Me.btnCANCELAR.TabIndex = 2
        Me.btnCANCELAR.Text = "Cancelar"
        Me.btnCANCELAR.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'frmLISTA_DB
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCANCELAR
        Me.ClientSize = New System.Drawing.Size(424, 277)
        Me.Controls.Add(Me.dgvSERVIDORES)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCANCELAR)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(235, 240, 246)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!)
        Me.ForeColor = System.Drawing.Color.FromArgb(83, 85, 100)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Name = "frmLISTA_DB"
        Me.Text = "Servidores SQL Server na rede"
        CType(Me.dgvSERVIDORES, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub
    Friend WithEvents dgvSERVIDORES As System.Windows.Forms.DataGridView
    Friend WithEvents btnOK As Galnelia.ControlsNet.secBOTAO
    Friend WithEvents btnCANCELAR As Galnelia.ControlsNet.secBOTAO
End Class
