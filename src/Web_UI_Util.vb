Imports System.Text
Imports System.Web
Imports Scheduler.Classes

''' <summary>
''' Builds HTML fragments as strings for the server's web pages. The table, row, cell and font tags
''' carry an attribute only when its argument differs from the default. Other helpers make hidden
''' inputs, text areas, links and a page title. Most builders insert their arguments into
''' single-quoted attributes exactly as given, while AddHidden and JustHS3Header encode theirs. The
''' overlay helpers wrap the project's jQuery control classes, listing counter and timer names from
''' EventManager, or speaker clients, for an editor page to post back.
''' </summary>
Public Module Web_UI_Util

    ''' <summary>
    ''' Carries an element id and its new value; both start empty.
    ''' </summary>
    Public Class JuiViewChange
        Public Id As String = ""
        Public Value As String = ""
    End Class

    ''' <summary>
    ''' Uses the enum name as the attribute value, so CENTER gives "center".
    ''' </summary>
    Private Function AlignText(align As HTML_Align) As String
        Return align.ToString.ToLower
    End Function

    ''' <summary>
    ''' Each attribute is added only for a non-empty argument, so HTML_Font() gives just
    ''' "&lt;font&gt;" and HTML_Font(size:="2") gives "&lt;font size='2'&gt;"; the caller closes the
    ''' tag.
    ''' </summary>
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

    ''' <summary>
    ''' Border is always written, LEFT alignment is left out, and padding, spacing, height and cols
    ''' use -1 for "omit" so that zero can still be emitted. For example,
    ''' HTML_StartTable(cellpadding:=0, align:=HTML_Align.CENTER) gives "&lt;table border='0'
    ''' cellpadding='0' align='center'&gt;" followed by a CRLF.
    ''' </summary>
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

    ''' <summary>
    ''' Works like the table builder but adds no line break after the tag; an empty string or LEFT
    ''' leaves that attribute out.
    ''' </summary>
    Public Function HTML_StartRow(Optional cls As String = "", Optional bgcolor As String = "", Optional align As HTML_Align = HTML_Align.LEFT,
                                  Optional style As String = "") As String
        Dim s As String = "<tr"
        If cls <> "" Then s &= " class='" & cls & "'"
        If bgcolor <> "" Then s &= " bgcolor='" & bgcolor & "'"
        If align <> HTML_Align.LEFT Then s &= " align='" & AlignText(align) & "'"
        If style <> "" Then s &= " style='" & style & "'"
        Return s & ">"
    End Function

    ''' <summary>
    ''' Unlike the table builder, the numeric options use thresholds instead of -1. Colspan and
    ''' rowspan appear only above 1 and height only above 0, so colspan 1 or rowspan 0 or 1 adds no
    ''' attribute. Nowrap is written as a bare attribute.
    ''' </summary>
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

    ''' <summary>
    ''' Repeats the entity count times; zero gives an empty string, and a negative count makes
    ''' Enumerable.Repeat throw.
    ''' </summary>
    Public Function AddNBSP(count As Integer) As String
        Return String.Concat(Enumerable.Repeat("&nbsp;", count))
    End Function

    Public Function AddHidden(name As String, value As String) As String
        ' Name and id get the same value, and only value is attribute-encoded; name is inserted as
        ' given.
        Return "<input type='hidden' name='" & name & "' id='" & name & "' value='" & HttpUtility.HtmlAttributeEncode(value) & "'>"
    End Function

    ''' <summary>
    ''' The label goes directly before the textarea with no separator, and the text is placed
    ''' between the tags as given.
    ''' </summary>
    Public Function FormTextArea(label As String, name As String, text As String, rows As Integer, cols As Integer, isReadOnly As Boolean) As String
        Return label & "<textarea name='" & name & "' id='" & name & "' rows='" & rows.ToString & "' cols='" & cols.ToString & "'" &
            If(isReadOnly, " readonly", "") & ">" & text & "</textarea>"
    End Function

    ''' <summary>
    ''' With an image, the label becomes the image's alt text and the link shows only the image,
    ''' with width and height written only when positive. Without an image, the label is the link
    ''' text.
    ''' </summary>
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
        ' Encodes the title, so any markup in it shows as text instead of being parsed.
        Return "<div class='PageTitle'><h1>" & HttpUtility.HtmlEncode(title) & "</h1></div>" & vbCrLf
    End Function

    Public Function CounterOverlay(sUnique As String, name As String, page As String, flag As Boolean) As String
        ' EventManager must be set before this runs; the overlay lists every counter name and
        ' preselects the one equal to name.
        Return NameOverlay("Counter", sUnique, name, page, EventManager.GetCounters.Select(Function(c) c.CounterName))
    End Function

    Public Function TimerOverlay(sUnique As String, name As String, page As String, flag As Boolean) As String
        ' Works the same as the counter overlay, but over the timer names.
        Return NameOverlay("Timer", sUnique, name, page, EventManager.GetTimers.Select(Function(t) t.TimerName))
    End Function

    ''' <summary>
    ''' A box for the chosen speaker clients, SCString values joined by "|" (none for all), posted as one value; its prompt
    ''' names the connected ones.
    ''' </summary>
    Public Function SpeakerClientSelect(name As String, chosen As List(Of clsSpeakerClientInfo)) As String
        ' A Nothing chosen list is treated as empty, so the box starts blank; with two clients the
        ' starting value is each SCString joined as "a|b".
        Dim tb As New clsJQuery.jqTextBox(name, "text", String.Join("|", If(chosen, New List(Of clsSpeakerClientInfo)).Select(Function(sc) SCString(sc))), "Events", 30, True)
        tb.dialogCaption = "Speaker Clients"
        ' The connected list is HTML-encoded for the prompt and joined with " | " (with spaces),
        ' while the posted value uses a bare "|".
        tb.promptText = "Host:Instance of each, joined by | (none for all); connected: " & HttpUtility.HtmlEncode(String.Join(" | ", GetSpeakerClientList.Select(Function(sc) SCString(sc))))
        Return tb.Build
    End Function

    ''' <summary>
    ''' The controls a counter or timer editor reads: New(kind) makes one, (kind)Rename renames the chosen one, and
    ''' (kind)NameSelectTOO with Save(kind)s picks another. The two name boxes post alone, so a new name and a rename
    ''' never come in one post.
    ''' </summary>
    Private Function NameOverlay(kind As String, sUnique As String, name As String, page As String, names As IEnumerable(Of String)) As String
        Dim sb As New StringBuilder
        ' Control ids are built as kind, a suffix and sUnique. For kind "Timer" and sUnique "7"
        ' they are NewTimer7, TimerRename7, TimerNameSelectTOO7 and SaveTimers7, so sUnique keeps
        ' several overlays on one page apart.
        Dim tb As New clsJQuery.jqTextBox("New" & kind & sUnique, "text", "", page, 12, False)
        tb.dialogCaption = "New " & kind
        tb.promptText = "Name of the new " & kind.ToLower & ":"
        sb.Append(" New " & kind.ToLower & ": " & tb.Build)
        ' The rename box appears only when a current name is given.
        If Not String.IsNullOrEmpty(name) Then
            tb = New clsJQuery.jqTextBox(kind & "Rename" & sUnique, "text", "", page, 12, False)
            tb.dialogCaption = "Rename " & kind
            tb.promptText = "New name for " & HttpUtility.HtmlEncode(name) & ":"
            sb.Append(" Rename: " & tb.Build)
        End If
        ' With no names, the drop list and its button are left out, and only the new-name box
        ' remains.
        If names.Any Then
            Dim dl As New clsJQuery.jqDropList(kind & "NameSelectTOO" & sUnique, page, True)
            ' Choosing an item does not post by itself; the choice is sent with the Use button.
            dl.autoPostBack = False
            For Each n As String In names
                ' Preselection ignores case, matching the case-insensitive keys of the event
                ' manager's counter and timer lists.
                dl.AddItem(n, n, String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
            Next
            sb.Append(" " & dl.Build & New clsJQuery.jqButton("Save" & kind & "s" & sUnique, "Use", page, True).Build)
        End If
        Return sb.ToString
    End Function
End Module
