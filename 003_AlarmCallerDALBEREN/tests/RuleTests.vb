Imports Xunit

''' <summary>
''' The conversions, frames, settings and folders that the jobs rest on.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub UnicodeHexIsFourDigitsHighByteFirstBothWays()
        Assert.Equal("00480069", CodeUtil.Str2UnicodeHex("Hi"))
        Assert.Equal("8B665831", CodeUtil.Str2UnicodeHex("警報"))
        Assert.Equal("Hi", CodeUtil.UnicodeHex2Str("00480069"))
        Assert.Equal("警報", CodeUtil.UnicodeHex2Str("8B665831"))
        Assert.Equal("", CodeUtil.Str2UnicodeHex(""))
        Assert.Equal("", CodeUtil.UnicodeHex2Str(""))
    End Sub

    ''' <summary>
    ''' Modem replies come in the GSM alphabet: @ is 0, _ is 17, $ is 2, [ is the escape pair 27 60,
    ''' and a character ASCII lacks (é, 5) reads as ?.
    ''' </summary>
    <Fact>
    Public Sub GSMReplyTextReadsAsASCII()
        Dim reply As Byte() = {13, 10, 43, 67, 77, 71, 83, 58, 32, 49, 13, 10, 0, 17, 2, 27, 60, 5, 13, 10, 79, 75, 13, 10}
        Dim text As String = Nothing
        Assert.True(GSMASCIIUtil.GSMCode2Unicode(reply, text, ""))
        Assert.Equal(vbCrLf & "+CMGS: 1" & vbCrLf & "@_$[?" & vbCrLf & "OK" & vbCrLf, text)

        Dim gsm As String = Nothing
        Assert.True(GSMASCIIUtil.Unicode2GSMCode("@_$[OK" & vbCrLf, gsm, ""))
        Assert.Equal(ChrW(0) & ChrW(17) & ChrW(2) & ChrW(27) & ChrW(60) & "OK" & vbCrLf, gsm)
    End Sub

    ''' <summary>
    ''' An empty reply converts to nothing, which counts as failure and leaves the text as it was.
    ''' </summary>
    <Fact>
    Public Sub EmptyGSMReplyFailsAndKeepsTheText()
        Dim text As String = "kept"
        Assert.False(GSMASCIIUtil.GSMCode2Unicode(New Byte() {}, text, ""))
        Assert.Equal("kept", text)
    End Sub

    ''' <summary>
    ''' CommWrite sends bytes 1 to lenBuffer of the 1-based frame and nothing more.
    ''' </summary>
    <Fact>
    Public Sub CommWriteSendsTheFrameAlone()
        Dim device As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        device.Start()
        Environment.SetEnvironmentVariable("MSCOMM_COM9", "127.0.0.1:" & CType(device.LocalEndpoint, Net.IPEndPoint).Port)
        Dim port As New AxMSCommLib.AxMSComm With {.CommPort = 9}
        port.PortOpen = True
        Using link As Net.Sockets.TcpClient = device.AcceptTcpClient()
            Assert.True(CommSMSMain.CommWrite(port, New Byte() {0, 247, 4, 0, 6, 0, 1, 0, 0}, 6))
            port.PortOpen = False
            Dim received As New IO.MemoryStream()
            link.GetStream().CopyTo(received)
            Assert.Equal(New Byte() {247, 4, 0, 6, 0, 1}, received.ToArray())
        End Using
        device.Stop()
    End Sub

    ''' <summary>
    ''' A key written to an empty section goes under its header, whether another section follows it
    ''' or it ends the text; the other section's same key stays as it was.
    ''' </summary>
    <Fact>
    Public Sub WriteSettingStringFillsAnEmptySection()
        Dim text As String = "[Alarm]" & vbCrLf & "[Port]" & vbCrLf & "Retry=1" & vbCrLf
        Assert.Null(SettingDNetUtil.WriteSettingString(text, "Alarm", "Retry", "3"))
        Assert.Equal("[Alarm]" & vbCrLf & "Retry=3" & vbCrLf & "[Port]" & vbCrLf & "Retry=1" & vbCrLf, text)

        text = "[Port]" & vbCrLf & "Retry=1" & vbCrLf & "[Alarm]" & vbCrLf
        Assert.Null(SettingDNetUtil.WriteSettingString(text, "Alarm", "Retry", "3"))
        Assert.Equal("[Port]" & vbCrLf & "Retry=1" & vbCrLf & "[Alarm]" & vbCrLf & "Retry=3" & vbCrLf, text)
    End Sub

    ''' <summary>
    ''' CreateFolder and CreateFolderX make a folder that is already there afresh, empty.
    ''' </summary>
    <Fact>
    Public Sub CreateFolderMakesAnExistingFolderAfresh()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        For Each create As Func(Of String, Boolean) In New Func(Of String, Boolean)() {AddressOf FileUtil.CreateFolder, AddressOf FileUtil.CreateFolderX}
            IO.Directory.CreateDirectory(folder)
            IO.File.WriteAllText(IO.Path.Combine(folder, "old.log"), "old")
            Assert.True(create(folder))
            Assert.Empty(IO.Directory.GetFileSystemEntries(folder))
        Next
        IO.Directory.Delete(folder)
    End Sub

End Class
