Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A mail server for one test: Python's smtpd DebuggingServer on a free port of 127.0.0.1, whose
''' printout of every delivered mail is collected. Point the configuration's SmtpPort at Port.
''' </summary>
Public Class SmtpCapture
    Implements IDisposable

    Private Const MessageStart As String = "---------- MESSAGE FOLLOWS ----------"
    Private ReadOnly m_server As Process
    Private ReadOnly m_output As New Text.StringBuilder

    Public ReadOnly Property Port As Integer

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        m_server = New Process With {.StartInfo = New ProcessStartInfo("python3", "-u -W ignore -m smtpd -n -c DebuggingServer 127.0.0.1:" & Port) With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler m_server.OutputDataReceived,
            Sub(sender As Object, e As DataReceivedEventArgs)
                SyncLock m_output
                    m_output.AppendLine(e.Data)
                End SyncLock
            End Sub
        m_server.Start()
        m_server.BeginOutputReadLine()
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New InvalidOperationException("python3 -m smtpd did not start on port " & Port)
    End Sub

    ''' <summary>
    ''' The printout of each mail delivered so far (its header and MIME lines, one quoted line
    ''' each), after waiting up to five seconds for at least the expected number.
    ''' </summary>
    Public Function Mails(Optional ByVal expected As Integer = 0) As List(Of String)
        Dim found As New List(Of String)
        For attempt As Integer = 1 To 50
            SyncLock m_output
                found = m_output.ToString().Split({MessageStart}, StringSplitOptions.None).Skip(1).ToList()
            End SyncLock
            If found.Count >= expected Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return found
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_server.HasExited Then m_server.Kill()
        m_server.Dispose()
    End Sub

End Class
