' Replacement for the MSComm ActiveX control (AxMSCommLib.AxMSComm and the MSCommLib constants),
' which can't be had here. It reaches the port the way a serial device server in raw TCP mode
' offers it: opening CommPort n connects to the host:port held by the environment variable
' MSCOMM_COM<n>. Mono's SerialPort can't open a pseudo-terminal here, so no serial device is used.
Imports System.Net.Sockets

Namespace MSCommLib

    Public Enum InputModeConstants
        comInputModeBinary = 1
    End Enum

    Public Enum HandshakeConstants
        comNone = 0
    End Enum

End Namespace

Namespace AxMSCommLib

    Public Class AxMSComm
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        ' Each character of a String goes out as one byte, as MSComm sends text.
        Private Shared ReadOnly OneBytePerChar As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
        Private m_Link As TcpClient

        ''' <summary>
        ''' The ActiveX's saved state; this replacement keeps none.
        ''' </summary>
        Public Property OcxState As System.Windows.Forms.AxHost.State
        Public Property CommPort As Integer = 1
        ''' <summary>
        ''' Baud rate, parity, data and stop bits: kept, but a raw TCP link has none to apply.
        ''' </summary>
        Public Property Settings As String = "9600,n,8,1"
        Public Property InputMode As MSCommLib.InputModeConstants
        Public Property Handshaking As MSCommLib.HandshakeConstants
        Public Property DTREnable As Boolean
        Public Property RTSEnable As Boolean
        ''' <summary>
        ''' How many bytes Input takes at most; 0 takes all that are waiting.
        ''' </summary>
        Public Property InputLen As Integer
        Public Property OutBufferSize As Integer = 512

        ''' <summary>
        ''' True connects to MSCOMM_COM&lt;CommPort&gt;; it raises an error when that is unset or
        ''' nobody listens there, as MSComm does for a port that isn't there. False closes.
        ''' </summary>
        Public Property PortOpen As Boolean
            Get
                Return m_Link IsNot Nothing
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    If m_Link IsNot Nothing Then Throw New InvalidOperationException("Port already open")
                    Dim address As String = Environment.GetEnvironmentVariable("MSCOMM_COM" & CommPort)
                    If String.IsNullOrEmpty(address) Then
                        Throw New System.IO.IOException("Invalid port number: MSCOMM_COM" & CommPort & " is not set")
                    End If
                    Dim separator As Integer = address.LastIndexOf(":"c)
                    Dim link As New TcpClient()
                    link.Connect(address.Substring(0, separator), CInt(address.Substring(separator + 1)))
                    link.NoDelay = True
                    m_Link = link
                ElseIf m_Link IsNot Nothing Then
                    m_Link.Close()
                    m_Link = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' The count of bytes waiting to be read.
        ''' </summary>
        Public ReadOnly Property InBufferCount As Integer
            Get
                Return OpenLink().Available
            End Get
        End Property

        ''' <summary>
        ''' Takes up to InputLen waiting bytes: a Byte() in binary input mode, else a String.
        ''' </summary>
        Public ReadOnly Property Input As Object
            Get
                Dim link As TcpClient = OpenLink()
                Dim count As Integer = link.Available
                If InputLen > 0 Then count = Math.Min(count, InputLen)
                Dim data(count - 1) As Byte
                Dim done As Integer = 0
                While done < count
                    done += link.GetStream().Read(data, done, count - done)
                End While
                If InputMode = MSCommLib.InputModeConstants.comInputModeBinary Then Return data
                Return OneBytePerChar.GetString(data)
            End Get
        End Property

        ''' <summary>
        ''' Writes a String or a Byte() to the port.
        ''' </summary>
        Public WriteOnly Property Output As Object
            Set(ByVal value As Object)
                Dim data As Byte() = If(TypeOf value Is String, OneBytePerChar.GetBytes(CStr(value)), CType(value, Byte()))
                OpenLink().GetStream().Write(data, 0, data.Length)
            End Set
        End Property

        ''' <summary>
        ''' Writes go straight to the link, so nothing waits in the output buffer.
        ''' </summary>
        Public ReadOnly Property OutBufferCount As Integer
            Get
                OpenLink()
                Return 0
            End Get
        End Property

        Public ReadOnly Property CommID As Integer
            Get
                Return CInt(OpenLink().Client.Handle)
            End Get
        End Property

        ' A raw TCP link carries no modem lines: they read as held while the link is up.
        Public ReadOnly Property CTSHolding As Boolean
            Get
                Return OpenLink().Connected
            End Get
        End Property

        Public ReadOnly Property CDHolding As Boolean
            Get
                Return OpenLink().Connected
            End Get
        End Property

        Public ReadOnly Property DSRHolding As Boolean
            Get
                Return OpenLink().Connected
            End Get
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Private Function OpenLink() As TcpClient
            If m_Link Is Nothing Then Throw New InvalidOperationException("Operation valid only when the port is open")
            Return m_Link
        End Function

    End Class

End Namespace
