''' <summary>
''' Creates a frmExample1, calls its LoadFormObj before anything else, then shows it as a modal
''' dialog.
''' </summary>
Module Module1

#Region "Main"

    <STAThread()>
    Sub Main()

        Dim oApp As New frmExample1
        With oApp
            .LoadFormObj()
            .ShowDialog()
        End With

    End Sub

#End Region

End Module
