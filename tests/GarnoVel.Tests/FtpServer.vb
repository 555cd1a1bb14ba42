Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' A local FTP server (Debian's python3-pyftpdlib) on 127.0.0.1 for the transfer tests, user and
''' password "garnovel", serving a new folder.
''' </summary>
Public Class FtpServer
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "garnovel-ftp-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Private ReadOnly server As Process

    Public Sub New()
        Directory.CreateDirectory(Root)
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        server = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {Port} -w -d ""{Root}"" -u garnovel -P garnovel") With {.UseShellExecute = False, .RedirectStandardError = True})
        server.BeginErrorReadLine()
        Dim deadline = Now.AddSeconds(15)
        Do
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Exit Do
                End Using
            Catch ex As SocketException When Now < deadline
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public ReadOnly Property Address As String
        Get
            Return "127.0.0.1:" & Port
        End Get
    End Property

    ''' <summary>
    ''' Empties the served folder and makes the given folders in it.
    ''' </summary>
    Public Sub Reset(ParamArray folders() As String)
        Directory.Delete(Root, True)
        For Each folder In folders
            Directory.CreateDirectory(Path.Combine(Root, folder))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not server.HasExited Then server.Kill()
    End Sub

End Class
