Partial Class frmExample2
	''' <summary>
	''' Loads the form's objects before it is shown: the window and its caption.
	''' </summary>
	Public Sub LoadFormObj()
		Me.Text = "Example2"
	End Sub
End Class
