' Builds HTML pages for a web UI and answers their post-backs. Each clsPageBuilder instance
' collects head fragments, style sheet paths, inline styles, scripts, body and footer text in its
' own buffers, and BuildPage joins them into one document; the Uses* flags decide which jQuery
' plugin includes go into the head. The constructor puts each named instance in a shared table, so
' findRegisteredPage can map a request path, with an optional "instance" query argument, back to
' its builder. postBackProc drains four key/value queues into a JSON reply that the client script
' from AddAjaxHandler, AddAjaxHandlerPost and the refresh timer reads. reset empties the buffers
' between builds and adds the default style sheets again.
Imports System.IO
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft
Imports System.Web.Script.Serialization

Public Module PageBuilderAndMenu


    ''' <summary>
    ''' Holds one page's output buffers and its post-back queues. The shared table keeps a reference
    ''' to each registered instance until Dispose or UnRegisterPage removes it by name.
    ''' </summary>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class clsPageBuilder
        Implements IDisposable

        ''' <summary>
        ''' Shared by all instances and keyed by the exact name given to registerPage, so keys are
        ''' case-sensitive. findRegisteredPage compares lower-cased, trimmed forms, so two keys that
        ''' differ only in case can both match one lookup.
        ''' </summary>
        Private Shared registeredPages As New Hashtable
        Public PageName As String
        ''' <summary>
        ''' Written into the body ahead of the page's own body text. AddCommonHTML can append to it
        ''' from outside by page name, and reset empties it.
        ''' </summary>
        Public CommonHTML As New StringBuilder
        Public PageUserName As String = ""
        Public Browser As String = ""
        Public ContentType As String = "text/html"
        Public headers As New StringBuilder
        Private body As New StringBuilder
        Private footer As New StringBuilder
        Public suppressDefaultFooter As Boolean = True
        Private script As New StringBuilder
        Private style As New List(Of String)
        Private style_sheets As New List(Of String)
        ''' <summary>
        ''' Collects one call line per handler (for example "ajaxGet3();"), which AddAjaxRefresh
        ''' places inside the generated ajaxGet function. Handlers must therefore be added before
        ''' BuildPage for the timer to call them, and reset empties the list.
        ''' </summary>
        Private ajaxCallbackFunctions As String
        ''' <summary>
        ''' The application base directory with its trailing separator removed by GetDirectoryName.
        ''' AddDefaultStyleSheets looks for css files under it.
        ''' </summary>
        Private basePath As String = ""
        Public internal As Boolean

        ''' <summary>
        ''' Defaults to True and is ORed into every check in AddJqIncludes, so every optional
        ''' include is emitted unless this flag is cleared.
        ''' </summary>
        Public UsesJqAll As Boolean = True
        Public UsesjqDynSpinner As Boolean
        Public UsesjqBlockUI As Boolean
        Public UsesjqMultiSelect As Boolean
        Public UsesJqColorPicker As Boolean
        Public UsesjqCheckBox As Boolean
        Public UsesJqTimePicker As Boolean
        Public UsesJqDatePicker As Boolean
        Public UsesjqTimeSpanPicker As Boolean
        Public UsesjqFileUploader As Boolean
        Public UsesjqLocalFileSelector As Boolean
        Public UsesJqTabs As Boolean
        Public UsesjqScrollingRegion As Boolean
        Public UsesjqListBox As Boolean

        Public MenuClass As String = "HSMenu"
        Public LogoTableClass As String = "logotable"

        Public PageFooterFile As String = "tail.htm"

        ''' <summary>
        ''' When not empty, the next post-back returns this text as-is and clears it, so it covers
        ''' exactly one response. The four queues stay untouched until the following call.
        ''' </summary>
        Public RawData As String = ""

        ''' <summary>
        ''' Entries go into the reply under their own keys, with no prefix, between the pre-commands
        ''' and the plain page commands.
        ''' </summary>
        Public divToUpdate As New clsKeyValueCollection
        Public pageCommands As New clsKeyValueCollection  'posted back to the server that are formated "PAGE_"+CommandName
        Public pageCommandsPre As New clsKeyValueCollection  'posted back to the server that are formated "PAGE_"+CommandName- these are executed before divToUpdate are applied
        Public propertySet As New clsKeyValueCollection  'posted back to the server that are formated "PROP_"+CommandName

        Public Class clsKeyValue
            Public Key As String = ""
            Public Value As String = ""
        End Class

        ''' <summary>
        ''' Wraps an ArrayList in a synchronized wrapper. Clear, Add and TakeAll also lock on
        ''' SyncRoot so a drain and an add cannot interleave.
        ''' </summary>
        Public Class clsKeyValueCollection
            ''' <summary>
            ''' The inner list, reached only through the synchronized col wrapper.
            ''' </summary>
            Private mvarcol As New ArrayList  'local copy
            Public col As ArrayList

            Public Sub New()
                col = ArrayList.Synchronized(mvarcol)
            End Sub

            Public Sub Clear()
                SyncLock col.SyncRoot
                    col.Clear()
                End SyncLock
            End Sub

            ''' <summary>
            ''' Copies the entries and clears them under one lock, so an entry added meanwhile is
            ''' either in the copy or left for the next call.
            ''' </summary>
            Public Function TakeAll() As ArrayList
                SyncLock col.SyncRoot
                    Dim items As New ArrayList(col)
                    col.Clear()
                    Return items
                End SyncLock
            End Function

            ''' <summary>
            ''' A Nothing key or a key that is only whitespace is dropped without error. A Nothing
            ''' value becomes "". The key is kept untrimmed, and repeated keys are all kept in
            ''' insertion order.
            ''' </summary>
            Public Sub Add(Key As String, Value As String)
                If Key Is Nothing Then Exit Sub
                If (Value Is Nothing) Then Value = ""

                If String.IsNullOrEmpty(Key.Trim) Then Exit Sub
                Dim kv As New clsKeyValue
                kv.Key = Key
                kv.Value = Value
                SyncLock col.SyncRoot
                    col.Add(kv)
                End SyncLock

            End Sub

        End Class

        ''' <summary>
        ''' Shared list used only as a lock object, so AddDefaultStyleSheets runs one instance at a
        ''' time across all pages.
        ''' </summary>
        Friend Shared style_sheet_lock As New List(Of String)
        Private disposed As Boolean = False
        Private postDataLock As Object = New Object

        ''' <summary>
        ''' Only the first call with disposing True removes the page from the shared table. The flag
        ''' is set even when disposing is False, so a later Dispose(True) does nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Check to see if Dispose has already been called.
            If Not Me.disposed Then
                ' If you have managed resources, release them here.
                If disposing Then UnRegisterPage(PageName)
            End If

            Me.disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Call Dispose(True) to release both managed and unmanaged resources.
            Dispose(True)
            ' Since we've manually called Dispose(True), tell the 
            ' GC we don't need the finalizer called.
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Emits library CSS links first and then scripts. The jQuery core script comes before
        ''' every other script because the plugins loaded after it depend on it. Each optional
        ''' include is written when its own flag or UsesJqAll is set. The menu, theme and site style
        ''' sheets are always written.
        ''' </summary>
        Public Function AddJqIncludes() As String

            Dim ret As New StringBuilder

            If UsesjqListBox Or UsesJqAll Then
                ret.Append("<link rel=""stylesheet"" href=""/css/js-listbox-style.css"" type=""text/css"" />" & vbCrLf)
            End If

            If UsesJqTimePicker Or UsesJqAll Then
                ret.Append("<link rel=""stylesheet"" href=""/css/jquery.ui.timepicker.css"" type=""text/css"" />" & vbCrLf)
            End If

            If UsesjqLocalFileSelector Or UsesJqAll Then
                ret.Append("<link href=""/css/jqueryFileTree.css"" rel=""stylesheet"" type=""text/css"" media=""screen"" />" & vbCrLf)
            End If

            If UsesJqColorPicker Or UsesJqAll Then
                ret.Append("<link href=""/css/jPicker-1.1.6.css"" rel=""stylesheet"" type=""text/css"" media=""screen"" />" & vbCrLf)
            End If

            If UsesjqMultiSelect Or UsesJqAll Then
                ret.Append("<link rel=""stylesheet"" href=""/css/jquery-multiselect.css"" type=""text/css"" />" & vbCrLf)
            End If

            If UsesjqFileUploader Or UsesJqAll Then
                ret.Append("<link href=""/css/fileuploader.css"" rel=""stylesheet"" type=""text/css"" media=""screen"" />" & vbCrLf)
            End If

            If UsesJqTabs Or UsesJqAll Then
                ret.Append("<link rel=""stylesheet"" href=""/css/tabs.css"" type=""text/css"" />" & vbCrLf)
                ret.Append("<link rel=""stylesheet"" href=""/css/tabs-panes.css"" type=""text/css"" />" & vbCrLf)
            End If

            ret.Append("<link rel=""stylesheet"" type=""text/css"" href=""/css/menu_black.css"" media=""screen"" />" & vbCrLf)
            ret.Append("<link type=""text/css"" href=""/css/ui-lightness/jquery-ui-1.10.3.custom.min.css"" rel=""stylesheet"" />" & vbCrLf)
            ret.Append("<link type=""text/css"" href=""/css/hs.css"" rel=""stylesheet"" />" & vbCrLf)
            ret.Append("<link type=""text/css"" href=""/css/Custom.css"" rel=""stylesheet"" />" & vbCrLf)

            ret.Append("<script type=""text/javascript"" src=""/js/jquery-1.9.1.min.js""><" & "/script>" & vbCrLf) 'must always be included first, hs.js need it.

            ret.Append("<script type=""text/javascript"" src=""/js/jquery-ui-1.10.3.custom.min.js""><" & "/script>" & vbCrLf)
            ret.Append("<script type=""text/javascript"" src=""/js/mbMenu.js""><" & "/script>" & vbCrLf)
            ret.Append("<script type=""text/javascript"" src=""/js/jquery.tools.min.js""><" & "/script>" & vbCrLf)

            If UsesJqTimePicker Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/jquery.ui.timepicker.js""><" & "/script>" & vbCrLf)
            End If

            If UsesJqDatePicker Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/jquery.ui.datepicker.js""><" & "/script>" & vbCrLf)
            End If

            ret.Append("<script type=""text/javascript"" src=""/js/jquery.hoverIntent.js""><" & "/script>" & vbCrLf)

            If UsesjqTimeSpanPicker Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/jquery.numberpicker.js""><" & "/script>" & vbCrLf)
            End If

            If UsesjqLocalFileSelector Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/jqueryFileTree.js""><" & "/script>" & vbCrLf)
            End If

            If UsesJqColorPicker Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/jpicker-1.1.6.min.js""><" & "/script>" & vbCrLf)
            End If

            ' provides oTimers events that can be used to look for a time with no mouse movement on the page
            ret.Append("<script type=""text/javascript"" src=""/js/jQuery.timers.js""><" & "/script>" & vbCrLf)

            If UsesjqBlockUI Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/jquery.blockUI.js""><" & "/script>" & vbCrLf)
            End If

            If UsesjqMultiSelect Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/jquery-multiselect.js""><" & "/script>" & vbCrLf)
            End If

            If UsesjqFileUploader Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/fileuploader.js""><" & "/script>" & vbCrLf)
            End If

            If UsesjqCheckBox Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/jquery.checkbox.js""><" & "/script>" & vbCrLf)
            End If

            If UsesjqDynSpinner Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/spin.min.js""><" & "/script>" & vbCrLf)
            End If

            If UsesjqScrollingRegion Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/mousewheel.js""><" & "/script>" & vbCrLf)
            End If

            If UsesjqListBox Or UsesJqAll Then
                ret.Append("<script type=""text/javascript"" src=""/js/js-inherit.js""><" & "/script>" & vbCrLf)
                ret.Append("<script type=""text/javascript"" src=""/js/js-listbox.js""><" & "/script>" & vbCrLf)
            End If
            Return ret.ToString()
        End Function

        ''' <summary>
        ''' The name goes through findRegisteredPage, so it takes request-path form such as
        ''' "/name?instance=2". When no page matches, the html is dropped without error.
        ''' </summary>
        Public Shared Sub AddCommonHTML(pageName As String, html As String)
            Dim p As clsPageBuilder = findRegisteredPage(pageName)
            If p Is Nothing = False Then p.CommonHTML.Append(html)
        End Sub

        ''' <summary>
        ''' A page named "temp" is never registered, so lookups cannot find it. Any other name
        ''' replaces an earlier registration under the same key.
        ''' </summary>
        Public Sub New(ByVal page_name As String)
            MyBase.New()
            basePath = Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            PageName = page_name
            If page_name <> "temp" Then

                RegisterPage(page_name, Me)

            End If
        End Sub

        ''' <summary>
        ''' Removing a key that is absent does nothing. A Nothing key throws inside
        ''' Hashtable.Remove, and the empty catch swallows it.
        ''' </summary>
        Public Shared Sub UnRegisterPage(pageName As String)
            Try
                registeredPages.Remove(pageName)
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Default placeholder text returned for pages whose subclass does not override this
        ''' method.
        ''' </summary>
        Public Overridable Function GetPage(ByRef state As StateObject, queryString As String) As String
            Return "Need to override this function to generate a page!"
        End Function

        ''' <summary>
        ''' Queues a "CTime" entry with the current time before draining, so a reply from this
        ''' overload carries at least that pair. When RawData is set, CTime stays queued for the
        ''' next call.
        ''' </summary>
        Public Overridable Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
            divToUpdate.Add("CTime", DateTime.Now.ToString())
            Return processPostData()
        End Function
        ''' <summary>
        ''' Same drain as the other overload, without adding the CTime entry.
        ''' </summary>
        Public Overridable Function postBackProc(ByRef state As StateObject, Data As String) As String
            Return processPostData()
        End Function
        ''' <summary>
        ''' Builds the post-back reply. Each queue is drained, PAGE_ and PROP_ prefixes are added,
        ''' and the pairs are serialized from a two-column string array in a fixed order. For
        ''' example, pre-command ("refresh","1"), div ("CTime","12:00") and property ("x","5")
        ''' become rows PAGE_refresh/1, CTime/12:00, PROP_x/5.
        ''' </summary>
        Private Function processPostData() As String
            Dim ret As String = ""
            Dim jSonString As String = ""
            Dim ipos As Integer
            Dim j As New Web.Script.Serialization.JavaScriptSerializer()
            ' Raises the serializer's length limit to 50,000,000 characters. Longer output throws,
            ' and the catch below returns "".
            j.MaxJsonLength = 50000000
            Dim all As New List(Of clsKeyValue)
            Dim kv As New clsKeyValue
            If RawData <> "" Then
                jSonString = RawData
                RawData = ""
                Return jSonString
            End If
            Try
                ' Each queue is emptied atomically on its own, but not all four together. An entry
                ' added between two TakeAll calls is sent in this reply or the next one, and it is
                ' never lost.
                Dim divs As ArrayList = divToUpdate.TakeAll()
                Dim cmdsPre As ArrayList = pageCommandsPre.TakeAll()
                Dim cmds As ArrayList = pageCommands.TakeAll()
                Dim props As ArrayList = propertySet.TakeAll()
                For Each kv In cmdsPre
                    If kv Is Nothing Then Continue For
                    If StringIsNullOrEmpty(kv.Key) Then Continue For
                    If StringIsNullOrEmpty(kv.Value) Then kv.Value = ""
                    ' The prefix is written into the drained object itself. Nothing else still
                    ' holds it, so the queued entry is not affected.
                    kv.Key = "PAGE_" & kv.Key
                    all.Add(kv)
                Next
                For Each kv In divs
                    If kv Is Nothing Then Continue For
                    If StringIsNullOrEmpty(kv.Key) Then Continue For
                    If StringIsNullOrEmpty(kv.Value) Then kv.Value = ""
                    all.Add(kv)
                Next
                For Each kv In cmds
                    If kv Is Nothing Then Continue For
                    If StringIsNullOrEmpty(kv.Key) Then Continue For
                    If StringIsNullOrEmpty(kv.Value) Then kv.Value = ""
                    kv.Key = "PAGE_" & kv.Key
                    all.Add(kv)
                Next
                For Each kv In props
                    If kv Is Nothing Then Continue For
                    If StringIsNullOrEmpty(kv.Key) Then Continue For
                    If StringIsNullOrEmpty(kv.Value) Then kv.Value = ""
                    kv.Key = "PROP_" & kv.Key
                    all.Add(kv)
                Next

                ' With nothing queued, jSonString stays "" and the caller receives an empty
                ' string, not an empty JSON array.
                If all.Count > 0 Then
                    ' Rows run from 0 to Count-1, with column 0 for the key and column 1 for the
                    ' value. For example, 3 entries give arr(2,1).
                    Dim arr(all.Count - 1, 1) As String
                    ipos = 0
                    For Each kv In all
                        arr(ipos, 0) = kv.Key
                        arr(ipos, 1) = kv.Value
                        ipos += 1
                    Next
                    jSonString = j.Serialize(arr)
                End If
                processPostData = jSonString
            Catch ex As Exception
                ' Entries already taken from the queues are not put back, so a failure here loses
                ' that batch.
                Console.WriteLine("Error in processPostData: " & ex.Message & "->" & ex.StackTrace.ToString)
                processPostData = ""
            End Try
        End Function


        ''' <summary>
        ''' Turns a request path into a lookup name and finds its builder. For example,
        ''' "/Status%20Page?instance=2" loses its query, decodes to "/Status Page", drops the
        ''' leading slash, gains ":2" from the query and is lower-cased to "status page:2". That
        ''' name is then compared with each page's PageName and then with its table key.
        ''' </summary>
        Public Shared Function findRegisteredPage(pageName As String) As clsPageBuilder
            Dim p, Name As String
            p = ""
            Name = ""
            Dim page As clsPageBuilder
            Dim queryArgs As System.Collections.Specialized.NameValueCollection = Nothing

            ' In VB, a Nothing string equals "", so a Nothing path also returns Nothing here.
            If pageName = "" Then Return Nothing
            If pageName.Contains("?") Then
                p = pageName.Substring(pageName.IndexOf("?") + 1)
                Name = pageName.Substring(1, pageName.IndexOf("?") - 1)
                ' ParseQueryString decodes the arguments. Only "instance" is used below.
                queryArgs = HttpUtility.ParseQueryString(p)
            Else
                Name = pageName.Substring(1)
            End If

            If pageName.Contains("?") Then
                pageName = pageName.Substring(0, pageName.IndexOf("?"))
            End If

            ' Decoding runs after the query is cut off, so an encoded %3F stays in the name as a
            ' literal "?".
            pageName = HttpUtility.UrlDecode(pageName)

            ' Only one leading separator is removed, so "//x" becomes "/x", which the next "/" cut
            ' reduces to "".
            If pageName.StartsWith("/") Or pageName.StartsWith("\") Then

                pageName = pageName.Substring(1)

            End If
            If queryArgs IsNot Nothing Then

                If queryArgs("instance") IsNot Nothing Then

                    pageName &= ":" & queryArgs("instance")

                End If

            End If

            pageName = pageName.Trim().ToLower()
            ' Everything from the first remaining "/" is dropped, the instance suffix included.
            ' For example, "/plugin/sub?instance=2" becomes "plugin/sub:2" and then "plugin".
            If pageName.Contains("/") Then pageName = pageName.Substring(0, pageName.IndexOf("/"))

            ' Hashtable order is not defined, so when two entries match, which one is returned is
            ' not fixed. Within one entry, the PageName test runs before the key test.
            For Each s As String In registeredPages.Keys
                If s Is Nothing Then Continue For

                If String.IsNullOrEmpty(s.Trim()) Then Continue For
                page = DirectCast(registeredPages(s), clsPageBuilder)
                If page.PageName.Trim().ToLower() = pageName Then Return page
                If s.Trim().ToLower() = pageName Then Return page
            Next

            Return Nothing
        End Function


        ''' <summary>
        ''' Removing an existing key first lets a new builder replace the old one instead of Add
        ''' throwing on a duplicate key. A Nothing key makes Add throw, and the empty catch swallows
        ''' it.
        ''' </summary>
        Public Shared Sub registerPage(pageName As String, page As clsPageBuilder)
            If registeredPages.ContainsKey(pageName) Then registeredPages.Remove(pageName)
            Try
                registeredPages.Add(pageName, page)
            Catch ex As Exception

            End Try

        End Sub

        Public Sub AddBody(body_text As String)
            body.Append(body_text)
        End Sub

        ''' <summary>
        ''' id and attribute are inserted verbatim, with no HTML encoding, so an apostrophe in id
        ''' ends the attribute early. The same holds for the other tag helpers below.
        ''' </summary>
        Public Shared Function DivStart(id As String, attribute As String) As String
            Return "<div id='" & id & "' " & attribute & ">" & vbCrLf
        End Function

        Public Shared Function DivEnd() As String
            Return "</div>" & vbCrLf
        End Function

        Public Shared Function SpanStart(id As String, attribute As String) As String
            Return "<span id='" & id & "' " & attribute & ">" & vbCrLf
        End Function

        Public Shared Function SpanEnd() As String
            Return "</span>" & vbCrLf
        End Function

        ''' <summary>
        ''' Raises error 1 when id or name contains a space. The style and method attributes are
        ''' left out when their arguments are empty.
        ''' </summary>
        Shared Function FormStart(id As String, name As String, method As String, Optional style As String = "") As String
            Dim sb As New StringBuilder()

            If id.Contains(" ") Or name.Contains(" ") Then
                Err.Raise("1", , "Form tag created with a space in the name or id, name: " & name & " ID: " & id)
            End If

            sb.Append("<form id='" & id & "' name='" & name & "' ")

            If style <> "" Then
                sb.Append(" style='" & style & "' ")
            End If

            If method <> "" Then
                sb.Append(" method='" & method & "'")
            End If
            sb.Append(">" & vbCrLf)
            Return sb.ToString
        End Function

        Shared Function FormEnd() As String
            Return "</form>" & vbCrLf
        End Function

        ''' <summary>
        ''' The input is wrapped in its own div, so each text box starts on a new block line.
        ''' </summary>
        Shared Function TextBox(id As String, name As String, inputType As String, defaultText As String, size As Integer) As String
            TextBox = "<div><input size='" & size.ToString() & "' type='" & inputType & "' name='" & name & "' id='" & id & "' value='" & defaultText & "'/></div>" & vbCrLf
        End Function

        ''' <summary>
        ''' Returns a minimal page that navigates with location.assign once the DOM is ready. The
        ''' url sits inside a single-quoted script string, so it must not contain an apostrophe.
        ''' </summary>
        Shared Function RedirectPage(url As String) As String
            Dim sb As New StringBuilder

            sb.Append("<html><head>")
            ' Scripts must be first! never load in head section, causes postback issue that take 6-8 clicks before re-posting.
            sb.Append("<script type=""text/javascript"" src=""/js/jquery-1.9.1.js""><" & "/script>" & vbCrLf)
            sb.Append("<script>" & vbCrLf)
            sb.Append("$(document).ready(function() {" & vbCrLf)
            sb.Append("location.assign('" & url & "');" & vbCrLf)
            sb.Append("});" & vbCrLf)
            sb.Append("<" & "/script>" & vbCrLf)
            sb.Append("</head></html>")


            Return sb.ToString
        End Function

        ''' <summary>
        ''' Returns a restart page whose script counts down a form field and then navigates. For
        ''' example, with count 5 the field starts at 6, the immediate first call shows 5, and each
        ''' second shows one less down to 1. The tick after 1, about five seconds after load, sets
        ''' window.location to the url. The content argument goes below the form.
        ''' </summary>
        Shared Function RedirectWithCountdown(url As String, count As Integer, content As String) As String
            Dim sb As New StringBuilder

            sb.Append("<head>" & vbCrLf)
            sb.Append("<link type='text/css' href='/css/hs.css' rel='stylesheet'>" & vbCrLf)
            sb.Append("<table cellspacing='0' width='1000px'><tr><td class='logobar'></td>" & vbCrLf)
            sb.Append("<td class='logobar' align='right'><a href='' target='_blank'><img src='/images//logo.png' border='0'></a></td>" & vbCrLf)
            sb.Append("</tr></table>")
            sb.Append("<form name='redirect'>" & vbCrLf)
            sb.Append("<div  style='text-align:center; display: inline-block; width:1000px'>" & vbCrLf)
            sb.Append("<font face='Arial'><b>The system is restarting, you will be re-directed in<br><br>" & vbCrLf)
            sb.Append("<input type='text' size='3' name='redirect2'>" & vbCrLf)
            sb.Append("</form>" & vbCrLf)
            sb.Append("seconds</b></font>" & vbCrLf)
            sb.Append("</div>" & vbCrLf)
            sb.Append("<script>" & vbCrLf)
            sb.Append("<!--" & vbCrLf)
            sb.Append("var targetURL = '" & url & "'" & vbCrLf)
            sb.Append("var countdownfrom = " & count.ToString & vbCrLf)
            sb.Append("var currentsecond = document.redirect.redirect2.value = countdownfrom + 1" & vbCrLf)
            sb.Append("function counterdirect(){" & vbCrLf)
            sb.Append("if (currentsecond!=1){" & vbCrLf)
            sb.Append("currentsecond -= 1" & vbCrLf)
            sb.Append("document.redirect.redirect2.value = currentsecond" & vbCrLf)
            sb.Append("}" & vbCrLf)
            sb.Append("else {")
            sb.Append("window.location = targetURL" & vbCrLf)
            sb.Append("Return" & vbCrLf)
            sb.Append("}" & vbCrLf)
            sb.Append("setTimeout('counterdirect()', 1000)" & vbCrLf)
            sb.Append("}" & vbCrLf)
            sb.Append("counterdirect()" & vbCrLf)
            sb.Append("//-->" & vbCrLf)
            sb.Append("<" & "/script>" & vbCrLf)
            sb.Append("<div  style='text-align:center; display: inline-block; width:1000px'>" & vbCrLf)
            sb.Append(content)
            sb.Append("</div>")

            Return sb.ToString
        End Function


        ''' <summary>
        ''' Three separate try blocks, so a failure in one does not skip the others. PageUserName
        ''' should be set before this call, because AddDefaultStyleSheets reads it. The Uses flags,
        ''' RefreshIntervalMilliSeconds, cbnum and the post-back queues are not reset here.
        ''' </summary>
        Sub reset()
            Try
                body.Length = 0
                headers.Length = 0
                footer.Length = 0
                CommonHTML.Length = 0
                ' New lists replace the old ones instead of clearing them, so a list returned
                ' earlier by reference is not emptied.
                style = New List(Of String)
                style_sheets = New List(Of String)
                TimerStartsDisabled = False
            Catch ex As Exception
                WriteMon("Error", "In PageBuilder-Reset(Style Clear): " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
            Try
                ajaxCallbackFunctions = ""
                suppressDefaultFooter = True
                script.Length = 0
            Catch ex As Exception
                WriteMon("Error", "In PageBuilder-Reset (DefaultMenu): " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
            Try
                AddDefaultStyleSheets()
            Catch ex As Exception
                WriteMon("Error", "In PageBuilder-Reset (AddDefaultStyleSheets): " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End Sub

        ''' <summary>
        ''' Raw text written into the head after the jQuery includes. Page style sheets from
        ''' AppendStyleSheets also end up here.
        ''' </summary>
        Sub AddHeader(header_text As String)
            headers.Append(header_text)
        End Sub

        ''' <summary>
        ''' Global 'to the bottom of the body' items, like scripts
        ''' </summary>
        ''' <param name="html"></param>

        Sub AddFooter(html As String)
            ' Written just before the closing body tag by BuildPageTail.
            footer.Append(html)
        End Sub

        ''' <summary>
        ''' Written into the head after the refresh timer script and before the inline styles.
        ''' </summary>
        Sub AddScript(p_script As String)
            ' global script call, placed in the head
            script.Append(p_script)
        End Sub

        Sub AddStyleCSS(style_text As String)
            If style Is Nothing Then style = New List(Of String)
            style.Add(style_text)
        End Sub

        Sub AddStyleSheet(style_sheet As String)
            If style_sheets Is Nothing Then style_sheets = New List(Of String)
            style_sheets.Add(style_sheet)
        End Sub

        ''' <summary>
        ''' First adds "/css/&lt;user&gt;.css" when that file exists under basePath\html\css. It
        ''' then splits the WebServer/AddStyle value from GetSettingWithFile on commas and adds each
        ''' trimmed name whose file exists. For example, "a.css, b.css" gives /css/a.css and
        ''' /css/b.css. Errors are swallowed, and Exit Sub inside SyncLock still releases the lock.
        ''' </summary>
        Private Sub AddDefaultStyleSheets()
            Dim filepath As String = ""
            Dim style_list As String = ""
            SyncLock style_sheet_lock
                Try
                    If style_sheets Is Nothing Then style_sheets = New List(Of String)
                    If PageUserName IsNot Nothing Then
                        If PageUserName.Trim <> "" Then
                            filepath = basePath & "\html\css\" & PageUserName.Trim & ".css"
                            If File.Exists(FixPath(filepath)) Then style_sheets.Add("/css/" & PageUserName.Trim & ".css")
                        End If
                    End If
                Catch ex As Exception

                End Try
                Try
                    If basePath <> "" Then
                        style_list = GetSettingWithFile("", "WebServer", "AddStyle", "", "")
                        If style_list Is Nothing Then Exit Sub
                        If (style_list.Trim = "") Then Exit Sub
                        Dim style_array() As String = Split(style_list, ",")
                        If style_array Is Nothing Then Exit Sub
                        If style_array.Length = 0 Then Exit Sub
                        For i As Integer = 0 To style_array.Length - 1
                            If style_array(i) Is Nothing Then Continue For
                            If (style_array(i).Trim = "") Then Continue For
                            filepath = basePath & "\html\css\" & style_array(i).Trim()
                            If File.Exists(FixPath(filepath)) Then style_sheets.Add("/css/" & style_array(i).Trim())
                        Next
                    End If
                Catch ex As Exception

                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' 0 or less means no refresh script is emitted. A positive value sets both the initial
        ''' interval and the interval that startTimer uses.
        ''' </summary>
        Public Property RefreshIntervalMilliSeconds As Integer = 0
        ''' <summary>
        ''' When True, the interval is not started on load, so the page's own script has to call
        ''' startTimer or startTimerRunOnce.
        ''' </summary>
        Public Property TimerStartsDisabled As Boolean = False

        ''' <summary>
        ''' Generates the timer script. ajaxGet runs every callback collected in
        ''' ajaxCallbackFunctions. startTimerRunOnce sets runOnce, so the next tick stops the
        ''' interval and runs the callbacks one last time. startTimer restarts the interval with
        ''' refreshTime.
        ''' </summary>
        Private Function AddAjaxRefresh() As String
            Dim ret As New StringBuilder

            ret.Append("<script>" & vbCrLf)
            ret.Append("var refreshId;" & vbCrLf)
            ret.Append("var refreshTime;" & vbCrLf)
            ret.Append("var runOnce=false;" & vbCrLf)
            ret.Append("$(window).load(function() {" & vbCrLf)
            ret.Append("refreshTime=" & RefreshIntervalMilliSeconds.ToString & ";" & vbCrLf)

            If Not TimerStartsDisabled Then
                ret.Append("refreshId = setInterval(ajaxGet," & RefreshIntervalMilliSeconds.ToString & ");" & vbCrLf)
            End If
            ret.Append("$.ajaxSetup({ cache: false });" & vbCrLf)
            ret.Append("});" & vbCrLf)
            ret.Append("function ajaxGet() {" & vbCrLf)
            ret.Append(" if(runOnce) {" & vbCrLf)
            ret.Append("  runOnce=false;" & vbCrLf)
            ret.Append("  stopTimer();" & vbCrLf)
            ret.Append(" }" & vbCrLf)
            ret.Append(ajaxCallbackFunctions) 'Insert the ajax calls here
            ret.Append("}" & vbCrLf)
            ret.Append("function stopTimer() {" & vbCrLf)
            ret.Append(" window.clearInterval(refreshId);" & vbCrLf)
            ret.Append("}" & vbCrLf)
            ret.Append("function startTimer() {" & vbCrLf)
            ret.Append(" window.clearInterval(refreshId);" & vbCrLf)
            ret.Append(" refreshId=window.setInterval(ajaxGet,refreshTime);;" & vbCrLf)
            ret.Append("}" & vbCrLf)
            ret.Append("function startTimerRunOnce() {" & vbCrLf)
            ret.Append(" runOnce=true;" & vbCrLf)
            ret.Append(" window.clearInterval(refreshId);" & vbCrLf)
            ret.Append(" refreshId=window.setInterval(ajaxGet,refreshTime);;" & vbCrLf)
            ret.Append("}" & vbCrLf)
            ret.Append("<" & "/script>" & vbCrLf)

            ' Moves the counter on so that handlers added after a build get fresh function names.
            cbnum += 1
            Return ret.ToString
        End Function

        ''' <summary>
        ''' Per-instance suffix that keeps generated function names unique. reset does not clear it,
        ''' so numbering carries on across rebuilds.
        ''' </summary>
        Private cbnum As Integer = 0

        ''' <summary>
        ''' postData containing "$" is treated as a script expression and emitted unquoted. Any
        ''' other postData becomes a quoted string. For example, "id=1" gives
        ''' commonAjaxPost('id=1','page'), while "$('#f').serialize()" is passed through as code.
        ''' </summary>
        Public Function AddAjaxHandlerPost(postData As String, page As String) As String
            Dim sb As New StringBuilder
            sb.Append("<script>" & vbCrLf)
            sb.Append("function ajaxPost" & cbnum.ToString & "() {" & vbCrLf)
            ajaxCallbackFunctions += "ajaxPost" & cbnum.ToString & "();" & vbCrLf
            If Not postData.Contains("$") Then
                sb.Append(" commonAjaxPost('" + postData + "','" + page + "');" & vbCrLf)
            Else
                sb.Append(" commonAjaxPost(" & postData & ",'" & page & "');" & vbCrLf)
            End If
            sb.Append("}" & vbCrLf)
            sb.Append("<" & "/script>" & vbCrLf)
            cbnum += 1
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Generates an ajax callback function if get_url = "" then div_tag_to_update is not used.
        ''' </summary>
        ''' <param name="get_url"></param>
        ''' <param name="div_tag_to_update">"" for no update</param>
        ''' <returns></returns>
        Public Function AddAjaxHandler(get_url As String, div_tag_to_update As String) As String
            ' With a div id, the success handler writes the trimmed response as plain text, not
            ' HTML, into that element. Without one, the response is ignored. For example, at cbnum
            ' 3 this defines ajaxGet3 and getFinished3 and queues "ajaxGet3();" for the timer.
            Dim sb As New StringBuilder


            sb.Append("<script>" & vbCrLf)
            sb.Append("function ajaxGet" & cbnum.ToString & "() {" & vbCrLf)
            ajaxCallbackFunctions += "ajaxGet" & cbnum.ToString & "();" & vbCrLf
            sb.Append(" $.ajax({" & vbCrLf)
            sb.Append("  type: ""GET""," & vbCrLf)
            If div_tag_to_update <> "" Then
                sb.Append("  url: """ + get_url + """," & vbCrLf)
                sb.Append("  success: getFinished" & cbnum.ToString & vbCrLf)
            Else
                sb.Append("  url: """ + get_url + """" & vbCrLf)
            End If
            sb.Append(" });" & vbCrLf)
            sb.Append("}" & vbCrLf)

            If div_tag_to_update <> "" Then
                sb.Append("function getFinished" & cbnum.ToString & "( response ) {" & vbCrLf)
                sb.Append("response = $.trim( response );" & vbCrLf)
                sb.Append("$(""#" + div_tag_to_update + """).text(response);" & vbCrLf)
                sb.Append("}" & vbCrLf)
            End If
            sb.Append("<" & "/script>" & vbCrLf)

            cbnum += 1
            Return sb.ToString
        End Function

        Private generate_menu_lock As Object = New Object
        Private mvarPageMenu As New ArrayList
        Public PageMenu As ArrayList = ArrayList.Synchronized(mvarPageMenu)

        Public Function AddMenuBar() As String


            Return ""

        End Function

        ''' <summary>
        ''' Returns the header from JustHS3Header followed by a Back button from clsJQuery.jqButton
        ''' that points to /devices.html.
        ''' </summary>
        Public Function AddTitleBar(p_title As String, p_userName As String, ExcludeMenuBar As Boolean) As String
            Dim sb As New StringBuilder
            sb.Append(JustHS3Header(p_title))
            sb.Append("<div class='BackButton'>")
            Dim b As New clsJQuery.jqButton("back", "Home", "none", False)
            b.url = "/devices.html"
            sb.Append(b.Build)
            sb.Append("</div>")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Returns "" when HeadContentOnly is set. Otherwise it puts ExtraMetaData in its own head
        ''' element ahead of the header and the same Back button.
        ''' </summary>
        Public Function AddTitleBar(p_title As String,
                                       p_userName As String,
                                       ExcludeMenuBar As Boolean,
                                       ExtraMetaData As String,
                                       NoHeader As Boolean,
                                       HeadContentOnly As Boolean,
                                       BodyContentOnly As Boolean,
                                       BodyOnLoadOnly As Boolean) As String

            If HeadContentOnly Then Return ""
            Dim sb As New StringBuilder
            If ExtraMetaData <> "" Then
                sb.Append("<head>" & vbCrLf)
                sb.Append(ExtraMetaData)
                sb.Append("</head>" & vbCrLf)
            End If
            sb.Append(JustHS3Header(p_title))
            sb.Append("<div class='BackButton'>")
            Dim b As New clsJQuery.jqButton("back", "Home", "none", False)
            b.url = "/devices.html"
            sb.Append(b.Build)
            sb.Append("</div>")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Returns an empty string, but pushes one link tag per sheet into headers. The links
        ''' therefore appear where headers is written, after the jQuery includes. Each call appends
        ''' them again, because headers is only emptied by reset.
        ''' </summary>
        Private Function AppendStyleSheets() As String
            Dim ret As New StringBuilder
            If style_sheets Is Nothing Then Return ret.ToString

            If style_sheets.Count < 1 Then Return ret.ToString
            For Each style As String In style_sheets
                If String.IsNullOrEmpty(style) Then Continue For
                AddHeader("<link rel=""stylesheet"" type=""text/css"" href=""" & style.Trim & """/>" & vbCrLf)


            Next

            Return ret.ToString

        End Function

        ''' <summary>
        ''' Puts all inline style entries into one style element, skipping empty ones. Nothing is
        ''' written when the list is empty.
        ''' </summary>
        Private Function AppendStyles() As String
            Dim ret As New StringBuilder
            If style Is Nothing Then Return ret.ToString

            If style.Count < 1 Then Return ret.ToString

            ret.Append("<style type=""text/css"">" & vbCrLf)

            For Each style_text As String In style
                If String.IsNullOrEmpty(style_text) Then Continue For
                ret.Append(style_text & vbCrLf)
            Next

            ret.Append("</style>" & vbCrLf)
            Return ret.ToString

        End Function

        ''' <summary>
        ''' Returns the page with out the footer
        ''' </summary>
        ''' <returns> string </returns>

        Public Function BuildPagePartial() As String
            ' Head order: the sheet links are moved into headers, then the includes, headers,
            ' common script, optional refresh script, page script and inline styles. Because of
            ' this order, page sheets and styles come after the library CSS and win at equal
            ' specificity. The body opens with CommonHTML and then body text, and BuildPageTail
            ' closes it.
            Dim ret As New StringBuilder
            Dim bodyString As String
            bodyString = body.ToString

            ret.Append("<!DOCTYPE html>" & vbCrLf)
            ret.Append("<html>" & vbCrLf)
            ret.Append("<head>" & vbCrLf)
            ret.Append("<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"" />" & vbCrLf)
            ' Scripts must be first! never load in head section, causes postback issue that take 6-8 clicks before re-posting.
            ret.Append(AppendStyleSheets)
            ret.Append(vbCrLf)
            ret.Append(AddJqIncludes)
            ret.Append(vbCrLf)
            ' Page sheets come after the library CSS here, so their rules win when selectors tie.
            ret.Append(headers.ToString)
            ret.Append(vbCrLf)
            ret.Append(clsJQuery.AddCommonJavaScript)
            ret.Append(vbCrLf)
            If RefreshIntervalMilliSeconds > 0 Then
                ret.Append(AddAjaxRefresh)
                ret.Append(vbCrLf)
            End If
            ret.Append(script.ToString)
            ret.Append(AppendStyles)
            ret.Append(vbCrLf)

            ret.Append("</head>" & vbCrLf)
            ret.Append("<body>" & vbCrLf)
            ret.Append(CommonHTML)
            ret.Append(body.ToString & vbCrLf)
            Return ret.ToString
        End Function

        ''' <summary>
        ''' Returns the greater part of the page
        ''' </summary>
        ''' <returns>string</returns>

        Public Function BuildPage() As String
            ' Joins the partial page and the tail. Calling it again on the same instance adds the
            ' style sheet links to headers a second time.
            Dim ret As New StringBuilder
            ret.Append(BuildPagePartial)
            ret.Append(BuildPageTail)
            Return ret.ToString
        End Function

        ''' <summary>
        ''' Returns the footer part of the page
        ''' </summary>
        ''' <returns>string</returns>

        Public Function BuildPageTail() As String
            ' Writes the footer text and then closes the body and html elements that
            ' BuildPagePartial opened.
            Dim ret As New StringBuilder

            ret.Append(footer)

            ret.Append("</body>" & vbCrLf)
            ret.Append("</html>" & vbCrLf)
            Return ret.ToString
        End Function

    End Class

End Module
