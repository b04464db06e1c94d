Imports System.Windows.Forms
Imports Xunit

Public Class Module1Tests

    ''' <summary>
    ''' Main shows a window captioned Example1 and returns, ending the program, once it is closed.
    ''' </summary>
    <Fact>
    Public Sub MainShowsTheWindowAndEndsWhenItCloses()
        Dim caption As String = Nothing
        ' A Windows Forms timer ticks only while this thread pumps messages, so these checks run
        ' inside the loop Main runs, every 300 ms.
        Dim closer As New Timer With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    For Each shown As Form In Application.OpenForms
                                        If TypeOf shown Is frmExample1 AndAlso shown.Visible Then
                                            caption = shown.Text
                                            ' Stopped before Close so that no later tick reads
                                            ' another window's caption.
                                            closer.Stop()
                                            shown.Close()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        closer.Start()
        Module1.Main()
        ' caption stays Nothing, failing this, unless a visible window of the form was seen.
        Assert.Equal("Example1", caption)
    End Sub

End Class
