Partial Class frmCommSMSLib
	''' <summary>
	''' Builds the MSComm control and a disabled one-minute send timer.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
End Class
