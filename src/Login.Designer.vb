<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Login
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.UsernameBox = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PasswordBox = New System.Windows.Forms.TextBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelLoginButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Text = "Username:"
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 20)
        Me.Label1.TabIndex = 0
        '
        'UsernameBox
        '
        Me.UsernameBox.Location = New System.Drawing.Point(100, 12)
        Me.UsernameBox.Name = "UsernameBox"
        Me.UsernameBox.Size = New System.Drawing.Size(220, 23)
        Me.UsernameBox.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.Text = "Password:"
        Me.Label2.Location = New System.Drawing.Point(12, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 20)
        Me.Label2.TabIndex = 2
        '
        'PasswordBox
        '
        Me.PasswordBox.UseSystemPasswordChar = True
        Me.PasswordBox.Location = New System.Drawing.Point(100, 45)
        Me.PasswordBox.Name = "PasswordBox"
        Me.PasswordBox.Size = New System.Drawing.Size(220, 23)
        Me.PasswordBox.TabIndex = 3
        '
        'OKButton
        '
        Me.OKButton.Text = "OK"
        Me.OKButton.Location = New System.Drawing.Point(164, 82)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(75, 27)
        Me.OKButton.TabIndex = 4
        '
        'CancelLoginButton
        '
        Me.CancelLoginButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelLoginButton.Text = "Cancel"
        Me.CancelLoginButton.Location = New System.Drawing.Point(245, 82)
        Me.CancelLoginButton.Name = "CancelLoginButton"
        Me.CancelLoginButton.Size = New System.Drawing.Size(75, 27)
        Me.CancelLoginButton.TabIndex = 5
        '
        'Login
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(332, 121)
        Me.Controls.Add(Me.CancelLoginButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.PasswordBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.UsernameBox)
        Me.Controls.Add(Me.Label1)
        Me.AcceptButton = Me.OKButton
        Me.CancelButton = Me.CancelLoginButton
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Login"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Login"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents UsernameBox As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents CancelLoginButton As System.Windows.Forms.Button
End Class
