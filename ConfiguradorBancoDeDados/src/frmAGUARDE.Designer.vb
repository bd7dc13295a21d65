<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAGUARDE
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMENSAGEM = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblMENSAGEM
        '
        Me.lblMENSAGEM.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMENSAGEM.Name = "lblMENSAGEM"
        Me.lblMENSAGEM.Text = "Atualizando o banco de dados. Aguarde..."
        Me.lblMENSAGEM.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmAGUARDE
        '
        Me.ClientSize = New System.Drawing.Size(340, 80)
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.Controls.Add(Me.lblMENSAGEM)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(235, 240, 246)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!)
        Me.ForeColor = System.Drawing.Color.FromArgb(83, 85, 100)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Name = "frmAGUARDE"
        Me.Text = "Aguarde"
        Me.ResumeLayout(False)
    End Sub
    Friend WithEvents lblMENSAGEM As System.Windows.Forms.Label
End Class
