Module Module1

    Sub Main()

        Dim frm As New frmExample2 'create new form object
        frm.LoadFormObj() 'load the object
        ' Blocks until the window closes, so Main returns only afterward.
        frm.ShowDialog()

    End Sub

End Module
