' Stands in for the licence registration server: plain http on this machine, refusing every request whatever it is sent.
Imports System.IO
Imports System.Net
Imports System.Text

Public Class LicenceServer
    Private mvarListener As HttpListener

    Public Sub Start(port As Integer)
        mvarListener = New HttpListener
        mvarListener.Prefixes.Add("http://localhost:" & port.ToString & "/")
        mvarListener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Listen()
        Do While mvarListener.IsListening
            Try
                Dim ctx As HttpListenerContext = mvarListener.GetContext
                Dim body As String = New StreamReader(ctx.Request.InputStream).ReadToEnd
                Dim actionCode As Integer = 0
                Try
                    actionCode = CInt(Newtonsoft.Json.Linq.JObject.Parse(body)("header")("action_code"))
                Catch ex As Exception
                End Try
                ' header.result_code 1 is Unsuccessful; info.type_code 4 is "This license is not valid."
                Dim reply() As Byte = Encoding.UTF8.GetBytes("{""header"":{""source"":""LicenceServer"",""version"":4,""action_code"":" & actionCode.ToString &
                    ",""result_code"":""1"",""result"":""Unsuccessful""},""info"":{""type_code"":""4"",""type_desc"":""This license is not valid.""}}")
                ctx.Response.ContentType = "application/json"
                ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                ctx.Response.Close()
            Catch ex As Exception
            End Try
        Loop
    End Sub
End Class
