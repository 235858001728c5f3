<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigControl2
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.setDevice = New System.Windows.Forms.TextBox()
        Me.ULabel = New System.Windows.Forms.Label()
        Me.setPassword = New System.Windows.Forms.TextBox()
        Me.PLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'setDevice
        '
        Me.setDevice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.setDevice.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.setDevice.Location = New System.Drawing.Point(94, 2)
        Me.setDevice.Name = "setDevice"
        Me.setDevice.Size = New System.Drawing.Size(280, 23)
        Me.setDevice.TabIndex = 48
        '
        'ULabel
        '
        Me.ULabel.AutoSize = True
        Me.ULabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ULabel.Location = New System.Drawing.Point(0, 5)
        Me.ULabel.Name = "ULabel"
        Me.ULabel.Size = New System.Drawing.Size(63, 15)
        Me.ULabel.TabIndex = 47
        Me.ULabel.Text = "&Username:"
        '
        'setPassword
        '
        Me.setPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.setPassword.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.setPassword.Location = New System.Drawing.Point(94, 31)
        Me.setPassword.Name = "setPassword"
        Me.setPassword.Size = New System.Drawing.Size(280, 23)
        Me.setPassword.TabIndex = 50
        Me.setPassword.UseSystemPasswordChar = True
        '
        'PLabel
        '
        Me.PLabel.AutoSize = True
        Me.PLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.PLabel.Location = New System.Drawing.Point(0, 36)
        Me.PLabel.Name = "PLabel"
        Me.PLabel.Size = New System.Drawing.Size(60, 15)
        Me.PLabel.TabIndex = 49
        Me.PLabel.Text = "&Password:"
        '
        'ConfigControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.setPassword)
        Me.Controls.Add(Me.PLabel)
        Me.Controls.Add(Me.setDevice)
        Me.Controls.Add(Me.ULabel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "ConfigControl"
        Me.Size = New System.Drawing.Size(374, 89)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents setDevice As System.Windows.Forms.TextBox
    Friend WithEvents ULabel As System.Windows.Forms.Label
    Friend WithEvents setPassword As System.Windows.Forms.TextBox
    Friend WithEvents PLabel As System.Windows.Forms.Label

End Class
