' Stand-in for the DALBEREN gateway, a device that isn't rebuilt here: a ModBus RTU slave (ID 247)
' with a GSM modem behind it, reached the way a serial device server in raw TCP mode offers a port
' (point MSCOMM_COM<n> at it). It answers what CommSMS sends and prints each message its modem takes
' and each time the line drops. With --modem it also answers, on a port of its own, as a plain modem
' with no frames.
'   usage: DalberenGateway.exe <port> [--modem <port>]     (port 0 takes a free one; both are printed)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Gateway

    Private Const SlaveID As Byte = 247

    Sub Main(ByVal args() As String)
        Console.OutputEncoding = New UTF8Encoding(False)
        Dim listeners As New List(Of Thread) From {Listen(CInt(args(0)), "gateway", AddressOf ServeGateway)}
        Dim modemAt As Integer = Array.IndexOf(args, "--modem")
        If modemAt >= 0 Then listeners.Add(Listen(CInt(args(modemAt + 1)), "modem", AddressOf ServeModem))
        For Each listener As Thread In listeners
            listener.Join()
        Next
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1 and serves one line at a time, printing when it drops.
    ''' </summary>
    Private Function Listen(ByVal port As Integer, ByVal name As String, ByVal serve As Action(Of Stream)) As Thread
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine(name & " listening on 127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim worker As New Thread(Sub()
                                     Do
                                         Using client As TcpClient = listener.AcceptTcpClient()
                                             Try
                                                 serve(client.GetStream())
                                             Catch ex As IOException
                                             End Try
                                         End Using
                                         Console.WriteLine("line dropped (" & name & ")")
                                     Loop
                                 End Sub)
        worker.Start()
        Return worker
    End Function

    ''' <summary>
    ''' Reads frames (slave, function, data, CRC low byte first) and answers those whose CRC holds.
    ''' Bytes outside a frame are skipped.
    ''' </summary>
    Private Sub ServeGateway(ByVal stream As Stream)
        Dim modem As New Modem()
        Dim input As New BufferedStream(stream)
        Do
            Dim frame As New List(Of Byte)
            If Not Take(input, frame, 1) Then Return
            If frame(0) <> SlaveID OrElse Not Take(input, frame, 1) Then Continue Do
            Dim wanted As Integer = 0
            If frame(1) = &H4 Then
                wanted = 6 ' start register and count, high byte first; CRC
            ElseIf frame(1) = &H50 AndAlso Take(input, frame, 1) Then
                If frame(2) = &H65 AndAlso Take(input, frame, 2) Then wanted = frame(3) * 256 + frame(4) + 2 ' AT command; CRC
                If frame(2) = &H66 Then wanted = 2 ' CRC
            End If
            If wanted = 0 OrElse Not Take(input, frame, wanted) Then Continue Do
            Dim crc As Integer = CRC16(frame, frame.Count - 2)
            If frame(frame.Count - 2) <> (crc And &HFF) OrElse frame(frame.Count - 1) <> (crc >> 8) Then Continue Do

            Dim answer As New List(Of Byte) From {SlaveID, frame(1)}
            If frame(1) = &H4 Then
                ' Input register 0 holds the model ID, register 6 the link to the modem.
                Dim value As Integer = 0
                Select Case frame(2) * 256 + frame(3)
                    Case 0 : value = &H4000
                    Case 6 : value = 1
                End Select
                answer.AddRange({2, CByte(value >> 8), CByte(value And &HFF)})
            ElseIf frame(2) = &H65 Then
                answer.Add(&H65)
                modem.Receive(frame.GetRange(5, frame.Count - 7))
            Else
                Dim reply As Byte() = modem.Reply()
                answer.AddRange({&H66, CByte(reply.Length >> 8), CByte(reply.Length And &HFF)})
                answer.AddRange(reply)
            End If
            crc = CRC16(answer, answer.Count)
            answer.AddRange({CByte(crc And &HFF), CByte(crc >> 8)})
            stream.Write(answer.ToArray(), 0, answer.Count)
        Loop
    End Sub

    ''' <summary>
    ''' A plain modem: what comes in goes to the modem, and what it says goes straight back.
    ''' </summary>
    Private Sub ServeModem(ByVal stream As Stream)
        Dim modem As New Modem()
        Dim buffer(1023) As Byte
        Do
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            If count = 0 Then Return
            modem.Receive(buffer.Take(count))
            Dim reply As Byte() = modem.Reply()
            stream.Write(reply, 0, reply.Length)
        Loop
    End Sub

    Private Function Take(ByVal input As Stream, ByVal frame As List(Of Byte), ByVal count As Integer) As Boolean
        For index As Integer = 1 To count
            Dim value As Integer = input.ReadByte()
            If value < 0 Then Return False
            frame.Add(CByte(value))
        Next
        Return True
    End Function

    ''' <summary>
    ''' The ModBus CRC-16 (reflected polynomial 0xA001, start 0xFFFF) of the first count bytes.
    ''' </summary>
    Private Function CRC16(ByVal data As List(Of Byte), ByVal count As Integer) As Integer
        Dim crc As Integer = &HFFFF
        For index As Integer = 0 To count - 1
            crc = crc Xor data(index)
            For bit As Integer = 1 To 8
                crc = If((crc And 1) = 1, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return crc
    End Function

    ''' <summary>
    ''' The GSM modem in text mode. Commands end with CR; after AT+CMGS the body runs up to Ctrl-Z,
    ''' and ESC drops it. Bytes before "AT" on a line are not part of a command and pass unanswered.
    ''' </summary>
    Private Class Modem

        Private ReadOnly m_Line As New StringBuilder()
        Private ReadOnly m_Body As New StringBuilder()
        Private ReadOnly m_Reply As New List(Of Byte)
        Private m_Number As String ' set while a body is awaited
        Private m_IsUCS2 As Boolean
        Private m_Sent As Integer

        Public Sub Receive(ByVal data As IEnumerable(Of Byte))
            For Each code As Byte In data
                If code = 27 Then
                    m_Number = Nothing
                    m_Body.Clear()
                    m_Line.Clear()
                ElseIf m_Number IsNot Nothing Then
                    If code = 26 Then Deliver() Else m_Body.Append(ChrW(code))
                ElseIf code = 13 Then
                    Execute(m_Line.ToString())
                    m_Line.Clear()
                Else
                    m_Line.Append(ChrW(code))
                End If
            Next
        End Sub

        ''' <summary>
        ''' All the modem has said since the last call.
        ''' </summary>
        Public Function Reply() As Byte()
            Dim said As Byte() = m_Reply.ToArray()
            m_Reply.Clear()
            Return said
        End Function

        Private Sub Execute(ByVal line As String)
            Dim start As Integer = line.IndexOf("AT", StringComparison.OrdinalIgnoreCase)
            If start < 0 Then Return
            Dim command As String = line.Substring(start).ToUpperInvariant()
            If command = "AT+CMEE=1" OrElse command = "AT+CMGF=1" Then
                Say(vbCrLf & "OK" & vbCrLf)
            ElseIf command.StartsWith("AT+CSMP=") Then
                ' The fourth value is the data coding scheme: 8 is UCS2.
                Dim values As String() = command.Substring(8).Split(","c)
                m_IsUCS2 = values.Length > 3 AndAlso values(3).Trim() = "8"
                Say(vbCrLf & "OK" & vbCrLf)
            ElseIf command = "AT+CPIN?" Then
                Say(vbCrLf & "+CPIN: READY" & vbCrLf & vbCrLf & "OK" & vbCrLf)
            ElseIf command.StartsWith("AT+CMGS=""") AndAlso command.EndsWith("""") AndAlso command.Length > 10 Then
                m_Number = line.Substring(start + 9, command.Length - 10)
                Say(vbCrLf & "> ")
            Else
                Say(vbCrLf & "ERROR" & vbCrLf)
            End If
        End Sub

        Private Sub Deliver()
            Dim text As String = m_Body.ToString()
            If m_IsUCS2 Then
                ' Four hex digits per UTF-16 unit, high byte first.
                Dim decoded As New StringBuilder()
                For index As Integer = 0 To text.Length - 4 Step 4
                    decoded.Append(ChrW(Convert.ToInt32(text.Substring(index, 4), 16)))
                Next
                text = decoded.ToString()
            End If
            m_Sent += 1
            Console.WriteLine("SMS to " & m_Number & ": " & text)
            Say(vbCrLf & "+CMGS: " & m_Sent & vbCrLf & vbCrLf & "OK" & vbCrLf)
            m_Number = Nothing
            m_Body.Clear()
        End Sub

        ''' <summary>
        ''' The modem's replies use only characters whose GSM codes are their ASCII codes.
        ''' </summary>
        Private Sub Say(ByVal text As String)
            m_Reply.AddRange(Encoding.ASCII.GetBytes(text))
        End Sub

    End Class

End Module
