''' <summary>
''' Runs a request/response exchange with a serial device through an MSComm control, filters AT
''' commands, and writes debug and log files. Callers pass byte frames that start at index 1, with
''' index 1 holding a station ID and index 2 a function code. SendCommand, GetATCommandResultArray
''' and GetDeviceData open the port through OpenMSComm, append a CRC from CalcCRC, send with
''' CommWrite, collect the reply with CommRead and repeat up to the retry count. Replies are checked
''' for an error reply (function code plus 128), the station ID and a trailing CRC stored low byte
''' first. Element 0 of every buffer stays unused, so request arrays need room for the data length
''' plus 2 CRC bytes.
''' </summary>
Module CommSMSMain

    ''' <summary>
    ''' The native CRC16 takes the first byte ByRef and reads Length bytes from there; CalcCRC
    ''' passes element 1 so the calculation starts at the first data byte.
    ''' </summary>
    Public Declare Function CRC16 Lib "ACSMS.dll" (ByVal CRC As Integer, ByRef Buffer As Byte, ByVal Length As Integer) As Integer
    Public Declare Function StrToByte Lib "ACSMS.dll" (ByVal tmpString As String, ByRef aData As Byte, ByVal nData As Integer) As Integer
    ''' <summary>
    ''' The alias keeps the DLL's ByteToStr entry point under another name, so the managed wrapper
    ''' further down can use the name ByteToStr.
    ''' </summary>
    Public Declare Function ByteToStrX Lib "ACSMS.dll" Alias "ByteToStr" (ByRef aData As Byte, ByVal tmpString As String, ByVal nData As Integer) As Integer

    ''' <summary>
    ''' The close is skipped when the port is not open, so this can be called more than once.
    ''' </summary>
    Public Sub CloseMSComm(ByVal tmpMsComm As AxMSCommLib.AxMSComm)

        If tmpMsComm.PortOpen Then CloseComm(tmpMsComm)

    End Sub

    ''' <summary>
    ''' Fills aBuffer(1..lenBuffer) one byte at a time and returns how many bytes arrived. The
    ''' result can be less than lenBuffer when the line stays silent longer than TimeOut seconds.
    ''' Callers compare the count with what they expected to detect a timeout.
    ''' </summary>
    Public Function CommRead(ByVal tmpMsComm As AxMSCommLib.AxMSComm, ByRef aBuffer() As Byte, ByVal lenBuffer As Integer, ByVal TimeOut As Integer) As Integer

        Dim nRead As Integer = 0
        ' tmpDate holds the time of the last received byte and is reset for each byte. The timeout
        ' therefore measures silence, not total duration, and a slow but steady stream never times
        ' out.
        Dim tmpDate As Date = Now
        Dim tmpBuffer() As Byte

        ' With InputLen set to 1, each Input call returns at most one byte.
        tmpMsComm.InputLen = 1
        While nRead < lenBuffer
            ' DoEvents keeps the form responsive while this loop waits, but it also lets other
            ' event handlers run during the wait.
            System.Windows.Forms.Application.DoEvents()
            ' For example, with TimeOut 2 the loop gives up once DateDiff reports 3 seconds since
            ' the last byte, and the partial count is returned.
            If DateDiff(DateInterval.Second, tmpDate, Now) > TimeOut Then
                If DebugMode > 0 Then
                    MsgBox("Communication silent timeout error in receiving  data!" & vbCrLf & _
                           "Expected data length=" & lenBuffer & vbCrLf & _
                           "Received data length=" & nRead & vbCrLf & _
                           "Silent time out(sec)=" & TimeOut, MsgBoxStyle.Critical, "Silent timeout error!")
                End If
                Exit While
            End If
            ' The inner loop drains only up to lenBuffer. Any extra bytes stay in the port buffer,
            ' which the header, data and CRC reads in the functions below depend on.
            While tmpMsComm.InBufferCount > 0 And nRead < lenBuffer
                tmpMsComm.InputLen = 1
                tmpBuffer = tmpMsComm.Input
                nRead = nRead + 1
                ' nRead is incremented before the store, so the first byte lands at index 1 and
                ' index 0 is never written.
                aBuffer(nRead) = tmpBuffer(0)
                tmpDate = Now
                System.Windows.Forms.Application.DoEvents()
            End While
        End While

        CommRead = nRead

    End Function

    ''' <summary>
    ''' Sends aBuffer(1..lenBuffer) and returns False when any step raises an error. The error boxes
    ''' appear only when DebugMode is above 0.
    ''' </summary>
    Public Function CommWrite(ByRef tmpMsComm As AxMSCommLib.AxMSComm, ByRef aBuffer() As Byte, ByVal lenBuffer As Integer) As Boolean

        Dim aBuf() As Byte
        Dim i As Integer
        Dim tmpReceive As String

        ReDim aBuf(lenBuffer - 1)

        On Error GoTo Errorhandler

        ' Any pending input is read and discarded before the write, so stale bytes cannot be taken
        ' as the reply to this command.
        If tmpMsComm.InBufferCount > 0 Then
            tmpMsComm.InputLen = tmpMsComm.InBufferCount
            tmpReceive = tmpMsComm.Input
        End If
        ' Shifts the 1-based caller data into the 0-based array that the control's Output expects.
        For i = 1 To lenBuffer
            aBuf(i - 1) = aBuffer(i)
        Next
        tmpMsComm.Output = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(aBuf)
        Return True
