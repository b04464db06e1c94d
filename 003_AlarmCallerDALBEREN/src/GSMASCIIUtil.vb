''' <summary>
''' Converts text between GSM-coded bytes and .NET strings by way of ASCII bytes, with the GSM
''' mapping done by AlarmCallerSCFCSharp.SIMUtil. A converter return of zero counts as failure. The
''' tmpErrorStr parameter is never assigned by these functions.
''' </summary>
Module GSMASCIIUtil
    Public Function GSMCode2Unicode(ByVal tmpGSMCodeBytes() As Byte, ByRef tmpUnicodeStr As String, ByRef tmpErrorStr As String) As Boolean
        GSMCode2Unicode = False

        Dim tmpASCIICodeBytes() As Byte
        tmpASCIICodeBytes = Nothing
        Dim ReturnValue As Integer

        ReturnValue = AlarmCallerSCFCSharp.SIMUtil.GSMToASCIIBytes(tmpGSMCodeBytes, tmpASCIICodeBytes)
        ' On failure tmpUnicodeStr is left unchanged.
        If ReturnValue = 0 Then Return GSMCode2Unicode

        tmpUnicodeStr = System.Text.Encoding.ASCII.GetString(tmpASCIICodeBytes)

        Return True
    End Function
    Public Function GSMCode2Unicode(ByVal tmpGSMCodeStr As String, ByRef tmpUnicodeStr As String, ByRef tmpErrorStr As String) As Boolean
        GSMCode2Unicode = False

        Dim tmpASCIICodeBytes() As Byte

        ' This overload does no GSM mapping; it only passes the string through ASCII, so non-ASCII
        ' characters become '?'.
        tmpASCIICodeBytes = System.Text.Encoding.ASCII.GetBytes(tmpGSMCodeStr)
        tmpUnicodeStr = System.Text.Encoding.ASCII.GetString(tmpASCIICodeBytes)

        Return True
    End Function
    Public Function Unicode2GSMCode(ByVal tmpUnicodeStr As String, ByRef tmpGSMCodeStr As String, ByRef tmpErrorStr As String) As Boolean

        Dim tmpGSMCodeBytes() As Byte
        Dim tmpASCIICodeBytes() As Byte
        tmpGSMCodeBytes = Nothing
        Dim ReturnValue As Integer

        tmpASCIICodeBytes = System.Text.Encoding.ASCII.GetBytes(tmpUnicodeStr)
        ReturnValue = AlarmCallerSCFCSharp.SIMUtil.ASCIIToGSMBytes(tmpASCIICodeBytes, tmpGSMCodeBytes)
        tmpGSMCodeStr = System.Text.Encoding.ASCII.GetString(tmpGSMCodeBytes)
        ' The output string is assigned before the check, so it is set even when this returns
        ' False.
        Return ReturnValue > 0

    End Function

End Module
