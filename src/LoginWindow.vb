Option Strict On
Option Explicit On 

Imports Microsoft.VisualBasic.ControlChars

Public Class LoginWindow

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
		
	End Sub

#Region "        LoginWindow_Load()            May 25, 2001"

	''' <summary>
	''' Login and Cancel close the dialog through their DialogResult settings, so these handlers
	''' need no code to return OK or Cancel.
	''' </summary>
	Private Sub Login_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Login.Click

	End Sub

	Private Sub LoginWindow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		
	End Sub

	Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click

	End Sub

#End Region

End Class
