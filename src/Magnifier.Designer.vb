Partial Class Magnifier
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not components Is Nothing Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  Friend WithEvents pnlImage As System.Windows.Forms.Panel
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.pnlImage = New System.Windows.Forms.Panel()
    Me.SuspendLayout()
    '
    'pnlImage
    '
    Me.pnlImage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.pnlImage.ForeColor = System.Drawing.SystemColors.ControlText
    Me.pnlImage.Location = New System.Drawing.Point(0, 0)
    Me.pnlImage.Name = "pnlImage"
    Me.pnlImage.Size = New System.Drawing.Size(302, 302)
    Me.pnlImage.TabIndex = 0
    '
    'Magnifier
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.ClientSize = New System.Drawing.Size(302, 302)
    Me.ControlBox = False
    Me.Controls.Add(Me.pnlImage)
    Me.Enabled = False
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.MinimizeBox = False
    Me.Name = "Magnifier"
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.Text = "Magnifier"
    Me.TopMost = True
    Me.ResumeLayout(False)

  End Sub

End Class
