''' <summary>
''' Does the alarm caller's part: creates CommSMS through its ProgId, opens the port, sends one SMS
''' and lets go of the port.
''' </summary>
Module Module1

    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.WriteLine("usage: AlarmCallerExample.exe <port> <settings> <number> <text> [modem type]")
            Return 2
        End If
        Dim sms As Object = CreateObject("CommSMS_NET.CommSMS")
        If args.Length > 4 Then sms.m_ModemType = args(4)
        Console.WriteLine("Initialize: " & sms.Initialize(CInt(args(0)), args(1)))
        Console.WriteLine("IsConnected: " & sms.IsConnected)
        Console.WriteLine("Status: " & sms.Status)
        Console.WriteLine("SendSMS: " & sms.SendSMS(args(2), args(3), sms.IsUnicodeSMS(args(3))))
        Console.WriteLine("ErrorCode: " & sms.ErrorCode & " " & sms.ErrorMessage)
        Console.WriteLine("IsCommPortOpen: " & sms.IsCommPortOpen)
        sms.Terminate()
        Return 0
    End Function

End Module
