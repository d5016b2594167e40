Imports System.Text
Imports System.Web
Imports Scheduler.Classes

Public Module Web_UI_Util

    Public Class JuiViewChange
        Public Id As String = ""
        Public Value As String = ""
    End Class

    Private Function AlignText(align As HTML_Align) As String
        Return align.ToString.ToLower
    End Function

    Public Function HTML_Font(Optional face As String = "", Optional size As String = "", Optional cls As String = "") As String
        Dim s As String = "<font"
        If face <> "" Then s &= " face='" & face & "'"
        If size <> "" Then s &= " size='" & size & "'"
        If cls <> "" Then s &= " class='" & cls & "'"
        Return s & ">"
    End Function

    Public Function HTML_StartFont(color As String) As String
        Return "<font color='" & color & "'>"
    End Function

    Public Function HTML_StartTable(Optional border As Integer = 0, Optional cellpadding As Integer = -1, Optional cellspacing As Integer = -1,
                                    Optional width As String = "", Optional cls As String = "", Optional align As HTML_Align = HTML_Align.LEFT,
                                    Optional height As Integer = -1, Optional cols As Integer = -1) As String
        Dim s As String = "<table border='" & border.ToString & "'"
        If cellpadding >= 0 Then s &= " cellpadding='" & cellpadding.ToString & "'"
        If cellspacing >= 0 Then s &= " cellspacing='" & cellspacing.ToString & "'"
        If width <> "" Then s &= " width='" & width & "'"
        If cls <> "" Then s &= " class='" & cls & "'"
        If align <> HTML_Align.LEFT Then s &= " align='" & AlignText(align) & "'"
        If height >= 0 Then s &= " height='" & height.ToString & "'"
        If cols >= 0 Then s &= " cols='" & cols.ToString & "'"
        Return s & ">" & vbCrLf
    End Function

    Public Function HTML_StartRow(Optional cls As String = "", Optional bgcolor As String = "", Optional align As HTML_Align = HTML_Align.LEFT,
                                  Optional style As String = "") As String
        Dim s As String = "<tr"
        If cls <> "" Then s &= " class='" & cls & "'"
        If bgcolor <> "" Then s &= " bgcolor='" & bgcolor & "'"
        If align <> HTML_Align.LEFT Then s &= " align='" & AlignText(align) & "'"
        If style <> "" Then s &= " style='" & style & "'"
        Return s & ">"
    End Function

    Public Function HTML_StartCell(Optional cls As String = "", Optional colspan As Integer = 1, Optional align As HTML_Align = HTML_Align.LEFT,
                                   Optional nowrap As Boolean = False, Optional rowspan As Integer = 0, Optional width As String = "",
                                   Optional valign As String = "", Optional height As Integer = 0, Optional style As String = "") As String
        Dim s As String = "<td"
        If cls <> "" Then s &= " class='" & cls & "'"
        If colspan > 1 Then s &= " colspan='" & colspan.ToString & "'"
        If align <> HTML_Align.LEFT Then s &= " align='" & AlignText(align) & "'"
        If nowrap Then s &= " nowrap"
        If rowspan > 1 Then s &= " rowspan='" & rowspan.ToString & "'"
        If width <> "" Then s &= " width='" & width & "'"
        If valign <> "" Then s &= " valign='" & valign & "'"
        If height > 0 Then s &= " height='" & height.ToString & "'"
        If style <> "" Then s &= " style='" & style & "'"
        Return s & ">"
    End Function

    Public Function AddNBSP(count As Integer) As String
        Return String.Concat(Enumerable.Repeat("&nbsp;", count))
    End Function

    Public Function AddHidden(name As String, value As String) As String
        Return "<input type='hidden' name='" & name & "' id='" & name & "' value='" & HttpUtility.HtmlAttributeEncode(value) & "'>"
    End Function

    Public Function FormTextArea(label As String, name As String, text As String, rows As Integer, cols As Integer, isReadOnly As Boolean) As String
        Return label & "<textarea name='" & name & "' id='" & name & "' rows='" & rows.ToString & "' cols='" & cols.ToString & "'" &
            If(isReadOnly, " readonly", "") & ">" & HttpUtility.HtmlEncode(text) & "</textarea>"
    End Function

    Public Function AddLink(url As String, label As String, img As String, w As Integer, h As Integer, cls As String, target As String) As String
        Dim s As String = "<a href='" & url & "'"
        If cls <> "" Then s &= " class='" & cls & "'"
        If target <> "" Then s &= " target='" & target & "'"
        s &= ">"
        If img <> "" Then
            s &= "<img src='" & img & "'" & If(w > 0, " width='" & w.ToString & "'", "") & If(h > 0, " height='" & h.ToString & "'", "") & " alt='" & label & "'>"
        Else
            s &= label
        End If
        Return s & "</a>"
    End Function

    Public Function JustHS3Header(title As String) As String
        Return "<div class='PageTitle'><h1>" & HttpUtility.HtmlEncode(title) & "</h1></div>" & vbCrLf
    End Function

    Public Function CounterOverlay(sUnique As String, name As String, page As String, flag As Boolean) As String
        Return ""
    End Function

    Public Function TimerOverlay(sUnique As String, name As String, page As String, flag As Boolean) As String
        Return ""
    End Function
End Module
