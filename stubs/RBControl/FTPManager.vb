' Stand-in for the ERP framework (RBControl): FTP transfer with a sync target's partner server.
' Server ("host:port"), user and password are the system options <prefix>Server, <prefix>User
' and <prefix>Password, the prefix being the target's name in the options.
Imports System.IO
Imports System.Net

Public Class FTPManager

    Private server As String
    Private credentials As NetworkCredential

    Public Sub New(target As LogManager.SyncTarget)
        checkCredentials(target)
    End Sub

    Private Shared Function optionPrefix(target As LogManager.SyncTarget) As String
        Select Case target
            Case LogManager.SyncTarget.edifact
                Return "LohmannRauscher"
            Case LogManager.SyncTarget.Bergmann
                Return "BergmannShop"
            Case Else
                Return target.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Reads the target's server and access data; False when one of them is not set.
    ''' </summary>
    Public Function checkCredentials(target As LogManager.SyncTarget) As Boolean
        Dim prefix = optionPrefix(target)
        server = SystemOptionsManager.getOption(prefix & "Server")
        Dim user = SystemOptionsManager.getOption(prefix & "User")
        Dim password = SystemOptionsManager.getOption(prefix & "Password")
        credentials = New NetworkCredential(user, password)
        Return Not (String.IsNullOrEmpty(server) OrElse String.IsNullOrEmpty(user) OrElse IsNothing(password))
    End Function

    Private Function request(path As String, method As String) As FtpWebRequest
        Dim req = DirectCast(WebRequest.Create("ftp://" & server & "/" & path.TrimStart("/"c)), FtpWebRequest)
        req.Method = method
        req.Credentials = credentials
        req.UsePassive = True
        req.KeepAlive = False
        req.Timeout = 20000
        Return req
    End Function

    Private Function run(path As String, method As String) As String
        Using response = request(path, method).GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Logs in and lists the server's root folder; True when that works.
    ''' </summary>
    Public Function connect(target As LogManager.SyncTarget) As Boolean
        Try
            Return checkCredentials(target) AndAlso checkExists("/")
        Catch ex As Exception
            LogManager.logError(ex, "FTP-Verbindung zu " & server & " fehlgeschlagen.")
            Return False
        End Try
    End Function

    Public Function testConnection(target As LogManager.SyncTarget) As Boolean
        Try
            Return connect(target)
        Finally
            disconnect()
        End Try
    End Function

    Public Function checkExists(path As String) As Boolean
        Try
            run(path, WebRequestMethods.Ftp.ListDirectory)
            Return True
        Catch ex As WebException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The names of the files in the server folder.
    ''' </summary>
    Public Function readFileNames(folder As String) As List(Of String)
        Return run(folder, WebRequestMethods.Ftp.ListDirectory).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(n) IO.Path.GetFileName(n.TrimEnd("/"c))).ToList()
    End Function

    Public Function uploadFile(localFile As String, serverFolder As String, Optional overwrite As Boolean = True, Optional testMode As Boolean = False) As Boolean
        Try
            Dim req = request(serverFolder.TrimEnd("/"c) & "/" & IO.Path.GetFileName(localFile), WebRequestMethods.Ftp.UploadFile)
            Dim content = File.ReadAllBytes(localFile)
            Using stream = req.GetRequestStream()
                stream.Write(content, 0, content.Length)
            End Using
            req.GetResponse().Close()
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "FTP-Upload von " & localFile & " fehlgeschlagen.")
            Return False
        End Try
    End Function

    Public Function downloadFile(remotePath As String, localPath As String, fileName As String, Optional overwrite As Boolean = False) As Boolean
        Try
            If File.Exists(localPath) AndAlso Not overwrite Then Return False
            Using response = request(remotePath, WebRequestMethods.Ftp.DownloadFile).GetResponse(), target = File.Create(localPath)
                response.GetResponseStream().CopyTo(target)
            End Using
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "FTP-Download von " & fileName & " fehlgeschlagen.")
            Return False
        End Try
    End Function

    Public Function deleteFileOnServer(path As String) As Boolean
        Try
            run(path, WebRequestMethods.Ftp.DeleteFile)
            Return True
        Catch ex As WebException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each request has its own connection (no keep-alive), so nothing stays open.
    ''' </summary>
    Public Sub disconnect()
    End Sub

End Class
