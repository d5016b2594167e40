' Stands in for the licence registration server: https on this machine (LicenceServer.pfx, a self-signed certificate for localhost), refusing every request whatever it is sent.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Class LicenceServer
    Private mvarListener As TcpListener
    Private mvarCertificate As X509Certificate2

    Public Sub Start(port As Integer)
        Using s As Stream = GetType(LicenceServer).Assembly.GetManifestResourceStream("LicenceServer.pfx"), ms As New MemoryStream
            s.CopyTo(ms)
            mvarCertificate = New X509Certificate2(ms.ToArray, "")
        End Using
        mvarListener = New TcpListener(IPAddress.Loopback, port)
        mvarListener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Listen()
        Do
            Try
                Serve(mvarListener.AcceptTcpClient)
            Catch ex As Exception
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Reads one HTTP request (its body sent whole or chunked) and answers it with the refusal.
    ''' The reader's Latin-1 keeps one char per byte, so chunk sizes count chars.
    ''' </summary>
    Private Sub Serve(client As TcpClient)
        Using ssl As New SslStream(client.GetStream)
            ssl.AuthenticateAsServer(mvarCertificate, False, System.Security.Authentication.SslProtocols.Tls12, False)
            Dim latin1 As Encoding = Encoding.GetEncoding(28591)
            Dim reader As New StreamReader(ssl, latin1)
            Dim length As Integer = 0
            Dim chunked As Boolean = False
            Dim line As String = reader.ReadLine
            Do
                line = reader.ReadLine
                If String.IsNullOrEmpty(line) Then Exit Do
                Dim header() As String = line.Split(New Char() {":"c}, 2)
                If header.Length < 2 Then Continue Do
                Select Case header(0).Trim.ToLower
                    Case "content-length" : length = CInt(header(1))
                    Case "transfer-encoding" : chunked = header(1).Trim.ToLower = "chunked"
                    Case "expect"
                        Dim go() As Byte = latin1.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                        ssl.Write(go, 0, go.Length)
                End Select
            Loop
            Dim body As New StringBuilder
            Do
                If chunked Then length = Convert.ToInt32(reader.ReadLine.Split(";"c)(0).Trim, 16)
                Dim buf(length - 1) As Char
                Dim got As Integer = 0
                Do While got < length
                    got += reader.Read(buf, got, length - got)
                Loop
                body.Append(buf)
                If Not chunked OrElse length = 0 Then Exit Do
                reader.ReadLine()
            Loop
            Dim actionCode As Integer = 0
            Try
                actionCode = CInt(Newtonsoft.Json.Linq.JObject.Parse(Encoding.UTF8.GetString(latin1.GetBytes(body.ToString)))("header")("action_code"))
            Catch ex As Exception
            End Try
            ' header.result_code 1 is Unsuccessful; info.type_code 4 is "This license is not valid."
            Dim reply() As Byte = Encoding.UTF8.GetBytes("{""header"":{""source"":""LicenceServer"",""version"":4,""action_code"":" & actionCode.ToString &
                ",""result_code"":""1"",""result"":""Unsuccessful""},""info"":{""type_code"":""4"",""type_desc"":""This license is not valid.""}}")
            Dim head() As Byte = latin1.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/json" & vbCrLf & "Content-Length: " & reply.Length.ToString &
                vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            ssl.Write(head, 0, head.Length)
            ssl.Write(reply, 0, reply.Length)
        End Using
        client.Close()
    End Sub
End Class
