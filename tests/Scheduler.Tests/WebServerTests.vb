Imports System.IO
Imports System.Net
Imports System.Text

Public Class WebServerTests
    Private Class TestPage
        Inherits clsPageBuilder

        Public Sub New()
            MyBase.New("webtest")
        End Sub

        Public Overrides Function GetPage(ByRef state As StateObject, queryString As String) As String
            reset()
            ' Echoes the user name, the raw query string and CheckUserAccess(2), so the tests can
            ' read them back: the "x=1" query shows as "query=x=1", and the file users with Rights
            ' 2 and 1 show "admin=True" and "admin=False".
            AddBody("<p>user=" & state.UserName & " query=" & queryString & " admin=" & CheckUserAccess(2).ToString & "</p>")
            Return BuildPage()
        End Function
    End Class

    ''' <summary>
    ''' With a user, an Authorization header carries Base64 of "user:password". With Nothing, no
    ''' header is sent. A Nothing post makes a GET through DownloadString, and any other post is
    ''' sent through UploadString. WebClient raises WebException on an error status, and the failure
    ''' tests catch it.
    ''' </summary>
    Private Shared Function Request(path As String, user As String, password As String, Optional post As String = Nothing) As String
        Dim wc As New WebClient With {.Encoding = Encoding.UTF8}
        If user IsNot Nothing Then wc.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(user & ":" & password))
        Dim url As String = "http://127.0.0.1:" & TestServer.WebPort.ToString & path
        If post Is Nothing Then Return wc.DownloadString(url)
        Return wc.UploadString(url, post)
    End Function

    ''' <summary>
    ''' Reads the admin password from UserList, so the tests never hard-code it. The users.json
    ''' tests write this same password back, so admin requests still pass after LoadUsers.
    ''' </summary>
    Private Shared Function AdminPassword() As String
        Return CType(UserList("admin"), Users).password
    End Function

    <Fact>
    Public Sub RegisteredPageIsServedWithItsJQueryAndItsPostAnswers()
        TestServer.EnsureStarted()
        ' The page is made inside Using, so it lives only for this test. Each request to /webtest
        ' here is answered by its GetPage.
        Using page As New TestPage
            Dim html As String = Request("/webtest?x=1", "admin", AdminPassword)
            Assert.Contains("user=admin query=x=1", html)
            Assert.Contains("<script type=""text/javascript"" src=""/js/jquery-1.9.1.min.js"">", html)
            Assert.Contains("jQuery v1.9.1", Request("/js/jquery-1.9.1.min.js", "admin", AdminPassword))

            ' The entry is added before the POST. The POST reply must then begin with the
            ' "status","done" pair, followed by "CTime".
            page.divToUpdate.Add("status", "done")
            Dim answer As String = Request("/webtest", "admin", AdminPassword, "id=1&action=go")
            Assert.StartsWith("[""status"",""done"",""CTime"",", answer)
        End Using
    End Sub

    <Fact>
    Public Sub RequestWithoutAValidUserGets401()
        TestServer.EnsureStarted()
        Using page As New TestPage
            ' A null user sends no Authorization header. The 401 must come with a Basic challenge.
            Dim ex As WebException = Assert.Throws(Of WebException)(Function() Request("/webtest", Nothing, Nothing))
            Dim resp As HttpWebResponse = ex.Response
            Assert.Equal(HttpStatusCode.Unauthorized, resp.StatusCode)
            Assert.StartsWith("Basic", resp.Headers("WWW-Authenticate"))
            ' Appending "x" keeps the right user name but makes the password wrong, which must
            ' also give 401.
            ex = Assert.Throws(Of WebException)(Function() Request("/webtest", "admin", AdminPassword & "x"))
            Assert.Equal(HttpStatusCode.Unauthorized, CType(ex.Response, HttpWebResponse).StatusCode)
        End Using
    End Sub

    <Fact>
    Public Sub UsersFromTheFileReachThePageWithTheirRights()
        TestServer.EnsureStarted()
        ' Rewrites the users file before LoadUsers. The admin entry keeps the current password, so
        ' the later admin requests still authenticate.
        File.WriteAllText(Path.Combine(gExePath, "Config", "users.json"),
            "[{""username"":""admin"",""password"":""" & AdminPassword() & """,""Rights"":2,""id"":1}," &
            "{""username"":""guest"",""password"":""g1"",""Rights"":1,""id"":2}]")
        HSCoreEvents.LoadUsers()
        Using page As New TestPage
            Assert.Contains("user=admin query= admin=True", Request("/webtest", "admin", AdminPassword))
            Assert.Contains("user=guest query= admin=False", Request("/webtest", "guest", "g1"))
        End Using
    End Sub

    <Fact>
    Public Sub UserWithoutTheEventsPageFlagGets403AndChangesNothing()
        TestServer.EnsureStarted()
        File.WriteAllText(Path.Combine(gExePath, "Config", "users.json"),
            "[{""username"":""admin"",""password"":""" & AdminPassword() & """,""Rights"":2,""page_access"":127,""id"":1}," &
            "{""username"":""counters"",""password"":""c1"",""Rights"":8,""page_access"":2,""id"":2}]")
        HSCoreEvents.LoadUsers()
        ' Nothing makes a GET, and the other entry makes a POST. Both must be refused with 403.
        For Each post As String In {Nothing, "NewGroup_0=Refused"}
            Dim ex As WebException = Assert.Throws(Of WebException)(Function() Request("/Events", "counters", "c1", post))
            Assert.Equal(HttpStatusCode.Forbidden, CType(ex.Response, HttpWebResponse).StatusCode)
        Next
        ' The refused POST must not have created its group.
        Assert.Null(EventManager.GetEvGroup("Refused"))
        ' Admin, with page_access 127, sees the new-group field, and the same POST from admin does
        ' create its group.
        Assert.Contains("NewGroup_0", Request("/Events", "admin", AdminPassword))
        Request("/Events", "admin", AdminPassword, "NewGroup_0=Allowed")
        Assert.NotNull(EventManager.GetEvGroup("Allowed"))
    End Sub

    <Fact>
    Public Sub FileTreeListsTheFoldersThenTheFilesOfTheFolderItIsAsked()
        TestServer.EnsureStarted()
        Dim scripts As String = Path.Combine(gExePath, "scripts")
        Directory.CreateDirectory(Path.Combine(scripts, "tree folder"))
        File.WriteAllText(Path.Combine(scripts, "tree.vb"), "")
        ' Slashes become forward slashes and a trailing "/" is added, because every rel attribute
        ' below is this root followed by the entry name.
        Dim root As String = scripts.Replace("\", "/") & "/"
        ' The tree escapes the folder and jQuery encodes the post.
        Dim html As String = Request("/_files", "admin", AdminPassword, "dir=" & Uri.EscapeDataString(Uri.EscapeDataString(root)))
        Dim folder As Integer = html.IndexOf("<li class=""directory collapsed""><a href=""#"" rel=""" & root & "tree folder/"">tree folder</a></li>")
        ' The range 0 to the file's index fails when the folder entry is missing (-1). It also
        ' fails when it comes after the file entry, and when the file entry is missing, since the
        ' upper bound is then -1.
        Assert.InRange(folder, 0, html.IndexOf("<li class=""file ext_vb""><a href=""#"" rel=""" & root & "tree.vb"">tree.vb</a></li>"))
    End Sub

    <Fact>
    Public Sub EventsPageEditorPlugInsAreServed()
        TestServer.EnsureStarted()
        Dim html As String = Request("/Events", "admin", AdminPassword)
        ' Each plug-in path must appear in quotes in the Events page and must be served with a
        ' non-empty body.
        For Each f As String In {"/js/jquery.ui.timepicker.js", "/css/jquery.ui.timepicker.css", "/js/jquery.numberpicker.js",
                                 "/js/jquery.checkbox.js", "/js/jquery-multiselect.js", "/css/jquery-multiselect.css"}
            Assert.Contains("""" & f & """", html)
            Assert.NotEmpty(Request(f, "admin", AdminPassword))
        Next
    End Sub
End Class