Errorhandler:
        If DebugMode > 0 Then
            MsgBox("Unable to connect to Device." & vbCrLf & _
                   "Please check cable connection and communicaiton parameter settings.", MsgBoxStyle.Critical, "Communicaiton Error")
            MsgBox("RS-232 CommPort is failure." & vbCrLf & _
                   "ErrorObject:" & Err.Source & vbCrLf & _
                   "ErrorMessage:" & Err.Description & vbCrLf & _
                   "CommPort=" & tmpMsComm.CommPort & vbCrLf & _
                   "Settings=" & tmpMsComm.Settings, MsgBoxStyle.Critical, "CommUtil:OpenComm")
        End If
        Return False
    End Function

    Public Function OpenMSComm(ByRef tmpMsComm As AxMSCommLib.AxMSComm) As Boolean

        Dim isSuccess As Boolean = True

        ' Returns True without reopening when the port is already open; otherwise it returns the
        ' result of CommSMSUtil.OpenComm.
        If Not tmpMsComm.PortOpen Then isSuccess = CommSMSUtil.OpenComm(tmpMsComm)
        Return isSuccess

    End Function

    ''' <summary>
    ''' Sends aData(1..nData) with a CRC and expects a reply of exactly nRspData bytes, whose last
    ''' two bytes are the reply's CRC. aData must hold nData+2 elements past index 0, because the
    ''' CRC is written into it in place.
    ''' </summary>
    Public Function SendCommand(ByRef tmpMsComm As AxMSCommLib.AxMSComm, ByRef aData() As Byte, ByVal nData As Integer, ByRef aRspData() As Byte, ByVal nRspData As Integer, ByVal tmpTimeout As Integer, ByVal tmpRetry As Integer, Optional ByRef IsShowErrMsgBox As Boolean = True) As Boolean

        Dim CRC1 As Integer
        Dim CRC2 As Integer
        Dim nRead As Integer
        Dim nRetry As Integer
        Dim TimeOut As Integer
        Dim IsContinue As Boolean
        Dim IsSuccess As Boolean

        'check Open tmpMsComm before command sending
        If Not OpenMSComm(tmpMsComm) Then
            Return False
        End If

        nRetry = 0
        TimeOut = tmpTimeout
        IsSuccess = False
        IsContinue = True

        'send command
        CRC1 = CalcCRC(65535, aData, nData)
        ' The CRC is stored low byte first. For example, CRC1 = 4660 (hex 1234) gives 4660 Mod 256
        ' = 52 (hex 34) and Int(4660/256) = 18 (hex 12).
        aData(nData + 1) = CRC1 Mod 256
        aData(nData + 2) = Int(CRC1 / 256)

        'reading command response data
        While IsContinue
            System.Windows.Forms.Application.DoEvents()
            ' A failed write returns at once; it does not count as a retry.
            If Not CommWrite(tmpMsComm, aData, nData + 2) Then
                Return False
            End If

            nRead = CommRead(tmpMsComm, aRspData, nRspData, TimeOut)
            ' An error reply is 5 bytes whose function code is the sent code plus 128. Byte 3
            ' carries the device's error number.
            If nRead = 5 And aRspData(2) = (aData(2) + 128) Then    'command response error
                If DebugMode > 0 Then
                    MsgBox("Send command response error." & vbCrLf & "Command function no=" & aData(2), MsgBoxStyle.Critical, "Send Command Error")
                End If
                'check error 
                Select Case aRspData(3)
                    Case 1 : If DebugMode > 0 Then MsgBox("這是一個不合法的命令.", MsgBoxStyle.Critical, "Send Command Error")
                    Case 4 : If DebugMode > 0 Then MsgBox("這是一個不合法的命令.", MsgBoxStyle.Critical, "Send Command Error")
                    Case 160 : If DebugMode > 0 Then MsgBox("簡訊傳送等待區已滿.", MsgBoxStyle.Critical, "Send Command Error")
                    Case 161 : If DebugMode > 0 Then MsgBox("裝置記憶空間不足.", MsgBoxStyle.Critical, "Send Command Error")
                End Select
            ElseIf nRead < nRspData Then 'command response time out
                If DebugMode > 0 Then
                    MsgBox("Send command timeOut!! Incomplete response data. nWord = " & nRead & vbCrLf & _
                            "Request response data. nRspData= " & nRspData, MsgBoxStyle.Critical, "Send Command Error")
                End If
            Else
                If aData(1) = aRspData(1) Then    'station ID
                    If aData(2) = aRspData(2) Then    'function code
                        ' The CRC is computed over everything except the last two reply bytes. It
                        ' is compared with the high byte at nRspData and the low byte at
                        ' nRspData-1, matching the order used when sending.
                        CRC1 = CalcCRC(65535, aRspData, nRspData - 2)
                        CRC2 = aRspData(nRspData)
                        CRC2 = CRC2 * 256 + aRspData(nRspData - 1)
                        If CRC1 <> CRC2 Then
                            If DebugMode > 0 Then
                                MsgBox("CRC Error.", MsgBoxStyle.Critical, "Send Command Error")
                            End If
                        Else
                            IsSuccess = True
                            Exit While
                        End If
                    Else
                        If DebugMode > 0 Then
                            MsgBox("Response data with wrong function code." & vbCrLf & "Send command function code=" & aData(2) & vbCrLf & "Response data function code=" & aRspData(2), MsgBoxStyle.Critical, "Send Command Error")
                        End If
                    End If
                Else
                    If DebugMode > 0 Then
                        MsgBox("Station ID is Error.", MsgBoxStyle.Critical, "Send Command Error")
                    End If
                End If
            End If

            ' Every failure branch above falls through to here, so each attempt counts against the
            ' retry limit.
            nRetry = nRetry + 1
            If nRetry > tmpRetry Then
                IsContinue = False
            End If
        End While

        Return IsSuccess

    End Function

    ''' <summary>
    ''' Returns the CRC of Buffer(1..Length) starting from the seed CRC. Every caller passes 65535.
    ''' </summary>
    Public Function CalcCRC(ByVal CRC As Integer, ByRef Buffer() As Byte, ByVal Length As Integer) As Integer
        CalcCRC = CRC16(CRC, Buffer(1), Length)
    End Function

    ''' <summary>
    ''' Converts aData(1..nData) to text through the native routine, which writes into the pre-sized
    ''' tmpStr buffer. The string is then cut at the first NUL character.
    ''' </summary>
    Public Function ByteToStr(ByRef aData() As Byte, ByRef tmpStr As String, ByVal nData As Integer) As Integer


        tmpStr = Space(nData + 1)
        ByteToStr = ByteToStrX(aData(1), tmpStr, nData)
        ' This relies on the native routine leaving a Chr(0) in the buffer. If none is found,
        ' InStr returns 0 and Left is called with -1, which raises an error.
        tmpStr = Left(tmpStr, InStr(tmpStr, Chr(0)) - 1)

    End Function

    ''' <summary>
    ''' Reads a reply of variable length in three separate reads: a 5-byte header, optional extra
    ''' data, and a 2-byte CRC. aRspData_l returns the header plus data length, without the CRC.
    ''' aRspData needs room for that length plus 2.
    ''' </summary>
    Public Function GetATCommandResultArray(ByRef tmpMsComm As AxMSCommLib.AxMSComm, ByRef aData() As Byte, ByVal aData_l As Integer, ByRef aRspData() As Byte, ByRef aRspData_l As Integer, ByVal tmpTimeout As Integer, ByVal tmpRetry As Integer) As Boolean

        Dim CRC1 As Integer
        Dim CRC2 As Integer
        Dim i As Integer
        Dim nRead As Integer
        Dim nRetry As Integer
        Dim TimeOut As Integer
        Dim IsContinue As Boolean
        Dim IsSuccess As Boolean
        Dim IsValidData As Boolean
        Dim nSubLen As Integer
        Dim tmpStr As String
        Dim tmpSubBuffer() As Byte
        Dim IsAdditonalData As Boolean


        ReDim tmpSubBuffer(5)

        IsSuccess = False
        'check Open tmpMsComm before command sending
        If Not OpenMSComm(tmpMsComm) Then
            Return False
        End If

        'calculate CRC code
        CRC1 = CalcCRC(65535, aData, aData_l)
        aData(aData_l + 1) = CRC1 Mod 256
        aData(aData_l + 2) = Int(CRC1 / 256)

        nRetry = 0
        TimeOut = tmpTimeout
        IsValidData = False
        IsContinue = True
        IsAdditonalData = False

        'send command
        System.Windows.Forms.Application.DoEvents()

        While IsContinue
            System.Windows.Forms.Application.DoEvents()

            If Not CommWrite(tmpMsComm, aData, aData_l + 2) Then
                Return False
            End If

            'receive response header data
            ' read new command
            nSubLen = 5

            ReDim tmpSubBuffer(5)
            ' tmpSubBuffer is re-dimensioned on every attempt so each read fills a fresh buffer
            ' from index 1.
            nRead = CommRead(tmpMsComm, tmpSubBuffer, nSubLen, TimeOut)
            If nRead = 5 And tmpSubBuffer(2) = (aData(2) + 128) Then	'command response error
                If DebugMode > 0 Then
                    MsgBox("Send command response error." & vbCrLf & "Command function no=" & aData(2), MsgBoxStyle.Critical, "Send Command Error")
                End If
            ElseIf nRead < 5 Then 'command response time out
                If DebugMode > 0 Then
                    MsgBox("Send command timeOut!! Incomplete response data. nWord = " & nRead & vbCrLf & _
                            "Request response data. nRspData= " & nRead, MsgBoxStyle.Critical, "Send Command Error")
                End If
            Else
                ' On a station ID match, aRspData_l is reset to 0 and the header is copied from
                ' index 1, so each attempt overwrites the previous one.
                If tmpSubBuffer(1) = aData(1) Then	'station ID
                    aRspData_l = 0
                    For i = 1 To nSubLen
                        aRspData_l = aRspData_l + 1
                        aRspData(aRspData_l) = tmpSubBuffer(i)
                    Next
                    IsValidData = True

                    ' check if has any additonal data---
                    If tmpSubBuffer(4) > 0 Or tmpSubBuffer(5) > 0 Then

                        nSubLen = tmpSubBuffer(4) * 256 + tmpSubBuffer(5)
                        ReDim tmpSubBuffer(nSubLen)

                        nRead = CommRead(tmpMsComm, tmpSubBuffer, nSubLen, TimeOut)
                        If nRead < nSubLen Then
                            If DebugMode > 0 Then
                                MsgBox("TimeOut!! No Response Data. nWord = " & nRead, MsgBoxStyle.Critical, "Receive Command Error")
                            End If
                            IsValidData = False
                        Else
                            For i = 1 To nSubLen
                                aRspData_l = aRspData_l + 1
                                aRspData(aRspData_l) = tmpSubBuffer(i)
                            Next
                        End If
                    End If
                Else
                    If DebugMode > 0 Then
                        MsgBox("Station ID is Error.", MsgBoxStyle.Critical, "Send Command Error")
                    End If
                End If
            End If

            ' The 2 CRC bytes are read on every attempt, even after a header failure, so they are
            ' taken off the line before the command is sent again.
            nSubLen = 2
            ReDim tmpSubBuffer(2)
            nRead = CommRead(tmpMsComm, tmpSubBuffer, nSubLen, TimeOut)
            If nRead < 2 Then
                If DebugMode > 0 Then
                    MsgBox("TimeOut!! No Response Data. nWord = " & nRead, MsgBoxStyle.Critical, "Receive Command Error")
                End If
            Else
                aRspData(aRspData_l + 1) = tmpSubBuffer(1)
                aRspData(aRspData_l + 2) = tmpSubBuffer(2)

                'check CRC code
                tmpStr = Space(0)
                ' The comma-separated hex list is used only in the CRC error message.
                For i = 1 To aRspData_l
                    tmpStr = tmpStr & "," & Hex(aRspData(i))
                Next

                ' The CRC covers header plus data, aRspData(1..aRspData_l). The received value is
                ' rebuilt from the high byte at +2 and the low byte at +1.
                CRC1 = CalcCRC(65535, aRspData, aRspData_l)
                CRC2 = aRspData(aRspData_l + 2)
                CRC2 = CRC2 * 256 + aRspData(aRspData_l + 1)
                If CRC1 <> CRC2 Then
                    ' Unlike the other messages, this box appears whatever DebugMode is.
                    MsgBox("CRC is Error.CRC1=" & CRC1 & ",CRC2=" & CRC2 & "str=" & tmpStr, MsgBoxStyle.Critical, "Receive Command Error")
                Else
                    ' A matching CRC counts as success only when the header and data were read in
                    ' full.
                    If IsValidData Then
                        IsSuccess = True
                        Exit While
                    End If
                End If
            End If

            nRetry = nRetry + 1
            If nRetry > tmpRetry Then
                IsContinue = False
            End If
        End While

        Return IsSuccess

    End Function

    ''' <summary>
    ''' Rejects only the exact texts ATZ and ATE1, ignoring case. Empty or blank input returns True,
    ''' and the text is not trimmed first, so "atz " is accepted.
    ''' </summary>
    Public Function IsATCommandValid(ByRef tmpATCommand As String) As Boolean
        IsATCommandValid = True
        Dim tmpATCommand2 As String
        'check if has valid characters---
        If Len(Trim(tmpATCommand)) = 0 Then
        Else
            tmpATCommand2 = UCase(tmpATCommand)
            If tmpATCommand2 = "ATZ" OrElse tmpATCommand2 = "ATE1" Then
                IsATCommandValid = False
            Else
                IsATCommandValid = True
            End If
        End If

    End Function
    ''' <summary>
    ''' The whole array is decoded as ASCII, index 0 included. Any extra byte, such as a trailing
    ''' zero or padding, makes the text differ from ATZ or ATE1, so the command is accepted.
    ''' </summary>
    Public Function IsATCommandValid(ByRef tmpATCommandBytes() As Byte) As Boolean
        IsATCommandValid = True
        Dim tmpATCommand2 As String
        Dim tmpATCommand As String
        tmpATCommand = System.Text.Encoding.ASCII.GetString(tmpATCommandBytes)

        'check if has valid characters---
        If Len(Trim(tmpATCommand)) = 0 Then
        Else
            tmpATCommand2 = UCase(tmpATCommand)
            If tmpATCommand2 = "ATZ" OrElse tmpATCommand2 = "ATE1" Then
                IsATCommandValid = False
            Else
                IsATCommandValid = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Follows the same header, data and CRC sequence as GetATCommandResultArray. The only
    ''' difference is that the extra-data length comes from header byte 5 alone.
    ''' </summary>
    Public Function GetDeviceData(ByRef tmpMsComm As AxMSCommLib.AxMSComm, ByRef aData() As Byte, ByVal aData_l As Integer, ByRef aRspData() As Byte, ByRef aRspData_l As Integer, ByVal tmpTimeout As Integer, ByVal tmpRetry As Integer) As Boolean

        Dim i As Integer
        Dim CRC1 As Integer
        Dim CRC2 As Integer
        Dim nRead As Integer
        Dim nRetry As Integer
        Dim TimeOut As Integer
        Dim IsContinue As Boolean
        Dim IsSuccess As Boolean
        Dim IsValidData As Boolean
        Dim nSubLen As Integer
        Dim tmpStr As String
        Dim tmpSubBuffer() As Byte
        Dim IsAdditonalData As Boolean

        ReDim tmpSubBuffer(5)

        IsSuccess = False
        'check Open tmpMsComm before command sending
        If Not OpenMSComm(tmpMsComm) Then
            Return False
        End If

        'calculate CRC code
        CRC1 = CalcCRC(65535, aData, aData_l)
        aData(aData_l + 1) = CRC1 Mod 256
        aData(aData_l + 2) = Int(CRC1 / 256)

        nRetry = 0
        TimeOut = tmpTimeout
        IsValidData = False
        IsContinue = True
        IsAdditonalData = False

        'send command
        While IsContinue
            System.Windows.Forms.Application.DoEvents()
            If Not CommWrite(tmpMsComm, aData, aData_l + 2) Then
                Return False
            End If
            'receive response header data
            ' read new command
            nSubLen = 5
            ReDim tmpSubBuffer(5)
            nRead = CommRead(tmpMsComm, tmpSubBuffer, nSubLen, TimeOut)
            If nRead = 5 And tmpSubBuffer(2) = (aData(2) + 128) Then	'command response error
                If DebugMode > 0 Then
                    MsgBox("Send command response error." & vbCrLf & "Command function no=" & aData(2), MsgBoxStyle.Critical, "Send Command Error")
                End If
            ElseIf nRead < 5 Then 'command response time out
                If DebugMode > 0 Then
                    MsgBox("Send command timeOut!! Incomplete response data. nWord = " & nRead & vbCrLf & _
                           "Request response data. nRspData= " & nRead, MsgBoxStyle.Critical, "Send Command Error")
                End If
            Else
                If tmpSubBuffer(1) = aData(1) Then	'station ID
                    aRspData_l = 0
                    For i = 1 To nSubLen
                        aRspData_l = aRspData_l + 1
                        aRspData(aRspData_l) = tmpSubBuffer(i)
                    Next
                    IsValidData = True

                    ' check if has any additonal data---
                    If tmpSubBuffer(5) > 0 Then

                        nSubLen = tmpSubBuffer(5)
                        ReDim tmpSubBuffer(nSubLen)

                        nRead = CommRead(tmpMsComm, tmpSubBuffer, nSubLen, TimeOut)

                        If nRead < nSubLen Then
                            If DebugMode > 0 Then
                                MsgBox("TimeOut!! No Response Data. nWord = " & nRead, MsgBoxStyle.Critical, "Receive Command Error")
                            End If
                            IsValidData = False
                        Else
                            For i = 1 To nSubLen
                                aRspData_l = aRspData_l + 1
                                aRspData(aRspData_l) = tmpSubBuffer(i)
                            Next
                        End If
                    End If
                Else
                    If DebugMode > 0 Then
                        MsgBox("Station ID is Error.", MsgBoxStyle.Critical, "Send Command Error")
                    End If
                End If
            End If

            nSubLen = 2
            ReDim tmpSubBuffer(2)
            nRead = CommRead(tmpMsComm, tmpSubBuffer, nSubLen, TimeOut)
            If nRead < 2 Then
                If DebugMode > 0 Then
                    MsgBox("TimeOut!! No Response Data. nWord = " & nRead, MsgBoxStyle.Critical, "Receive Command Error")
                End If
            Else
                aRspData(aRspData_l + 1) = tmpSubBuffer(1)
                aRspData(aRspData_l + 2) = tmpSubBuffer(2)

                'check CRC code
                tmpStr = Space(0)
                For i = 1 To aRspData_l
                    tmpStr = tmpStr & "," & Hex(aRspData(i))
                Next

                CRC1 = CalcCRC(65535, aRspData, aRspData_l)
                CRC2 = aRspData(aRspData_l + 2)
                CRC2 = CRC2 * 256 + aRspData(aRspData_l + 1)
                If CRC1 <> CRC2 Then
                    MsgBox("CRC is Error.CRC1=" & CRC1 & ",CRC2=" & CRC2 & "str=" & tmpStr, MsgBoxStyle.Critical, "Receive Command Error")
                Else
                    If IsValidData Then
                        IsSuccess = True
                        Exit While
                    End If
                End If
            End If

            nRetry = nRetry + 1
            If nRetry > tmpRetry Then
                IsContinue = False
            End If
        End While

        Return IsSuccess

    End Function
    ''' <summary>
    ''' Sets the shared gDebug.dbgFilePath to dbg.log in the parent of the application folder and
    ''' creates an empty file when none exists. For example, an application in C:\App\bin uses
    ''' C:\App\dbg.log.
    ''' </summary>
    Public Sub PrepareDbgFile()

        Dim gFso As New Scripting.FileSystemObject
        Dim appParentPath As String = gFso.GetAbsolutePathName(My.Application.Info.DirectoryPath)
        gDebug.dbgFilePath = gFso.GetParentFolderName(appParentPath) & "\dbg.log"
        If Not System.IO.File.Exists(gDebug.dbgFilePath) Then
            Dim fileStream As Scripting.TextStream = gFso.CreateTextFile(gDebug.dbgFilePath)
            fileStream.Close()
        End If

    End Sub
    ''' <summary>
    ''' Appends one multi-line record of the gDebug fields, only while gDebug.IsDebugMode is set.
    ''' The SMS counters and position are included only when IsReadSMS is True.
    ''' </summary>
    Public Sub SaveDebugInfo2(Optional ByRef IsReadSMS As Boolean = False)
        Dim gFso As New Scripting.FileSystemObject()
        If Not gDebug.IsDebugMode Then
            Return
        End If
        Dim strDebug As String
        strDebug = "ATCommand=" & gDebug.ATCommand & vbCrLf
        strDebug = strDebug & "UnicodeString =" & gDebug.mySrcUnicodeString & vbCrLf
        If IsReadSMS Then
            strDebug = strDebug & "TotalSMSCount=" & gDebug.TotalSMSCount & ", CurSMSCount=" & gDebug.curSMSCount & ", Position =" & gDebug.iPosition & vbCrLf
        End If
        strDebug = strDebug & "RetryCount=" & gDebug.RetryCount
        ' The path is recomputed and the file created if missing before it is opened for
        ' appending.
        PrepareDbgFile()
        Dim fileStream As Scripting.TextStream = gFso.OpenTextFile(gDebug.dbgFilePath, Scripting.IOMode.ForAppending)
        fileStream.WriteLine(strDebug)
        fileStream.Close()

    End Sub
    ''' <summary>
    ''' Appends tmpLogString plus CRLF to gBasicSettings.LogFilePath, unless logging is disabled.
    ''' Missing folders and the file are created first.
    ''' </summary>
    Public Sub Log2File(ByVal tmpLogString As String)
        Dim gFso As New Scripting.FileSystemObject()
        If gBasicSettings.IsDisableLogFile Then Return
        Dim tmplogFileName As String = gBasicSettings.LogFilePath
        Dim existingLogFolder As String = gFso.GetParentFolderName(gBasicSettings.LogFilePath)
        ' A bare file name has an empty parent folder, so no directory is created and the file is
        ' resolved against the current directory.
        If Len(existingLogFolder) > 0 AndAlso System.IO.Directory.Exists(existingLogFolder) = False Then
            System.IO.Directory.CreateDirectory(existingLogFolder)
        End If
        If Not System.IO.File.Exists(tmplogFileName) Then
            Dim fileStream As Scripting.TextStream = gFso.CreateTextFile(tmplogFileName)
            fileStream.Close()
        End If
        Dim fileOutputStream As Scripting.TextStream = gFso.OpenTextFile(tmplogFileName, Scripting.IOMode.ForAppending)
        fileOutputStream.Write(tmpLogString & vbCrLf)
        fileOutputStream.Close()

    End Sub
End Module
