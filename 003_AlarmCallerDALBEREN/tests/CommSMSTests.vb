Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' CommSMS as the alarm caller joins it: created through its ProgId and used late-bound.
''' </summary>
Public Class CommSMSTests

    Private Const Number As String = "0912345678"
    Private Const Settings As String = "9600,n,8,1"

    Private Shared Function NewCommSMS() As Object
        Return CreateObject("CommSMS_NET.CommSMS")
    End Function

    ''' <summary>
    ''' A CommSMS whose port is open to the stand-in's gateway.
    ''' </summary>
    Private Shared Function OpenOnGateway() As Object
        Dim sms As Object = NewCommSMS()
        Assert.True(sms.Initialize(1, Settings))
        Return sms
    End Function

    <Fact>
    Public Sub InitializeFailsWhereNothingListens()
        Dim unused As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        unused.Start()
        Environment.SetEnvironmentVariable("MSCOMM_COM1", "127.0.0.1:" & CType(unused.LocalEndpoint, Net.IPEndPoint).Port)
        unused.Stop()
        Dim sms As Object = NewCommSMS()
        Assert.False(sms.Initialize(1, Settings))
        Assert.Equal(1, sms.ErrorCode)
        Assert.Equal("Fail, communication error.", sms.ErrorMessage)
        Assert.False(sms.IsCommPortOpen)
    End Sub

    <Fact>
    Public Sub InitializeOpensThePortToTheGateway()
        Using gateway As New StandIn()
            Dim sms As Object = OpenOnGateway()
            Assert.Equal(0, sms.ErrorCode)
            Assert.True(sms.IsCommPortOpen)
            sms.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub IsConnectedReadsTheGatewaysLink()
        Using gateway As New StandIn()
            Dim sms As Object = OpenOnGateway()
            Assert.True(sms.IsConnected)
            sms.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub StatusIsReadyWhenTheSIMIs()
        Using gateway As New StandIn()
            Dim sms As Object = OpenOnGateway()
            Assert.Equal(0, sms.Status)
            sms.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub SendSMSDeliversPlainText()
        Using gateway As New StandIn()
            Dim sms As Object = OpenOnGateway()
            Assert.False(sms.IsUnicodeSMS("Fire alarm, zone 3"))
            Assert.True(sms.SendSMS(Number, "Fire alarm, zone 3", False))
            Assert.Equal(0, sms.ErrorCode)
            Assert.Equal("SMS to " & Number & ": Fire alarm, zone 3", gateway.LinesUntil("SMS to ").Last())
            sms.Terminate()
        End Using
    End Sub

    ''' <summary>
    ''' A short text goes in one write; one of 70 characters, 280 hex digits, in two.
    ''' </summary>
    <Fact>
    Public Sub SendSMSDeliversUnicodeText()
        Using gateway As New StandIn()
            Dim sms As Object = OpenOnGateway()
            For Each text As String In {"警報：三號機房溫度過高", String.Concat(Enumerable.Repeat("火警警報", 17)) & "完畢"}
                Assert.True(sms.IsUnicodeSMS(text))
                Assert.True(sms.SendSMS(Number, text, True))
                Assert.Equal("SMS to " & Number & ": " & text, gateway.LinesUntil("SMS to ").Last())
            Next
            sms.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub TerminateDropsTheLine()
        Using gateway As New StandIn()
            Dim sms As Object = OpenOnGateway()
            sms.Terminate()
            Assert.Equal("line dropped (gateway)", gateway.LinesUntil("line dropped").Last())
        End Using
    End Sub

    ''' <summary>
    ''' Each check SendSMS makes before it talks to the modem gives its code, and nothing is sent.
    ''' </summary>
    <Fact>
    Public Sub SendSMSRefusesWhatItCannotSend()
        Using gateway As New StandIn()
            Dim sms As Object = NewCommSMS()
            Assert.False(sms.SendSMS(Number, "Hello", False))
            Assert.Equal(1, sms.ErrorCode)
            sms.Initialize(1, Settings)
            ' Number, text, sent as Unicode, then the code and message that SendSMS gives.
            Dim refused As Object()() = {
                New Object() {"  ", "Hello", False, 7, "Fail, the telephone number is blank."},
                New Object() {Number, "", False, 6, "Fail, message is blank."},
                New Object() {Number, "警報", False, 10, "Fail, message content is invalid."},
                New Object() {Number, New String("a"c, 161), False, 8, "Fail, message is too long."},
                New Object() {Number, New String("警"c, 71), True, 8, "Fail, message is too long."}}
            For Each attempt As Object() In refused
                Assert.False(sms.SendSMS(attempt(0), attempt(1), attempt(2)))
                Assert.Equal(attempt(3), sms.ErrorCode)
                Assert.Equal(attempt(4), sms.ErrorMessage)
            Next
            sms.Terminate()
            Assert.DoesNotContain(gateway.LinesUntil("line dropped"), Function(line) line.StartsWith("SMS to "))
        End Using
    End Sub

    ''' <summary>
    ''' With a modem type other than ModBus the commands go straight to the port, with no frames.
    ''' </summary>
    <Fact>
    Public Sub SendSMSStraightToAModemDeliversTheText()
        Using modem As New StandIn()
            Dim sms As Object = NewCommSMS()
            sms.m_ModemType = "GSM"
            sms.CommRetry = 0 ' one try of the model-ID frame, which a plain modem leaves unanswered
            Assert.True(sms.Initialize(2, Settings))
            Assert.False(sms.IsConnected)
            Assert.True(sms.SendSMS(Number, "Fire alarm, zone 3", False))
            Assert.Equal(0, sms.ErrorCode)
            Assert.Equal("SMS to " & Number & ": Fire alarm, zone 3", modem.LinesUntil("SMS to ").Last())
            sms.Terminate()
        End Using
    End Sub

End Class
