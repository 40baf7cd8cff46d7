Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Debian's aiosmtpd on 127.0.0.1, storing each mail it receives in a Maildir.
''' </summary>
Public Class SmtpServer
    Implements IDisposable

    Public ReadOnly Port As Integer
    ''' <summary>
    ''' A unique temporary Maildir is created for each fixture, so separate runs never share mail.
    ''' </summary>
    Private ReadOnly mailDir As String = Path.Combine(Path.GetTempPath(), "mail-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process

    Sub New()
        ' Binding to port 0 lets the OS pick a free port. The listener is then stopped so aiosmtpd
        ' can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        server = Process.Start("aiosmtpd", "-n -l 127.0.0.1:" & Port & " -c aiosmtpd.handlers.Mailbox " & mailDir)
        ' The loop tries to connect up to 100 times, 100 ms apart, which waits about ten seconds
        ' for aiosmtpd to accept connections.
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("aiosmtpd did not start")
    End Sub

    ''' <summary>The messages stored since the last call, each as its whole text.</summary>
    Function TakeMessages() As List(Of String)
        Dim messages As New List(Of String)
        ' The Mailbox handler stores delivered mail as files under the Maildir's "new" folder.
        Dim folder As String = Path.Combine(mailDir, "new")
        If Directory.Exists(folder) Then
            For Each file As String In Directory.GetFiles(folder)
                messages.Add(IO.File.ReadAllText(file))
                ' Each file is deleted after it is read, so every message is returned only once.
                IO.File.Delete(file)
            Next
        End If
        Return messages
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed and waited for before its Maildir is deleted.
        server.Kill()
        server.WaitForExit()
        If Directory.Exists(mailDir) Then Directory.Delete(mailDir, True)
    End Sub
End Class
