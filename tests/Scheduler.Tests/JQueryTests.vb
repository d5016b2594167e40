''' <summary>
''' Builds a drop list for the Events page and checks that its options come out with escaped text,
''' that only the chosen item is marked selected, and that its script posts the field id and value
''' back to that page.
''' </summary>
Public Class JQueryTests
    <Fact>
    Public Sub DropListMarksTheSelectedItemAndPostsItsValueToItsPage()
        Dim dl As New clsJQuery.jqDropList("Mode", "Events", False)
        dl.AddItem("Off", "0", False)
        dl.AddItem("On & Bright", "1", True)
        Dim html As String = dl.Build()
        Assert.Contains("<option selected='selected' value='1'>On &amp; Bright</option>", html)
        Assert.Contains("<option  value='0'>Off</option>", html)
        Assert.Contains("theID='id=Mode" & clsJQuery.ID_IDENT & "&Mode='+value;", html)
        Assert.Contains("commonAjaxPost(theData,'Events');", html)
    End Sub
End Class
