' Stand-in for the web folder the launcher updates from (a WebDAV folder on a Windows web server):
' serves the files of a local folder on this machine's loopback, with GET, If-Modified-Since,
' PROPFIND (Depth 1 or infinity) and, when a user is given, basic authentication.
Imports System
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Namespace UpdateServer

    Public Module Program
        ' UpdateServer <folder> <port> [<user> <password>]
        Public Sub Main(args() As String)
            Dim server As New FolderServer(args(0), Integer.Parse(args(1)), If(args.Length > 2, args(2), ""), If(args.Length > 3, args(3), ""))
            server.Start()
            Console.WriteLine("Serving {0} at {1}", args(0), server.Url)
            Thread.Sleep(Timeout.Infinite)
        End Sub
    End Module

    Public Class FolderServer
        Private ReadOnly _Folder As String
        Private ReadOnly _User As String
        Private ReadOnly _Password As String
        Private ReadOnly _Listener As New HttpListener
        Public ReadOnly Url As String

        Public Sub New(folder As String, port As Integer, user As String, password As String)
            _Folder = Path.GetFullPath(folder)
            _User = user
            _Password = password
            Url = "http://127.0.0.1:" & port & "/"
            _Listener.Prefixes.Add(Url)
        End Sub

        Public Sub Start()
            _Listener.Start()
            Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
            worker.Start()
        End Sub

        Public Sub [Stop]()
            _Listener.Close()
        End Sub

        Private Sub Serve()
            While _Listener.IsListening
                Dim context As HttpListenerContext
                Try
                    context = _Listener.GetContext()
                Catch ex As Exception
                    Exit While
                End Try
                Try
                    Answer(context.Request, context.Response)
                Catch ex As Exception
                    context.Response.StatusCode = 500
                End Try
                context.Response.Close()
            End While
        End Sub

        Private Sub Answer(request As HttpListenerRequest, response As HttpListenerResponse)
            ' The Authorization header must equal this exact string, so a request whose scheme is
            ' written in another case is refused, although Basic authentication treats the scheme
            ' name without regard to case.
            If _User.Length > 0 AndAlso request.Headers("Authorization") <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(_User & ":" & _Password)) Then
                response.StatusCode = 401
                response.AddHeader("WWW-Authenticate", "Basic realm=""update""")
                Return
            End If
            Dim localPath As String = Path.Combine(_Folder, Uri.UnescapeDataString(request.Url.AbsolutePath).TrimStart("/"c))
            If request.HttpMethod = "PROPFIND" Then
                ' The request body is ignored: every entry carries the same three properties
                ' whatever the client asked for, where a WebDAV server returns the properties
                ' requested.
                Dim body As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><a:multistatus xmlns:a=""DAV:"">")
                ' A missing Depth header and Depth 0 both give one level of children here, whereas
                ' WebDAV treats a PROPFIND without Depth as infinity and Depth 0 as the resource
                ' alone.
                AddEntries(body, localPath, If(request.Headers("Depth") = "infinity", Integer.MaxValue, 1))
                Send(response, 207, "text/xml", Encoding.UTF8.GetBytes(body.Append("</a:multistatus>").ToString()))
            ElseIf Directory.Exists(localPath) Then
                Send(response, 200, "text/plain", Encoding.UTF8.GetBytes(String.Join(vbLf, Directory.GetFileSystemEntries(localPath))))
            ElseIf File.Exists(localPath) Then
                Dim modified As Date = File.GetLastWriteTimeUtc(localPath)
                Dim since As Date
                If Date.TryParse(request.Headers("If-Modified-Since"), Nothing, Globalization.DateTimeStyles.AdjustToUniversal, since) AndAlso modified.AddTicks(-(modified.Ticks Mod TimeSpan.TicksPerSecond)) <= since Then
                    response.StatusCode = 304
                    Return
                End If
                response.AddHeader("Last-Modified", modified.ToString("r"))
                Send(response, 200, "application/octet-stream", File.ReadAllBytes(localPath))
            Else
                response.StatusCode = 404
            End If
        End Sub

        ' The resource itself, then its children down to the given depth.
        Private Sub AddEntries(body As StringBuilder, localPath As String, depth As Integer)
            Dim isFolder As Boolean = Directory.Exists(localPath)
            Dim relative As String = localPath.Substring(_Folder.Length).Replace(Path.DirectorySeparatorChar, "/"c).TrimStart("/"c)
            body.AppendFormat("<a:response><a:href>{0}{1}{2}</a:href><a:propstat><a:prop><a:displayname>{3}</a:displayname><a:iscollection>{4}</a:iscollection><a:getlastmodified>{5}</a:getlastmodified></a:prop></a:propstat></a:response>",
                Url, relative, If(isFolder AndAlso relative.Length > 0, "/", ""), Security.SecurityElement.Escape(Path.GetFileName(localPath.TrimEnd(Path.DirectorySeparatorChar))),
                If(isFolder, 1, 0), If(isFolder, Directory.GetLastWriteTimeUtc(localPath), File.GetLastWriteTimeUtc(localPath)).ToString("r"))
            If isFolder AndAlso depth > 0 Then
                For Each entry As String In Directory.GetFileSystemEntries(localPath)
                    AddEntries(body, entry, depth - 1)
                Next
            End If
        End Sub

        Private Shared Sub Send(response As HttpListenerResponse, status As Integer, contentType As String, content() As Byte)
            response.StatusCode = status
            response.ContentType = contentType
            response.ContentLength64 = content.Length
            response.OutputStream.Write(content, 0, content.Length)
        End Sub
    End Class

End Namespace
