Imports Xunit

''' <summary>
''' The conversions SendSMS and the reply parsing rest on.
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
        GSMASCIIUtil.Unicode2GSMCode("@_$[OK" & vbCrLf, gsm, "")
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

End Class
