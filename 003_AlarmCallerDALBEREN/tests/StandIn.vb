Imports System.Collections.Concurrent

''' <summary>
''' Runs the gateway's stand-in on free loopback ports, points MSCOMM_COM1 at its gateway and
''' MSCOMM_COM2 at its plain modem, and collects what it prints.
''' </summary>
Friend NotInheritable Class StandIn
    Implements IDisposable

    Private ReadOnly m_Process As Process
    Private ReadOnly m_Lines As New BlockingCollection(Of String)

    Public Sub New()
        Dim program As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DalberenGateway.exe")
        m_Process = Process.Start(New ProcessStartInfo("mono", """" & program & """ 0 --modem 0") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8})
        AddHandler m_Process.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then m_Lines.Add(e.Data)
        m_Process.BeginOutputReadLine()
        Environment.SetEnvironmentVariable("MSCOMM_COM1", LinesUntil("gateway listening on ").Last().Substring(21))
        Environment.SetEnvironmentVariable("MSCOMM_COM2", LinesUntil("modem listening on ").Last().Substring(19))
    End Sub

    ''' <summary>
    ''' The lines printed from here up to the first that starts with start.
    ''' </summary>
    Public Function LinesUntil(ByVal start As String) As List(Of String)
        Dim lines As New List(Of String)
        Dim line As String = Nothing
        Do
            If Not m_Lines.TryTake(line, 20000) Then Throw New TimeoutException("The stand-in printed no line starting with " & start)
            lines.Add(line)
        Loop Until line.StartsWith(start)
        Return lines
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Process.Kill()
        m_Process.Dispose()
    End Sub

End Class
