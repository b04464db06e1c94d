' Wraps an MSComm ActiveX control passed in by the caller: opening and closing its serial port,
' reading and writing its buffers, and reading the modem status lines. OpenComm always closes the
' port before opening it. ReceiveData pulls whatever is waiting in the input buffer as ASCII text,
' and SendData queues a string for output. Module-level flags record a stop request for
' handshaking and a timeout state for callers to poll. Extra diagnostic message boxes appear only
' when DebugMode is above zero.
Option Strict Off
Option Explicit On
Imports AxMSCommLib
Module CommSMSUtil
    '*******************************************************************
    '* 建立連線，傳入參數為MSComm物件，回傳參數為是否連線成功
    '* '*******************************************************************
    Function OpenComm(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As Boolean
        ' Valid MSComm port numbers are 1 to 255. After the warning, and a break when a debugger is
        ' attached, execution still goes on to close and open the port.
        If (tmpMsComm.CommPort <= 0) Or (tmpMsComm.CommPort > 255) Then
            MsgBox("Unable to connect to Device." & vbCrLf & "Please check cable connection and communicaiton parameter settings.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Communicaiton Error")
            If (DebugMode > 0) Then
                MsgBox("Error Communication PortCommPort = " & tmpMsComm.CommPort & "Communication Port is belong 0 to 255.", MsgBoxStyle.Critical, "CommUtil:OpenComm")
            End If
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
        End If
        ' Closing first means the open below always starts from a closed port, so calling OpenComm
        ' on a port that is already open reopens it.
        Call CloseComm(tmpMsComm)

        ' Only the port open is trapped; any error there jumps to Error_Occured and the function
        ' returns False.
        On Error GoTo Error_Occured

        tmpMsComm.PortOpen = True

        ' Restores normal error handling so later errors are not sent to the label.
        On Error GoTo 0

        Return True
' Outside debug mode a failed open shows no message and just returns False, so callers must check
' the result.
Error_Occured:
        If (DebugMode > 0) Then
            MsgBox("Unable to connect to Device." & vbCrLf & "Please check cable connection and communicaiton parameter settings.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Communicaiton Error")
            MsgBox("RS-232 CommPort is failure." & vbCrLf & "ErrorObject:" & Err.Source & vbCrLf & "ErrorMessage:" & Err.Description & vbCrLf & "CommPort=" & CStr(tmpMsComm.CommPort) & vbCrLf & "Settings=" & tmpMsComm.Settings, MsgBoxStyle.Critical, "CommUtil:OpenComm")
        End If
        Return False
    End Function

    '*******************************************************************
    '* 關閉連線
    '* '*******************************************************************
    Function CloseComm(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As Boolean
        ' True means this call closed the port; False only means it was already closed, not that
        ' closing failed.
        If tmpMsComm.PortOpen Then
            tmpMsComm.PortOpen = False
            Return True
        Else
            Return False
        End If
    End Function

    Function GetMSCommInfo(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As String

        Return tmpMsComm.Settings
    End Function
    '*******************************************************************
    '* 取得讀入緩衝區字元的個數
    '* '*******************************************************************
    Function GetInBufferChars(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As Integer
        Return tmpMsComm.InBufferCount
    End Function
    '*******************************************************************
    '* 取得寫入緩衝區字元的個數
    '* '*******************************************************************
    Function GetOutBufferChars(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As Integer
        Return tmpMsComm.OutBufferCount
    End Function
    '*******************************************************************
    '* 讀取資料，先利用InBufferCount檢查讀入緩衝區是否有資料.
    '* '*******************************************************************
    Function ReceiveData(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As String
        Dim bytOutput() As Byte
        ' Returning early leaves Input unread when nothing is waiting; Space(0) is the empty
        ' string.
        If tmpMsComm.InBufferCount <= 0 Then Return Space(0) '如果緩衝區沒有資料，傳回空字串"",函式結束.
        ' The cast expects Input to hand back a byte array, which is the case when the control
        ' reads in binary mode.
        bytOutput = CType(tmpMsComm.Input, Byte())  '將資料讀入bye array
        ' ASCII decoding turns any byte above 127 into '?', so only 7-bit data comes through
        ' unchanged.
        ReceiveData = System.Text.Encoding.ASCII.GetString(bytOutput) '傳回資料字串
    End Function

    '*******************************************************************
    '* 傳送資料
    '* '*******************************************************************
    Public Sub SendData(ByVal tmpMsComm As AxMSCommLib.AxMSComm, ByVal strSend As String)
        tmpMsComm.Output = strSend
    End Sub

    ''' <summary>
    ''' Set by StartHandshakingComm and StopHandshakingComm, and read through IsStopHandshakingComm.
    ''' </summary>
    Dim m_bStopComm As Boolean
    Dim m_bTimeout As Boolean
    Dim DebugMode As Integer

    '*******************************************************************
    '* Handshaking:開始連線. (2002.3.28 改)
    '*******************************************************************
    Public Sub StartHandshakingComm()
        m_bStopComm = False
    End Sub

    '*******************************************************************
    '* Handshaking:停止連線. (2002.3.28 改)
    '*******************************************************************
    Public Sub StopHandshakingComm()
        m_bStopComm = True
    End Sub

    '*******************************************************************
    '* 傳回目前Handshaking的狀況
    '*******************************************************************
    Public Function IsStopHandshakingComm() As Boolean
        IsStopHandshakingComm = m_bStopComm
    End Function

    '*******************************************************************
    '* 傳回目前是否Timeout
    '*******************************************************************
    Public Function IsTimeout() As Boolean
        IsTimeout = m_bTimeout
    End Function

    '*******************************************************************
    '* 回傳傳送緩衝區尚未有多少空間
    '*******************************************************************
    Public Function GetFreeOutputBufferSize(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As Integer
        ' Free space is the buffer size minus the bytes still queued, e.g. size 512 with 100
        ' queued gives 412; CShort fails on results above 32767.
        Return CShort(tmpMsComm.OutBufferSize - tmpMsComm.OutBufferCount)
    End Function

    ''' <summary>
    ''' Clamps the value to the range 0 to 5, so 8 becomes 5, -2 becomes 0 and 3 stays 3.
    ''' </summary>
    Private Function LimitIntervalTime(ByVal nIntervalTime As Integer) As Integer
        If nIntervalTime > 5 Then
            nIntervalTime = 5
        ElseIf nIntervalTime < 0 Then
            nIntervalTime = 0
        End If
        LimitIntervalTime = nIntervalTime
    End Function

    Public Function GetCommID(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As Integer

        Return tmpMsComm.CommID

    End Function

    Public Function GetFlagFromCTS(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As Boolean

        ' True while the Clear To Send line is high.
        Return tmpMsComm.CTSHolding

    End Function

    Public Function GetFlagFromCD(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As Boolean

        ' True while the Carrier Detect line is high.
        Return tmpMsComm.CDHolding

    End Function

    Public Function GetFlagFromDSR(ByVal tmpMsComm As AxMSCommLib.AxMSComm) As Boolean

        ' True while the Data Set Ready line is high.
        Return tmpMsComm.DSRHolding

    End Function

End Module
