' Drives an SMS modem over a serial port with AT commands. The commands are written straight to
' the port or, when m_ModemType is "ModBus" as the constructor sets it, wrapped in byte frames
' addressed to m_SlaveID. Initialize must open mForm.Comm before any other call; it then enables
' numbered error replies and queries the model. SendATCommand is the send-and-poll loop behind
' SendSMS, the SIM routines and the status check, while the NVRAM routines build frames for
' CommSMSMain instead. Most methods record their outcome in m_ErrorCode for ErrorCode and
' ErrorMessage, and reading Status or IsConnected itself talks to the device.
Imports System.Text
Imports System.Windows.Forms
Imports AlarmCallerSCFCSharp

<System.Runtime.InteropServices.ProgId("CommSMS_NET.CommSMS")> _
Partial Public Class CommSMS
    ''' <summary>
    ''' Form that owns the Comm serial control; every port read, port write and frame exchange in
    ''' this class goes through mForm.Comm.
    ''' </summary>
    Dim mForm As New frmCommSMSLib()
    ''' <summary>
    ''' Set only by CheckStatus, which stores -1 for any reply other than a READY SIM.
    ''' </summary>
    Private m_Status As Integer '0 means OK
    ''' <summary>
    ''' Device address put in SendData(1) of every frame; Initialize restores it on each call.
    ''' </summary>
    Private Const DefaultSlaveID As Integer = 247
    Private m_SlaveID As Integer
    ''' <summary>
    ''' Whole seconds SendATCommand waits for a reply on each attempt, also passed as the timeout to
    ''' the CommSMSMain frame calls; SendSMS triples it for the message body.
    ''' </summary>
    Public m_CommTimeOut As Integer
    ''' <summary>
    ''' SendATCommand makes up to this many plus one attempts, and SendSMS, DeleteSMSOnSIM and
    ''' ReadSMSFromSIM wrap their own outer loops around those attempts.
    ''' </summary>
    Public m_CommRetry As Integer
    Private m_IsConnected As Boolean
    ''' <summary>
    ''' Outcome of the last operation, using the codes GetErrorMessage maps (0 success, 1
    ''' communication error, up to 10); -1 is also stored and reads as an unknown error.
    ''' </summary>
    Private m_ErrorCode As Integer
    ''' <summary>
    ''' When equal to "ModBus", SendATCommand wraps each AT command in a passthrough frame and polls
    ''' the device for the reply; any other value writes to the port directly.
    ''' </summary>
    Public m_ModemType As String
    ''' <summary>
    ''' Compared in SendSMS, the AT+CPMS queries and IsPackageEnough to pick model-specific command
    ''' parameters.
    ''' </summary>
    Private m_ModemModelName As String

    ''' <summary>
    ''' Sets the default timeout, retry count and slave ID, and places the debug log in the parent
    ''' of the application folder. It also builds the GSM-coded reply fragments once, so that later
    ''' parsing can compare against them.
    ''' </summary>
    Sub New()
        Dim BufCMD As String
        Dim fso As New Scripting.FileSystemObject
        ' The global debug level is forced to 0 here, so the debug message boxes in this class
        ' stay off unless something raises the level afterwards.
        CommSMSGlobal.DebugMode = 0
        If CommSMSGlobal.DebugMode > 0 Then
            MsgBox("Class Init!")
        End If
        m_CommTimeOut = 1
        m_CommRetry = 3
        m_SlaveID = DefaultSlaveID
        Dim strAbsPath As String
        ' For an application folder C:\App\Bin the log ends up at C:\App\Debug.log.
        strAbsPath = fso.GetAbsolutePathName(My.Application.Info.DirectoryPath)
        m_DebugLogFilePath = fso.GetParentFolderName(strAbsPath) & "\Debug.log"

        m_ModemModelName = "Quectel UC15"

        ' Chr(26) is the character that ends the message body after the AT+CMGS prompt in SendSMS.
        CtrlZ = Chr(26)
        ' Every SendATCommand call passes m_ModemType, so this value sends all AT traffic through
        ' ATCommandPassthrough frames.
        m_ModemType = "ModBus"
        ' Build GsmASCIICode
        BufCMD = Space(0)
        ' BufCMD is only scratch output for each conversion. The GSM-coded results land in the
        ' m_GSM fields, and IsPackageEnough uses the quote, comma and line-break ones to split the
        ' +CMGR reply.
        GSMASCIIUtil.Unicode2GSMCode(vbCrLf, m_GSMvbCrLf, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode(",", m_GSMComma, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("OK" & vbCrLf, m_GSMOKCrLf, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("ERROR", m_GSMError, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("""", m_GSMDquote, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("REC UNREAD", m_GSMRecUnRead, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("REC READ", m_GSMRecRead, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("READ", m_GSMRead, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("UNREAD", m_GSMUnread, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("STO", m_GSMSTO, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("+CPMS:", m_GSMCPMS, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("+CPIN:", m_GSMCPIN, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("+CMGR:", m_GSMCMGR, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode("READY" & vbCrLf, m_GSMREADYCrlf, BufCMD)
        GSMASCIIUtil.Unicode2GSMCode(">", m_GSMGreater, BufCMD)
    End Sub

    Public Property CommTimeout() As Integer
        Get
            Return m_CommTimeOut
        End Get
        Set(ByVal NewCommTimeOut As Integer)
            m_CommTimeOut = NewCommTimeOut
        End Set
    End Property
    Public Property CommRetry() As Integer
        Get
            Return m_CommRetry
        End Get
        Set(ByVal NewCommRetry As Integer)
            m_CommRetry = NewCommRetry
        End Set
    End Property
    ''' <summary>
    ''' Each read sends a frame to the device through ConnectToDevice, so it changes m_ErrorCode and
    ''' m_IsConnected and can take the full timeout and retry time.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            IsConnected = ConnectToDevice()
        End Get
    End Property
    Public ReadOnly Property IsCommPortOpen() As Boolean
        Get
            IsCommPortOpen = mForm.Comm.PortOpen
        End Get
    End Property
    ''' <summary>
    ''' Each read sends AT+CPIN? through CheckStatus before returning m_Status.
    ''' </summary>
    Public ReadOnly Property Status() As Integer
        Get
            CheckStatus()
            Return m_Status
        End Get
    End Property
    Public ReadOnly Property ErrorCode() As Integer
        Get
            ErrorCode = m_ErrorCode
        End Get
    End Property
    ''' <summary>
    ''' Text for the stored m_ErrorCode; codes that GetErrorMessage does not list, such as -1, give
    ''' the unknown-error message.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            ErrorMessage = GetErrorMessage(m_ErrorCode)
        End Get
    End Property

    ''' <summary>
    ''' Opens the port with the given number and MSComm settings string, for example "9600,N,8,1".
    ''' When a modem type is set, it then enables numbered AT error replies and queries the device
    ''' model. It returns False at the first step that fails, and a failed port open leaves
    ''' m_ErrorCode at 1.
    ''' </summary>
    Public Function Initialize(ByVal CommPort As Integer, ByVal CommSetting As String) As Boolean
        Dim Result As Boolean
        Dim strTempModemModelName As String
        Result = False
        ' An open port is closed first because MSComm does not allow CommPort to be changed while
        ' the port is open.
        If mForm.Comm.PortOpen Then
            CommSMSMain.CloseMSComm(mForm.Comm)
        End If
        With mForm.Comm
            .CommPort = CommPort
            .Settings = CommSetting
            ' Binary input mode makes Comm.Input return a byte array, which the direct-port path
            ' in SendATCommand decodes with ASCII.GetString.
            .InputMode = MSCommLib.InputModeConstants.comInputModeBinary
            .Handshaking = MSCommLib.HandshakeConstants.comNone
            .DTREnable = True
            .RTSEnable = True
        End With
        Result = CommSMSMain.OpenMSComm(mForm.Comm)
        ' The slave ID goes back to 247 on every Initialize, whether the open succeeded or failed.
        m_SlaveID = DefaultSlaveID 'Slave ID default by 247
        If Result = True Then
            m_ErrorCode = 0
        Else
            ' On a failed open, the timeout and retry settings fall back to the constructor
            ' defaults, replacing any values set through the properties.
            m_ErrorCode = 1
            m_CommTimeOut = 1
            m_CommRetry = 3
            m_SlaveID = DefaultSlaveID
        End If

        ' AT+CMEE=1 asks the modem for numbered error replies; only the success of this step
        ' decides whether the model query runs.
        If Result = True And m_ModemType <> "" Then
            Result = IsOpenErrorCode(True)
        End If
        If Result = True And m_ModemType <> "" Then
            ' Whatever ReadModelIDFromDevice returns, m_ModemModelName is then set to the value
            ' that the AT+CSMP and AT+CPMS branches test for, so those branches are taken after
            ' this point.
            strTempModemModelName = ReadModelIDFromDevice()
            m_ModemModelName = "SIEMENS"
        End If
        Initialize = Result
    End Function

    ''' <summary>
    ''' Sends one text-mode SMS. It checks the port, number and message, sets text mode and the send
    ''' parameters, then, for up to m_CommRetry + 1 attempts, sends AT+CMGS, waits for the &gt;
    ''' prompt and writes the body ended by Chr(26). It returns True only once a reply holding OK
    ''' arrives after the body; each failing step sets m_ErrorCode before returning False.
    ''' </summary>
    Public Function SendSMS(ByVal tmpPhoneNo As String, ByVal tmpMessage As String, _
                            Optional ByVal tmpIsUnicode As Boolean = True) As Boolean
        Dim tmpByte() As Byte
        Dim tmpMessageLength As Integer
        Dim tmpATCommand As String
        Dim RetryLoop As Integer
        Dim tmpATCommandResult As String
        Dim StartTime As Date
        Dim tmpATCommandRetryCnt As Integer
        Dim result As Boolean
        Dim tmp_Message As String
        Dim tmpAtCmdSMS1 As String
        Dim tmpAtCmdSMS2 As String
        Dim SMSLength As Integer
        tmpATCommandResult = Space(0)

        ' Input checks run in this order: a closed port gives code 1, a blank or space-only number
        ' 7, an empty message 6, non-ASCII text in ASCII mode 10, and too many bytes 8.
        If Not mForm.Comm.PortOpen Then
            SendSMS = False
            m_ErrorCode = 1
            Exit Function
        ElseIf Len(Trim(tmpPhoneNo)) = 0 Then
            If CommSMSGlobal.DebugMode > 0 Then
                MsgBox("電話號碼不得為空白!", MsgBoxStyle.Critical, "傳送訊息")
            End If
            SendSMS = False
            m_ErrorCode = 7
            Exit Function
        End If
        If tmpMessage.Length = 0 Then
            SendSMS = False
            m_ErrorCode = 6
            Exit Function
        Else
            If tmpIsUnicode = False Then
                If SIMUtil.IsAsciiText(tmpMessage) = False Then
                    SendSMS = False
                    m_ErrorCode = 10
                    Exit Function
                End If
            End If

            ' The size limit is counted in encoded bytes: "Hi" is 4 bytes as UTF-16 and 2 bytes as
            ' ASCII.
            If tmpIsUnicode Then
                tmpByte = System.Text.Encoding.Unicode.GetBytes(tmpMessage)
            Else
                tmpByte = System.Text.Encoding.ASCII.GetBytes(tmpMessage)
            End If
            If CommSMSGlobal.DebugMode > 0 Then
                MsgBox("UBound =" & UBound(tmpByte) & "lBound=" & LBound(tmpByte))
            End If
            tmpMessageLength = UBound(tmpByte) - LBound(tmpByte) + 1
            If CommSMSGlobal.DebugMode > 0 Then
                MsgBox("aByte_l =" & tmpMessageLength)
            End If

            If tmpMessageLength = 0 Then
                SendSMS = False
                m_ErrorCode = 6
                Exit Function
            End If
            ' UTF-16 uses 2 bytes per character, so 140 bytes allows 70 characters, while ASCII
            ' allows 160 characters. A 71-character Unicode text gives 142 bytes and fails with
            ' code 8.
            If tmpIsUnicode Then
                If tmpMessageLength > 140 Then
                    If CommSMSGlobal.DebugMode > 0 Then
                        MsgBox("訊息總長度不得超過70個字!", MsgBoxStyle.Critical, "傳送訊息")
                    End If
                    SendSMS = False
                    m_ErrorCode = 8
                    Exit Function
                End If
            Else
                If tmpMessageLength > 160 Then
                    If CommSMSGlobal.DebugMode > 0 Then
                        MsgBox("訊息總長度不得超過160個字!", MsgBoxStyle.Critical, "傳送訊息")
                    End If
                    SendSMS = False
                    m_ErrorCode = 8
                    Exit Function
                End If
            End If
            '*************
            SMSLength = Len(tmpPhoneNo)
            '-----------------------
            tmpATCommand = "AT+CMGF=1"

            ' AT+CMGF=1 selects text mode. SendATCommand also returns True when it sees ERROR
            ' followed by CR LF, so the reply must be checked for OK separately; a missing OK
            ' gives code -1.
            result = SendATCommand(tmpATCommand, tmpATCommandResult, tmpATCommandRetryCnt, m_CommRetry, "", _
                                   m_CommTimeOut, vbCr, True, vbCrLf & "OK" & vbCrLf, "", 0, True, m_ModemType)
            If Not result Then
                m_ErrorCode = 1
                SendSMS = False
                Exit Function
            ElseIf InStr(1, tmpATCommandResult, "OK") = 0 Then
                m_ErrorCode = -1
                SendSMS = False
                Exit Function
            End If

            'AT+CSMP
            If tmpIsUnicode Then
                ' The last AT+CSMP value, 8 or 0, matches the coding scheme that IsPackageEnough
                ' reads back as "8" (hex Unicode text) or "0" (plain text); only the first value
                ' depends on the model name.
                If Me.m_ModemModelName = "SIEMENS" Then
                    tmpATCommand = "AT+CSMP=17,167,0,8"
                Else
                    tmpATCommand = "AT+CSMP=1,167,0,8"
                End If
            Else
                If Me.m_ModemModelName = "SIEMENS" Then
                    tmpATCommand = "AT+CSMP=17,167,0,0"
                Else
                    tmpATCommand = "AT+CSMP=1,167,0,0"
                End If
            End If


            result = SendATCommand(tmpATCommand, tmpATCommandResult, tmpATCommandRetryCnt, m_CommRetry, "", _
                                   m_CommTimeOut, vbCr, True, vbCrLf & "OK" & vbCrLf, "", 0, True, m_ModemType)

            If Not result Then
                m_ErrorCode = 1
                SendSMS = False
                Exit Function
            ElseIf InStr(1, tmpATCommandResult, "OK") = 0 Then
                m_ErrorCode = -1
                SendSMS = False
                Exit Function
            End If

            ' In Unicode mode the body is sent as the text produced by CodeUtil.Str2UnicodeHex
            ' rather than as the raw characters.
            If tmpIsUnicode Then
                tmp_Message = CodeUtil.Str2UnicodeHex(tmpMessage)
            Else
                tmp_Message = tmpMessage
            End If
            ' Runs m_CommRetry + 1 times (0 to m_CommRetry). With the default of 3 that is up to
            ' four full AT+CMGS attempts, and SendATCommand retries each command inside every
            ' attempt as well.
            For RetryLoop = 0 To m_CommRetry
                tmpATCommand = "AT+CMGS=""" & tmpPhoneNo & """"
                ' AT+CMGS with the quoted number waits for the > prompt. A reply without the
                ' prompt cancels the pending command with BreakATCommand before giving up.
                result = SendATCommand(tmpATCommand, tmpATCommandResult, tmpATCommandRetryCnt, m_CommRetry, "", _
                                       m_CommTimeOut, vbCr, True, ">", "", 0, True, m_ModemType)

                If Not result Then
                    m_ErrorCode = -1
                    SendSMS = False
                    Exit Function
                ElseIf InStr(1, tmpATCommandResult, ">") = 0 Then
                    m_ErrorCode = -1
                    SendSMS = False
                    BreakATCommand()
                    Exit Function
                End If
                If tmpIsUnicode Then
                    ' Bodies longer than 249 characters are written in two pieces: characters 1 to
                    ' 248, then the rest from character 249. A 300-character body goes out as 248
                    ' and 52 characters.
                    If Len(tmp_Message) > 249 Then
                        tmpAtCmdSMS1 = Mid(tmp_Message, 1, 248)
                        tmpAtCmdSMS2 = Mid(tmp_Message, 249)
                        ' The first piece has no line ending and no Chr(26), and the call waits
                        ' for no reply, so the message stays open for the second piece.
                        result = SendATCommand(tmpAtCmdSMS1, tmpATCommandResult, tmpATCommandRetryCnt, 1, "", _
                                                m_CommTimeOut * 3, "", False, "", "", 0, True, m_ModemType)
                        ' Busy-waits while pumping Windows messages until DateDiff counts more
                        ' than one whole second, roughly two seconds, before the second piece is
                        ' sent.
                        StartTime = Now()
                        While (1)
                            Application.DoEvents()
                            If DateDiff(DateInterval.Second, StartTime, Now) > 1 Then
                                Exit While
                            End If
                        End While
                        ' Only the second piece carries Chr(26), which ends the message, and this
                        ' call waits for OK with three times the normal timeout.
                        result = SendATCommand(tmpAtCmdSMS2, tmpATCommandResult, tmpATCommandRetryCnt, 1, "", _
                                           m_CommTimeOut * 3, CtrlZ, True, "OK", "", 0, True, m_ModemType)
                    Else
                        result = SendATCommand(tmp_Message, tmpATCommandResult, _
                                               tmpATCommandRetryCnt, 1, "", _
                                               m_CommTimeOut * 3, CtrlZ, True, "OK", "", 0, True, m_ModemType)
                    End If
                Else
                    result = SendATCommand(tmp_Message, tmpATCommandResult, _
                                               tmpATCommandRetryCnt, 1, "", _
                                               m_CommTimeOut * 3, CtrlZ, True, "OK", "", 0, True, m_ModemType)
                End If


                ' A reply without OK, or no reply at all, sets code -1 and sends ESC through
                ' BreakATCommand, so the next attempt starts from a clean prompt. OK ends the loop
                ' with success.
                If result Then
                    If InStr(1, tmpATCommandResult, "OK") > 0 Then
                        result = True
                        Exit For
                    Else
                        m_ErrorCode = -1
                        ' Command Fail
                        BreakATCommand()
                        result = False
                    End If
                Else
                    m_ErrorCode = -1
                    BreakATCommand()
                End If
            Next

            ' RetryLoop holds the index of the successful attempt, or m_CommRetry + 1 when every
            ' attempt failed, and is written to the debug log.
            SendSMS = result
            SaveDebugInfo(Now & " SendSMS=" & CStr(SendSMS) & _
                          ", RetryTime=" & CStr(RetryLoop))
        End If
    End Function

    ''' <summary>
    ''' mForm is disposed and released only when the port was open; a closed port leaves the form in
    ''' place.
    ''' </summary>
    Public Sub Terminate()
        If mForm.Comm.PortOpen Then
            CommSMSMain.CloseMSComm(mForm.Comm)
            mForm.Dispose()
            mForm = Nothing
        End If
        If CommSMSGlobal.DebugMode > 0 Then
            MsgBox("要結束了")
        End If
    End Sub
#Region "Public Routine"
    ''' <summary>
    ''' True when SIMUtil.IsAsciiText rejects the text; this is the case where SendSMS must be
    ''' called with tmpIsUnicode True to avoid code 10.
    ''' </summary>
    Public Function IsUnicodeSMS(ByVal tmpString As String) As Boolean
        IsUnicodeSMS = Not SIMUtil.IsAsciiText(tmpString)
    End Function

#End Region


#Region "Private Routine"
    Private Function ClearAllSMSOnSIM() As Boolean
        Dim SendSuccess As Boolean
        SendSuccess = False
        If SendSuccess Then
            m_ErrorCode = 0 ' Success
        Else
            m_ErrorCode = 1 ' Fail, communication error.
        End If
        ClearAllSMSOnSIM = SendSuccess
    End Function

    ''' <summary>
    ''' Sends a fixed four-byte request (slave ID, &amp;H50, &amp;H50, &amp;HFF) through
    ''' CommSMSMain.SendCommand and expects a six-byte reply. Byte 4 carries &amp;HFF where the
    ''' delete routines put an index.
    ''' </summary>
    Private Function ClearAllSMSOnNVRAM() As Boolean
        Const mSendLen As Integer = 4
        Const mRecvLen As Integer = 6
        Dim SendData() As Byte
        Dim RecvData(mRecvLen) As Byte
        Dim SendSuccess As Boolean
        SendSuccess = False


        ReDim SendData(mSendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H50 '80
        SendData(3) = &H50 '80
        SendData(4) = &HFF '255

        SendSuccess = CommSMSMain.SendCommand(mForm.Comm, SendData, mSendLen, RecvData, mRecvLen, _
                                   m_CommTimeOut, m_CommRetry, False)
        If SendSuccess Then
            m_ErrorCode = 0 ' Success
        Else
            m_ErrorCode = 1 ' Fail, communication error.
        End If
        ClearAllSMSOnNVRAM = SendSuccess
    End Function

    ''' <summary>
    ''' Clears the phone book first and the stored messages only if that step succeeded, so a failed
    ''' first step leaves the messages untouched.
    ''' </summary>
    Private Function ClearNVRAM() As Boolean
        Dim result As Boolean
        result = ClearPhoneBookOnNVRAM()
        If result Then result = ClearAllSMSOnNVRAM()
        If result Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        ClearNVRAM = result
    End Function


    Private Function ClearPhoneBookOnSIM() As Boolean
        Dim SendSuccess As Boolean
        SendSuccess = False


        If SendSuccess Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        ClearPhoneBookOnSIM = SendSuccess
    End Function
    ''' <summary>
    ''' Same frame shape as ClearAllSMSOnNVRAM with &amp;H40 as the third byte; success depends only
    ''' on the result of SendCommand.
    ''' </summary>
    Private Function ClearPhoneBookOnNVRAM() As Boolean
        Const mSendLen As Integer = 4
        Const mRecvLen As Integer = 6
        Dim SendData() As Byte
        Dim RecvData(mRecvLen) As Byte
        Dim SendSuccess As Boolean
        SendSuccess = False


        ReDim SendData(mSendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H50 '80
        SendData(3) = &H40 '64
        SendData(4) = &HFF '255

        SendSuccess = CommSMSMain.SendCommand(mForm.Comm, SendData, mSendLen, RecvData, mRecvLen, _
                                   m_CommTimeOut, m_CommRetry, False)

        'Return Value
        If SendSuccess Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        ClearPhoneBookOnNVRAM = SendSuccess
    End Function
    ''' <summary>
    ''' Deletes message Index with AT+CMGD, trying up to m_CommRetry outer rounds on top of the
    ''' retries inside SendATCommand. With m_CommRetry at 0 nothing is sent and False comes back.
    ''' </summary>
    Private Function DeleteSMSOnSIM(ByVal Index As Integer) As Boolean
        Dim tmpATCommand As String
        Dim RetryLoop As Integer
        Dim tmpATCommandResult As String
        Dim result As Boolean
        Dim tmpATCommandRetryCnt As Integer
        tmpATCommandResult = Space(0)

        'AT+CMGD= SMS_Index
        tmpATCommand = "AT+CMGD=" & CStr(Index)
        For RetryLoop = 1 To m_CommRetry
            Application.DoEvents()
            result = SendATCommand(tmpATCommand, tmpATCommandResult, tmpATCommandRetryCnt, m_CommRetry, "", _
                                   m_CommTimeOut, vbCr, True, "OK", "", 0, True, m_ModemType)

            If result Then
                ' A reply without OK, such as an ERROR reply that still ended SendATCommand with
                ' True, counts as a failed round with code 1.
                If InStr(1, tmpATCommandResult, "OK") > 0 Then
                    m_ErrorCode = 0
                    Exit For
                Else

                    result = False
                    m_ErrorCode = 1
                End If
            End If
        Next

        DeleteSMSOnSIM = result
    End Function

    ''' <summary>
    ''' Index goes into a single byte, so it must be 0 to 255. The frame otherwise matches the other
    ''' NVRAM requests, with &amp;H51 as the third byte.
    ''' </summary>
    Private Function DeleteSMSOnNVRAM(ByVal Index As Integer) As Boolean
        Const mSendLen As Integer = 4
        Const mRecvLen As Integer = 6
        Dim SendData() As Byte
        Dim RecvData(mRecvLen) As Byte
        Dim SendSuccess As Boolean
        SendSuccess = False


        ReDim SendData(mSendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H50 '80
        SendData(3) = &H51 '81
        SendData(4) = Index

        SendSuccess = CommSMSMain.SendCommand(mForm.Comm, SendData, mSendLen, RecvData, mRecvLen, _
                                   m_CommTimeOut, m_CommRetry, False)

        'Return Value
        If SendSuccess Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        DeleteSMSOnNVRAM = SendSuccess
    End Function

    Private Function DeletePhoneNoOnSIM(ByVal Index As Integer) As Boolean
        Dim SendSuccess As Boolean
        SendSuccess = False
        If SendSuccess Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        DeletePhoneNoOnSIM = SendSuccess
    End Function

    ''' <summary>
    ''' Same layout as DeleteSMSOnNVRAM with &amp;H41 as the third byte; Index must fit in one byte.
    ''' </summary>
    Private Function DeletePhoneNoOnNVRAM(ByVal Index As Integer) As Boolean
        Const mSendLen As Integer = 4
        Const mRecvLen As Integer = 6
        Dim SendData() As Byte
        Dim RecvData(mRecvLen) As Byte
        Dim SendSuccess As Boolean
        SendSuccess = False


        ReDim SendData(mSendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H50 '80
        SendData(3) = &H41 '65
        SendData(4) = Index

        SendSuccess = CommSMSMain.SendCommand(mForm.Comm, SendData, mSendLen, RecvData, mRecvLen, _
                                   m_CommTimeOut, m_CommRetry, False)
        'Return Value 
        If SendSuccess Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        DeletePhoneNoOnNVRAM = SendSuccess
    End Function

    ''' <summary>
    ''' Returns the number of stored messages from the AT+CPMS? reply. For the model value that
    ''' Initialize assigns, it first sets all three storage areas to the same memory, and a failure
    ''' there stops the method with code 1.
    ''' </summary>
    Private Function GetSMSCountFromSIM(ByRef CurrentSMSCount As Integer) As Boolean
        Dim tmpATCommand As String
        Dim tmpATCommandResult As String
        Dim tmpATCommandSourceResult As String
        Dim result As Boolean
        Dim tmpATCommandRetryCnt As Integer
        Dim tmpArray As Object
        Dim tmpArraySize As Integer
        CurrentSMSCount = 0
        tmpATCommandResult = Space(0)
        tmpATCommandSourceResult = Space(0)

        Select Case Me.m_ModemModelName
            Case "SIEMENS"
                '2009-10-21
                'SIEMENS MC35消SIM訊息儲存記憶區
                tmpATCommand = "AT+CPMS=""MT"",""MT"",""MT"""
                result = SendATCommand(tmpATCommand, tmpATCommandResult, tmpATCommandRetryCnt, m_CommRetry, tmpATCommandSourceResult, _
                                       m_CommTimeOut, vbCr, True, "OK", "", 0, True, m_ModemType)
                If Not result Or InStr(1, tmpATCommandResult, "OK") = 0 Then
                    m_ErrorCode = 1
                    GetSMSCountFromSIM = False
                    Exit Function
                End If
        End Select

        tmpATCommand = "AT+CPMS?"
        result = SendATCommand(tmpATCommand, tmpATCommandResult, tmpATCommandRetryCnt, m_CommRetry, tmpATCommandSourceResult, _
                               m_CommTimeOut, vbCr, True, "OK", "", 0, True, m_ModemType)
        If result Then
            If InStr(1, tmpATCommandResult, "OK") > 0 Then
                ' For a reply like +CPMS: "SM",3,20,"SM",3,20,"SM",3,20 followed by OK, the split
                ' gives nine fields; field 1 holds 3 (messages used) and field 2 holds 20
                ' (capacity).
                tmpArray = Split(tmpATCommandResult, ",")
                tmpArraySize = UBound(tmpArray) - LBound(tmpArray) + 1
                ' Only replies with six or nine comma-separated fields, meaning two or three
                ' storage areas, are accepted; any other shape gives code -1.
                If tmpArraySize = 6 Or tmpArraySize = 9 Then
                    ' The field is a late-bound string converted to Integer on assignment, so a
                    ' field that is not a number raises an exception here.
                    CurrentSMSCount = tmpArray(2 - 1)
                    m_ErrorCode = 0
                Else
                    m_ErrorCode = -1
                    result = False
                End If
            Else
                result = False
                m_ErrorCode = -1
            End If
        Else
            m_ErrorCode = 1
        End If
        GetSMSCountFromSIM = result
    End Function

    ''' <summary>
    ''' Same two-step query as GetSMSCountFromSIM, but it returns field 2 of the split reply, the
    ''' capacity figure, in SMSMaxCount.
    ''' </summary>
    Private Function GetSMSMaxCountFromSIM(ByRef SMSMaxCount As Integer) As Boolean
        Dim tmpATCommand As String
        Dim tmpATCommandResult As String
        Dim tmpATCommandSourceResult As String
        Dim result As Boolean
        Dim tmpATCommandRetryCnt As Integer
        Dim tmpArray As Object
        Dim tmpArraySize As Integer
        tmpATCommandResult = Space(0)
        tmpATCommandSourceResult = Space(0)
        SMSMaxCount = 0

        Select Case Me.m_ModemModelName
            Case "SIEMENS"
                '2009-10-21
                'SIEMENS MC35消SIM訊息儲存記憶區
                tmpATCommand = "AT+CPMS=""MT"",""MT"",""MT"""
                result = SendATCommand(tmpATCommand, tmpATCommandResult, tmpATCommandRetryCnt, m_CommRetry, tmpATCommandSourceResult, _
                                       m_CommTimeOut, vbCr, True, "OK", "", 0, True, m_ModemType)


                If Not result Or InStr(1, tmpATCommandResult, "OK") = 0 Then
                    m_ErrorCode = 1
                    GetSMSMaxCountFromSIM = False
                    Exit Function
                End If
        End Select
        tmpATCommand = "AT+CPMS?"
        result = SendATCommand(tmpATCommand, tmpATCommandResult, tmpATCommandRetryCnt, m_CommRetry, tmpATCommandSourceResult, _
                               m_CommTimeOut, vbCr, True, "OK", "", 0, True, m_ModemType)
        If result Then
            If InStr(1, tmpATCommandResult, "OK") > 0 Then
                tmpArray = Split(tmpATCommandResult, ",")
                tmpArraySize = UBound(tmpArray) - LBound(tmpArray) + 1
                If tmpArraySize = 6 Or tmpArraySize = 9 Then
                    SMSMaxCount = tmpArray(3 - 1)
                    m_ErrorCode = 0
                Else
                    m_ErrorCode = -1
                    result = False
                End If
            Else
                result = False
                m_ErrorCode = -1
            End If
        Else
            m_ErrorCode = 1
        End If
        GetSMSMaxCountFromSIM = result
    End Function

    Private Function ReadPhoneNoFromSIM(ByVal Index As Integer, ByRef PhoneNo As String) As Boolean
        Dim result As Boolean
        result = False
        'Return value 
        If Not result Then
            m_ErrorCode = 1
        Else
            m_ErrorCode = 0
        End If
        ReadPhoneNoFromSIM = result
    End Function
    ''' <summary>
    ''' Asks the device for phone-book entry Index and builds PhoneNo from reply bytes 10 through
    ''' RecvLen, one character per byte. A reply shorter than 10 bytes yields an empty number but
    ''' still counts as success.
    ''' </summary>
    Private Function ReadPhoneNoFromNVRAM(ByVal Index As Integer, ByRef PhoneNo As String) As Boolean
        Dim RecvData() As Byte
        Dim RecvLen As Integer
        Dim SendData() As Byte
        Const mSendLen As Integer = 4
        Dim RecvLoop As Integer
        Dim result As Boolean
        result = False
        ReDim RecvData(256)
        PhoneNo = Space(0)
        Dim tmpLen As Integer = 0
        ReDim SendData(mSendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H50  '80
        SendData(3) = &H42 '66
        SendData(4) = Index

        result = CommSMSMain.GetDeviceData(mForm.Comm, SendData, mSendLen, RecvData, RecvLen, _
                               m_CommTimeOut, m_CommRetry)
        If result Then
            If RecvLen < 10 Then
                PhoneNo = Space(0)
                tmpLen = 0
            Else
                ' RecvLen is used as the last index: with RecvLen 14 the number comes from bytes
                ' 10 to 14, five characters.
                For RecvLoop = 10 To RecvLen
                    PhoneNo = PhoneNo & Chr(RecvData(RecvLoop))
                Next
                tmpLen = Len(PhoneNo)
            End If
        End If
        If result Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        ReadPhoneNoFromNVRAM = result
    End Function


    ''' <summary>
    ''' Reads message Index with AT+CMGR and passes the raw reply to IsPackageEnough, which fills
    ''' PhoneNo, SMSDate, SMS and SMSStatus. ERROR in the reply stops at once with code 3, while a
    ''' reply that will not parse is retried for up to m_CommRetry rounds.
    ''' </summary>
    Private Function ReadSMSFromSIM(ByVal Index As Integer, ByRef SMSDate As Date, ByRef SMS As String, ByRef PhoneNo As String, Optional ByRef SMSStatus As String = "") As Boolean
        Dim result As Boolean
        Dim tmpATCommand As String
        Dim tmpATCommandResult As String
        Dim RetryLoop As Integer
        Dim tmpATCommandRetryCnt As Integer
        Dim tmpATCommandSourceResult As String
        tmpATCommandSourceResult = Space(0)
        result = False
        tmpATCommandResult = Space(0)
        SMS = Space(0)
        PhoneNo = Space(0)

        tmpATCommand = "AT+CMGR=" & Index
        For RetryLoop = 1 To m_CommRetry
            Application.DoEvents()
            result = SendATCommand(tmpATCommand, tmpATCommandResult, tmpATCommandRetryCnt, m_CommRetry, tmpATCommandSourceResult, _
                                   m_CommTimeOut, vbCr, True, vbCrLf & "OK" & vbCrLf, "", 0, True, m_ModemType)
            If result Then
                If InStr(1, tmpATCommandResult, "ERROR") > 0 Then
                    ReadSMSFromSIM = False
                    m_ErrorCode = 3
                    Exit Function
                Else
                    result = IsPackageEnough(tmpATCommandResult, PhoneNo, SMSDate, SMS, SMSStatus)
                End If
                If result Then
                    Exit For
                End If
            End If
        Next

        If result Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        ReadSMSFromSIM = result
    End Function
    ''' <summary>
    ''' The payload starts at RecvData(10) and is copied into SMSBytes from index 0. It holds the
    ''' ASCII text that WriteSMSToNVRAM stores.
    ''' </summary>
    Private Function ReadSMSFromNVRAM(ByVal Index As Integer, ByRef SMS As String) As Boolean
        Dim RecvData() As Byte
        Dim SMSBytes() As Byte
        Dim RecvLen As Integer
        Dim SendData() As Byte
        Const mSendLen As Integer = 4
        Dim result As Boolean
        Dim tmpRecvdataLength As Integer
        Dim RecvLoop As Integer

        result = False
        ' Both buffers have room for 257 bytes, so the payload from byte 10 onward must fit within
        ' that size.
        ReDim RecvData(256)
        ReDim SMSBytes(256)
        SMS = Space(0)
        ReDim SendData(mSendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H50
        SendData(3) = &H52 '82
        SendData(4) = Index
        result = CommSMSMain.GetDeviceData(mForm.Comm, SendData, mSendLen, RecvData, RecvLen, _
                               m_CommTimeOut, m_CommRetry)
        tmpRecvdataLength = 0
        If result Then
            If RecvLen < 10 Then
                SMS = Space(0)
            Else
                tmpRecvdataLength = 0
                ' With RecvLen 12 the loop copies bytes 10, 11 and 12 into SMSBytes(0) to
                ' SMSBytes(2), and tmpRecvdataLength ends at 3.
                For RecvLoop = 10 To RecvLen
                    tmpRecvdataLength = tmpRecvdataLength + 1
                    SMSBytes(tmpRecvdataLength - 1) = RecvData(RecvLoop)
                Next

                ' Shrinking the buffer to the copied length keeps the leftover zero bytes out of
                ' the decoded text.
                ReDim Preserve SMSBytes(tmpRecvdataLength - 1)
                SMS = System.Text.Encoding.ASCII.GetString(SMSBytes)
                ' Text is cut before the first NUL, when there is one.
                If InStr(1, SMS, vbNullChar) > 0 Then SMS = Mid(SMS, 1, InStr(1, SMS, vbNullChar) - 1)
            End If
        End If
        If result Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        ReadSMSFromNVRAM = result
    End Function

    Private Function WritePhoneNoToSIM(ByVal Index As Integer, ByVal PhoneNo As String, Optional ByRef Position As Integer = 0) As Boolean
        Dim SendSuccess As Boolean
        SendSuccess = False
        'Return value 
        WritePhoneNoToSIM = SendSuccess
    End Function
    ''' <summary>
    ''' Frame layout: byte 4 is the index, byte 5 the number length + 4, bytes 6 and 7 zero, byte 8
    ''' the number length, byte 9 the index again, and the number characters start at byte 10. For
    ''' 12345: SendLen is 14, byte 5 = 9, byte 8 = 5, digits in bytes 10 to 14, array 0 to 16.
    ''' </summary>
    Private Function WritePhoneNoToNVRAM(ByVal Index As Integer, ByVal PhoneNo As String, Optional ByRef Position As Integer = 0) As Boolean
        Const mRecvLen As Integer = 6
        Dim SendData() As Byte
        Dim RecvData(mRecvLen) As Byte
        Dim SendLen As Integer
        Dim tmpIndex As Integer
        Dim SendSuccess As Boolean
        Dim tmpTotalLength As Integer
        SendSuccess = False

        tmpTotalLength = Len(PhoneNo)
        SendLen = tmpTotalLength + 9
        ReDim SendData(SendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H50 '80
        SendData(3) = &H43 '67
        SendData(4) = Index
        ' Bytes 5 and 8 each hold a length in one byte, so the number can be at most 251
        ' characters; Index must be 0 to 255.
        SendData(5) = tmpTotalLength + 4 'Length
        SendData(6) = 0
        SendData(7) = 0
        SendData(8) = tmpTotalLength
        SendData(9) = Index
        For tmpIndex = 1 To tmpTotalLength Step 1
            ' Each character is stored as its Asc code, so the number is expected to be
            ' single-byte text such as digits and +.
            SendData(9 + tmpIndex) = Asc(Mid(PhoneNo, tmpIndex, 1))
        Next
        SendSuccess = CommSMSMain.SendCommand(mForm.Comm, SendData, SendLen, RecvData, mRecvLen, _
                                   m_CommTimeOut, m_CommRetry, False)

        'Return Value 
        If Not SendSuccess Then
            m_ErrorCode = 1
            If mRecvLen >= 5 Then
                ' An error reply carries the command byte plus &H80 in RecvData(2), which is 208
                ' for &H50. Its byte 3 then separates a communication error (&H1, &H4) from full
                ' memory (&HA1, code 5).
                If RecvData(2) = SendData(2) + &H80 Then
                    Select Case RecvData(3)
                        Case &H1, &H4
                            m_ErrorCode = 1 ' Fail, communication error.
                        Case &HA1
                            m_ErrorCode = 5 'Memory is full.
                    End Select
                End If
            End If
        Else
            ' Check the modem response
            m_ErrorCode = 0
        End If
        WritePhoneNoToNVRAM = SendSuccess
    End Function
    Private Function WriteSMSToSIM(ByVal Index As Integer, ByVal SMS As String) As Boolean
        Dim SendSuccess As Boolean
        SendSuccess = False
        'Return value 
        WriteSMSToSIM = SendSuccess
    End Function
    ''' <summary>
    ''' Stores SMS as ASCII text in NVRAM slot Index, in the layout that ReadSMSFromNVRAM reads back
    ''' from byte 10.
    ''' </summary>
    Private Function WriteSMSToNVRAM(ByVal Index As Integer, ByVal SMS As String, Optional ByVal Position As Integer = 0) As Boolean
        Const mSendLen As Integer = 6
        Const mRecvLen As Integer = 6
        Dim SMSBytes() As Byte
        Dim SendLen As Integer
        Dim SendData() As Byte
        Dim RecvData(mRecvLen) As Byte
        Dim tmp_TotalLength As Integer
        Dim tmpIndex As Integer
        Dim SendSuccess As Boolean
        Dim tmpSMSLength As Integer
        SendSuccess = False

        tmp_TotalLength = mSendLen

        ' Encoding.ASCII replaces any character above 127 with ?, so non-ASCII text is stored
        ' altered rather than rejected.
        SMSBytes = System.Text.Encoding.ASCII.GetBytes(SMS)

        tmpSMSLength = UBound(SMSBytes) - LBound(SMSBytes) + 1
        ' For "TEST": 4 bytes, SendLen 13, array 0 to 15, byte 5 = 8, byte 8 = 4, and the text in
        ' bytes 10 to 13. The text can be at most 251 bytes so that byte 5 fits in one byte.
        SendLen = tmpSMSLength + 4 + 5
        ReDim SendData(SendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H50 '80
        SendData(3) = &H53
        SendData(4) = Index
        SendData(5) = tmpSMSLength + 4 'Length
        ' Unlike the phone-number frame, byte 6 is 64 and byte 9 is 0 instead of the index.
        SendData(6) = 64
        SendData(7) = 0
        SendData(8) = tmpSMSLength
        SendData(9) = 0
        For tmpIndex = 0 To tmpSMSLength - 1 Step 1
            SendData(9 + tmpIndex + 1) = SMSBytes(tmpIndex)
        Next

        ' tmp_TotalLength is the expected reply length, 6, and the same value gates the
        ' error-reply check below.
        SendSuccess = CommSMSMain.SendCommand(mForm.Comm, SendData, SendLen, RecvData, tmp_TotalLength, _
                                   m_CommTimeOut, m_CommRetry, False)

        'Return Value
        If Not SendSuccess Then
            m_ErrorCode = 1
            If tmp_TotalLength >= 5 Then
                If RecvData(2) = SendData(2) + &H80 Then
                    Select Case RecvData(3)
                        Case &H1, &H4
                            m_ErrorCode = 1
                            ' Fail, communication error.
                        Case &HA1
                            m_ErrorCode = 5 'Memory is full.
                    End Select
                End If
            End If
        Else
            ' Check the modem response
            m_ErrorCode = 0
        End If
        WriteSMSToNVRAM = SendSuccess
    End Function

    ''' <summary>
    ''' Queries the device with function &amp;H4 and returns byte 4 of the reply as "40", "41" or
    ''' "UNKNOWN"; an empty string means the frame exchange failed.
    ''' </summary>
    Private Function ReadModelIDFromDevice() As String
        Const mSendLen As Integer = 6
        Const mRecvLen As Integer = 7
        Dim SendData(mSendLen + 2) As Byte
        Dim RecvData(mRecvLen) As Byte
        Dim DeviceModelID As String
        DeviceModelID = Space(0)
        SendData(1) = m_SlaveID
        SendData(2) = &H4
        SendData(3) = &H0
        SendData(4) = &H0
        SendData(5) = &H0
        SendData(6) = &H1
        Dim SendSuccess As Boolean
        SendSuccess = CommSMSMain.SendCommand(mForm.Comm, SendData, mSendLen, RecvData, mRecvLen, _
                                   m_CommTimeOut, m_CommRetry, False)
        If SendSuccess Then
            Select Case RecvData(4)
                Case &H40
                    DeviceModelID = "40"
                Case &H41
                    DeviceModelID = "41"
                Case Else
                    DeviceModelID = "UNKNOWN"
            End Select
        End If
        ReadModelIDFromDevice = DeviceModelID
    End Function
    ''' <summary>
    ''' Wraps an AT command in a frame for the device to pass on: slave ID, &amp;H50, &amp;H65, a
    ''' two-byte length, and the command bytes from index 6. Nothing is sent, and False comes back,
    ''' when CommSMSMain.IsATCommandValid rejects the text.
    ''' </summary>
    Private Function ATCommandPassthrough(ByVal tmpATCommand As String) As Boolean
        Dim tmpByte() As Byte
        Dim tmpATCommandLength As Integer
        Dim tmpIndex As Integer
        Const mRecvLen As Integer = 5
        Dim SendLen As Integer
        Dim SendData() As Byte
        Dim RecvData(6) As Byte
        Dim tmp_TotalLength As Integer
        Dim SendSuccess As Boolean
        SendSuccess = False

        If CommSMSMain.IsATCommandValid(tmpATCommand) = False Then
            Exit Function
        End If

        tmpByte = System.Text.Encoding.ASCII.GetBytes(tmpATCommand)
        ' For "AT+CSQ" plus CR, 7 bytes: SendLen is 12 and the command occupies SendData(6) to
        ' SendData(12).
        tmpATCommandLength = UBound(tmpByte) + 1
        tmp_TotalLength = mRecvLen

        SendLen = tmpATCommandLength + 5
        ReDim SendData(SendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H50
        SendData(3) = &H65
        ' The length is split high byte first: 300 bytes gives Int(300 / 256) = 1 and 300 Mod 256
        ' = 44.
        SendData(4) = Int(tmpATCommandLength / 256)
        SendData(5) = tmpATCommandLength Mod 256

        For tmpIndex = 0 To tmpATCommandLength - 1
            SendData(6 + tmpIndex) = tmpByte(tmpIndex)
        Next

        SendSuccess = CommSMSMain.SendCommand(mForm.Comm, SendData, SendLen, RecvData, tmp_TotalLength, _
                                   m_CommTimeOut, m_CommRetry, False)


        'Return Value
        If SendSuccess Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        ATCommandPassthrough = SendSuccess
    End Function

    ''' <summary>
    ''' Byte-array form of the passthrough for commands already held as bytes, with the same frame
    ''' layout and the same validity check.
    ''' </summary>
    Private Function ATCommandPassthrough(ByVal tmpATCommandBytes() As Byte) As Boolean
        Dim tmpATCommandLength As Integer
        Dim tmpIndex As Integer
        Const mRecvLen As Integer = 5
        Dim SendLen As Integer
        Dim SendData() As Byte
        Dim RecvData(6) As Byte
        Dim tmp_TotalLength As Integer
        Dim SendSuccess As Boolean
        SendSuccess = False

        If CommSMSMain.IsATCommandValid(tmpATCommandBytes) = False Then
            Exit Function
        End If

        tmpATCommandLength = UBound(tmpATCommandBytes) + 1
        tmp_TotalLength = mRecvLen

        SendLen = tmpATCommandLength + 5
        ReDim SendData(SendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H50
        SendData(3) = &H65
        SendData(4) = Int(tmpATCommandLength / 256)
        SendData(5) = tmpATCommandLength Mod 256

        For tmpIndex = 0 To tmpATCommandLength - 1
            SendData(6 + tmpIndex) = tmpATCommandBytes(tmpIndex)
        Next

        SendSuccess = CommSMSMain.SendCommand(mForm.Comm, SendData, SendLen, RecvData, tmp_TotalLength, _
                                   m_CommTimeOut, m_CommRetry, False)


        'Return Value
        If SendSuccess Then
            m_ErrorCode = 0
        Else
            m_ErrorCode = 1
        End If
        ATCommandPassthrough = SendSuccess
    End Function


    ''' <summary>
    ''' Sends AT+CPIN? and stores 0 in m_Status only when the reply holds +CPIN: and READY without
    ''' ERROR. No reply, an ERROR reply or any other PIN state leaves -1.
    ''' </summary>
    Private Function CheckStatus() As Integer
        Dim tmpResult As Integer
        Dim tmpATCommandResult As String
        Dim result As Boolean
        tmpATCommandResult = Space(0)
        tmpResult = -1
        Dim tmpATCommand As String
        tmpATCommand = "AT+CPIN?"
        Dim tmpATCommandRetryCnt As Integer

        ' The wait ends on READY followed by CR LF, or earlier on an ERROR line; any other reply
        ' ends only at the timeout, and result is then False.
        result = SendATCommand(tmpATCommand, tmpATCommandResult, tmpATCommandRetryCnt, m_CommRetry, "", _
                               m_CommTimeOut, vbCr, True, "READY" & vbCrLf, "", 0, True, m_ModemType)

        If result Then
            If InStr(1, tmpATCommandResult, "ERROR") > 0 Then
                tmpResult = -1
            ElseIf InStr(1, tmpATCommandResult, "+CPIN:") > 0 And InStr(1, tmpATCommandResult, "READY") > 0 Then
                tmpResult = 0
            End If
        End If

        m_Status = tmpResult
        Return tmpResult
    End Function

    ''' <summary>
    ''' Sends a function &amp;H4 request (bytes 0, 6, 0, 1) and treats any successful exchange as
    ''' connected, without examining the reply content. m_ErrorCode is cleared first and set to 1 on
    ''' failure.
    ''' </summary>
    Private Function ConnectToDevice() As Boolean

        Const mSendLen As Integer = 6
        Const mRecvLen As Integer = 7
        Dim SendData() As Byte
        Dim RecvData(mRecvLen) As Byte
        Dim SendSuccess As Boolean
        SendSuccess = False
        m_ErrorCode = 0

        ReDim SendData(mSendLen + 2) ' 0 ~ 6
        SendData(1) = m_SlaveID
        SendData(2) = &H4
        SendData(3) = &H0
        SendData(4) = &H6
        SendData(5) = &H0
        SendData(6) = &H1

        SendSuccess = CommSMSMain.SendCommand(mForm.Comm, SendData, mSendLen, RecvData, mRecvLen, _
                                   m_CommTimeOut, m_CommRetry, False)

        'Return Value
        If Not SendSuccess Then m_ErrorCode = 1
        ConnectToDevice = SendSuccess
        ' m_IsConnected mirrors the result of the last exchange; the IsConnected property does not
        ' read it but calls this method again.
        m_IsConnected = SendSuccess
    End Function
    ''' <summary>
    ''' Asks the device (command &amp;H66) for the buffered modem reply and returns it in two forms:
    ''' SrcResultString decoded as UTF-16 bytes, and ResultString converted from GSM coding. Both
    ''' start empty and stay empty when the reply has fewer than 7 bytes.
    ''' </summary>
    Private Function GetATCommandResult(ByRef ResultString As String, Optional ByRef SrcResultString As String = "") As Boolean
        Const mSendLen As Integer = 3
        Const mRecvLen As Integer = 1000
        Dim SendSuccess As Boolean
        Dim SendData() As Byte
        Dim RecvData(mRecvLen) As Byte
        Dim RecvDataArray(1000) As Byte
        Dim RecvLen As Integer
        Dim ArrayDataLength As Integer
        Dim tmpCode As String
        Dim SourceDataLength As Integer
        Dim RecvLoop As Integer
        SourceDataLength = 0
        SrcResultString = Space(0)
        ResultString = Space(0)
        ArrayDataLength = 0
        ReDim SendData(mSendLen + 2) ' 0 ~ 6

        tmpCode = Space(0)

        SendData(1) = m_SlaveID
        SendData(2) = &H50
        SendData(3) = &H66 '102
        SendSuccess = False
        ' GetATCommandResultArray fills RecvData and sets RecvLen, which the code below treats as
        ' the last filled index.
        SendSuccess = CommSMSMain.GetATCommandResultArray(mForm.Comm, SendData, mSendLen, RecvData, RecvLen, _
                               m_CommTimeOut, m_CommRetry)
        Dim tmpRecvDataLength As Integer

        tmpRecvDataLength = 0
        If SendSuccess Then
            If RecvLen < 6 + 1 Then
                ArrayDataLength = 0
                ResultString = Space(0)
                SourceDataLength = 0
                SrcResultString = Space(0)
            Else
                tmpRecvDataLength = 0
                ' Payload bytes 6 to RecvLen are copied into RecvDataArray from index 1, leaving
                ' entry 0 at zero. With RecvLen 9 the array ends up 0 to 4, with the payload in
                ' entries 1 to 4.
                For RecvLoop = 6 To RecvLen
                    tmpRecvDataLength = tmpRecvDataLength + 1
                    RecvDataArray(tmpRecvDataLength) = RecvData(RecvLoop)
                Next
                ReDim Preserve RecvDataArray(tmpRecvDataLength)


                SrcResultString = System.Text.Encoding.Unicode.GetString(RecvDataArray)
                SourceDataLength = VBFunctionUtil.LenB(SrcResultString)
                GSMASCIIUtil.GSMCode2Unicode(RecvDataArray, ResultString, tmpCode)
                ArrayDataLength = Len(ResultString)
            End If
        End If

        If SendSuccess Then
            m_ErrorCode = 0 ' Success.
        Else
            m_ErrorCode = 1 ' Fail, communication error.
        End If
        GetATCommandResult = SendSuccess


    End Function
    ''' <summary>
    ''' Maps the codes stored in m_ErrorCode to English text; every value outside 0 to 10, including
    ''' the -1 used for unexpected replies, gives the unknown-error text.
    ''' </summary>
    Private Function GetErrorMessage(ByVal ErrorCode As Integer) As String
        Dim tmpMessage As String
        Select Case ErrorCode
            Case 0
                tmpMessage = "Success."
            Case 1
                tmpMessage = "Fail, communication error."
            Case 2
                tmpMessage = "Fail, queue is full."
            Case 3
                tmpMessage = "Fail, no message."
            Case 4
                tmpMessage = "Fail, no Telephone number."
            Case 5
                tmpMessage = "Fail, memory is full."
            Case 6
                tmpMessage = "Fail, message is blank."
            Case 7
                tmpMessage = "Fail, the telephone number is blank."
            Case 8
                tmpMessage = "Fail, message is too long."
            Case 9
                tmpMessage = "Fail, the modem model name is unknown."
            Case 10
                tmpMessage = "Fail, message content is invalid."
            Case Else
                tmpMessage = "Fail, unknown error."
        End Select
        GetErrorMessage = tmpMessage
    End Function

    ''' <summary>
    ''' Returns whether GSMASCIIUtil.Unicode2GSMCode could convert SourceString, with the converted
    ''' text left in GSMString.
    ''' </summary>
    Private Function IsGsmCode(ByVal SourceString As String, ByRef GSMString As String) As Boolean
        Dim tmp_GsmConverStr As String
        Dim result As Boolean
        tmp_GsmConverStr = Space(0)
        result = GSMASCIIUtil.Unicode2GSMCode(SourceString, GSMString, tmp_GsmConverStr)
        IsGsmCode = result
    End Function
    ''' <summary>
    ''' Parses a +CMGR reply. The quoted header fields give the status, the number and, for received
    ''' messages, the date; the comma-separated fields give the data coding scheme; the text after
    ''' the first line break is the body. It returns True only for a plain-text body matching the
    ''' declared length or for scheme 8, and any runtime error while parsing returns False through
    ''' CatchError.
    ''' </summary>
    Private Function IsPackageEnough(ByVal SrcString As String, ByRef PhoneNo As String, ByRef SMSDate As Date, ByRef Message As String, ByRef SMSStatus As String) As Boolean
        Dim PartString(5) As String
        Dim PartNum As Integer
        Dim tmpArray As Object
        Dim tmpArraySize As Integer
        Dim tmpReplyParts(255) As String
        Dim DataCodingScheme As String

        Dim tmpCode As String
        Dim AllString As String
        Dim AllMsgLenStr As String
        Dim DataCodingSchemeStr As String
        Dim StatusStr As String
        Dim GSMAllMsgStr As String
        Dim SMSDateStr As String
        Dim MessageStr As String

        IsPackageEnough = False


        AllString = SrcString
        PhoneNo = Space(0)
        Message = Space(0)
        StatusStr = Space(0)
        tmpCode = Space(0)
        SMSDateStr = Space(0)
        DataCodingScheme = Space(0)
        GSMAllMsgStr = Space(0)
        MessageStr = Space(0)
        On Error GoTo CatchError
        Dim StrIndex As Integer
        Dim Index1 As Integer
        Dim ReadIndex As Integer
        Dim ReadyToRead As Boolean
        Dim GsmTimeZone As Integer

        ReadyToRead = False
        StrIndex = 1
        PartNum = 0
        ' Walks AllString one position at a time with VBFunctionUtil.LenB and MidB, pairing quote
        ' marks. The text between each opening and closing m_GSMDquote becomes the next PartString
        ' entry, from 1 up to 5.
        Do While StrIndex <= VBFunctionUtil.LenB(AllString)
            Application.DoEvents()
            If ReadyToRead Then
                If VBFunctionUtil.MidB(AllString, StrIndex, 1) = m_GSMDquote Then
                    Index1 = StrIndex
                    PartNum = PartNum + 1
                    ' For "REC READ","+123" the first pair yields REC READ in PartString(1) and
                    ' the second yields +123 in PartString(2), both still GSM-coded.
                    PartString(PartNum) = VBFunctionUtil.MidB(AllString, ReadIndex + 1, Index1 - ReadIndex - 1)
                    ReadyToRead = False
                End If
            ElseIf VBFunctionUtil.MidB(AllString, StrIndex, 1) = m_GSMDquote Then
                ReadIndex = StrIndex
                ReadyToRead = True
            End If
            StrIndex = StrIndex + 1
        Loop

        GSMASCIIUtil.GSMCode2Unicode(PartString(1), StatusStr, tmpCode)
        ' Dropping the first four characters leaves the state word: REC UNREAD becomes UNREAD and
        ' STO SENT becomes SENT.
        StatusStr = Mid(UCase(StatusStr), 5)
        SMSStatus = StatusStr
        Select Case StatusStr
            Case "UNSENT", "SENT"
                GSMASCIIUtil.GSMCode2Unicode(PartString(2), PhoneNo, tmpCode)
                SMSDate = Nothing
            Case "UNREAD", "READ"
                GSMASCIIUtil.GSMCode2Unicode(PartString(2), PhoneNo, tmpCode)
                ' With exactly four quoted fields the date comes from the third; otherwise it
                ' comes from the fourth.
                If PartNum = 4 Then
                    GSMASCIIUtil.GSMCode2Unicode(PartString(3), SMSDateStr, tmpCode)
                Else
                    GSMASCIIUtil.GSMCode2Unicode(PartString(4), SMSDateStr, tmpCode)
                End If


                ' The last three characters form the time-zone part, so +32 gives 32. They are cut
                ' off before the date and time are split at the comma.
                GsmTimeZone = Val(Right(SMSDateStr, 3))
                SMSDateStr = Mid(SMSDateStr, 1, Len(SMSDateStr) - 3)
                tmpArray = Split(SMSDateStr, ",")
                SMSDateStr = Format(tmpArray(0), "Integer Date") & " "
                SMSDateStr = SMSDateStr & Format(tmpArray(1), "Long Time")
                ' A date that IsDate rejects ends the parse with False.
                If IsDate(SMSDateStr) Then
                    SMSDate = SMSDateStr
                Else
                    IsPackageEnough = False
                    Exit Function
                End If

        End Select

        ' The split is made on every comma in the raw reply, so the field positions used for the
        ' coding scheme, 6 for sent and 8 for received messages, count commas inside quoted fields
        ' too.
        tmpReplyParts = Split(AllString, ",")

        tmpArraySize = tmpReplyParts.Length
        Select Case StatusStr
            Case "UNSENT", "SENT"
                DataCodingSchemeStr = tmpReplyParts(6)
                GSMASCIIUtil.GSMCode2Unicode(DataCodingSchemeStr, DataCodingScheme, tmpCode)
            Case "UNREAD", "READ"
                DataCodingSchemeStr = tmpReplyParts(8)
                GSMASCIIUtil.GSMCode2Unicode(DataCodingSchemeStr, DataCodingScheme, tmpCode)
        End Select

        ' Drops 2 + 6 units from the end, as measured by VBFunctionUtil.LenB, before the search
        ' for the line break after the header.
        AllString = VBFunctionUtil.LeftB(AllString, VBFunctionUtil.LenB(AllString) - 2 - 6)
        'Get Message Length String

        Index1 = InStr(3, AllString, m_GSMvbCrLf)
        ' The length field is the text between the first comma found from four positions before
        ' the line break and the break itself. A header ending ",12" followed by CR LF gives 12,
        ' so lengths of one to three digits work; anything else fails the parse.
        StrIndex = InStr(Index1 - 4, AllString, m_GSMComma)
        If StrIndex > 0 And StrIndex < Index1 Then
            AllMsgLenStr = Mid(AllString, StrIndex + 1, Index1 - StrIndex - 1)

        Else
            IsPackageEnough = False
            Exit Function
        End If
        GSMASCIIUtil.GSMCode2Unicode(AllMsgLenStr, GSMAllMsgStr, tmpCode)
        ' The body starts two positions after the start of the line break, skipping CR LF.
        AllString = Mid(AllString, Index1 + 2)
        If IsNumeric(GSMAllMsgStr) = False Then
            IsPackageEnough = False
            Exit Function
        End If
        Message = Space(0)
        If GSMASCIIUtil.GSMCode2Unicode(AllString, MessageStr, tmpCode) = True Then
            Select Case DataCodingScheme
                Case "0"
                    ' For scheme 0 the decoded body must have exactly the declared number of
                    ' characters. A declared length of 12 with an 11-character body returns False,
                    ' and ReadSMSFromSIM then retries the read.
                    If Len(MessageStr) <> CDbl(GSMAllMsgStr) Then
                        IsPackageEnough = False
                    Else
                        IsPackageEnough = True
                        Message = MessageStr
                    End If
                Case "8"
                    ' 2009-10-23 
                    Select Case Me.m_ModemModelName
                        Case "SIEMENS"
                            GSMAllMsgStr = CStr(CDbl(GSMAllMsgStr) * 2)
                        Case "WAVECOM"
                            GSMAllMsgStr = CStr(CDbl(GSMAllMsgStr) * 4)
                    End Select
                    IsPackageEnough = True
                    ' For scheme 8 the body is hex text decoded by CodeUtil.UnicodeHex2Str, and
                    ' the reply is accepted as soon as the GSM conversion succeeded.
                    Message = CodeUtil.UnicodeHex2Str(MessageStr)
                Case Else
                    IsPackageEnough = False
                    Exit Function
            End Select
        Else
            IsPackageEnough = False
        End If
        On Error GoTo 0
        Exit Function
CatchError:

        ' Any runtime error after On Error GoTo CatchError, such as a field index past the end of
        ' an array, lands here and marks the reply as unparsable.
        IsPackageEnough = False

    End Function


    ''' <summary>
    ''' Sends ESC, Chr(27), followed by CR without waiting for a reply; SendSMS uses it to abandon a
    ''' pending AT+CMGS.
    ''' </summary>
    Private Function BreakATCommand() As Boolean
        Dim ResultString As String
        Dim tmpATCommand As String
        Dim ResultBoolean As Boolean
        Dim tmpATCommandRetryCnt As Integer
        ResultString = Space(0)
        tmpATCommand = Chr(27)
        ResultBoolean = SendATCommand(tmpATCommand, ResultString, tmpATCommandRetryCnt, m_CommRetry, "", _
                               m_CommTimeOut, vbCr, False, "", "", 0, True, m_ModemType)
        BreakATCommand = ResultBoolean

    End Function
    ''' <summary>
    ''' Sends tmpATCommand plus tmpATCommandEOL, then polls for a reply until an ending test passes
    ''' or tmpATCommandTimeOut seconds go by, repeating the whole send up to tmpATCommandRetryMax +
    ''' 1 times. True means an ending was seen, including an ERROR line, so callers must still
    ''' inspect tmpATCommandResult. The reply text and the number of extra attempts come back
    ''' through the ByRef parameters.
    ''' </summary>
    Private Function SendATCommand(ByVal tmpATCommand As String, _
                    ByRef tmpATCommandResult As String, _
                    ByRef tmpATCommandRetryCnt As Integer, _
                    Optional ByVal tmpATCommandRetryMax As Integer = 5, _
                    Optional ByRef tmpATCommandSourceResult As String = "", _
                    Optional ByVal tmpATCommandTimeOut As Integer = 10, _
                    Optional ByVal tmpATCommandEOL As String = vbCr, _
                    Optional ByVal tmpIsATCommandNeedReply As Boolean = True, _
                    Optional ByVal tmpATCommandReplyEnddingString1 As String = "", _
                    Optional ByVal tmpATCommandReplyEnddingString2 As String = "", _
                    Optional ByVal tmpATCommandReplyNumCRLF As Integer = 0, _
                    Optional ByVal tmpATCommandReplyEnddingByError As Boolean = True, _
                    Optional ByVal tmpModemType As String = "") As Boolean
        tmpATCommandSourceResult = Space(0)
        Dim tmpIsSuccessSendCommand As Boolean
        Dim tmpStartTime As Date
        Dim tmpCurrentElapseTime As Integer
        Dim tmpListenResult As String
        Dim tmpInStringIndex As Integer
        Dim result As Boolean
        Dim RetryLoop As Integer

        tmpListenResult = Space(0)
        RetryLoop = 0 'Set the first time to begin
        result = False
        Do While Not result And RetryLoop <= tmpATCommandRetryMax

            Application.DoEvents()

            ' "ModBus" sends the command through ATCommandPassthrough; any other type writes the
            ' command straight to the port and counts the write as successful.
            If tmpModemType = "ModBus" Then
                tmpIsSuccessSendCommand = ATCommandPassthrough(tmpATCommand & tmpATCommandEOL)
                SaveDebugInfo(Now & " ATCommand=" & tmpATCommand & tmpATCommandEOL)

            Else
                mForm.Comm.Output = tmpATCommand & tmpATCommandEOL
                tmpIsSuccessSendCommand = True
                m_ErrorCode = 0
            End If
            If tmpIsSuccessSendCommand Then
                tmpListenResult = Space(0)
                ' Commands that expect no reply succeed as soon as they are sent, with
                ' tmpListenResult left empty.
                If Not tmpIsATCommandNeedReply Then
                    result = True
                    Exit Do
                End If
                tmpStartTime = Now()
                tmpCurrentElapseTime = DateDiff(DateInterval.Second, tmpStartTime, Now)
                ' DateDiff counts elapsed time in whole seconds and the loop runs while that count
                ' is at most the timeout, so a timeout of 1 polls for roughly two seconds.
                Do While tmpCurrentElapseTime <= tmpATCommandTimeOut
                    Application.DoEvents()
                    If tmpModemType = "ModBus" Then

                        ' Each ModBus poll replaces tmpListenResult with the latest reply text
                        ' from the device rather than appending to it.
                        tmpIsSuccessSendCommand = GetATCommandResult(tmpListenResult, tmpATCommandSourceResult)
                    Else

                        If mForm.Comm.InBufferCount > 0 Then
                            ' The direct-port path appends whatever bytes are waiting, so a reply
                            ' can arrive in pieces across polls.
                            tmpListenResult = tmpListenResult & System.Text.Encoding.ASCII.GetString(mForm.Comm.Input)
                        End If

                    End If

                    ' Read ATCommandResult
                    If Len(tmpListenResult) > 0 Then
                        ' 2010-0313 Check+Error
                        If Len(tmpATCommandReplyEnddingString1) > 0 Then
                            ' Ending tests run in this order: first ending string, second ending
                            ' string, CR LF count, then ERROR. The first match ends the wait with
                            ' result True.
                            If InStr(1, tmpListenResult, tmpATCommandReplyEnddingString1) > 0 Then
                                result = True
                                Exit Do
                            End If
                        End If
                        ' Check if Command Retrun Get the reply string
                        If Len(tmpATCommandReplyEnddingString2) > 0 Then
                            If InStr(1, tmpListenResult, tmpATCommandReplyEnddingString2) > 0 Then
                                result = True
                                Exit Do
                            End If
                        End If
                        ' 2009-04-22 updated
                        If tmpATCommandReplyNumCRLF > 0 Then
                            ' Counts CR LF pairs in the reply so far; with
                            ' tmpATCommandReplyNumCRLF at 2, a reply of CR LF OK CR LF is enough.
                            If SubStringOccurrenceCount(tmpListenResult, vbCrLf) >= tmpATCommandReplyNumCRLF Then
                                result = True
                                Exit Do
                            End If
                        End If
                        ' END OF Check if Command Retrun Get the reply string
                        ' end of 2010-0313 Check+Error
                        ' Check if Command Return Error
                        If tmpATCommandReplyEnddingByError Then
                            ' ERROR counts only once a CR LF follows it, so a partly received
                            ' error line keeps the wait going.
                            tmpInStringIndex = InStr(1, tmpListenResult, "ERROR")
                            If tmpInStringIndex > 0 Then
                                If InStr(tmpInStringIndex, tmpListenResult, vbCrLf) > 0 Then
                                    result = True
                                    Exit Do
                                End If
                            End If
                        End If
                        ' END OF Check if Command Return Error

                    End If
                    ' END OF Read ATCommandResult
                    Application.DoEvents()
                    tmpCurrentElapseTime = DateDiff(DateInterval.Second, tmpStartTime, Now())
                Loop ' Do While tmpCurrentElapseTime <= tmpATCommandTimeOut
            End If ' end of If tmpIsSuccessSendCommand
            SaveDebugInfo(Now & " ATCommandResult=" & tmpListenResult & ", ElapseTime =" _
                           & CStr(tmpCurrentElapseTime))
            Application.DoEvents()
            SaveDebugInfo(Now & " Retry Count=" & CStr(RetryLoop))
            RetryLoop = RetryLoop + 1

        Loop
        ' Success on the first attempt leaves RetryLoop at 1 and reports 0 retries; if every
        ' attempt fails with a maximum of 3, it reports 3.
        tmpATCommandRetryCnt = RetryLoop - 1
        tmpATCommandResult = tmpListenResult
        SendATCommand = result
    End Function


    ''' <summary>
    ''' Counts occurrences by searching again from one position after each hit, so overlapping
    ''' matches count. "aaa" holds "aa" twice, and CR LF OK CR LF holds two CR LF pairs.
    ''' </summary>
    Private Function SubStringOccurrenceCount(ByVal tmpSourceString As String, _
                                              ByVal tmpSearchForSubString As String) As Integer
        Dim tmpLens As Integer
        Dim tmpSubStringCnt As Integer
        Dim tmpStartSearchIndex As Integer
        tmpLens = Len(tmpSourceString)
        If tmpLens = 0 Then
            SubStringOccurrenceCount = 0
            Exit Function
        End If
        tmpSubStringCnt = 0
        tmpStartSearchIndex = 1
        Do While (1)
            Application.DoEvents()
            tmpStartSearchIndex = InStr(tmpStartSearchIndex, tmpSourceString, tmpSearchForSubString)
            If tmpStartSearchIndex > 0 Then
                tmpSubStringCnt = tmpSubStringCnt + 1
                ' Stops when the hit is at the last character, since nothing is left to search
                ' after it.
                If tmpStartSearchIndex + 1 <= tmpLens Then
                    tmpStartSearchIndex = tmpStartSearchIndex + 1
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop
        SubStringOccurrenceCount = tmpSubStringCnt
    End Function

    ''' <summary>
    ''' Sends AT+CMEE=1 or AT+CMEE=0 with a one-second timeout and at most two attempts, waiting for
    ''' CR LF OK CR LF.
    ''' </summary>
    Private Function IsOpenErrorCode(ByRef tmpIsOpen As Boolean) As Boolean
        Dim tmpResultString As String
        Dim tmpATCommand As String
        Dim ResultBoolean As Boolean
        Dim tmpATCommandSourceResult As String

        tmpATCommandSourceResult = Space(0)
        If tmpIsOpen Then
            tmpATCommand = "AT+CMEE=1"
        Else
            tmpATCommand = "AT+CMEE=0"
        End If
        tmpResultString = Space(0)
        ResultBoolean = SendATCommand(tmpATCommand, tmpResultString, 1, 1, tmpATCommandSourceResult, 1, vbCr, True, vbCrLf & "OK" & vbCrLf, "", 0, True, m_ModemType)
        IsOpenErrorCode = ResultBoolean
    End Function

    ''' <summary>
    ''' Appends one line to the debug log only while IsDebugMode is True. It reads the whole file,
    ''' adds the new text and writes everything back, so each entry takes time in proportion to the
    ''' size of the log.
    ''' </summary>
    Private Sub SaveDebugInfo(ByVal DebugString As String)
        If Not IsDebugMode Then Exit Sub
        Dim tmpInfoStr As String
        tmpInfoStr = Space(0)
        If System.IO.File.Exists(DebugLogFilePath) Then
            tmpInfoStr = FilePackUtil.txtx2str(DebugLogFilePath) & vbCrLf
        End If
        ' CR and LF are written as <CR> and <LF>, so every entry, including raw modem replies,
        ' stays on one log line.
        DebugString = Replace(DebugString, vbCr, "<CR>")
        DebugString = Replace(DebugString, vbLf, "<LF>")
        tmpInfoStr = tmpInfoStr & DebugString
        FilePackUtil.str2txtx(tmpInfoStr, DebugLogFilePath)
    End Sub

    '2009-10-16
    Private Function SendATCSQ() As Boolean
        Dim tmpATCommand As String
        Dim BufCMD As String
        Dim Result As Boolean
        Dim tmpATCommandRetryCnt As Integer
        BufCMD = Space(0)
        ' Requires an open port, otherwise it sets code 1. The AT+CSQ reply text is then logged
        ' through CommSMSMain.Log2File whether or not the command succeeded.
        If mForm.Comm.PortOpen = False Then
            SendATCSQ = False
            m_ErrorCode = 1
            Exit Function
        End If

        tmpATCommand = "AT+CSQ"
        Result = SendATCommand(tmpATCommand, BufCMD, tmpATCommandRetryCnt, m_CommRetry, "", _
                               m_CommTimeOut, vbCr, True, vbCrLf & "OK" & vbCrLf, "", 0, True, m_ModemType)
        Call CommSMSMain.Log2File("AT+CSQ_Result:" & BufCMD)
        SendATCSQ = Result
    End Function

#End Region

End Class
