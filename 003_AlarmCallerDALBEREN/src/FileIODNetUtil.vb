''' <summary>
''' Deletes a file or a directory and then waits for the deletion to show. Each function polls for
''' the path to vanish, calling DoEvents so the UI stays responsive, until tmpTimeout seconds have
''' passed. A missing path returns False at once.
''' </summary>
Module FileIODNetUtil
    Public Function RemoveFile(ByVal tmpFilePath As String, Optional ByVal tmpTimeout As Long = 5) As Boolean
        If Not System.IO.File.Exists(tmpFilePath) Then
            Return False
        End If

        System.IO.File.Delete(tmpFilePath)

        Dim StartTime As Date
        Dim EndTime As Date
        Dim FileNotExist As Boolean

        StartTime = Now()
        EndTime = Now()

        FileNotExist = False
        ' DateDiff counts whole-second boundaries crossed, so the wait can be slightly shorter
        ' than tmpTimeout; with tmpTimeout 0 the loop never runs and the result is False even if
        ' the delete worked.
        Do While DateDiff(DateInterval.Second, StartTime, EndTime) < tmpTimeout
            If Not System.IO.File.Exists(tmpFilePath) Then
                FileNotExist = True
                Exit Do
            End If
            System.Windows.Forms.Application.DoEvents()
            EndTime = Now()
        Loop

        If FileNotExist Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function RemoveDir(ByVal tmpDirPath As String, Optional ByVal tmpIsRecursive As Boolean = True, Optional ByVal tmpTimeout As Long = 5) As Boolean
        If Not System.IO.Directory.Exists(tmpDirPath) Then
            Return False
        End If

        Try
            ' Only IOException is caught and reported; any other exception from Delete goes to the
            ' caller.
            System.IO.Directory.Delete(tmpDirPath, tmpIsRecursive)
        Catch ex As System.IO.IOException
            MsgBox("無法移除目錄[" & tmpDirPath & "]!" & vbCrLf & "錯誤原因:" & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error--RemoveDir()")
            Return False
        Finally

        End Try

        Dim StartTime As Date
        Dim EndTime As Date
        Dim IsDirRemove As Boolean

        StartTime = Now()
        EndTime = Now()

        IsDirRemove = False
        While DateDiff(DateInterval.Second, StartTime, EndTime) < tmpTimeout
            If Not System.IO.Directory.Exists(tmpDirPath) Then
                IsDirRemove = True
                Exit While
            End If
            System.Windows.Forms.Application.DoEvents()
            EndTime = Now()
        End While

        If IsDirRemove Then
            ' Both outcomes show a message box, so this function always interrupts the user.
            MsgBox("RemovDir OK, Time= " & CStr(DateDiff(DateInterval.Second, StartTime, EndTime)))
            Return True
        Else
            MsgBox("目錄移除失敗(" & tmpDirPath & ")")
            Return False
        End If

    End Function
End Module
