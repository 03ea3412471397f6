Partial Class LoginWindow
    Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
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
	Friend WithEvents Cancel As System.Windows.Forms.Button
	Friend WithEvents Login As System.Windows.Forms.Button
	Friend WithEvents Port As System.Windows.Forms.TextBox
	Friend WithEvents Password As System.Windows.Forms.TextBox
	Friend WithEvents UserName As System.Windows.Forms.TextBox
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents Label1 As System.Windows.Forms.Label
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.Cancel = New System.Windows.Forms.Button
		Me.Login = New System.Windows.Forms.Button
		Me.Port = New System.Windows.Forms.TextBox
		Me.Password = New System.Windows.Forms.TextBox
		Me.UserName = New System.Windows.Forms.TextBox
		Me.Label3 = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.SuspendLayout()
		'
		'Cancel
		'
		Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Cancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Cancel.Location = New System.Drawing.Point(8, 111)
		Me.Cancel.Name = "Cancel"
		Me.Cancel.Size = New System.Drawing.Size(75, 32)
		Me.Cancel.TabIndex = 15
		Me.Cancel.Text = "Cancel"
		'
		'Login
		'
		Me.Login.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.Login.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Login.Location = New System.Drawing.Point(152, 111)
		Me.Login.Name = "Login"
		Me.Login.Size = New System.Drawing.Size(75, 32)
		Me.Login.TabIndex = 14
		Me.Login.Text = "Login"
		'
		'Port
		'
		Me.Port.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Port.Location = New System.Drawing.Point(112, 79)
		Me.Port.Name = "Port"
		Me.Port.Size = New System.Drawing.Size(112, 21)
		Me.Port.TabIndex = 13
		Me.Port.Text = "7777"
		'
		'Password
		'
		Me.Password.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Password.Location = New System.Drawing.Point(112, 47)
		Me.Password.Name = "Password"
		Me.Password.Size = New System.Drawing.Size(112, 21)
		Me.Password.TabIndex = 11
		'
		'UserName
		'
		Me.UserName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.UserName.Location = New System.Drawing.Point(112, 15)
		Me.UserName.Name = "UserName"
		Me.UserName.Size = New System.Drawing.Size(112, 21)
		Me.UserName.TabIndex = 9
		'
		'Label3
		'
		Me.Label3.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.Location = New System.Drawing.Point(16, 79)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(80, 16)
		Me.Label3.TabIndex = 12
		Me.Label3.Text = "Port"
		'
		'Label2
		'
		Me.Label2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.Location = New System.Drawing.Point(16, 47)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(80, 16)
		Me.Label2.TabIndex = 10
		Me.Label2.Text = "Password"
		'
		'Label1
		'
		Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.Location = New System.Drawing.Point(16, 15)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(80, 16)
		Me.Label1.TabIndex = 8
		Me.Label1.Text = "User Name"
		'
		'LoginWindow
		'
		Me.AcceptButton = Me.Login
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.CancelButton = Me.Cancel
		Me.ClientSize = New System.Drawing.Size(234, 158)
		Me.Controls.Add(Me.Cancel)
		Me.Controls.Add(Me.Login)
		Me.Controls.Add(Me.Port)
		Me.Controls.Add(Me.Password)
		Me.Controls.Add(Me.UserName)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.Label1)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "LoginWindow"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Login To RalsaLor"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

End Class
