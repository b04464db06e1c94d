Partial Class frmExample1
	''' <summary>
	''' Loads the form's objects before it is shown: the window and its caption.
	''' </summary>
	Public Sub LoadFormObj()
		Me.Text = "Example1"
	End Sub
End Class
