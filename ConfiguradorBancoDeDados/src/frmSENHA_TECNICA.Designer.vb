<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSENHA_TECNICA
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSENHA = New System.Windows.Forms.Label()
        Me.txtSENHA = New Galnelia.ControlsNet.secTEXT()
        Me.btnOK = New Galnelia.ControlsNet.secBOTAO()
        Me.btnCANCELAR = New Galnelia.ControlsNet.secBOTAO()
        Me.SuspendLayout()
        '
        'lblSENHA
        '
        Me.lblSENHA.AutoSize = True
        Me.lblSENHA.Location = New System.Drawing.Point(12, 15)
        Me.lblSENHA.Name = "lblSENHA"
        Me.lblSENHA.Text = "Senha técnica"
        '
        'txtSENHA
        '
        Me.txtSENHA.Location = New System.Drawing.Point(12, 35)
        Me.txtSENHA.Name = "txtSENHA"
        Me.txtSENHA.Size = New System.Drawing.Size(250, 21)
        Me.txtSENHA.TabIndex = 0
        Me.txtSENHA.UseSystemPasswordChar = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(106, 70)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        '
        'btnCANCELAR
        '
        Me.btnCANCELAR.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCANCELAR.Location = New System.Drawing.Point(187, 70)
        Me.btnCANCELAR.Name = "btnCANCELAR"
        Me.btnCANCELAR.Size = New System.Drawing.Size(75, 25)
        Me.btnCANCELAR.TabIndex = 2
        Me.btnCANCELAR.Text = "Cancelar"
        '
        'frmSENHA_TECNICA
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCANCELAR
        Me.ClientSize = New System.Drawing.Size(274, 107)
        Me.Controls.Add(Me.lblSENHA)
        Me.Controls.Add(Me.txtSENHA)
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
        Me.Name = "frmSENHA_TECNICA"
        Me.Text = "Senha técnica"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblSENHA As System.Windows.Forms.Label
    Friend WithEvents txtSENHA As Galnelia.ControlsNet.secTEXT
    Friend WithEvents btnOK As Galnelia.ControlsNet.secBOTAO
    Friend WithEvents btnCANCELAR As Galnelia.ControlsNet.secBOTAO
End Class
