' Runs a small HTTP server for the plugin and makes outbound HTTP requests on its behalf. Start
' opens an HttpListener and a background thread, and that thread passes each incoming context to
' HandleRequest one at a time. HandleRequest checks Basic credentials, then sends the request to a
' registered page, the file tree listing or a file under html/. A StateObject carries each
' request's details to the page code. hswebrequest sends GET or POST requests out, form-encodes
' the payload and maps certificate failures to the text "CertificateError".
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web
Imports HomeSeerAPI

''' <summary>
''' The web server: constants shared by the web server code (BufferSize sets the length of each
''' request's receive buffer), and the listener that serves the registered pages and html/.
''' </summary>
Public Class Web_Server

#Region "Web Server Constant Declarations"
    '***************************************************************************************
    'CONSTANTS
    '***************************************************************************************

    Public Const BufferSize As Integer = 8192
#End Region

    ''' <summary>
    ''' Start creates this listener and Stop stops it, and the Listen thread reads it on every loop
    ''' pass, so it is shared by all three.
    ''' </summary>
    Private Shared mvarListener As HttpListener

    ''' <summary>
    ''' Listens on gWebSvrPort. Requests are served one at a time, so gCurrentUserObj is the user
    ''' of the request being served.
    ''' </summary>
    Public Shared Sub Start()
        ' A failure is logged and not thrown, so the caller is not told that the server failed to
        ' start.
        Try
            mvarListener = New HttpListener
            ' The "*" host matches requests for any host name on the port.
            mvarListener.Prefixes.Add("http://*:" & gWebSvrPort.ToString & "/")
            mvarListener.Start()
            ' The thread runs in the background, so it does not keep the process alive at
            ' shutdown.
            Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True, .Name = "WebServer"}
            t.Start()
            WriteMon("Web Server", "Listening on port " & gWebSvrPort.ToString)
        Catch ex As Exception
            WriteMon("Error", "Starting the web server on port " & gWebSvrPort.ToString & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Once the listener stops, GetContext in Listen throws and IsListening becomes false, so that
    ''' thread exits without logging an error.
    ''' </summary>
    Public Shared Sub [Stop]()
        Try
            If mvarListener IsNot Nothing Then mvarListener.Stop()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub Listen()
        ' HandleRequest finishes before the next GetContext call, which is why requests are served
        ' one at a time.
        Do While mvarListener.IsListening
            Try
                HandleRequest(mvarListener.GetContext)
            Catch ex As Exception
                If mvarListener.IsListening Then WriteMon("Error", "In web server: " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Checks HTTP Basic credentials against UserList: the name in any case, the password exactly.
    ''' Returns Nothing when they match no user.
    ''' </summary>
    Friend Shared Function CheckHTTPAuth(authorization As String) As Users
        ' The "Basic " prefix is matched case-sensitively; any other scheme or a missing header is
        ' rejected.
        If authorization Is Nothing OrElse Not authorization.StartsWith("Basic ") Then Return Nothing
        Dim parts() As String
        Try
            ' Substring(6) skips "Basic ", and splitting into at most 2 parts lets a password
            ' contain colons: "bob:a:b" gives user "bob" and password "a:b". Base64 that is not
            ' valid throws and returns Nothing.
            parts = Encoding.UTF8.GetString(Convert.FromBase64String(authorization.Substring(6).Trim)).Split(New Char() {":"c}, 2)
        Catch ex As Exception
            Return Nothing
        End Try
        ' A decoded value with no colon gives one part and is rejected.
        If parts.Length < 2 Then Return Nothing
        ' The first entry in UserList that matches is returned.
        For Each kvp As DictionaryEntry In UserList
            Dim u As Users = kvp.Value
            If u.username.ToUpper = parts(0).ToUpper AndAlso u.password = parts(1) Then Return u
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The file tree's (jqLocalFileSelector's) listing of the folder posted as dir, which the tree escapes once
    ''' more: its folders, then its files, each with its full path as rel.
    ''' </summary>
    Friend Shared Function FileTreeListing(post As String) As String
        ' ParseQueryString decodes the value once, and UnescapeDataString removes the tree's
        ' second escaping. A missing dir becomes "", which fails Directory.Exists.
        Dim folder As String = Uri.UnescapeDataString(If(HttpUtility.ParseQueryString(post)("dir"), ""))
        Dim sb As New StringBuilder("<ul class=""jqueryFileTree"" style=""display: none;"">")
        ' A folder that does not exist gives only the empty <ul></ul>.
        If Directory.Exists(folder) Then
            For Each d As String In Directory.GetDirectories(folder).OrderBy(Function(x) x)
                ' Backslashes become forward slashes and a trailing "/" is added, so the rel value
                ' can be posted back as the next dir.
                sb.Append("<li class=""directory collapsed""><a href=""#"" rel=""" & HttpUtility.HtmlAttributeEncode(d.Replace("\", "/") & "/") & """>" & HttpUtility.HtmlEncode(Path.GetFileName(d)) & "</a></li>")
            Next
            For Each f As String In Directory.GetFiles(folder).OrderBy(Function(x) x)
                ' The class comes from the lowercased extension without its dot: "C:\a\Log.TXT"
                ' gives "file ext_txt" with rel "C:/a/Log.TXT".
                sb.Append("<li class=""file ext_" & Path.GetExtension(f).TrimStart("."c).ToLower & """><a href=""#"" rel=""" & HttpUtility.HtmlAttributeEncode(f.Replace("\", "/")) & """>" & HttpUtility.HtmlEncode(Path.GetFileName(f)) & "</a></li>")
            Next
        End If
        Return sb.Append("</ul>").ToString
    End Function

    ''' <summary>
    ''' GET /page returns the registered page, POST /page its postBackProc answer; any other path
    ''' is a file under html/ next to the exe, but /_files, the file tree's folder listing. A user whose page_access lacks the page's
    ''' PAGE_ACCESS_ flag gets 403.
    ''' </summary>
    Private Shared Sub HandleRequest(ctx As HttpListenerContext)
        Dim req As HttpListenerRequest = ctx.Request
        Dim resp As HttpListenerResponse = ctx.Response
        ' The body starts empty, so 401, 404 and 500 replies are sent with zero length.
        Dim body() As Byte = {}
        Try
            Dim u As Users = CheckHTTPAuth(req.Headers("Authorization"))
            If u Is Nothing Then
                ' The WWW-Authenticate header with 401 makes a browser ask for credentials.
                resp.StatusCode = 401
                resp.AddHeader("WWW-Authenticate", "Basic realm=""Scheduler""")
            Else
                ' This shared field is set before page code runs, which only holds because one
                ' thread serves every request.
                gCurrentUserObj = u
                Dim state As New StateObject
                state.UserName = u.username
                state.UserRights = u.Rights
                state.remoteip = req.RemoteEndPoint.Address.ToString
                state.htmlpage = req.Url.LocalPath.TrimStart("/"c)
                state.Link = req.RawUrl
                state.content_type = req.ContentType
                ' The lookup uses RawUrl, so the query string is included.
                Dim page As clsPageBuilder = clsPageBuilder.findRegisteredPage(req.RawUrl)
                If page IsNot Nothing Then
                    page.PageUserName = u.username
                    resp.ContentType = page.ContentType
                    Dim flag As Users.ePAGE_ACCESS
                    ' If no ePAGE_ACCESS member is named PAGE_ACCESS_ plus the page name, TryParse
                    ' fails and the page is open to every user. Page "events" maps to
                    ' PAGE_ACCESS_EVENTS, and a user without that bit gets 403. ToUpper is needed
                    ' because TryParse here is case-sensitive.
                    If [Enum].TryParse("PAGE_ACCESS_" & page.PageName.ToUpper, flag) AndAlso (u.page_access And flag) = 0 Then
                        resp.StatusCode = 403
                        resp.ContentType = "text/plain"
                        body = Encoding.UTF8.GetBytes("The user " & u.username & " may not open the page " & page.PageName & ".")
                    ElseIf req.HttpMethod = "POST" Then
                        ' The whole body is read as UTF-8 and kept in state.post_data before it is
                        ' passed on.
                        state.post_data.Append(New StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd)
                        body = Encoding.UTF8.GetBytes(page.postBackProc(state.htmlpage, state.post_data.ToString, u.username, u.Rights))
                    Else
                        ' The query is passed to GetPage without its leading "?".
                        body = Encoding.UTF8.GetBytes(page.GetPage(state, req.Url.Query.TrimStart("?"c)))
                    End If
                ElseIf state.htmlpage = "_files" Then
                    body = Encoding.UTF8.GetBytes(FileTreeListing(New StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd))
                Else
                    ' GetFullPath resolves "..", so a name that still starts with root lies inside
                    ' html/. Any other name gets 404.
                    Dim root As String = Path.GetFullPath(Path.Combine(gExePath, "html"))
                    Dim fname As String = Path.GetFullPath(Path.Combine(root, state.htmlpage))
                    If fname.StartsWith(root) AndAlso File.Exists(fname) Then
                        ' The MIME type is chosen from the file extension.
                        resp.ContentType = MimeMapping.GetMimeMapping(fname)
                        body = File.ReadAllBytes(fname)
                    Else
                        resp.StatusCode = 404
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "In web server, serving " & req.RawUrl & ": " & ex.Message)
            resp.StatusCode = 500
        End Try
        ' Writing is in its own Try, so a client that has already closed causes no further error.
        Try
            resp.ContentLength64 = body.Length
            resp.OutputStream.Write(body, 0, body.Length)
            resp.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class

''' <summary>
''' Holds one request's details. HandleRequest fills UserName, UserRights, remoteip, htmlpage, Link,
''' content_type and post_data before passing it to GetPage.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class StateObject
    Public returnErrorCode As String = ""
    'the page requested, not including any parameters
    Public htmlpage As String = ""
    'Link keeps track of the link for display in the error message.  Used by CheckHTTPAuth as well
    Public Link As String = ""
    'the calling Homeseer client
    Public MYHSClientID As Integer

    Public workSocket As Socket = Nothing
    Public _tcpclientssl As TcpClient = Nothing
    Public _SSLStream As SslStream
    Public _IsSSL As Boolean 'True if this is an https request and our web server uses SSL.
    Public _BytesBuffered As Integer 'number of SSL bytes not yet decrypted

    ' Size of receive buffer.
    Public buffer(Web_Server.BufferSize) As Byte
    Public bytesRead As Integer
    Public index As Integer
    'index keeps track of where we are in the request, used for parsing the request

    Public disconnect As Integer
    Public remoteip As String = ""
    Public content_type As String = ""

    'If this request needs to be redirected, then this goes to the log entry
    Public redirect As String = ""

    'If we're guaranteed all the data we need to serve the page
    Public end_processing As Boolean

    'the http headers sent by the client
    Public hdrs As New Collection

    'Values submitted by the client
    Public post_data As New StringBuilder
    Public post_array() As Byte = {}
    Public post_array_length As Integer

    Public post_len As Integer

    Public boundary As String = "" 'just the boundary itself, not including --

    Public tPair() As Pair
    Public lPairs As Integer
    Public DevBookmark As Integer
    Public EvBookmark As Integer 'Used by Check LogWrite
    'used in secondary processes at the heart of the process run loop
    Public UserName As String = ""
    ''' <summary>
    ''' Stays -1 until HandleRequest copies in the user's rights.
    ''' </summary>
    Public UserRights As Integer = -1

    Public PreIndex As Integer = -1 'The index_get value as determined by the pre-processing routine
    Public TotalBytes As Integer
    Public file_index As Integer
    ''' <summary>
    ''' This counter is shared by all instances, so each new StateObject gets the next number as
    ''' file_index.
    ''' </summary>
    Public Shared file_index_counter As Integer

    Public Sub New()
        Try

            ' Any leftover temp\post file with this number is deleted, and failures are ignored.
            file_index_counter = file_index_counter + 1
            file_index = file_index_counter
            If File.Exists(Global_Utils.FixPath(gExePath & "\temp\post" & file_index.ToString)) Then
                File.Delete(Global_Utils.FixPath(gExePath & "\temp\post" & file_index.ToString))
            End If

        Catch ex As Exception

        End Try
    End Sub


End Class

''' <summary>
''' Sends GET or POST requests to remote URLs and returns the response text, the error message or
''' "CertificateError".
''' </summary>
Public Class hswebrequest
    Private BadHSCertificate As Boolean

    ''' <summary>
    ''' Any action other than POST or GET returns "". The headers value is a single "Name: value".
    ''' Content-Type replaces the default content type, other restricted headers are dropped, and
    ''' any other header is added. Exceptions give "".
    ''' </summary>
    Public Function URLAction(ByVal url As String, ByRef action As String, ByRef data As String, ByVal headers As String, Optional ByVal silent As Boolean = False) As String
        Dim headerParts() As String
        Dim headerCollection As New WebHeaderCollection
        Dim unused As String = ""
        Dim result As String = ""
        If action = "POST" Or action = "GET" Then
            Try
                If InStr(headers, ":") > 0 Then
                    ' Splitting at the first colon keeps colons in the value: "X-Time: 12:30"
                    ' gives value "12:30".
                    headerParts = Split(headers, ":", 2)
                    If WebHeaderCollection.IsRestricted(headerParts(0).Trim) Then
                        If LCase(headerParts(0).Trim) = "content-type" Then
                            result = getPage(url, data, action, headerCollection, silent, headerParts(1).Trim)
                            ' Exit Try skips the default Content-Type call below.
                            Exit Try
                        End If
                    Else
                        headerCollection.Add(headerParts(0).Trim, headerParts(1).Trim)
                    End If
                End If
                result = getPage(url, data, action, headerCollection, silent, "application/x-www-form-urlencoded")
            Catch ex As Exception
            End Try
        End If
        Return result
    End Function

    Private Function getPage(ByVal url As String, ByVal payload As String, ByVal action As String, ByVal headers As WebHeaderCollection, Optional ByVal silent As Boolean = False, Optional ByVal ContentType As String = "application/x-www-form-urlencoded") As String
        Dim result As String
        Dim response As WebResponse = Nothing
        ' The flag is reset on each call, so it only reports this request's handshake.
        BadHSCertificate = False
        Try
            Try
                Dim request As WebRequest
                Dim requestStream As Stream
                Dim responseStream As Stream
                Dim enc As Encoding = Encoding.UTF8
                request = WebRequest.Create(url)
                ' gRemoteTimeout is in seconds: 30 gives 30000 ms.
                request.Timeout = Global_Vars.gRemoteTimeout * 1000
                request.Method = action
                request.ContentType = ContentType
                request.Headers.Add(headers)
                Dim reader As StreamReader
                Dim bytes() As Byte
                Dim encoded As New StringBuilder
                ' Each run of text between ?, = and & is URL-encoded and the separators are kept:
                ' "a=b c&d=1" is sent as "a=b+c&d=1".
                Dim separators() As Char = {"?"c, "="c, "&"c}
                ' This callback is set process-wide so that it runs during this request's TLS
                ' handshake. It is cleared after the response and again in Finally.
                ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf MyCertificateValidation)
                Dim readBuffer() As Char
                Dim count As Integer
                Dim text As String
                Dim position As Integer
                Dim found As Integer
                ' In VB, comparing a string with Nothing treats Nothing as "", so an empty payload
                ' also takes the ContentLength 0 branch.
                If payload <> Nothing Then
                    position = 0
                    Do While position < payload.Length
                        found = payload.IndexOfAny(separators, position)
                        If found = -1 Then
                            encoded.Append(HttpUtility.UrlEncode(payload.Substring(position, payload.Length - position), enc))
                            Exit Do
                        End If
                        encoded.Append(HttpUtility.UrlEncode(payload.Substring(position, found - position), enc))
                        encoded.Append(payload.Substring(found, 1))
                        position = found + 1
                    Loop
                    bytes = enc.GetBytes(encoded.ToString)
                    request.ContentLength = bytes.Length
                    requestStream = request.GetRequestStream()
                    requestStream.Write(bytes, 0, bytes.Length)
                    requestStream.Close()
                Else
                    request.ContentLength = 0
                End If
                response = request.GetResponse()
                responseStream = response.GetResponseStream()
                ServicePointManager.ServerCertificateValidationCallback = Nothing
                If BadHSCertificate Then
                    Return "CertificateError"
                End If
                reader = New StreamReader(responseStream, enc)
                ' The response is read in chunks of up to 256 characters until Read returns 0.
                readBuffer = New Char(256) {}
                count = reader.Read(readBuffer, 0, 256)
                text = ""
                Do While count > 0
                    Dim chunk As New String(readBuffer, 0, count)
                    text = text & chunk
                    count = reader.Read(readBuffer, 0, 256)
                Loop
                result = text
            Catch ex As Exception When silent
                result = ex.Message
                If BadHSCertificate Then result = "CertificateError"
            Catch ex As Exception When ex.Message.ToLower.TrimEnd.EndsWith("'regseer.homeseer.com'") Or ex.Message.ToLower.TrimEnd.EndsWith("'homeseer.net'")
                result = ex.Message
                If BadHSCertificate Then result = "CertificateError"
                WriteMon("Error", "In URLAction " & action & ": " & Replace(Replace(ex.Message.ToLower, "regseer.homeseer.com", "registration server"), "homeseer.net", "registration server"), "", 0, "HomeSeer", 0, True)
            Catch ex As Exception
                ' The exception message is returned in place of a response body.
                result = ex.Message
                WriteMon("Error", "In URLAction " & action & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        Finally
            ' This runs on every path, including the early Return, so the response is closed and
            ' the global callback is cleared.
            If response IsNot Nothing Then response.Close()
            ServicePointManager.ServerCertificateValidationCallback = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' A certificate is accepted only with no policy errors. Otherwise the flag is set for getPage
    ''' to report.
    ''' </summary>
    Private Function MyCertificateValidation(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal policyErrors As SslPolicyErrors) As Boolean
        If policyErrors = SslPolicyErrors.None Then
            Return True
        Else
            BadHSCertificate = True
            Return False
        End If
    End Function
End Class
