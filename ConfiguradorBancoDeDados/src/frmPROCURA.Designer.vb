<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPROCURA
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblPROCURA = New System.Windows.Forms.Label()
        Me.txtPROCURA = New Galnelia.ControlsNet.secTEXT()
        Me.btnPROCURAR = New Galnelia.ControlsNet.secBOTAO()
        Me.btnFECHAR = New Galnelia.ControlsNet.secBOTAO()
        Me.SuspendLayout()
        '
        'lblPROCURA
        '
        Me.lblPROCURA.AutoSize = True
        Me.lblPROCURA.Location = New System.Drawing.Point(12, 15)
        Me.lblPROCURA.Name = "lblPROCURA"
        Me.lblPROCURA.Text = "Localizar"
        '
        'txtPROCURA
        '
        Me.txtPROCURA.Location = New System.Drawing.Point(12, 35)
        Me.txtPROCURA.Name = "txtPROCURA"
        Me.txtPROCURA.Size = New System.Drawing.Size(300, 21)
        Me.txtPROCURA.TabIndex = 0
        '
        'btnPROCURAR
        '
        Me.btnPROCURAR.Location = New System.Drawing.Point(156, 70)
        Me.btnPROCURAR.Name = "btnPROCURAR"
        Me.btnPROCURAR.Size = New System.Drawing.Size(75, 25)
        Me.btnPROCURAR.TabIndex = 1
        Me.btnPROCURAR.Text = "Localizar"
        '
        'btnFECHAR
        '
        Me.btnFECHAR.Location = New System.Drawing.Point(237, 70)
        Me.btnFECHAR.Name = "btnFECHAR"
        Me.btnFECHAR.Size = New System.Drawing.Size(75, 25)
        Me.btnFECHAR.TabIndex = 2
        Me.btnFECHAR.Text = "Fechar"
        Me.btnFECHAR.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'frmPROCURA
        '
        Me.AcceptButton = Me.btnPROCURAR
        Me.CancelButton = Me.btnFECHAR
        Me.ClientSize = New System.Drawing.Size(324, 107)
        Me.Controls.Add(Me.lblPROCURA)
        Me.Controls.Add(Me.txtPROCURA)
        Me.Controls.Add(Me.btnPROCURAR)
        Me.Controls.Add(Me.btnFECHAR)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(235, 240, 246)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!)
        Me.ForeColor = System.Drawing.Color.FromArgb(83, 85, 100)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Name = "frmPROCURA"
        Me.Text = "Localizar"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblPROCURA As System.Windows.Forms.Label
    Friend WithEvents txtPROCURA As Galnelia.ControlsNet.secTEXT
    Friend WithEvents btnPROCURAR As Galnelia.ControlsNet.secBOTAO
    Friend WithEvents btnFECHAR As Galnelia.ControlsNet.secBOTAO
End Class
