Imports System.Text
Imports HomeSeerAPI
Imports System.Web
Imports System.Collections.Specialized

''' <summary>
''' Holds shared helpers and nested control classes whose methods return HTML with inline jQuery
''' script as strings, for the caller to write into a page. The generated handlers post through
''' commonAjaxPost and let handleResponse apply the server's reply. Both are defined only in the
''' block AddCommonJavaScript returns, so that block has to be in the same page as any control that
''' posts.
''' </summary>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class clsJQuery
    ''' <summary>
    ''' Suffix most control constructors append to the control name to form the element id, so the
    ''' element id differs from the posted field name. A control named 'mode' gets id
    ''' 'mode_ID598385' while its form field stays 'mode'. jqTextBox.Build compares its id against
    ''' name &amp; ID_IDENT to tell whether a caller replaced the id.
    ''' </summary>
    Public Const ID_IDENT As String = "_ID598385"

    ''' <summary>
    ''' Returns one script block of page-wide functions and globals, written once into the page.
    ''' commonAjaxPost sends every control's data and handleResponse interprets the reply. The
    ''' variables returnTrue, timerdelay and delayid are shared by every control on the page, and
    ''' control scripts only refer to these names.
    ''' </summary>
    Public Shared Function AddCommonJavaScript() As String
        Dim stb As New StringBuilder
        stb.Append("<script>" & vbCrLf)
        stb.Append("$(document).ready(function() {" & vbCrLf)
        ' ajaxStop fires when the last outstanding jQuery ajax request finishes. A blockUI overlay
        ' started by AddDialog (useBlockUI) or jqBlockUI therefore stays up until every pending
        ' request has completed, not just its own.
        stb.Append("$(document).ajaxStop($.unblockUI); " & vbCrLf)
        ' Rounds the corners of the sliding-tab headers that jqSlidingTab writes with class
        ' slidingDivHeader. This runs once at document ready, so headers inserted later by
        ' handleResponse are not touched.
        stb.Append("$('.slidingDivHeader').addClass( ""ui-corner-all"" );" & vbCrLf)
        stb.Append("$('.slidingDiv').addClass( ""ui-corner-all"" );" & vbCrLf)
        stb.Append("});" & vbCrLf)


        ' Used by jqContainer in edit mode. An empty parentID lets the element move anywhere;
        ' otherwise it is confined to the parent's box. grid arrives as a script array literal, so
        ' [10, 10] snaps moves to 10-pixel steps. When the drag stops, the new position relative
        ' to the offset parent is posted, e.g.
        ' 'action=container_drag&id=panel_ID598385&left=40&top=120'.
        stb.Append("function makeDraggable(id,parentID,page,grid) {" & vbCrLf)
        stb.Append(" if(parentID=='') {" & vbCrLf)
        stb.Append("  $( '#'+id ).draggable({ grid: grid,stop: function(event, ui) {" & vbCrLf)
        stb.Append("    theData='action=container_drag'+'&id='+ui.helper[0].id+'&left='+ui.position.left+'&top='+ui.position.top;" & vbCrLf)
        stb.Append("    commonAjaxPost(theData,page);" & vbCrLf)
        stb.Append("  }});" & vbCrLf)
        stb.Append(" }" & vbCrLf)
        stb.Append(" else {" & vbCrLf)
        stb.Append("  $( '#'+id ).draggable({ containment:'#'+parentID,grid: grid,stop: function(event, ui) {" & vbCrLf)
        stb.Append("    theData='action=container_drag'+'&id='+ui.helper[0].id+'&left='+ui.position.left+'&top='+ui.position.top;" & vbCrLf)
        stb.Append("    commonAjaxPost(theData,page);" & vbCrLf)
        stb.Append("  }});" & vbCrLf)
        stb.Append(" }" & vbCrLf)
        stb.Append("}" & vbCrLf)

        ' Used by jqContainer in edit mode. Resizing keeps a one-pixel grid and, when
        ' keep_aspect_ratio is true, the width-to-height ratio. The stop handler posts
        ' action=container_resize with width, height, top and left; top and left are included
        ' because dragging the n or w handle moves the element's origin as well as its size.
        stb.Append("function makeResizable(id,page,keep_aspect_ratio) {" & vbCrLf)
        stb.Append(" $( '#'+id ).resizable({aspectRatio: keep_aspect_ratio,grid: [1, 1],handles: 'n, e, s, w, se',stop: function(event, ui) {" & vbCrLf)
        stb.Append("   theData='action=container_resize'+'&id='+ui.element[0].id+'&width='+ui.size.width+'&height='+ui.size.height+'&top='+ui.position.top+'&left='+ui.position.left;" & vbCrLf)
        stb.Append("   commonAjaxPost(theData,page);" & vbCrLf)
        stb.Append(" }});" & vbCrLf)
        stb.Append("}" & vbCrLf)


        ' Set to true by the 'refresh' command just before reloading; jqButton and jqRadioButton
        ' scripts set it back to false before each post.
        stb.Append("var returnTrue = false" & vbCrLf)
        ' Delay in milliseconds used by 'delayhide', taken from the most recent 'timerdelay'
        ' command; it stays undefined until one arrives.
        stb.Append("var timerdelay" & vbCrLf)
        ' Element id of the dialog the last 'delayhide' scheduled to close; the pending timer
        ' callback reads this global when it fires.
        stb.Append("var delayid" & vbCrLf)
        ' Posts an already URL-encoded string to '/'+page asynchronously, so page 'config' gives
        ' url '/config'. No encoding is done here, so callers encode values themselves, as
        ' jqTextBox and jqDropList do with encodeURIComponent. A successful reply goes to
        ' handleResponse with decode set, so it is evaluated into an array.
        stb.Append("function commonAjaxPost(postData,page) {" & vbCrLf)
        stb.Append(" $.ajax({" & vbCrLf)
        stb.Append("  type: ""POST""," & vbCrLf)
        stb.Append("  async: true," & vbCrLf)
        stb.Append("  url: '/'+page," & vbCrLf)
        stb.Append("  data: postData," & vbCrLf)
        ' On any failure the page shows a refresh notice in div#errormessage and empties
        ' div#contentdiv; nothing retries the post.
        stb.Append("  error: function() {" & vbCrLf)
        stb.Append("      $('div#errormessage').html('Page is refreshing...');" & vbCrLf)
        stb.Append("      $('div#contentdiv').html('');" & vbCrLf)
        stb.Append("  }," & vbCrLf)
        stb.Append("  beforeSend: function() {" & vbCrLf)
        stb.Append("  }," & vbCrLf)
        ' postData is handed on so handleResponse can find which element's id was sent.
        stb.Append("  success: function(response) { handleResponse(response,postData,true);}" & vbCrLf)
        stb.Append(" });" & vbCrLf)
        stb.Append("}" & vbCrLf)

        ' Applies a server reply that is a flat array of pairs: even indexes are keys and odd
        ' indexes their values. Keys beginning PAGE_ are page commands. Keys beginning PROP_
        ' change a property of the element named after the prefix. Any other key is an element id
        ' whose content is replaced with the value. Example:
        ' ['PAGE_popmessage','Saved','status','<b>OK</b>'] alerts 'Saved' and then sets the status
        ' element's HTML.
        stb.Append("function handleResponse(response,postData,decode) {" & vbCrLf)
        stb.Append("   $('div#errormessage').html('');" & vbCrLf)
        stb.Append("   var sResponse;" & vbCrLf)
        stb.Append("   var id;" & vbCrLf)
        stb.Append("   try {" & vbCrLf)
        ' With decode set, the reply text is evaluated as a script expression in parentheses, so
        ' an array literal becomes an array. jqFileUploader passes an already parsed object with
        ' decode false. If evaluation throws, sResponse becomes the empty string and the pair loop
        ' runs zero times, leaving the page unchanged apart from the cleared error message.
        stb.Append("    if(decode)" & vbCrLf)
        stb.Append("     sResponse = eval('(' + response + ')');" & vbCrLf)
        stb.Append("    else" & vbCrLf)
        stb.Append("     sResponse=response;" & vbCrLf)
        stb.Append("   } catch(err) {sResponse='';}" & vbCrLf)
        ' Scans the posted fields for one named id, used only by 'opendialog' to place the dialog
        ' beside the element that sent the post. Values are not URL-decoded, and a later id field
        ' overrides an earlier one, so 'a=1&id=btn_ID598385' yields 'btn_ID598385'. An empty
        ' postData, as from jqFileUploader, leaves id undefined.
        stb.Append("   var nvPairs = postData.split('&');" & vbCrLf)
        stb.Append("   for (i = 0; i < nvPairs.length; i++)" & vbCrLf)
        stb.Append("   {" & vbCrLf)
        stb.Append("   var nvPair = nvPairs[i].split('=');" & vbCrLf)
        stb.Append("   var name = nvPair[0];" & vbCrLf)
        stb.Append("   var value = nvPair[1];" & vbCrLf)
        stb.Append("   if(name=='id') id=value;" & vbCrLf)
        stb.Append("   }" & vbCrLf)
        ' Steps two at a time, so an odd trailing key is read with an undefined value; a null key
        ' skips its pair.
        stb.Append("   for(i=0; i<sResponse.length; i+=2)" & vbCrLf)
        stb.Append("    {" & vbCrLf)

        stb.Append("     if(sResponse[i]==null) continue;" & vbCrLf)

        ' The first five characters pick the branch. The rest of a PAGE_ key is matched
        ' case-insensitively, so 'PAGE_NewPage' and 'PAGE_newpage' act the same.
        stb.Append("     if(sResponse[i].substr(0,5) == 'PAGE_') {" & vbCrLf)
        stb.Append("      var pageCmd=sResponse[i].substr(5);" & vbCrLf)
        stb.Append("      switch(pageCmd.toLowerCase()) {" & vbCrLf)

        ' Runs the value as script text inside this function.
        stb.Append("       case 'executefunction':" & vbCrLf)
        stb.Append("           eval(sResponse[i+1]);" & vbCrLf)
        stb.Append("           break;" & vbCrLf)

        ' These three cases call global functions of the given names. If one throws, the exception
        ' leaves the loop, and later pairs of the same reply are not applied.
        stb.Append("       case 'stoptimer':" & vbCrLf)
        stb.Append("           stopTimer();" & vbCrLf)
        stb.Append("           break;" & vbCrLf)

        stb.Append("       case 'starttimer':" & vbCrLf)
        stb.Append("           startTimer();" & vbCrLf)
        stb.Append("           break;" & vbCrLf)

        stb.Append("       case 'starttimerrunonce':" & vbCrLf)
        stb.Append("           startTimerRunOnce();" & vbCrLf)
        stb.Append("           break;" & vbCrLf)

        ' The value is a sliding tab id; the case calls the global <id>_open function that
        ' jqSlidingTab.Build defines, so value 'opts' calls opts_open(). That function returns
        ' early if the tab is already open.
        stb.Append("       case 'slidingtabopen':" & vbCrLf)
        stb.Append("           var strFun = sResponse[i+1] + '_open';" & vbCrLf)
        stb.Append("           var fn = window[strFun];" & vbCrLf)
        stb.Append("           fn();" & vbCrLf)
        stb.Append("           break;" & vbCrLf)

        ' Same lookup for <id>_close, which returns early if the tab is already closed.
        stb.Append("       case 'slidingtabclose':" & vbCrLf)
        stb.Append("           var strFun = sResponse[i+1] + '_close';" & vbCrLf)
        stb.Append("           var fn = window[strFun];" & vbCrLf)
        stb.Append("           fn();" & vbCrLf)
        stb.Append("           break;" & vbCrLf)

        ' Shows the value in a browser alert, which blocks until dismissed before later pairs run.
        stb.Append("       case 'popmessage':" & vbCrLf)
        stb.Append("           alert(sResponse[i+1]);" & vbCrLf)
        stb.Append("           break;" & vbCrLf)

        ' Calls stop() on whatever object the named element holds under its 'spinner' data key.
        stb.Append("       case 'stopspinner':" & vbCrLf)
        stb.Append("          $('#'+sResponse[i+1]).data('spinner').stop();" & vbCrLf)
        stb.Append("          break;" & vbCrLf)

        ' Schedules the dialog named by the value to close after timerdelay milliseconds with
        ' oneTime. A 'timerdelay' pair must therefore come earlier in this reply or in a previous
        ' one.
        stb.Append("       case 'delayhide':" & vbCrLf)
        stb.Append("         delayid = sResponse[i+1];" & vbCrLf)
        stb.Append("         $('#'+delayid).oneTime(timerdelay, function() {" & vbCrLf)
        stb.Append("          $('#'+delayid).dialog('close');" & vbCrLf)
        stb.Append("         });" & vbCrLf)
        stb.Append("         break;" & vbCrLf)

        ' Cancels timers on the named element, such as a pending 'delayhide' close.
        stb.Append("       case 'canceltimer':" & vbCrLf)
        stb.Append("         $('#'+sResponse[i+1]).stopTime();" & vbCrLf)
        stb.Append("         break;" & vbCrLf)

        ' parseInt of the value, so '3000' gives a three-second delay; non-numeric text gives NaN.
        stb.Append("       case 'timerdelay':" & vbCrLf)
        stb.Append("         timerdelay=parseInt(sResponse[i+1]);" & vbCrLf)
        stb.Append("         break;" & vbCrLf)

        ' Closes the dialog whose element id is the value.
        stb.Append("       case 'closedialog':" & vbCrLf)
        stb.Append("         $('#'+sResponse[i+1]).dialog('close');" & vbCrLf)
        stb.Append("         break;" & vbCrLf)

        ' Places the dialog 20 pixels right of the posted element's left edge, level with its top,
        ' then opens it. If no id was posted or the element is missing, offset() yields nothing
        ' and reading .left throws. The catch swallows that, and the dialog opens at its
        ' configured position.
        stb.Append("       case 'opendialog':" & vbCrLf)
        stb.Append("         try {" & vbCrLf)
        stb.Append("          var offset = $('#'+id).offset();" & vbCrLf)
        stb.Append("          $('#'+sResponse[i+1]).dialog( 'option', 'position', [offset.left+20,offset.top] );" & vbCrLf)
        stb.Append("         } catch(err) {}" & vbCrLf)
        stb.Append("         $('#'+sResponse[i+1]).dialog('open');" & vbCrLf)
        stb.Append("         break;" & vbCrLf)

        ' Navigates the browser to the value, which is used as a URL.
        stb.Append("       case 'newpage':" & vbCrLf)
        stb.Append("         location.assign(sResponse[i+1]);" & vbCrLf)
        stb.Append("         break;" & vbCrLf)

        ' Only the text 'true', in any case, reloads the page; returnTrue is set first.
        stb.Append("       case 'refresh':" & vbCrLf)
        stb.Append("        if(sResponse[i+1].toLowerCase() == 'true') {" & vbCrLf)
        stb.Append("         returnTrue = true;" & vbCrLf)
        stb.Append("         location.reload();" & vbCrLf)
        stb.Append("        }" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        stb.Append("      }" & vbCrLf)
        stb.Append("     }" & vbCrLf)


        ' The key after PROP_ is the target element id, and the value is 'property=value[=extra]'
        ' split on '='. Key 'PROP_save' with value 'button=disabled=true' gives property 'button',
        ' value 'disabled' and allArray[2] 'true'. Text past a third '=' is lost for every
        ' property except prependdiv and appenddiv, which read the raw string.
        stb.Append("     else if(sResponse[i].substr(0,5) == 'PROP_') {" & vbCrLf)
        stb.Append("      var allParts = sResponse[i+1];" & vbCrLf)
        stb.Append("      var allArray = allParts.split('=');" & vbCrLf)
        stb.Append("      var property = allArray[0];" & vbCrLf)
        stb.Append("      var value = allArray[1];" & vbCrLf)
        ' valueint is only read by the progressbar case; for other properties it may be NaN
        ' without effect.
        stb.Append("      var valueint = parseInt(allArray[1]);" & vbCrLf)
        stb.Append("      var elementID=sResponse[i].substr(5);" & vbCrLf)
        stb.Append("      switch(property.toLowerCase()) {" & vbCrLf)

        ' The strings 'true' and 'false' become booleans because jQuery UI options such as
        ' disabled expect them; the example above calls .button('option','disabled',true). Any
        ' other text is passed unchanged.
        stb.Append("       case 'button':" & vbCrLf)
        stb.Append("        if(allArray[2]=='false') allArray[2]=false;" & vbCrLf)
        stb.Append("        if(allArray[2]=='true') allArray[2]=true;" & vbCrLf)
        stb.Append("        $('#' + elementID).button('option',value,allArray[2]);" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' substr(11) skips the 11 characters of 'prependdiv=', so HTML containing '=' survives
        ' intact: 'prependdiv=<a href="x">' prepends '<a href="x">'.
        stb.Append("       case 'prependdiv':" & vbCrLf)
        stb.Append("        $('#' + elementID).prepend(allParts.substr(11));" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' substr(10) skips 'appenddiv='. After appending, the element is scrolled over 500 ms to
        ' its new scrollHeight, which keeps the latest entry in view, as in a log.
        stb.Append("       case 'appenddiv':" & vbCrLf)
        stb.Append("        $('#' + elementID).append(allParts.substr(10));" & vbCrLf)
        stb.Append("        var height = $('#' + elementID).get(0).scrollHeight;" & vbCrLf)
        stb.Append("        $('#' + elementID).animate({" & vbCrLf)
        stb.Append("         scrollTop: height" & vbCrLf)
        stb.Append("        }, 500);" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' 'setcss=color=red' calls .css('color','red') on the element.
        stb.Append("       case 'setcss':" & vbCrLf)
        stb.Append("        $('#' + elementID).css(value,allArray[2]);" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' 'addattr=title=Ready' sets the title attribute to 'Ready'.
        stb.Append("       case 'addattr':" & vbCrLf)
        stb.Append("        $('#' + elementID).attr(value,allArray[2]);" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' 'removeattr=disabled' removes that attribute; no third field is read.
        stb.Append("       case 'removeattr':" & vbCrLf)
        stb.Append("        $('#' + elementID).removeAttr(value);" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' As for button, 'true' and 'false' become booleans, so 'propid=checked=false' unchecks a
        ' checkbox through .prop.
        stb.Append("       case 'propid':" & vbCrLf)
        stb.Append("        if(allArray[2]=='false') allArray[2]=false;" & vbCrLf)
        stb.Append("        if(allArray[2]=='true') allArray[2]=true;" & vbCrLf)
        stb.Append("        $('#' + elementID).prop(value, allArray[2]);" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' Here the key suffix is a class name, so every element with that class changes. Key
        ' 'PROP_zone' with 'propclass=disabled=true' disables all elements of class zone.
        stb.Append("       case 'propclass':" & vbCrLf)
        stb.Append("        if(allArray[2]=='false') allArray[2]=false;" & vbCrLf)
        stb.Append("        if(allArray[2]=='true') allArray[2]=true;" & vbCrLf)
        stb.Append("        $('.' + elementID).prop(value, allArray[2]);" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' 'progressbar=42' sets the bar to 42 through the parsed integer.
        stb.Append("       case 'progressbar':" & vbCrLf)
        stb.Append("        $('#' + elementID).progressbar('option', 'value', valueint);" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' Collapses when the value is '0' and expands otherwise. It shows or hides <id>_content,
        ' swaps the plus and minus icons on <id>_span and switches between the <id>_sel and
        ' <id>_unsel labels, which are the suffixes jqSlidingTab uses. Unlike the tab's own open
        ' and close functions, it posts nothing.
        stb.Append("       case 'expand':" & vbCrLf)
        stb.Append("        var optionValue = allArray[1];" & vbCrLf)
        stb.Append("        if(optionValue=='0') {" & vbCrLf)
        stb.Append("         $('#' + elementID + '_content').hide();" & vbCrLf)
        stb.Append("         var divs = $('#' + elementID).find('div');" & vbCrLf)
        stb.Append("         $('#' + elementID + '_span').removeClass('ui-icon-circle-minus').addClass('ui-icon-circle-plus');" & vbCrLf)
        stb.Append("         $('#' + elementID + '_sel').hide();" & vbCrLf)
        stb.Append("         $('#' + elementID + '_unsel').show();" & vbCrLf)
        stb.Append("        }" & vbCrLf)
        stb.Append("        else {" & vbCrLf)
        stb.Append("         $('#' + elementID + '_content').show();" & vbCrLf)
        stb.Append("         var divs = $('#' + elementID).find('div');" & vbCrLf)
        stb.Append("         $('#' + elementID + '_span').removeClass('ui-icon-circle-plus').addClass('ui-icon-circle-minus');" & vbCrLf)
        stb.Append("         $('#' + elementID + '_sel').show();" & vbCrLf)
        stb.Append("         $('#' + elementID + '_unsel').hide();" & vbCrLf)
        stb.Append("        }" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' Sets the accordion's 'animated' option to the third field, or to boolean false when that
        ' field is 'false' in any case.
        stb.Append("       case 'option':" & vbCrLf)
        stb.Append("        var optionValue = allArray[2];" & vbCrLf)
        stb.Append("        if(optionValue.toLowerCase()=='false') optionValue=false;" & vbCrLf)
        stb.Append("        $('#' + elementID).accordion('option', 'animated', optionValue);" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        ' Any value other than 'false' is parsed as a zero-based panel index, so 'activate=2'
        ' opens the third panel; 'false' is passed on as text.
        stb.Append("       case 'activate':" & vbCrLf)
        stb.Append("        if(value.toLowerCase()!='false') value = parseInt(value);" & vbCrLf)
        stb.Append("        $('#' + elementID).accordion('activate', value);" & vbCrLf)
        stb.Append("        break;" & vbCrLf)

        stb.Append("      }" & vbCrLf)
        stb.Append("     }" & vbCrLf)

        ' A plain key is an element id whose content is replaced. First, every element of class
        ' selector555 (jqSelector's dialogs) whose id appears anywhere in the new HTML is
        ' destroyed and removed. jQuery UI moves dialogs to the end of the body when it creates
        ' them, so without this a re-rendered selector would add a second dialog with the same id.
        ' The test is a substring match, so an id contained in a longer one matches too.
        stb.Append("     else {" & vbCrLf)
        stb.Append("       var str = sResponse[i+1]" & vbCrLf)
        stb.Append("       $('.selector555').each(function(){" & vbCrLf)
        stb.Append("       var tmpID = this.id;" & vbCrLf)
        stb.Append("       if (str.indexOf(tmpID) >= 0)" & vbCrLf)
        stb.Append("       {" & vbCrLf)
        stb.Append("      $('#' + tmpID).dialog('destroy');" & vbCrLf)
        stb.Append("      $('#' + tmpID).remove();" & vbCrLf)
        stb.Append("       }" & vbCrLf)
        stb.Append("       });" & vbCrLf)
        stb.Append("      $('#' + sResponse[i]).empty();" & vbCrLf)
        stb.Append("      $('#' + sResponse[i]).html(sResponse[i+1]);" & vbCrLf)
        stb.Append("     }" & vbCrLf)
        stb.Append("    }" & vbCrLf)
        stb.Append("   }" & vbCrLf)


        ' Places the dialog under the centre of the element. x is the element's left plus half its
        ' width, and y is its top plus its height. An element at left 100, top 200, 80 wide and 20
        ' high puts the dialog at [140, 220]. jqTimeSpanPicker calls this before opening its
        ' dialog.
        stb.Append("function positionDialog(elementid,dialogid) {" & vbCrLf)
        stb.Append(" linkOffset = $('#'+elementid).offset();" & vbCrLf)
        stb.Append(" linkWidth = $('#'+elementid).width();" & vbCrLf)
        stb.Append(" linkHeight = $('#'+elementid).height();" & vbCrLf)
        stb.Append(" scrolltop = $(window).scrollTop();" & vbCrLf)
        stb.Append(" $('#'+dialogid).dialog('option', 'position', [linkOffset.left + linkWidth/2, linkOffset.top + linkHeight]);" & vbCrLf)
        stb.Append("}" & vbCrLf)


        ' Called by jqToolTip when its id or class differs from the defaults. Tips appear after a
        ' one-second delay, fade in over 400 ms and sit below and to the right of the target.
        stb.Append("function enableToolTip(selector,tipClass) {" & vbCrLf)
        stb.Append(" $(selector).tooltip({position: 'bottom right',predelay: 1000,fadeInSpeed: 400,opacity: 0.9,effect: 'fade',tipClass: tipClass});" & vbCrLf)
        stb.Append("}" & vbCrLf)

        ' AddDialog calls this from its open handler, with hideX false and the Enter flag true,
        ' when it is given a non-negative selected index. hideX hides every element of class
        ' ui-dialog-titlebar-close on the page, not just this dialog's. With the Enter flag, a
        ' keydown handler in the justWhileOpen namespace turns Enter into a click on the button at
        ' index 1, which in AddDialog is submit because Cancel is added first.
        stb.Append("onUiDialogOpen = function (event, ui, hideX, actionFirstButtonOnEnterKey) {" & vbCrLf)
        stb.Append("if (hideX) {" & vbCrLf)
        stb.Append("$('.ui-dialog-titlebar-close').hide();" & vbCrLf)
        stb.Append("}" & vbCrLf)
        stb.Append("if (actionFirstButtonOnEnterKey) {" & vbCrLf)
        stb.Append("$(event.target).parent().bind('keydown.justWhileOpen', function (e) {" & vbCrLf)
        stb.Append("if (e.keyCode === $.ui.keyCode.ENTER) {" & vbCrLf)
        stb.Append(" e.stopPropagation();" & vbCrLf)
        stb.Append(" e.preventDefault();" & vbCrLf)
        stb.Append(" $(event.target).next('.ui-dialog-buttonpane').find('button:eq(1)').click();" & vbCrLf)
        stb.Append(" }" & vbCrLf)
        stb.Append("});" & vbCrLf)
        stb.Append("}" & vbCrLf)
        stb.Append("};" & vbCrLf)
        ' Removes the justWhileOpen handlers when the dialog closes, so each opening holds exactly
        ' one Enter handler instead of stacking another.
        stb.Append("onUiDialogClose = function (event, ui) {" & vbCrLf)
        stb.Append("$(event.target).parent().unbind('.justWhileOpen');" & vbCrLf)
        stb.Append("};" & vbCrLf)

        stb.Append("</script>" & vbCrLf)

        Return (stb.ToString)
    End Function

    Public Shared Function fixPath(path As String) As String
        Return (path.Replace("\", "/"))
    End Function

    ''' <summary>
    ''' Converts a culture's short date pattern into the format string the jQuery UI datepicker
    ''' expects and returns both through ByRef. The outputs start as yyyy-MM-dd and yy-mm-dd and are
    ''' replaced only when every character converts. d and dd stay, M and MM become m and mm, yy
    ''' becomes y, and yyyy becomes yy; the separators are copied. So 'M/d/yyyy' gives 'm/d/yy', and
    ''' 'dd.MM.yyyy' gives 'dd.mm.yy'.
    ''' </summary>
    Private Shared Sub GetDateFormats(ByVal xiCulture As System.Globalization.CultureInfo, ByRef xoCSharpFormat As String, ByRef xoJQueryFormat As String)
        xoCSharpFormat = "yyyy-MM-dd"
        xoJQueryFormat = "yy-mm-dd"

        ' A neutral culture such as 'de' is first mapped to a specific one like 'de-DE'; if that
        ' throws, the method returns leaving the defaults.
        If xiCulture.IsNeutralCulture Then
            Try
                xiCulture = System.Globalization.CultureInfo.CreateSpecificCulture(xiCulture.Name)
            Catch
                Exit Sub
            End Try
        End If

        'Grab the format from .NET:
        Dim lcCShortDatePattern As String = xiCulture.DateTimeFormat.ShortDatePattern

        ' Built during the scan and only copied to the output if no unsupported token is met.
        Dim lcJQueryShortDatePattern As New System.Text.StringBuilder
        Dim lbFailed As Boolean = False

        ' The loop variable is advanced inside the body to consume multi-letter tokens. Together
        ' with the Next's own increment, lnIndex += 1 skips past a two-letter token and lnIndex +=
        ' 3 past a four-letter one.
        For lnIndex As Integer = 0 To lcCShortDatePattern.Length - 1
            Select Case lcCShortDatePattern.Chars(lnIndex)
                ' Day tokens use the same letters in both formats, so d and dd are copied; ddd or
                ' longer (day names) fails the conversion.
                Case "d"c
                    'Day:
                    If ((lnIndex <> lcCShortDatePattern.Length - 1) AndAlso (lcCShortDatePattern.Chars(lnIndex + 1) = "d")) Then
                        ' The index comparison comes first so the lookahead never reads past the
                        ' end, as in 'M/dd' where the second d is the last character.
                        If ((lnIndex <> lcCShortDatePattern.Length - 2) AndAlso (lcCShortDatePattern.Chars(lnIndex + 2) = "d")) Then
                            'No three-character format:
                            lbFailed = True
                            Exit For
                        Else
                            lcJQueryShortDatePattern.Append("dd")
                            lnIndex += 1
                        End If
                    Else
                        lcJQueryShortDatePattern.Append("d")
                    End If
                ' .NET uses M for months while the datepicker uses m (its M means a month name),
                ' so M maps to m, MM to mm, and MMM or longer fails.
                Case "M"c
                    'Month
                    If ((lnIndex <> lcCShortDatePattern.Length - 1) AndAlso (lcCShortDatePattern.Chars(lnIndex + 1) = "M")) Then
                        If ((lnIndex <> lcCShortDatePattern.Length - 2) AndAlso (lcCShortDatePattern.Chars(lnIndex + 2) = "M")) Then
                            'No three-character format:
                            lbFailed = True
                            Exit For
                        Else
                            lcJQueryShortDatePattern.Append("mm")
                            lnIndex += 1
                        End If
                    Else
                        lcJQueryShortDatePattern.Append("m")
                    End If
                ' .NET yy (two-digit year) maps to datepicker y, and yyyy (four-digit) maps to yy;
                ' a single y, yyy, or five or more y's fail. Each nested test checks the end of
                ' the string first, so a pattern ending in yyyy, such as 'd.M.yyyy', converts.
                Case "y"c
                    'Year:
                    If ((lnIndex <> lcCShortDatePattern.Length - 1) AndAlso (lcCShortDatePattern.Chars(lnIndex + 1) = "y")) Then
                        If ((lnIndex <> lcCShortDatePattern.Length - 2) AndAlso (lcCShortDatePattern.Chars(lnIndex + 2) = "y")) Then
                            If ((lnIndex <> lcCShortDatePattern.Length - 3) AndAlso (lcCShortDatePattern.Chars(lnIndex + 3) = "y")) Then
                                If ((lnIndex <> lcCShortDatePattern.Length - 4) AndAlso (lcCShortDatePattern.Chars(lnIndex + 4) = "y")) Then
                                    'No five-character format:
                                    lbFailed = True
                                    Exit For
                                Else
                                    lcJQueryShortDatePattern.Append("yy")
                                    lnIndex += 3
                                End If
                            Else
                                'No three-character format:
                                lbFailed = True
                                Exit For
                            End If
                        Else
                            lcJQueryShortDatePattern.Append("y")
                            lnIndex += 1
                        End If
                    Else
                        'No one-character format:
                        lbFailed = True
                        Exit For
                    End If
                ' These four separators are the only non-token characters accepted; a pattern with
                ' quoted literals, commas or other letters keeps the defaults.
                Case " "c, "-"c, "."c, "/"c
                    'Date separator - copy it over:
                    lcJQueryShortDatePattern.Append(lcCShortDatePattern.Chars(lnIndex))
                Case Else
                    'Unsupported character:
                    lbFailed = True
                    Exit For
            End Select

            If lbFailed Then
                Exit For
            End If
        Next

        ' Both outputs are replaced together, so a partial conversion never reaches the caller.
        If Not lbFailed Then
            xoCSharpFormat = lcCShortDatePattern
            xoJQueryFormat = lcJQueryShortDatePattern.ToString()
        End If
    End Sub


    ''' <summary>
    ''' Emits a script that makes the list sortable and blocks text selection inside it, then the
    ''' opening ul. Add entries with startListItem and endListItem and close with endSortedList. The
    ''' new order only changes in the browser; nothing here posts it.
    ''' </summary>
    Public Shared Function startSortedList(ByVal p_id As String) As String
        Dim stb As New StringBuilder
        stb.Append("<script>" & vbCrLf)
        stb.Append("$(function() {" & vbCrLf)
        stb.Append("$( '#" & p_id & "' ).sortable();" & vbCrLf)
        stb.Append("$( '#" & p_id & "' ).disableSelection();" & vbCrLf)

        stb.Append("});" & vbCrLf)
        stb.Append("</script>" & vbCrLf)
        stb.Append("<ul class='sortableList'  id='" & p_id & "'>" & vbCrLf)
        Return (stb.ToString)
    End Function

    Public Shared Function endSortedList() As String
        Return ("</ul>" & vbCrLf)
    End Function

    Public Shared Function startListItem() As String
        Return ("<li>")
    End Function

    Public Shared Function endListItem() As String
        Return ("</li>")
    End Function

    ''' <summary>
    ''' Returns an optional drag-and-drop script plus an opening div; close it with DivEnd. A
    ''' draggable div returns to its start unless dropped on an accepting target, and stack:'div'
    ''' brings it to the front while dragged. A droppable div posts
    ''' 'action=dragdrop&amp;&lt;dropID&gt;=dropped&amp;&lt;dragID&gt;=dragged' to p_page, so
    ''' dropping 'a' on 'b' posts 'action=dragdrop&amp;b=dropped&amp;a=dragged'.
    ''' </summary>
    Public Shared Function DivStart(ByVal p_id As String,
                                    ByVal p_class As String,
                                    ByVal p_draggable As Boolean,
                                    ByVal p_droppable As Boolean,
                                    ByVal p_accept As String,
                                    ByVal p_hover_class As String,
                                    ByVal p_page As String) As String
        Dim strHTML As New StringBuilder

        ' Class applied to the drop target while an accepted item hovers over it; empty means
        ' 'drag-hover'.
        If p_hover_class = "" Then
            p_hover_class = "drag-hover"
        End If

        ' The script block is only written when at least one behaviour is wanted; a plain div
        ' needs none.
        If p_draggable Or p_droppable Then
            strHTML.Append("<script>" & vbCrLf)
            strHTML.Append("$(function() {" & vbCrLf)

            If p_draggable Then
                strHTML.Append(" $( '#" & p_id & "' ).draggable({revert:'invalid',stack:'div'});" & vbCrLf)
            End If

            If p_droppable Then
                ' The accept option receives p_accept as typed, empty text included.
                strHTML.Append(" $( '#" & p_id & "' ).droppable({hoverClass:'" & p_hover_class & "',accept:'" & IIf(p_accept = "", "", p_accept) & "'," & vbCrLf)
                strHTML.Append(" drop: function( event, ui ) {" & vbCrLf)
                strHTML.Append("   var dropID=$(this).attr('id');" & vbCrLf)
                strHTML.Append("   var dragID=ui.draggable[0].id;" & vbCrLf)
                strHTML.Append("   var theData='action=dragdrop&'+dropID+'=dropped&'+dragID+'=dragged';" & vbCrLf)
                strHTML.Append("   commonAjaxPost(theData,'" & p_page & "');" & vbCrLf)
                strHTML.Append(" }" & vbCrLf)
                strHTML.Append("});" & vbCrLf)
            End If


            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)
        End If

        ' The id and class attributes are left out when empty, so passing empty id and class with
        ' both flags off returns just '<div >'.
        strHTML.Append("<div " & IIf(p_id = "", "", "id='" & p_id & "'") & IIf(p_class = "", "", " class='" & p_class & "'") & ">" & vbCrLf)

        Return (strHTML.ToString)

    End Function

    Public Shared Function DivEnd() As String
        Return ("</div>")
    End Function

    ''' <summary>
    ''' Returns a script that turns the existing element p_id into a hidden jQuery UI dialog. The
    ''' caller writes that element, normally containing a form, and opens it later, for instance
    ''' through a 'PAGE_opendialog' reply. Width and height follow the content, resizing is off, and
    ''' closing always runs onUiDialogClose.
    ''' </summary>
    Public Shared Function AddDialog(ByVal p_id As String, _
                                     ByVal p_class As String, _
                                     ByVal p_selected_index As Integer, _
                                     ByVal p_add_submit_cancel As Boolean, _
                                     ByVal p_page As String, _
                                     ByVal p_form_post_id As String, _
                                     ByVal p_title As String, _
                                     ByVal p_submit_button_label As String, _
                                     Optional ByVal x As Integer = -1, _
                                     Optional ByVal y As Integer = -1, _
                                     Optional ByVal modal As Boolean = False, _
                                     Optional ByVal submit_on_cancel As Boolean = False, _
                                     Optional ByVal useBlockUI As Boolean = False) As String
        Dim stb As New StringBuilder

        ' An empty class falls back to 'alert' as the dialog's CSS class.
        If p_class = "" Then
            p_class = "alert"
        End If

        stb.Append("<script>" & vbCrLf)
        stb.Append("$(function() {" & vbCrLf)
        stb.Append("$('#" & p_id & "').dialog({" & vbCrLf)
        stb.Append("width: 'auto'," & vbCrLf)
        stb.Append("height: 'auto'," & vbCrLf)
        stb.Append("autoOpen: false," & vbCrLf)
        If modal Then
            stb.Append("modal: true," & vbCrLf)
        Else
            stb.Append("modal: false," & vbCrLf)
        End If
        stb.Append("dialogClass: '" & p_class & "'," & vbCrLf)
        stb.Append("title: '" & p_title & "'," & vbCrLf)
        stb.Append("resizable: false," & vbCrLf)
        ' With a non-negative p_selected_index, opening blurs all dialog buttons, focuses the
        ' button at that index inside the dialog element, and wires Enter through onUiDialogOpen.
        ' A negative index only blurs buttons and radios, so nothing looks focused.
        If p_selected_index >= 0 Then
            stb.Append(" open: function(e,ui) {" & vbCrLf)
            ' Only x is tested; y is written as given, so x 10 with y -1 produces position
            ' [10,-1].
            If x >= 0 Then
                stb.Append("$('#" & p_id & "').dialog('option', { position: [" & x.ToString & "," & y.ToString & "] });" & vbCrLf)
            End If
            stb.Append("   $('.ui-dialog :button').blur();" & vbCrLf)
            stb.Append("   $('#" & p_id & " button:eq(" & p_selected_index.ToString & ")').focus();" & vbCrLf)
            stb.Append("   onUiDialogOpen(e, ui, false, true);" & vbCrLf)
            stb.Append(" }," & vbCrLf)
        Else
            stb.Append(" open: function(e) {" & vbCrLf)
            If x >= 0 Then
                stb.Append("$('#" & p_id & "').dialog('option', { position: [" & x.ToString & "," & y.ToString & "] });" & vbCrLf)
            End If
            stb.Append("   $('.ui-dialog :button').blur();" & vbCrLf)
            stb.Append("   $('.ui-dialog :radio').blur();" & vbCrLf)
            stb.Append(" }," & vbCrLf)
        End If

        ' Cancel and submit buttons are added only on request; otherwise the dialog has no button
        ' pane.
        If p_add_submit_cancel Then
            stb.Append(" buttons: {" & vbCrLf)
            stb.Append(" ""Cancel"":function() {" & vbCrLf)
            ' With submit_on_cancel, Cancel still posts 'Cancel=True&' plus the serialized form,
            ' so the server learns of the cancel together with the current values.
            If submit_on_cancel Then
                ' p_form_post_id is written without quotes, so it must be a script expression that
                ' yields the form id, e.g. "'setupform'" with its own quotes, or a variable name.
                ' Empty means the first form child of the dialog element is used.
                If p_form_post_id <> "" Then
                    stb.Append("    var formid=" & p_form_post_id & ";" & vbCrLf)
                Else
                    stb.Append("    var formid = $('#" & p_id & "').children('form').attr('id');" & vbCrLf)
                End If

                stb.Append("    var theform =$('#'+formid);" & vbCrLf)
                stb.Append("    var theData = 'Cancel=True&' + theform.serialize();" & vbCrLf)
                stb.Append("    commonAjaxPost(theData,'" & p_page & "');" & vbCrLf)
            End If
            stb.Append("   $(this).dialog('close');" & vbCrLf)
            stb.Append("   return false;" & vbCrLf)
            stb.Append("   }," & vbCrLf)

            ' The label is the key in the buttons object, so it becomes the caption of the submit
            ' button.
            stb.Append(" """ & p_submit_button_label & """: function() {" & vbCrLf)
            If p_form_post_id <> "" Then
                stb.Append("    var formid=" & p_form_post_id & ";" & vbCrLf)
            Else
                stb.Append("    var formid = $('#" & p_id & "').children('form').attr('id');" & vbCrLf)
            End If
            stb.Append("    var theform =$('#'+formid);" & vbCrLf)
            stb.Append("    var theData = theform.serialize();" & vbCrLf)

            ' The overlay stays until ajaxStop, that is, until every outstanding request has
            ' finished.
            If useBlockUI Then
                stb.Append("    $.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" /> Please Wait...</h2>' });" & vbCrLf)
            End If

            stb.Append("    commonAjaxPost(theData,'" & p_page & "');" & vbCrLf)
            ' Closes straight after queuing the post; handleResponse applies the reply after the
            ' dialog has gone.
            stb.Append("    $(this).dialog('close');" & vbCrLf)
            stb.Append("    return false;" & vbCrLf)
            stb.Append("   }" & vbCrLf)
            stb.Append("  }," & vbCrLf)
        End If
        stb.Append(" close: function(event,ui) {" & vbCrLf)
        stb.Append("  onUiDialogClose(event, ui);" & vbCrLf)
        stb.Append("}" & vbCrLf)
        stb.Append("});" & vbCrLf)
        ' Binds clicks on the .ui-widget-overlay elements present at document ready so they close
        ' this dialog.
        stb.Append("$('.ui-widget-overlay').click(function() { $('#" & p_id & "').dialog('close'); });" & vbCrLf)
        stb.Append("});" & vbCrLf)

        ' This binding runs as soon as the script is parsed rather than at document ready. It only
        ' reaches the dialog element if that element already precedes the script in the page.
        stb.Append(" $('#" & p_id & "').bind('contextmenu',function(e){" & vbCrLf)
        stb.Append("  return false;" & vbCrLf)
        stb.Append(" });" & vbCrLf)

        stb.Append("</script>" & vbCrLf)

        Return (stb.ToString)
    End Function


    ''' <summary>
    ''' Common state for every control: identity (id, name, className), placement (left, top, width,
    ''' height), visibility, inline style, tooltip and a script buffer. Subclass constructors fill
    ''' these, usually with id = name &amp; ID_IDENT. Their Build methods turn them into attributes
    ''' through buildDefaultAttrs or read them directly.
    ''' </summary>
    Public MustInherit Class jqBase
        Public name As String = ""
        Public enabled As Boolean = True
        ''' <summary>
        ''' 'not_set' stays in the markup if a subclass constructor never assigns id.
        ''' </summary>
        Public id As String = "not_set"
        Public className As String = ""

        ''' <summary>
        ''' -1 means no explicit position; several Build methods add an absolutely positioned
        ''' wrapper only when left is not -1.
        ''' </summary>
        Public left As Integer = -1
        Public top As Integer = -1
        ''' <summary>
        ''' 0 leaves the attribute out in buildDefaultAttrs; jqDynSpinner reuses width as its
        ''' spinner line width.
        ''' </summary>
        Public width As Integer = 0
        Public height As Integer = 0
        ''' <summary>
        ''' Page name that scripts post to; commonAjaxPost adds the leading '/'.
        ''' </summary>
        Public page As String
        Public label As String = ""
        Public visible As Boolean = True

        ''' <summary>
        ''' Build methods that use this buffer reset it to length 0 first, so calling Build twice
        ''' does not duplicate the script. jqSlidingTab instead appends it as is, so text added with
        ''' AddScript is written right after the tab's own script element.
        ''' </summary>
        Friend script As New StringBuilder
        Public style As String = ""
        Public toolTip As String = ""

        ''' <summary>
        ''' Appends raw text; no script tags are added around it.
        ''' </summary>
        Public Sub AddScript(p_script As String)
            script.Append(p_script)
        End Sub

        ''' <summary>
        ''' Concatenates without a separator, so each piece needs its own ';': 'color:red;' then
        ''' 'float:left;' gives 'color:red;float:left;'.
        ''' </summary>
        Public Sub AddStyle(p_style As String)
            Me.style &= p_style
        End Sub


        ''' <summary>
        ''' Returns attribute text in the fixed order id, name, class, width, height, title,
        ''' disabled, style, leaving each out when empty, zero or at its default. With id 'x', name
        ''' 'y' and everything else default, it returns " id='x'  name='y' ". omitToolTip lets a
        ''' caller that wraps the element in a titled span, like jqTextBox, avoid a second title.
        ''' </summary>
        Friend Function buildDefaultAttrs(Optional ByVal omitToolTip As Boolean = False) As String
            Dim strHTML As New StringBuilder
            Dim strStyle As String = ""
            Dim strClass As String = ""
            Dim strID As String = ""
            Dim strTool As String = ""
            Dim strWidth As String = ""
            Dim strHeight As String = ""
            Dim strName As String = ""
            Dim strEnabled As String = ""

            ' For hidden controls, display:none comes before the caller's style, so a display rule
            ' in style still wins in the cascade.
            If Not visible Then
                strStyle = " style='display: none; " & Me.style & "'"
            Else
                If Me.style <> "" Then
                    strStyle = " style='" & Me.style & "'"
                End If
            End If


            ' The exception is thrown and caught on the spot, so an id or name containing a space
            ' is still rendered as given.
            If id.Contains(" ") Or name.Contains(" ") Then
                Try
                    Throw New Exception("Jquery control created with a space in the name or id, name: " & name & " ID: " & id)
                Catch ex As Exception
                End Try
            End If

            If id <> "" Then
                strID = " id='" & id & "' "
            End If

            If Me.name <> "" Then
                strName = " name='" & name & "' "
            End If

            If Me.className <> "" Then
                strClass = " class='" & Me.className & "' "
            End If

            ' Written as an HTML attribute with a px suffix, e.g. width='120px'.
            If width > 0 Then
                strWidth = " width='" & width & "px' "
            End If

            If height > 0 Then
                strHeight = " height='" & height & "px' "
            End If

            If Not enabled Then
                strEnabled = " disabled='disabled' "
            End If

            ' Only the tooltip is HTML-encoded; id, name, class and style are written as given.
            If Not omitToolTip And toolTip <> "" Then
                strTool = " title='" & HttpUtility.HtmlEncode(Me.toolTip) & "' "
            End If

            ' The result starts with a space whenever any part is present, so callers can append
            ' it straight after a tag name.
            Return (strID & strName & strClass & strWidth & strHeight & strTool & strEnabled & strStyle)
        End Function

    End Class

    ''' <summary>
    ''' Static wait indicator. A wrapper div &lt;Name&gt;_content holds &lt;Name&gt;_graphic, which
    ''' carries the image, and a div whose id is Name, which carries the message. Because the
    ''' message div's id is Name itself, a server reply keyed by Name replaces only the text. A null
    ''' Name becomes 'SpinnerDiv'.
    ''' </summary>
    Public Class jqSpinner
        Private mvmessage As String = ""
        Private mvdivname As String = ""
        Private image As String = ""
        ''' <summary>
        ''' Transparent spacer drawn instead of the spinner when the message is empty, keeping the
        ''' layout size.
        ''' </summary>
        Private Const TransImage As String = "images/HomeSeer/ui/5-x-5_trans_spacer.gif"
        ''' <summary>
        ''' Actual image size in pixels; the desired sizes define the box the image is centred in.
        ''' </summary>
        Private iWidth As Integer = 16
        Private iWDesired As Integer = 16
        Private iHeight As Integer = 16
        Private iHDesired As Integer = 16

        Public Sub New(ByVal Name As String, ByVal initial_message As String, ByVal ImageFile As String)

            If initial_message Is Nothing Then initial_message = ""
            If Name Is Nothing Then Name = "SpinnerDiv"
            If ImageFile Is Nothing Then ImageFile = ""
            ' A null, empty or all-space file falls back to the default spinner image.
            If String.IsNullOrEmpty(ImageFile.Trim) Then ImageFile = "images/HomeSeer/ui/spinner.gif"
            image = ImageFile
            If image.Trim.ToLower = "images/HomeSeer/ui/spinner.gif" Then iWidth = 16
            mvmessage = initial_message
            mvdivname = Name
        End Sub

        Public Property Message() As String
            Get
                Return mvmessage
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                mvmessage = Value
            End Set
        End Property

        Public ReadOnly Property DivName() As String
            Get
                Return mvdivname
            End Get
        End Property

        Public ReadOnly Property DivNameGraphic() As String
            Get
                Return mvdivname.Trim & "_graphic"
            End Get
        End Property


        ''' <summary>
        ''' Write-only; values under 5 are raised to 5, as in the other three size setters.
        ''' </summary>
        Public WriteOnly Property ImageWidth As Integer
            Set(ByVal Value As Integer)
                If Value < 5 Then Value = 5
                iWidth = Value
            End Set
        End Property

        Public Property ImageWidthDesired As Integer
            Set(ByVal Value As Integer)
                If Value < 5 Then Value = 5
                iWDesired = Value
            End Set
            Get
                Return iWDesired
            End Get
        End Property

        Public WriteOnly Property ImageHeight As Integer
            Set(ByVal Value As Integer)
                If Value < 5 Then Value = 5
                iHeight = Value
            End Set
        End Property

        Public Property ImageHeightDesired As Integer
            Set(ByVal Value As Integer)
                If Value < 5 Then Value = 5
                iHDesired = Value
            End Set
            Get
                Return iHDesired
            End Get
        End Property

        ''' <summary>
        ''' The setter applies the same fallback for empty paths as the constructor.
        ''' </summary>
        Public Property ImageFile() As String
            Get
                Return image
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If String.IsNullOrEmpty(Value.Trim) Then Value = "images/HomeSeer/ui/spinner.gif"
                image = Value
                If image.Trim.ToLower = "images/homeseer/ui/spinner.gif" Then iWidth = 16
            End Set
        End Property

        ''' <summary>
        ''' Returns the wrapper, image and message divs. The message is written unencoded after two
        ''' non-breaking spaces.
        ''' </summary>
        Public Function Build() As String
            Dim stb As New StringBuilder

            stb.Append("<div style='display: inline-block; vertical-align: middle;' id='" & mvdivname.Trim & "_content'>")

            stb.Append("<div style='display: inline-block; vertical-align: middle;' id='" & mvdivname.Trim & "_graphic'>")
            stb.Append(BuildImage)
            stb.Append("</div>")

            stb.Append("<div style='display: inline-block; vertical-align: middle;' id='" & mvdivname.Trim & "'>")
            stb.Append("&nbsp;&nbsp;" & mvmessage)
            stb.Append("</div>")

            stb.Append("</div>")

            Return (stb.ToString)
        End Function

        ''' <summary>
        ''' Centres the image in a box of the desired size by splitting the spare pixels into
        ''' margins, with the odd pixel going right or bottom. Width 16 in a desired 21 gives 5
        ''' spare: left 2, right 3. A desired size below the actual one is first raised to it, which
        ''' changes the stored field and gives zero margins.
        ''' </summary>
        Public Function BuildImage() As String
            Dim strHtml As New StringBuilder
            Dim lMargin As Integer = 0
            Dim lMarginRight As Integer = 0
            Dim lMarginLeft As Integer = 0
            Dim lExtraWidth As Integer = 0
            Dim lMarginTop As Integer = 0
            Dim lMarginBottom As Integer = 0
            Dim lExtraHeight As Integer = 0

            If iWDesired < iWidth Then iWDesired = iWidth
            If iHDesired < iHeight Then iHDesired = iHeight

            'Width Section:
            lExtraWidth = iWDesired - iWidth
            If lExtraWidth < 0 Then lExtraWidth = 0 'safety catch!
            'Margin:
            If lExtraWidth > 0 Then
                Try : lMargin = lExtraWidth \ 2 : Catch : lMargin = 0 : End Try
                If lExtraWidth Mod 2 = 0 Then
                    lMarginLeft = lMargin
                    lMarginRight = lMargin
                Else
                    lMarginLeft = lMargin
                    lMarginRight = lMargin + 1
                End If
            End If

            'Height Section:
            lExtraHeight = iHDesired - iHeight
            If lExtraHeight < 0 Then lExtraHeight = 0 'safety catch!
            'Margin:
            If lExtraHeight > 0 Then
                Try : lMargin = lExtraHeight \ 2 : Catch : lMargin = 0 : End Try
                If lExtraHeight Mod 2 = 0 Then
                    lMarginTop = lMargin
                    lMarginBottom = lMargin
                Else
                    lMarginTop = lMargin
                    lMarginBottom = lMargin + 1
                End If
            End If

            If mvmessage Is Nothing Then mvmessage = ""
            ' With no message, the transparent spacer is drawn at full width and height. Otherwise
            ' the spinner image gets only a width, leaving its height to the image.
            If String.IsNullOrEmpty(mvmessage.Trim) Then
                strHtml.Append("<img src='" & TransImage & "' alt='Wait' width='" & iWidth.ToString & "' height='" & iHeight.ToString)
                strHtml.Append("' style='margin-right: " & lMarginRight.ToString)
                strHtml.Append("px; margin-left: " & lMarginLeft.ToString & "px;")
                strHtml.Append(" margin-top: " & lMarginTop.ToString & "px;")
                strHtml.Append(" margin-bottom: " & lMarginBottom.ToString & "px;")
                strHtml.Append("' />")
            Else
                strHtml.Append("<img src='" & Me.image & "' alt='Wait' width='" & iWidth.ToString)
                strHtml.Append("' style='margin-right: " & lMarginRight.ToString & "px;")
                strHtml.Append(" margin-left: " & lMarginLeft.ToString & "px;")
                strHtml.Append(" margin-top: " & lMarginTop.ToString & "px;")
                strHtml.Append(" margin-bottom: " & lMarginBottom.ToString & "px;")
                strHtml.Append("' />")
            End If

            Return strHtml.ToString
        End Function


    End Class

    ''' <summary>
    ''' Animated spinner: an empty div whose id is the name given, without suffix, and a ready
    ''' script that calls .spin(opts) on it. The public fields map one to one onto the opts keys; a
    ''' top or left of -1 becomes 'auto'.
    ''' </summary>
    Public Class jqDynSpinner
        Inherits jqBase

        Public lines As Integer = 12
        Public length As Integer = 7
        Public radius As Integer = 5
        Public color As String = "#000"
        Public speed As Integer = 1
        Public trail As Integer = 66
        Public shadow As Boolean = False

        Private elementID As String

        ''' <summary>
        ''' width here is the spinner option passed as opts.width, not a size for the div.
        ''' </summary>
        Public Sub New(p_name As String)
            Me.top = -1
            Me.left = -1
            width = 2
            elementID = p_name
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append(vbCrLf & "<!-- jqDynSpinner -->" & vbCrLf)

            strHTML.Append("<script type='text/javascript'>" & vbCrLf)
            strHTML.Append("$(function() {" & vbCrLf)

            strHTML.Append("var opts = {" & vbCrLf)
            strHTML.Append(vbTab & "  lines: " & Me.lines.ToString & "," & vbCrLf)
            strHTML.Append(vbTab & "  length: " & Me.length.ToString & "," & vbCrLf)
            strHTML.Append(vbTab & "  width: " & Me.width.ToString & "," & vbCrLf)
            strHTML.Append(vbTab & "  radius: " & Me.radius.ToString & "," & vbCrLf)
            strHTML.Append("      color: '" & Me.color & "'," & vbCrLf)
            strHTML.Append(vbTab & "  speed: " & Me.speed.ToString & "," & vbCrLf)
            strHTML.Append(vbTab & "  trail: " & Me.trail.ToString & "," & vbCrLf)
            If Me.top = -1 Then
                strHTML.Append(vbTab & "  top: 'auto'," & vbCrLf)
            Else
                strHTML.Append(vbTab & "  top: " & Me.top & "," & vbCrLf)
            End If
            If Me.left = -1 Then
                strHTML.Append(vbTab & "  left: 'auto'," & vbCrLf)
            Else
                strHTML.Append(vbTab & "  left: " & Me.left & "," & vbCrLf)
            End If
            ' IIf yields the script literals true or false.
            strHTML.Append(vbTab & "  shadow: " & IIf(Me.shadow, "true", "false") & vbCrLf)
            strHTML.Append(vbTab & "};" & vbCrLf)

            ' Targets elementID rather than the base id, which this class never sets.
            strHTML.Append(" $('#" & elementID & "').spin(opts);" & vbCrLf)

            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)

            ' Builds style and class itself instead of calling buildDefaultAttrs, so no name,
            ' size, title or base-class id attributes are written.
            Dim strStyle As String = ""
            If Not Me.visible Then
                strStyle = " style='display: none; " & Me.style & "'"
            Else
                If Me.style <> "" Then
                    strStyle = " style='" & Me.style & "'"
                End If
            End If

            Dim strClass As String = ""
            If Me.className <> "" Then
                strClass = " class='" & Me.className & "' "
            End If

            strHTML.Append("<div id='" & elementID & "'" & strStyle & strClass & " ></div>" & vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Page-load loader. At document ready it covers the page with a blockUI message, GETs url with
    ''' caching off and puts the reply into the element named by div. The overlay is removed by the
    ''' ajaxStop handler from AddCommonJavaScript once the request ends.
    ''' </summary>
    Public Class jqBlockUI
        Private url As String
        Private div As String
        Private message As String

        ''' <summary>
        ''' Returns the bare statement without script tags, for embedding in another handler. The
        ''' message is placed unencoded inside a single-quoted script string and an h2.
        ''' </summary>
        Public Shared Function functionDisplayMessage(message As String) As String
            Return ("$.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" />" & message & "</h2>' });")
        End Function

        Public Sub New(ByVal p_url_source As String,
                       ByVal p_div_to_update As String,
                       ByVal p_message As String)
            Me.url = p_url_source
            Me.div = p_div_to_update
            Me.message = p_message
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append(vbCrLf & "<!-- jqBlockUI -->" & vbCrLf)

            strHTML.Append("<script type='text/javascript'>" & vbCrLf)
            strHTML.Append("$(document).ready(function() { " & vbCrLf)
            ' An empty message shows 'Please wait...'.
            If Me.message = "" Then
                strHTML.Append(" $.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" /> Please wait...</h2>' });" & vbCrLf)
            Else
                strHTML.Append(" $.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" />" & Me.message & "</h2>' });" & vbCrLf)
            End If
            strHTML.Append(" $.ajax({" & vbCrLf)
            strHTML.Append("  type: ""GET""," & vbCrLf)
            ' cache:false makes jQuery add a timestamp parameter to the GET, so the browser
            ' fetches fresh content every time.
            strHTML.Append("  cache: false," & vbCrLf)
            strHTML.Append("  url: '" & Me.url & "'," & vbCrLf)
            strHTML.Append("  success: function(response) {" & vbCrLf)
            strHTML.Append("   $('#" & Me.div & "').html(response);" & vbCrLf)
            strHTML.Append("  }" & vbCrLf)
            strHTML.Append(" });" & vbCrLf)
            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Multi-select control with two forms chosen by Size. Size 0 or less renders a plugin dropdown
    ''' with checkboxes. It posts on every click and on close, and keeps the selection in a hidden
    ''' input named after the control. A positive Size renders a plain list box of that many rows
    ''' with no script, which is only submitted with its form.
    ''' </summary>
    Public Class jqMultiSelect
        Inherits jqBase

        ''' <summary>
        ''' Names and values are stored already HTML-encoded by AddItem.
        ''' </summary>
        Public items As New List(Of pairsel)
        Public Size As Integer = 0
        Private submitForm As Boolean

        ''' <summary>
        ''' p_submit_form decides whether the close post includes the whole form.
        ''' </summary>
        Public Sub New(ByVal p_name As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
            submitForm = p_submit_form
        End Sub

        Public Sub AddItem(ByVal p_name As String, ByVal p_value As String, ByVal p_selected As Boolean)
            Dim pair As New pairsel
            ' Encoding happens once here; Build writes Name and Value as stored.
            pair.Name = HttpUtility.HtmlEncode(p_name)
            pair.Value = HttpUtility.HtmlEncode(p_value)
            pair.Selected = p_selected
            Me.items.Add(pair)
        End Sub

        Public Sub ClearItems()
            Me.items.Clear()
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder
            Dim strStyle As String = ""
            Dim strSize As String = ""
            Dim strName As String = id
            Dim strPostName As String = name
            Dim strhidden As String = ""

            ' The dropdown form gives the select its own id 'ms_<name>_1' and posted name
            ' 'msn_<name>_1', leaving id and name free for the hidden input. Name 'zones' gives
            ' select 'ms_zones_1', posted as 'msn_zones_1'.
            If Size <= 0 Then
                strName = "ms_" & name & "_1"
                strPostName = strName.Replace("ms_", "msn_")
            End If

            strHTML.Append(vbCrLf & "<!-- jqMultiSelect " & strName & "-->" & vbCrLf)

            If Not Size > 0 Then
                strHTML.Append("<script type='text/javascript'>" & vbCrLf)
                strHTML.Append("$(function() {" & vbCrLf)

                Dim strLabel As String = label
                If strLabel = "" Then
                    strLabel = "Select Options"
                End If

                strHTML.Append("$('#" & strName & "').multiselect({" & vbCrLf)
                ' The same label is shown whether none or some items are checked; an empty label
                ' means 'Select Options'.
                strHTML.Append("noneSelectedText:  '" & strLabel & "'," & vbCrLf)
                strHTML.Append("selectedText:   '" & strLabel & "'," & vbCrLf)
                Dim lcount As Integer = 0
                If items IsNot Nothing Then lcount = items.Count
                ' More than 16 items with a set height gives that fixed menu height, and fewer
                ' than 16 gives 'auto'. Exactly 16, or more than 16 with no height, leaves the
                ' plugin default. So 20 items and height 300 give height '300'.
                If Me.height > 0 AndAlso lcount > 16 Then
                    strHTML.Append("height: '" & Me.height.ToString & "'," & vbCrLf)
                Else
                    If lcount < 16 Then
                        strHTML.Append("height: 'auto'," & vbCrLf)
                    End If
                End If
                strHTML.Append("click: function(event, ui){" & vbCrLf)
                ' Each checkbox click posts '<name>_<value>=checked' or '=unchecked'; name 'zones'
                ' with value '3' posts 'zones_3=checked'.
                strHTML.Append("commonAjaxPost('" & name & "_'+ui.value+'='+(ui.checked ? 'checked' : 'unchecked'),'" & Me.page & "');" & vbCrLf)
                strHTML.Append("}" & vbCrLf)
                strHTML.Append("});" & vbCrLf)

                ' When the menu closes, the checked values are joined with '|' and posted as
                ' '<id>.close=<encoded list>', so ['1','4'] posts '...close=1%7C4'. The raw joined
                ' text also goes into the hidden input, so a later form submit carries the current
                ' selection.
                strHTML.Append("$('#" & strName & "').bind('multiselectclose', function(event, ui){" & vbCrLf)
                strHTML.Append("var values = $('#" & strName & "').val();" & vbCrLf)
                strHTML.Append("var v='" & id & ".close=';" & vbCrLf)
                strHTML.Append("var vals='';" & vbCrLf)
                strHTML.Append("if(values != null) {" & vbCrLf)
                strHTML.Append(" var i;" & vbCrLf)
                strHTML.Append(" for(i=0; i<values.length; i++) {" & vbCrLf)
                strHTML.Append("  if(vals=='') {" & vbCrLf)
                strHTML.Append("   vals=values[i];" & vbCrLf)
                strHTML.Append("  }" & vbCrLf)
                strHTML.Append("  else {" & vbCrLf)
                strHTML.Append("   vals=vals+'|'+values[i];" & vbCrLf)
                strHTML.Append("  }" & vbCrLf)
                strHTML.Append(" }" & vbCrLf)
                strHTML.Append("}" & vbCrLf)
                strHTML.Append("v=v+encodeURIComponent(vals);" & vbCrLf)
                strHTML.Append("$('#" & id & "').val(vals);" & vbCrLf)
                ' With submitForm the serialized form comes first and '<id>.close' last; the
                ' select must sit in a form that has an id.
                If submitForm Then
                    strHTML.Append("var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                    strHTML.Append("var theData = theform.serialize();" & vbCrLf)
                    strHTML.Append("v=theData+'&'+v;" & vbCrLf)
                End If
                strHTML.Append("commonAjaxPost(v,'" & Me.page & "');" & vbCrLf)
                strHTML.Append("});" & vbCrLf)

                strHTML.Append("});" & vbCrLf)
                strHTML.Append("</script>" & vbCrLf)
            End If

            If width > 0 Then strStyle = " style='width: " & width.ToString & "px'"
            ' The size attribute is only written in list-box mode.
            If Size > 0 Then strSize = " size=" & Size.ToString

            strHTML.Append("<select id='" & strName & "' name='" & strPostName & "' multiple='multiple'" & strStyle & strSize & ">" & vbCrLf)

            Dim selected As String = ""
            If items.Count > 0 Then
                For Each pr As pairsel In items
                    If pr.Selected Then
                        selected = "selected='selected'"
                        ' Selected values are gathered with a trailing '|' as the hidden input's
                        ' initial value.
                        strhidden &= pr.Value & "|"
                    Else
                        selected = ""
                    End If
                    strHTML.Append("<option " & selected & " value='" & pr.Value & "'>" & pr.Name & "</option>")
                Next
            End If

            strHTML.Append("</select>" & vbCrLf)
            If Not Size > 0 Then
                ' Drops the final '|', so 'a|b|' becomes 'a|b'; with no selected items the value
                ' stays empty.
                If InStr(strhidden, "|") > 0 Then strhidden = Strings.Left(strhidden, Len(strhidden) - 1)
                ' Only the dropdown form has this hidden input. It carries the control's id and
                ' plain name, so the form field is named after the control.
                strHTML.Append("<input type='hidden' value='" & strhidden & "' id='" & id & "' name='" & name & "'>")
            End If

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Colour input driven by the jPicker plugin. The input takes id and name from
    ''' buildDefaultAttrs and shows the starting colour as its value. Committing a colour posts
    ''' '&lt;name&gt;=#&lt;hex&gt;', or '&lt;name&gt;=none' when no colour is set, optionally after
    ''' the serialized form.
    ''' </summary>
    Public Class jqColorPicker
        Inherits jqBase

        Private size As Integer
        Public color As String = ""
        Public submitForm As Boolean = False
        ''' <summary>
        ''' Picker window position, written into the script as quoted strings.
        ''' </summary>
        Public x As String = "screenCenter"
        Public y As String = "10"

        Public Sub New(ByVal p_name As String, ByVal p_page As String, ByVal p_size As Integer, ByVal p_color As String)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
            size = p_size
            color = p_color

            ' Null becomes 'eeeeee', and 'transparent' in any case becomes an empty value.
            If color Is Nothing Then color = "eeeeee"
            If color.ToLower = "transparent" Then color = ""
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append(vbCrLf & "<!-- jqColorPicker " & id & "-->" & vbCrLf)
            strHTML.Append("<script type='text/javascript'>" & vbCrLf)
            strHTML.Append("$(document).ready(" & vbCrLf)
            strHTML.Append("function()" & vbCrLf)
            strHTML.Append("{" & vbCrLf)
            strHTML.Append("$('#" & id & "').jPicker(" & vbCrLf)
            strHTML.Append(" {window:{position:{x:'" & x & "',y:'" & y & "'}}}," & vbCrLf)
            strHTML.Append(" function(color, context)" & vbCrLf)
            strHTML.Append(" {" & vbCrLf)
            strHTML.Append(" var all = color.val('all');" & vbCrLf)
            strHTML.Append(" var theData=''" & vbCrLf)
            ' all is null when no colour is set, which gives 'none'; otherwise the hex gets a '#'
            ' prefix, so hex 'ff8000' on name 'led' posts 'led=#ff8000'.
            strHTML.Append(" theData='" & name & "=' + (all && '#' + all.hex || 'none')" & vbCrLf)
            ' Uses the form enclosing the input, which must have an id.
            If submitForm Then
                strHTML.Append("var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                strHTML.Append("var theformdata = theform.serialize();" & vbCrLf)
                strHTML.Append("theData=theformdata+'&'+theData;" & vbCrLf)
            End If
            strHTML.Append(" commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
            strHTML.Append(" }" & vbCrLf)
            strHTML.Append(");" & vbCrLf)
            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)

            strHTML.Append("<input size='" & size.ToString & "' " & buildDefaultAttrs(False) & " value='" & color & "' />" & vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Two-list selection editor. Each item goes into an available or a selected list at AddItem. A
    ''' button, or a read-only input, opens a modal dialog where the user moves options between the
    ''' lists with arrow buttons or double-click and can type in new ones. Submit joins the selected
    ''' list with listSeperatorChar and posts it.
    ''' </summary>
    Public Class jqSelector
        Inherits jqBase

        ''' <summary>
        ''' Unselected items fill the left list in AddItem order; selectedItems fill the right one.
        ''' </summary>
        Friend items As New List(Of Pair)
        Friend selectedItems As New List(Of Pair)

        Private inputType As String = "text"
        Private defaultText As String = ""
        Public size As Integer = 40
        Public submitForm As Boolean = True
        Public dialogCaption As String = "Edit Selections"
        Public labelLeft As String = "Available Items"
        Public labelRight As String = "Selected Items"
        ''' <summary>
        ''' Set this before any AddItem call: defaultText uses the separator current at each call,
        ''' while Build trims with the one current at Build time.
        ''' </summary>
        Public listSeperatorChar As String = ","
        ''' <summary>
        ''' Adds a text box and an Add button for entries not in either list.
        ''' </summary>
        Public allowAddingMoreSelections As Boolean = True
        ''' <summary>
        ''' True shows a jQuery UI button captioned with label; false shows a read-only input with
        ''' the selected names.
        ''' </summary>
        Public defaultDisplayUseButton As Boolean = True

        ''' <summary>
        ''' IncludeValues posts 'text|value' for each option and wins over JustValues, which posts
        ''' values only; with neither set, option texts are posted.
        ''' </summary>
        Public IncludeValues As Boolean
        Public JustValues As Boolean

        Public Sub New(ByVal p_name As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
            submitForm = p_submit_form
            label = "Edit"
        End Sub

        ''' <summary>
        ''' Selected items also extend defaultText, the initial text of the read-only input, so
        ''' names 'A' and 'B' give 'A,B,' until Build trims it.
        ''' </summary>
        Public Sub AddItem(ByVal p_name As String, ByVal p_value As String, ByVal p_selected As Boolean)
            Dim nP As New Pair
            nP.Name = p_name
            nP.Value = p_value

            If p_selected Then
                Me.selectedItems.Add(nP)
                'Build the defaultText:
                defaultText &= p_name & listSeperatorChar
            Else
                Me.items.Add(nP)
            End If
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            ' TrimEnd removes every trailing character found in the separator, so 'A,B,' becomes
            ' 'A,B'; a selected name that itself ends in that character loses it too.
            defaultText = defaultText.TrimEnd(listSeperatorChar.ToCharArray())

            strHTML.Append(vbCrLf & "<!-- jqSelector " & id & "-->" & vbCrLf)
            strHTML.Append("<script>" & vbCrLf)
            strHTML.Append("var theForm;" & vbCrLf)
            strHTML.Append("$(function() {" & vbCrLf)

            strHTML.Append("$('#" & id & "_buttonmoveright').button();" & vbCrLf)
            strHTML.Append("$('#" & id & "_buttonmoveleft').button();" & vbCrLf)
            If defaultDisplayUseButton Then
                strHTML.Append("$('#" & id & "').button();" & vbCrLf)
            End If
            If allowAddingMoreSelections Then
                strHTML.Append("$('#" & id & "_add').button();" & vbCrLf)
            End If

            ' Appending existing option elements moves them, so a double-click moves the
            ' highlighted options to the other list rather than copying them.
            strHTML.Append(" $('#" & id & "_normal').dblclick(function() {" & vbCrLf)
            strHTML.Append(" var selectedItems = $('#" & id & "_normal' + ' :selected').toArray();" & vbCrLf)
            strHTML.Append(" $('#" & id & "_selected').append(selectedItems);" & vbCrLf)
            strHTML.Append(" });" & vbCrLf)

            strHTML.Append(" $('#" & id & "_selected').dblclick(function() {" & vbCrLf)
            strHTML.Append(" var selectedItems = $('#" & id & "_selected' + ' :selected').toArray();" & vbCrLf)
            strHTML.Append(" $('#" & id & "_normal').append(selectedItems);" & vbCrLf)
            strHTML.Append(" });" & vbCrLf)

            strHTML.Append(" $('#" & id & "_buttonmoveright').click(function() {" & vbCrLf)
            strHTML.Append(" var selectedItems = $('#" & id & "_normal' + ' :selected').toArray();" & vbCrLf)
            strHTML.Append(" $('#" & id & "_selected').append(selectedItems);" & vbCrLf)
            strHTML.Append(" });" & vbCrLf)

            strHTML.Append(" $('#" & id & "_buttonmoveleft').click(function() {" & vbCrLf)
            strHTML.Append(" var selectedItems = $('#" & id & "_selected' + ' :selected').toArray();" & vbCrLf)
            strHTML.Append(" $('#" & id & "_normal').append(selectedItems);" & vbCrLf)
            strHTML.Append(" });" & vbCrLf)

            If Me.allowAddingMoreSelections Then
                strHTML.Append(" $('#" & id & "_add').click(function() {" & vbCrLf)
                ' The new option gets the text box's text and no value attribute. Its val() then
                ' returns that text, so JustValues still posts something for it.
                strHTML.Append(" $('#" & id & "_selected').append($('<option>').text($('#" & Me.id & "_text').val()));" & vbCrLf)
                strHTML.Append(" });" & vbCrLf)
            End If

            ' Remembers the enclosing form for Submit, opens the dialog and returns false, so the
            ' button does not submit the form itself.
            strHTML.Append(" $('#" & id & "').click(function() {" & vbCrLf)
            strHTML.Append("   if($(this)[0].form != undefined) {" & vbCrLf)
            strHTML.Append("      theform =$('#'+$(this)[0].form.id);" & vbCrLf)
            strHTML.Append("   }" & vbCrLf)
            strHTML.Append(" $('#" & id & "dialog').dialog(""open"");" & vbCrLf)
            strHTML.Append(" return(false);" & vbCrLf)
            strHTML.Append(" });" & vbCrLf)

            strHTML.Append("$('#" & id & "dialog').dialog({" & vbCrLf)
            strHTML.Append("width: 'auto'," & vbCrLf)
            strHTML.Append("height: 'auto'," & vbCrLf)
            strHTML.Append("autoOpen: false," & vbCrLf)
            strHTML.Append("modal: true," & vbCrLf)
            strHTML.Append("resizable: false," & vbCrLf)
            strHTML.Append("title: '" & Me.dialogCaption & "'," & vbCrLf)
            strHTML.Append(" close: function() {" & vbCrLf)
            strHTML.Append("}," & vbCrLf)
            strHTML.Append(" buttons: {" & vbCrLf)
            strHTML.Append(" ""Cancel"":function() {" & vbCrLf)
            strHTML.Append("   $(this).dialog('close');" & vbCrLf)
            strHTML.Append("   return false;" & vbCrLf)
            strHTML.Append("   }," & vbCrLf)

            strHTML.Append(" ""Submit"": function() {" & vbCrLf)

            strHTML.Append("var theText='';" & vbCrLf)

            ' Walks the right list in its current order, so the order the user built is the order
            ' posted. A(1) and B(2) with IncludeValues and ',' give 'A|1,B|2'.
            strHTML.Append("    $('#" & id & "_selected').children('option').each(function() {" & vbCrLf)
            strHTML.Append("      var $this = $(this);" & vbCrLf)
            If IncludeValues Then
                strHTML.Append("      var txt = $this.text() + '|' + $this.val();" & vbCrLf)
            Else
                If JustValues Then
                    strHTML.Append("      var txt = $this.val();" & vbCrLf)
                Else
                    strHTML.Append("      var txt = $this.text();" & vbCrLf)
                End If
            End If
            strHTML.Append("      if(theText!='') theText = theText+'" & listSeperatorChar & "';" & vbCrLf)
            strHTML.Append("      theText = theText+txt;" & vbCrLf)
            strHTML.Append("     });" & vbCrLf)


            ' In input mode the joined text is written into the read-only input, which the form
            ' serialization carries under name, and theID stays empty. In button mode
            ' '<id>=<text>' is posted explicitly, because a button has no form value.
            If Not Me.defaultDisplayUseButton Then
                strHTML.Append("   $('#" & id & "').val(theText);" & vbCrLf)
                strHTML.Append("   var theID='';" & vbCrLf)
            Else
                strHTML.Append("   var theID='" & id & "='+theText;" & vbCrLf)
            End If

            ' submitForm relies on the form captured in the click handler; without it only theID
            ' is posted.
            If submitForm Then
                strHTML.Append("   var theData = theform.serialize();" & vbCrLf)
                If Me.defaultDisplayUseButton Then
                    ' theID is appended only when the form produced fields, avoiding a leading
                    ' '&'.
                    strHTML.Append("   if(theData=='') {" & vbCrLf)
                    strHTML.Append("     theData=theID;" & vbCrLf)
                    strHTML.Append("   }" & vbCrLf)
                    strHTML.Append("   else {" & vbCrLf)
                    strHTML.Append("     theData = theData+'&'+theID;" & vbCrLf)
                    strHTML.Append("   }" & vbCrLf)
                End If
            Else
                strHTML.Append("   var theData=theID;" & vbCrLf)
            End If

            strHTML.Append("   commonAjaxPost(theData,'" & page & "');" & vbCrLf)
            strHTML.Append("   $(this).dialog('close');" & vbCrLf)
            strHTML.Append("   return false;" & vbCrLf)
            strHTML.Append("   }" & vbCrLf)
            strHTML.Append("  }" & vbCrLf)

            strHTML.Append("});" & vbCrLf)

            strHTML.Append("});" & vbCrLf)

            strHTML.Append("</script>" & vbCrLf)
            ' Class selector555 lets handleResponse find and destroy this dialog before
            ' re-rendering markup that contains it.
            strHTML.Append("<div class='selector555' id='" & Me.id & "dialog' >" & vbCrLf)

            ' The Web_UI_Util helpers open the table, rows and cells; the closing tags are written
            ' literally here.
            strHTML.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "", "", , -1, -1))

            strHTML.Append(Web_UI_Util.HTML_StartRow("", "", , ""))

            strHTML.Append(Web_UI_Util.HTML_StartCell("", 1, , False, 0, "", , 0, ""))
            strHTML.Append(labelLeft)
            strHTML.Append("</td>")
            strHTML.Append(Web_UI_Util.HTML_StartCell("", 1, , False, 0, "", , 0, ""))
            strHTML.Append("</td>")
            strHTML.Append(Web_UI_Util.HTML_StartCell("", 1, , False, 0, "", , 0, ""))
            strHTML.Append(labelRight)
            strHTML.Append("</td>")
            strHTML.Append("</tr>" & vbCrLf)

            strHTML.Append(Web_UI_Util.HTML_StartRow("", "", , ""))
            strHTML.Append(Web_UI_Util.HTML_StartCell("", 1, , False, 0, "", , 0, ""))
            ' Option values and texts are HTML-encoded here, unlike the list labels.
            strHTML.Append("<select id='" & id & "_normal' size='10' class='selectorleft' style='display: block !important;'>" & vbCrLf)
            If items.Count > 0 Then
                For Each pr As Pair In items
                    strHTML.Append("<option  value='" & HttpUtility.HtmlEncode(pr.Value) & "'>" & HttpUtility.HtmlEncode(pr.Name) & "</option>")
                Next
            End If
            strHTML.Append("</select>" & vbCrLf)
            strHTML.Append("</td>")

            strHTML.Append(Web_UI_Util.HTML_StartCell("", 1, Classes.HTML_Align.CENTER, False, 0, "", , 0, ""))
            ' These buttons move the highlighted options right (to selected) or left.
            strHTML.Append("<button id='" & id & "_buttonmoveright' class='selectorbuttonmoveright' >-></button>" & vbCrLf)
            strHTML.Append("<br><br>")
            strHTML.Append("<button id='" & id & "_buttonmoveleft' class='selectorbuttonmoveleft' ><-</button>" & vbCrLf)
            strHTML.Append("</td>")

            strHTML.Append(Web_UI_Util.HTML_StartCell("", 1, , False, 0, "", , 0, ""))
            strHTML.Append("<select id='" & id & "_selected' size='10' class='selectorright' style='display: block !important;'>" & vbCrLf)
            If selectedItems.Count > 0 Then
                For Each pr As Pair In selectedItems
                    strHTML.Append("<option  value='" & HttpUtility.HtmlEncode(pr.Value) & "'>" & HttpUtility.HtmlEncode(pr.Name) & "</option>")
                Next
            End If
            strHTML.Append("</select>" & vbCrLf)
            strHTML.Append("</td>")
            strHTML.Append("</tr>" & vbCrLf)

            If allowAddingMoreSelections Then
                strHTML.Append(Web_UI_Util.HTML_StartRow("", "", , ""))
                strHTML.Append(Web_UI_Util.HTML_StartCell("", 1, , False, 0, "", , 0, ""))
                strHTML.Append("</td>")
                strHTML.Append(Web_UI_Util.HTML_StartCell("", 1, , False, 0, "", , 0, ""))
                strHTML.Append("&nbsp;&nbsp;&nbsp;")
                strHTML.Append("</td>")
                strHTML.Append(Web_UI_Util.HTML_StartCell("", 1, , False, 0, "", , 0, ""))
                strHTML.Append("<input class='selectoraddtextbox' type='text' size='22'  id=" & Me.id & "_text value=''/>" & vbCrLf)
                strHTML.Append("<button class='selectoraddbutton' id='" & id & "_add' >Add</button>" & vbCrLf)
                strHTML.Append("</td>")
                strHTML.Append("</tr>" & vbCrLf)
            End If

            strHTML.Append("</table>" & vbCrLf)

            strHTML.Append("</div>" & vbCrLf)

            If defaultDisplayUseButton Then
                strHTML.Append("<button id='" & id & "'>" & Me.label & "</button>")
            Else
                ' The read-only input shows the trimmed, encoded defaultText; clicking it opens
                ' the dialog, as the button would.
                strHTML.Append("<input readonly=true type='" & Me.inputType & "' size='" & size.ToString & "' " & buildDefaultAttrs() & " value='" & HttpUtility.HtmlEncode(defaultText) & "'/>" & vbCrLf)
            End If

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Renders a text input with a floating label using the md-form and form-control classes, with
    ''' no script, so its value travels only with its form. The value is HTML-encoded and the label
    ''' written as given.
    ''' </summary>
    Public Class jqTextBoxBootstrap
        Inherits jqBase

        Public inputType As String = ""
        Public defaultText As String = ""
        Public size As Integer
        Public dialogWidth As Integer = 0
        Public submitForm As Boolean = True
        Public promptText As String = ""
        Public modal As Boolean = False
        Public editable As Boolean = False

        Public Sub New(ByVal p_name As String, _
                       ByVal p_inputType As String, _
                       ByVal p_defaultText As String, _
                       ByVal p_page As String, _
                       ByVal p_size As Integer, _
                       ByVal p_submit_form As Boolean)
            id = p_name & ID_IDENT
            name = p_name
            Me.inputType = p_inputType
            Me.defaultText = p_defaultText
            page = p_page
            size = p_size
        End Sub


        Public Function Build() As String
            Dim strHTML As New StringBuilder
            Dim strReadOnly As String = ""

            strHTML.Append(vbCrLf & "<!-- jqTextBoxBootstrap " & id & "-->" & vbCrLf)


            strHTML.Append("<div class='md-form mr-1'>")

            strHTML.Append("<input type='text' id='" & id & "' class='form-control' name='" & name & "' value='" & HttpUtility.HtmlEncode(Me.defaultText) & "'>" & vbCrLf)
            strHTML.Append("<label for='" & id & "'>" & label & "</label>" & vbCrLf)
            strHTML.Append("</div>" & vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class


    ''' <summary>
    ''' Text value control with two modes. With editable set it is a plain input with no script.
    ''' Otherwise the input is read-only, and clicking it opens a dialog with an editable copy
    ''' (&lt;id&gt;_text). Submit copies the text back into the input and posts it, either with the
    ''' whole form or as '&lt;name&gt;=&lt;encoded text&gt;'.
    ''' </summary>
    Public Class jqTextBox
        Inherits jqBase

        Public inputType As String = ""
        Public defaultText As String = ""
        Public size As Integer
        Public dialogWidth As Integer = 0
        Public submitForm As Boolean = True
        Public dialogCaption As String = "Edit Value"
        Public promptText As String = ""
        Public modal As Boolean = False
        ''' <summary>
        ''' Also decides whether the visible input is read-only.
        ''' </summary>
        Public editable As Boolean = False

        Public Sub New(ByVal p_name As String, _
                       ByVal p_inputType As String, _
                       ByVal p_defaultText As String, _
                       ByVal p_page As String, _
                       ByVal p_size As Integer, _
                       ByVal p_submit_form As Boolean)
            id = p_name & ID_IDENT
            name = p_name
            Me.inputType = p_inputType
            Me.defaultText = p_defaultText
            page = p_page
            size = p_size
            submitForm = p_submit_form
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder
            Dim strReadOnly As String
            Dim strIDPost As String = ""

            strHTML.Append(vbCrLf & "<!-- jqTextBox " & id & "-->" & vbCrLf)
            If Not editable Then
                strHTML.Append("<script>" & vbCrLf)
                strHTML.Append("var theForm;" & vbCrLf)

                strHTML.Append("$(function() {" & vbCrLf)

                If Me.toolTip <> "" Then

                End If

                ' Remembers the enclosing form, opens the dialog, aligns its left edge with the
                ' input's left edge, and selects the text so typing replaces it.
                strHTML.Append(" $('#" & id & "').click(function() {" & vbCrLf)
                strHTML.Append("   if($(this)[0].form != undefined) {" & vbCrLf)
                strHTML.Append("      theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                strHTML.Append("   }" & vbCrLf)
                strHTML.Append("   $('#" & id & "dialog').dialog(""open"");" & vbCrLf)

                strHTML.Append("   var target = $('#" & id & "');" & vbCrLf)
                strHTML.Append("   $('#" & id & "dialog').dialog({ position: {" & vbCrLf)
                strHTML.Append("    my:             'left'," & vbCrLf)
                strHTML.Append("    at:             'left'," & vbCrLf)
                strHTML.Append("    of: $('#" & id & "')" & vbCrLf)
                strHTML.Append("   }});" & vbCrLf)
                strHTML.Append("   $('#" & id & "_text').focus();" & vbCrLf)
                strHTML.Append("   $('#" & id & "_text').select();" & vbCrLf)
                ' Without a fixed dialogWidth, the dialog width is the text box's width, at least
                ' 130, plus 40: a 100-pixel box gives 170 and a 200-pixel box gives 240.
                If dialogWidth = 0 Then
                    strHTML.Append("   var w=$('#" & id & "_text').width();" & vbCrLf)
                    strHTML.Append("   if(w<130) w=130;" & vbCrLf)
                    strHTML.Append("   $('#" & id & "dialog').dialog( 'option', 'width', w+40);" & vbCrLf)
                End If
                strHTML.Append("   return(false);" & vbCrLf)
                strHTML.Append(" });" & vbCrLf)

                strHTML.Append("var d=$('#" & id & "dialog').dialog({" & vbCrLf)
                If dialogWidth > 0 Then
                    strHTML.Append("width: " & dialogWidth.ToString & "," & vbCrLf)
                End If
                strHTML.Append("autoOpen: false," & vbCrLf)
                If modal Then
                    strHTML.Append("modal: true," & vbCrLf)
                Else
                    strHTML.Append("modal: false," & vbCrLf)
                End If
                strHTML.Append("resizable: false," & vbCrLf)
                strHTML.Append(" close: function() {" & vbCrLf)
                strHTML.Append("}," & vbCrLf)
                strHTML.Append(" buttons: {" & vbCrLf)
                strHTML.Append(" ""Cancel"":function() {" & vbCrLf)
                strHTML.Append("   $(this).dialog('close');" & vbCrLf)
                strHTML.Append("   return false;" & vbCrLf)
                strHTML.Append("   }," & vbCrLf)

                strHTML.Append(" ""Submit"": function() {" & vbCrLf)
                ' The raw text is copied into the visible input before encoding, so the page shows
                ' what the user typed while the post carries it URL-encoded.
                strHTML.Append("   var theText=$('#" & id & "_text').val();" & vbCrLf)
                strHTML.Append("   $('#" & id & "').val(theText);" & vbCrLf)
                strHTML.Append("   theText=encodeURIComponent(theText);" & vbCrLf)
                ' The id is posted only when a caller changed it from the default name & ID_IDENT,
                ' so id 'row5' adds '&id=row5'.
                If id <> name & ID_IDENT Then
                    strIDPost = "+'&id=" & id & "'"
                End If
                ' Form mode posts the serialized form, which includes the visible input under name
                ' with its new value. Otherwise only '<name>=<text>' is posted, e.g.
                ' 'label=Front%20Door'.
                If submitForm Then
                    strHTML.Append("   var theData = theform.serialize();" & vbCrLf)
                    strHTML.Append("   theData = theData" & strIDPost & ";" & vbCrLf)
                Else
                    strHTML.Append("   var theData='" & name & "='+theText" & strIDPost & ";" & vbCrLf)
                End If
                strHTML.Append("   commonAjaxPost(theData,'" & page & "');" & vbCrLf)
                ' The dialog closes without waiting for the reply.
                strHTML.Append("   $(this).dialog('close');" & vbCrLf)
                strHTML.Append("   return false;" & vbCrLf)
                strHTML.Append("   }" & vbCrLf)
                strHTML.Append("  }" & vbCrLf)
                strHTML.Append("});" & vbCrLf)

                ' Enter pressed in a jQuery UI dialog present at this point clicks the button at
                ' index 1 of the visible dialog's button pane, which here is Submit since Cancel
                ' comes first.
                strHTML.Append("$('.ui-dialog').keypress(function(e) {" & vbCrLf)
                strHTML.Append("  if ((e.which && e.which == 13) || (e.keyCode && e.keyCode == 13)) {" & vbCrLf)
                strHTML.Append("   $("".ui-dialog:visible"").find('.ui-dialog-buttonpane').find('button:eq(1)').click();" & vbCrLf)
                strHTML.Append("  }" & vbCrLf)
                strHTML.Append("});" & vbCrLf)

                strHTML.Append("});" & vbCrLf)

                strHTML.Append("</script>" & vbCrLf)

                ' Dialog body: the caption becomes the dialog title, and promptText is written
                ' unencoded above the field.
                strHTML.Append("<div id='" & Me.id & "dialog' title='" & Me.dialogCaption & "'>" & vbCrLf)
                If Me.promptText <> "" Then
                    strHTML.Append(promptText & "<br><br>")
                End If
                strHTML.Append("<input type='" & inputType & "' size='" & size.ToString & "'  id=" & id & "_text value='" & HttpUtility.HtmlEncode(Me.defaultText) & "'/>" & vbCrLf)
                strHTML.Append("</div>" & vbCrLf)


            End If

            ' The tooltip sits on a wrapping span, and buildDefaultAttrs(True) leaves out the
            ' input's own title, so it is not written twice.
            If Me.toolTip <> "" Then
                strHTML.Append("<span title='" & HttpUtility.HtmlEncode(Me.toolTip) & "'>" & vbCrLf)
            End If

            strReadOnly = IIf(Me.editable, "", "readonly='readonly'")

            If label <> "" Then
                strHTML.Append(label & "<br>")
            End If

            ' The label, when set, sits on its own line above the input.
            strHTML.Append("<input " & strReadOnly & " type='" & inputType & "' size='" & size.ToString & "' " & buildDefaultAttrs(True) & " value='" & HttpUtility.HtmlEncode(Me.defaultText) & "'/>" & vbCrLf)

            If Me.toolTip <> "" Then
                strHTML.Append("</span>")
            End If
            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Panel div with absolute or relative placement. In edit mode it is draggable and resizable
    ''' through makeDraggable and makeResizable, which post its new geometry, and a right-click can
    ''' post contextMenuPostData. In either mode a click posts clickNameValue with the panel id when
    ''' that is set.
    ''' </summary>
    Public Class jqContainer
        Inherits jqBase

        Public title As String = ""
        Public titleImage As String = ""
        Public content As String = ""
        ''' <summary>
        ''' A nested panel is always absolute with its overflow clipped and gets the status-content
        ''' classes; a top-level one uses positionAbsolute and the status-parent classes.
        ''' </summary>
        Public nested As Boolean
        Public parentID As String = ""
        Public edit As Boolean

        ''' <summary>
        ''' Name/value text sent on click: 'action=open' posts 'action=open&amp;id=panel_ID598385'.
        ''' Empty means clicks post nothing.
        ''' </summary>
        Public clickNameValue As String = ""
        Public backgroundImage As String = ""
        ''' <summary>
        ''' Either 'transparent' or a hex colour without '#', such as 'ff8800'; it is ignored
        ''' whenever backgroundImage is set.
        ''' </summary>
        Public backgroundColor As String = "transparent"
        Public stretchBackgroundImage As Boolean
        Public contextMenuPostData As String = ""

        Public positionAbsolute As Boolean = True
        Public keepAspectRatio As Boolean = False
        ''' <summary>
        ''' Script array literal passed to makeDraggable for snapping.
        ''' </summary>
        Public grid As String = "[1, 1]"

        Public Sub New(ByVal p_name As String, _
                       ByVal p_parentID As String, _
                       ByVal p_title As String, _
                       ByVal p_title_image As String, _
                       ByVal p_top As Integer, _
                       ByVal p_left As Integer, _
                       ByVal p_width As Integer, _
                       ByVal p_height As Integer, _
                       ByVal p_content As String, _
                       ByVal p_nested As Boolean, _
                       ByVal p_page As String, _
                       ByVal p_edit As Boolean)

            title = p_title
            titleImage = p_title_image
            top = p_top
            left = p_left
            width = p_width
            height = p_height
            content = p_content
            id = p_name & ID_IDENT
            name = p_name
            parentID = p_parentID
            nested = p_nested
            page = p_page
            edit = p_edit

            ' The class combines nesting and edit state; edit adds ui-widget-content for the
            ' jQuery UI frame.
            If nested Then
                If edit Then
                    className = "status-content-edit ui-widget-content"
                Else
                    className = "status-content"
                End If
            Else
                If edit Then
                    className = "status-parent-edit ui-widget-content"
                Else
                    className = "status-parent"
                End If
            End If
        End Sub

        Public Function build() As String
            Dim strHTML As New StringBuilder
            Dim strBackgroundImage As String = ""
            Dim strBackgroundColor As String = ""

            strHTML.Append(vbCrLf & "<!-- jqContainer " & id & "-->" & vbCrLf)
            If edit Then
                strHTML.Append("<script type=""text/javascript"">" & vbCrLf)
                strHTML.Append("$(function() {" & vbCrLf)

                ' An empty parentID passes '', so the panel is not confined. grid is inserted as
                ' script, so '[10, 10]' snaps to 10 pixels.
                strHTML.Append(" makeDraggable('" & id & "'," & IIf(Me.parentID = "", "''", "'" & parentID & "'") & ",'" & Me.page & "'," & grid & ");" & vbCrLf)

                strHTML.Append(" makeResizable('" & id & "','" & Me.page & "'," & IIf(Me.keepAspectRatio, "true", "false") & ");" & vbCrLf)

                strHTML.Append("$('#" & id & "').click(function() {" & vbCrLf)
                If Me.clickNameValue <> "" Then
                    strHTML.Append("  theData='" & Me.clickNameValue & "&id='+this.id;" & vbCrLf)
                    strHTML.Append("  commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
                End If
                ' Returning false stops the click from reaching enclosing panels, so clicking a
                ' nested panel does not also trigger its parent's handler.
                strHTML.Append(" return false;" & vbCrLf)
                strHTML.Append("});" & vbCrLf)

                strHTML.Append(" $('#" & id & "').bind('contextmenu',function(e){" & vbCrLf)
                If Me.contextMenuPostData <> "" Then
                    ' Right-click data is posted to the page 'status', not to page.
                    strHTML.Append("   commonAjaxPost('" & Me.contextMenuPostData & "','status');" & vbCrLf)
                End If
                strHTML.Append("  return false;" & vbCrLf)
                strHTML.Append(" });" & vbCrLf)

                strHTML.Append("});" & vbCrLf)
                strHTML.Append("</script>" & vbCrLf)

            Else
                If Me.clickNameValue <> "" Then
                    strHTML.Append("<script type=""text/javascript"">" & vbCrLf)
                    strHTML.Append("$(function() {" & vbCrLf)
                    strHTML.Append("$('#" & id & "').click(function() {" & vbCrLf)
                    strHTML.Append("  theData='" & Me.clickNameValue & "&id='+this.id;" & vbCrLf)
                    strHTML.Append("  commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
                    strHTML.Append("});" & vbCrLf)
                    strHTML.Append("});" & vbCrLf)
                    strHTML.Append("</script>" & vbCrLf)
                End If
            End If

            ' The colour only applies when there is no background image. 'transparent' is used as
            ' is, and when not editing the border is also removed. Any other value gets a '#'
            ' prefix, so 'ff8800' gives 'background:#ff8800;'.
            If Me.backgroundColor <> "" And Me.backgroundImage = "" Then
                If Me.backgroundColor.ToLower = "transparent" Then
                    If Me.edit Then
                        strBackgroundColor = " background:" & Me.backgroundColor & "; "
                    Else
                        strBackgroundColor = " background:" & Me.backgroundColor & "; border: 0px;  "  'to get rid of jquery ui border color
                    End If
                Else
                    strBackgroundColor = " background:#" & Me.backgroundColor & ";"
                End If
            End If

            If Me.backgroundImage <> "" Then
                strBackgroundImage = "background-image: url(" & backgroundImage & "); background-repeat: no-repeat; "
                ' background-size:100% stretches the image to the panel's width.
                If stretchBackgroundImage Then
                    strBackgroundImage &= " background-size:100%;"
                End If
            End If

            If Not nested Then
                ' Position and size come from the fields in pixels; the title image, if any, is
                ' the first child.
                strHTML.Append("<div " & buildDefaultAttrs(False) & " style='" & strBackgroundImage & strBackgroundColor & " position:" & IIf(positionAbsolute, "absolute", "relative") & "; top: " & top.ToString & "px; left: " & left.ToString & "px; width:" & width.ToString & "px; height:" & height.ToString & "px;' >" & vbCrLf)

                If titleImage <> "" Then
                    strHTML.Append("<img class='status-icon' src='" & Me.titleImage & "'/>" & vbCrLf)
                End If
            Else
                strHTML.Append("<div " & buildDefaultAttrs(False) & " style='" & strBackgroundImage & strBackgroundColor & " position:absolute; overflow:hidden; top: " & top.ToString & "px; left: " & left.ToString & "px; width:" & width.ToString & "px; height:" & height.ToString & "px;' >" & vbCrLf)
            End If

            ' Optional header bar above the content; the edit version uses a different id for
            ' styling.
            If title <> "" Then
                If edit Then
                    strHTML.Append("<div id='header_status_edit' class='ui-widget-header' style='overflow:hidden;' >" & vbCrLf)
                Else
                    strHTML.Append("<div id='header_status' class='ui-widget-header' style='overflow:hidden;' >" & vbCrLf)
                End If
                strHTML.Append(title)
                strHTML.Append("</div>" & vbCrLf)
            End If

            ' The content is inserted as given in both modes.
            If edit Then
                strHTML.Append(Me.content)
            Else
                strHTML.Append(Me.content)
            End If

            strHTML.Append("</div>" & vbCrLf)

            Return (strHTML.ToString)
        End Function
    End Class

    ''' <summary>
    ''' Content and labels of one jqSlidingTab. name is sent in posts as '&lt;tab
    ''' id&gt;=&lt;name&gt;_open' or '_close'; t holds the body HTML and tabName the header labels.
    ''' </summary>
    Public Class tabContent
        Public ID As String = ""
        Public name As String = "tab"
        Public contentID As String = "0"

        ''' <summary>
        ''' Body text, built up through t and AddContent.
        ''' </summary>
        Private mvarContent As New StringBuilder
        Public tabName As New tName

        ''' <summary>
        ''' Setting replaces the whole body; null or empty clears it.
        ''' </summary>
        Public Property t() As String
            Get
                Return mvarContent.ToString
            End Get
            Set(ByVal vData As String)
                If String.IsNullOrEmpty(vData) Then
                    mvarContent.Length = 0
                Else
                    mvarContent.Length = 0
                    mvarContent.Append(vData)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Appends to the body; null or empty is ignored.
        ''' </summary>
        Public Sub AddContent(ByVal TabContent As String)
            If String.IsNullOrEmpty(TabContent) Then Exit Sub
            mvarContent.Append(TabContent)
        End Sub

        ''' <summary>
        ''' Header label pair: Unselected shows while collapsed and Selected while expanded. Setting
        ''' either one also fills the other when that one is empty or all spaces. Setting only
        ''' Unselected to 'Options' shows 'Options' in both states, and a later Selected value then
        ''' stands alone.
        ''' </summary>
        Public Class tName
            Private mvarSel As String = ""
            Private mvarUnsel As String = ""

            Public Property Selected() As String
                Get
                    If String.IsNullOrEmpty(mvarSel) Then Return ("")
                    Return (mvarSel)
                End Get
                Set(ByVal vData As String)
                    If String.IsNullOrEmpty(vData) Then
                        mvarSel = ""
                    Else
                        mvarSel = vData
                        If String.IsNullOrEmpty(mvarUnsel) Then
                            mvarUnsel = mvarSel
                        Else
                            If String.IsNullOrEmpty(mvarUnsel.Trim) Then
                                mvarUnsel = mvarSel
                            End If
                        End If
                    End If
                End Set
            End Property

            Public Property Unselected() As String
                Get
                    If String.IsNullOrEmpty(mvarUnsel) Then Return ("")
                    Return (mvarUnsel)
                End Get
                Set(ByVal vData As String)
                    If String.IsNullOrEmpty(vData) Then
                        mvarUnsel = ""
                    Else
                        mvarUnsel = vData
                        If String.IsNullOrEmpty(mvarSel) Then
                            mvarSel = mvarUnsel
                        Else
                            If String.IsNullOrEmpty(mvarSel.Trim) Then
                                mvarSel = mvarUnsel
                            End If
                        End If
                    End If
                End Set
            End Property
        End Class

    End Class

    ''' <summary>
    ''' Checkbox styled by a plugin that raises 'check' and 'uncheck' events. When posting by form
    ''' or automatically, the visible box gets a 'cb_' prefix on its id and name, and a hidden input
    ''' with the plain id and name carries 'checked' or 'unchecked'. The form then sends a value
    ''' even for an unchecked box, which a browser otherwise leaves out.
    ''' </summary>
    Public Class jqCheckBox
        Inherits jqBase

        Public autoPostBack As Boolean = False
        Public checked As Boolean
        Public submitForm As Boolean = True
        ''' <summary>
        ''' Script run at the start of both the check and the uncheck handler.
        ''' </summary>
        Public functionToCallOnClick As String = ""
        ''' <summary>
        ''' True uses the plugin's default look; false adds the jquery-safari-checkbox class.
        ''' </summary>
        Public sliderStyle As Boolean = False

        Public labelStyle As String = ""
        Public LabelOnLeft As Boolean

        Public Sub New(ByVal p_name As String, _
                       ByVal p_label As String, _
                       ByVal p_page As String, _
                       ByVal p_autoPostBack As Boolean, _
                       ByVal p_submit_form As Boolean)
            id = p_name & ID_IDENT
            name = p_name
            label = p_label
            page = p_page
            autoPostBack = p_autoPostBack
            submitForm = p_submit_form
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder
            Dim strBasicAttrs As String = ""
            Dim strVal As String = ""
            Dim strPrepend As String = ""

            strBasicAttrs = buildDefaultAttrs()

            If Me.submitForm Or Me.autoPostBack Then
                strPrepend = "cb_"
                ' Binary comparison prefixes only the exact attribute openings, so "
                ' id='opt_ID598385' " becomes " id='cb_opt_ID598385' ".
                strBasicAttrs = Replace(strBasicAttrs, "id='", "id='" & strPrepend, , , vbBinaryCompare)
                strBasicAttrs = Replace(strBasicAttrs, "name='", "name='" & strPrepend, , , vbBinaryCompare)
            End If

            strHTML.Append(vbCrLf & "<!-- jqCheckBox " & id & "-->" & vbCrLf)
            strHTML.Append("<script>" & vbCrLf)
            strHTML.Append("$(function() {" & vbCrLf)
            If Me.sliderStyle Then
                strHTML.Append("$('#" & strPrepend & id & "').checkbox({tooltip:'" & HttpUtility.HtmlEncode(Me.toolTip) & "'});" & vbCrLf)
            Else
                strHTML.Append("$('#" & strPrepend & id & "').checkbox({cls:'jquery-safari-checkbox',tooltip:'" & HttpUtility.HtmlEncode(Me.toolTip) & "'});" & vbCrLf)
            End If

            strHTML.Append("$('#" & strPrepend & id & "').bind('check',function() {" & vbCrLf)
            strHTML.Append(Me.functionToCallOnClick & vbCrLf)
            strHTML.Append(" var value='checked';" & vbCrLf)
            strHTML.Append("  var theID='" & name & "='+value;" & vbCrLf)
            ' The hidden input is updated first, so the serialization that follows carries the new
            ' state.
            If submitForm Or autoPostBack Then strHTML.Append("   $('#" & id & "').val('checked');" & vbCrLf)
            ' Form mode posts the form plus '&id=<id>'; otherwise it posts
            ' '<name>=checked&id=<id>', or the unchecked equivalent.
            If submitForm Then
                strHTML.Append("   var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                strHTML.Append("   var theData = theform.serialize();" & vbCrLf)
                strHTML.Append("   theData = theData+'&id=" & id & "';" & vbCrLf)
            Else
                strHTML.Append("   theData=theID+'&id=" & id & "';" & vbCrLf)
            End If
            ' Only autoPostBack actually posts; with submitForm alone, the hidden input just holds
            ' the state for the next form submission.
            If autoPostBack Then
                strHTML.Append("commonAjaxPost(theData,'" & page & "');" & vbCrLf)
            End If
            strHTML.Append(" });" & vbCrLf)

            strHTML.Append("$('#" & strPrepend & id & "').bind('uncheck',function() {" & vbCrLf)
            strHTML.Append(Me.functionToCallOnClick & vbCrLf)
            strHTML.Append(" var value='unchecked';" & vbCrLf)
            strHTML.Append(" var theID='" & name & "='+value;" & vbCrLf)
            If submitForm Or autoPostBack Then strHTML.Append("   $('#" & id & "').val('unchecked');" & vbCrLf)
            If submitForm Then
                strHTML.Append("   var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                strHTML.Append("   var theData = theform.serialize();" & vbCrLf)
                strHTML.Append("   theData=theData+'&id=" & id & "';" & vbCrLf)
            Else
                strHTML.Append("   theData=theID+'&id=" & id & "';" & vbCrLf)
            End If
            If autoPostBack Then
                strHTML.Append("commonAjaxPost(theData,'" & page & "');" & vbCrLf)
            End If
            strHTML.Append(" });" & vbCrLf)

            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)

            ' Disabled boxes get no hidden input, so they post nothing.
            If (Me.submitForm Or Me.autoPostBack) And Me.enabled Then
                strVal = IIf(Me.checked, "checked", "unchecked")
                strHTML.Append("<input type='hidden' value='" & strVal & "' id='" & id & "' name='" & name & "'>")
            End If

            ' The label's for attribute uses the prefixed id, so clicking the label toggles the
            ' visible box; LabelOnLeft puts the label before the box.
            strHTML.Append("<span class='custom-control custom-checkbox'>" & vbCrLf)
            If label <> "" And Me.LabelOnLeft Then
                strHTML.Append("<label class='custom-control-label' for='" & strPrepend & id & "' style='" & Me.labelStyle & "'>" & label & "</label>" & vbCrLf)
            End If
            If Me.checked Then
                strHTML.Append("<input class='custom-control-input' type='checkbox' " & strBasicAttrs & " checked>")
            Else
                strHTML.Append("<input class='custom-control-input' type='checkbox' " & strBasicAttrs & ">")
            End If
            If label <> "" And Not Me.LabelOnLeft Then
                strHTML.Append("<label class='custom-control-label' for='" & strPrepend & id & "' style='" & Me.labelStyle & "'>" & label & "</label>" & vbCrLf)
            End If
            strHTML.Append("</span>" & vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Collapsible section: a header with a toggle span, two label divs and a content div, all
    ''' keyed by id. When enabled it defines global functions &lt;id&gt;_open and &lt;id&gt;_close.
    ''' These switch the icons and labels, post '&lt;id&gt;=&lt;tab name&gt;_open' or '_close' and
    ''' slide the content. The header span and handleResponse's slidingtabopen and slidingtabclose
    ''' commands call them.
    ''' </summary>
    Public Class jqSlidingTab
        Inherits jqBase

        ''' <summary>
        ''' Holds the body and labels written by Build.
        ''' </summary>
        Public tab As New tabContent

        Public submitForm As Boolean
        Public debug As Boolean = False
        Public initiallyOpen As Boolean = False
        ''' <summary>
        ''' Also fetches fresh content with a GET on each open and close.
        ''' </summary>
        Public callGetOnOpenClose As Boolean = False

        Public Sub New(ByVal p_name As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            ' id is the plain name because it becomes part of global function names. It must
            ' therefore be a valid script identifier: 'opts' gives opts_open.
            id = p_name
            page = p_page
            submitForm = p_submit_form
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append(vbCrLf & "<!-- jqSlidingTab " & id & "-->" & vbCrLf)

            strHTML.Append("<script type=""text/javascript"">" & vbCrLf)

            strHTML.Append("$(document).ready(function(){" & vbCrLf)
            ' Initial state: open shows the content and the selected label, and closed hides both.
            If Me.initiallyOpen Then
                strHTML.Append(" $('#" & id & "_span').removeClass('ui-icon-expand').addClass('ui-icon-collapse');" & vbCrLf)
                strHTML.Append(" $('#" & id & "_unsel').hide();" & vbCrLf)
                strHTML.Append(" $('#" & id & "_sel').show();" & vbCrLf)
                strHTML.Append("$('#" & id & "_content').show();" & vbCrLf)
            Else
                strHTML.Append("$('#" & id & "_content').hide();" & vbCrLf)
                strHTML.Append("$('#" & id & "_sel').hide();" & vbCrLf)
            End If
            strHTML.Append("$('#" & id & "').show();" & vbCrLf)
            ' The ready function opened above is closed exactly once: here when disabled, or after
            ' the click handler is bound when enabled.
            If Not Me.enabled Then
                strHTML.Append("});" & vbCrLf)
            End If


            If Me.enabled Then

                strHTML.Append("$('#" & id & "_span').click(function(){" & vbCrLf)
                strHTML.Append("var divs = $('#" & id & "').find('div');" & vbCrLf)
                ' Clicking the span toggles by current visibility and passes on the id of the
                ' span's closest form.
                strHTML.Append("if($('#" & id & "_content').is("":visible"")) {" & vbCrLf) 'get the form id
                strHTML.Append("var formid=$(this).closest('form').attr('id');" & vbCrLf)
                strHTML.Append(id & "_close(formid);" & vbCrLf)
                strHTML.Append("}" & vbCrLf)
                strHTML.Append("else {" & vbCrLf)
                strHTML.Append("var formid=$(this).closest('form').attr('id');" & vbCrLf)
                strHTML.Append(id & "_open(formid);" & vbCrLf)
                strHTML.Append("}" & vbCrLf)
                strHTML.Append("});" & vbCrLf)
                strHTML.Append("});" & vbCrLf)


                strHTML.Append("function " & id & "_open(formid) {" & vbCrLf)
                ' Does nothing when the tab is already open, so a repeated server command does not
                ' post again.
                strHTML.Append(" if ($('#" & id & "_content').is(':visible')) return;" & vbCrLf)
                strHTML.Append(" $('#" & id & "_span').removeClass('ui-icon-expand').addClass('ui-icon-collapse');" & vbCrLf)
                strHTML.Append(" $('#" & id & "_unsel').hide();" & vbCrLf)
                strHTML.Append(" $('#" & id & "_sel').show();" & vbCrLf)
                ' Shows 'Loading...', then after 100 ms GETs '<page>?<id>=<tab name>_open' and
                ' replaces the content with the reply; the POST below is still sent.
                If Me.callGetOnOpenClose Then
                    strHTML.Append("$('div#" & id & "_content').html('Loading...');" & vbCrLf)

                    strHTML.Append(" setTimeout(function(){" & vbCrLf)
                    strHTML.Append(" $.get('" & page & "?" & id & "=" & tab.name & "_open', function(data) {" & vbCrLf)
                    strHTML.Append("  $('div#" & id & "_content').empty().html(data);" & vbCrLf)
                    strHTML.Append(" });" & vbCrLf)
                    strHTML.Append("}, 100);" & vbCrLf)

                End If

                strHTML.Append(" var theID='" & id & "=" & tab.name & "_open';" & vbCrLf)
                If submitForm Then
                    'assumes that a parent of this control carries the form id
                    strHTML.Append("if(formid==null) {" & vbCrLf)
                    ' With submitForm and no enclosing form id, the user is alerted and the
                    ' serialization below still runs.
                    strHTML.Append("alert('Could not find form for this control!');" & vbCrLf)
                    strHTML.Append("}" & vbCrLf)
                    strHTML.Append("   var theform =$('#'+formid);" & vbCrLf)
                    strHTML.Append("   var theData = theform.serialize();" & vbCrLf)
                    strHTML.Append("   theData = theData+'&'+theID;" & vbCrLf)
                Else
                    strHTML.Append("   theData=theID;" & vbCrLf)
                End If
                strHTML.Append(" commonAjaxPost(theData,'" & page & "');" & vbCrLf)
                ' slideToggle over 200 ms; the visibility guards at the top keep the toggle and
                ' the state in step.
                strHTML.Append(" $('#" & id & "_content').slideToggle(200);" & vbCrLf)
                strHTML.Append("}" & vbCrLf)

                strHTML.Append("function " & id & "_close(formid) {" & vbCrLf)
                ' Mirror of open: does nothing when already closed, otherwise posts and slides the
                ' content shut.
                strHTML.Append(" if (!($('#" & id & "_content').is(':visible'))) return;" & vbCrLf)
                strHTML.Append(" $('#" & id & "_span').removeClass('ui-icon-collapse').addClass('ui-icon-expand');" & vbCrLf)
                strHTML.Append(" $('#" & id & "_sel').hide();" & vbCrLf)
                strHTML.Append(" $('#" & id & "_unsel').show();" & vbCrLf)
                If Me.callGetOnOpenClose Then
                    strHTML.Append(" $.get('" & page & "?" & id & "=" & tab.name & "_close', function(data) {" & vbCrLf)
                    strHTML.Append("  $('div#" & id & "_content').empty().html(data);" & vbCrLf)
                    strHTML.Append(" });" & vbCrLf)
                End If
                strHTML.Append(" var theIDc='" & id & "=" & tab.name & "_close';" & vbCrLf)
                If submitForm Then
                    strHTML.Append("if(formid==null) {" & vbCrLf)
                    strHTML.Append("alert('Could not find form for this control!');" & vbCrLf)
                    strHTML.Append("}" & vbCrLf)
                    strHTML.Append("   var theform =$('#'+formid);" & vbCrLf)
                    strHTML.Append("   var theData = theform.serialize();" & vbCrLf)
                    strHTML.Append("   theData = theData+'&'+theIDc;" & vbCrLf)
                Else
                    strHTML.Append("   theData=theIDc;" & vbCrLf)
                End If
                strHTML.Append(" commonAjaxPost(theData,'" & page & "');" & vbCrLf)
                strHTML.Append("  $('#" & id & "_content').slideToggle(200);" & vbCrLf)
                strHTML.Append("}" & vbCrLf)
            End If

            strHTML.Append("</script>" & vbCrLf)
            ' Raw script added with AddScript; no script tags are wrapped around it.
            strHTML.Append(script)

            ' Optional absolutely positioned wrapper, written when left is set.
            If Me.left <> -1 Then
                strHTML.Append("<div style='left:" & left & "; top:" & top & "; position:absolute;'>" & vbCrLf)
            End If
            ' A disabled tab gets the ui-state-disabled class and no pointer cursor, and no click
            ' handler is bound to its span.
            If Me.enabled Then
                strHTML.Append("<div id='" & id & "' class='slidingDivHeader ui-state-default '><span " & IIf(Me.toolTip = "", "", "title='" & HttpUtility.HtmlEncode(Me.toolTip) & "'") & " id='" & id & "_span' style='cursor:pointer;display:inline-block' class='ui-icon-expand'></span>" & vbCrLf)
            Else
                strHTML.Append("<div id='" & id & "' class='slidingDivHeader ui-state-default ui-state-disabled'><span " & IIf(Me.toolTip = "", "", "title='" & HttpUtility.HtmlEncode(Me.toolTip) & "'") & " id='" & id & "_span' style='display:inline-block' class='ui-icon-expand'></span>" & vbCrLf)
            End If

            ' A disabled tab shows only the unselected label.
            If Me.enabled Then
                strHTML.Append("<div class='slidingDivLabel'  id='" & id & "_unsel'>" & tab.tabName.Unselected & "</div><div id='" & id & "_sel' class='slidingDivLabel'>" & tab.tabName.Selected & "</div>" & vbCrLf)
            Else
                strHTML.Append("<div class='slidingDivLabel'  id='" & id & "_unsel'>" & tab.tabName.Unselected & "</div>" & vbCrLf)
            End If

            strHTML.Append("<div class='slidingDivContent' id='" & id & "_content'>" & vbCrLf)
            strHTML.Append(tab.t & vbCrLf)
            strHTML.Append("</div>" & vbCrLf)

            strHTML.Append("</div>" & vbCrLf)
            If Me.left <> -1 Then
                strHTML.Append("</div>" & vbCrLf)
            End If

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Drop-down list. With autoPostBack (the default) a change posts the new value, optionally
    ''' after a caller's script and optionally with the whole form. Without it the select is only
    ''' submitted with its form.
    ''' </summary>
    Public Class jqDropList
        Inherits jqBase

        Public items As New List(Of Pair)

        ''' <summary>
        ''' Zero-based and starting at 0, so the first item is selected unless AddItem marks
        ''' another; the last marked item wins.
        ''' </summary>
        Public selectedItemIndex As Integer
        Public autoPostBack As Boolean = True
        Public submitForm As Boolean
        ''' <summary>
        ''' False reloads the page once all requests started by a change have ended.
        ''' </summary>
        Public stayOnPage As Boolean = True
        ''' <summary>
        ''' True writes the change handler without the ready wrapper, so it is bound as soon as the
        ''' script runs.
        ''' </summary>
        Public Repost As Boolean = False
        Public functionToCallOnClick As String = ""

        Public Sub New(ByVal p_name As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            name = p_name
            id = p_name & ID_IDENT
            page = p_page
            submitForm = p_submit_form
            className = "jqDropList"
        End Sub

        ''' <summary>
        ''' Items are stored raw and HTML-encoded at Build time.
        ''' </summary>
        Public Sub AddItem(ByVal p_name As String, ByVal p_value As String, ByVal p_selected As Boolean)
            Dim nP As New Pair
            nP.Name = p_name
            nP.Value = p_value

            items.Add(nP)
            If p_selected Then
                selectedItemIndex = items.Count - 1
            End If
        End Sub

        Public Sub ClearItems()
            items.Clear()
        End Sub

        Public Function Build() As String

            Dim strHTML As New StringBuilder
            Dim strSelected As String = ""

            strHTML.Append(vbCrLf & "<!-- jqDropList " & id & "-->" & vbCrLf)
            If autoPostBack Then
                strHTML.Append("<script>" & vbCrLf)
                If Not Repost Then
                    strHTML.Append("$(function() {" & vbCrLf)
                End If
                strHTML.Append(" $('#" & id & "').change( function() {" & vbCrLf)
                If Not String.IsNullOrEmpty(functionToCallOnClick.Trim) Then
                    strHTML.Append(functionToCallOnClick & vbCrLf)
                End If
                strHTML.Append("  var value = $(this).val();" & vbCrLf)
                ' The value is URL-encoded for the non-form post.
                strHTML.Append("  value = encodeURIComponent(value);" & vbCrLf)
                strHTML.Append("  var theID;" & vbCrLf)
                ' Form mode posts the form, which includes the select under name, plus '&id=<id>'.
                ' Otherwise it posts 'id=<id>&<name>=<value>', e.g.
                ' 'id=mode_ID598385&mode=Away%20Mode'.
                If submitForm Then
                    strHTML.Append("   var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                    strHTML.Append("   var theData = theform.serialize()+'&id='+'" & id & "';" & vbCrLf)
                Else
                    strHTML.Append("  theID='id=" & id & "&" & name & "='+value;" & vbCrLf)
                    strHTML.Append("   theData=theID;" & vbCrLf)
                End If
                strHTML.Append("commonAjaxPost(theData,'" & page & "');" & vbCrLf)
                If Not Me.stayOnPage Then
                    ' one() registers a single-use ajaxStop handler, so the reload happens once,
                    ' after the post finishes.
                    strHTML.Append("$(document).one('ajaxStop', function() { location.reload(); });" & vbCrLf)
                    strHTML.Append(" return false;" & vbCrLf)
                End If
                strHTML.Append(" });" & vbCrLf)
                If Not Repost Then strHTML.Append("});" & vbCrLf)
                strHTML.Append("</script>" & vbCrLf)

            End If

            If Me.left <> -1 Then
                strHTML.Append("<div style='left:" & left & "; top:" & top & "; position:absolute;'>" & vbCrLf)
            End If
            If Me.label <> "" Then
                strHTML.Append(label & "<br>")
            End If

            strHTML.Append("<select " & buildDefaultAttrs() & ">" & vbCrLf)

            Dim selectedOption As Pair
            Dim i As Integer
            If items.Count > 0 Then
                For Each p As Pair In items
                    ' An index outside the list marks nothing, and the browser then shows the
                    ' first option.
                    If i = selectedItemIndex Then
                        strSelected = "selected='selected'"
                        selectedOption = p
                    End If

                    strHTML.Append("<option " & strSelected & " value='" & HttpUtility.HtmlEncode(p.Value) & "'>" & HttpUtility.HtmlEncode(p.Name) & "</option>")
                    strSelected = ""
                    i += 1
                Next
            End If

            strHTML.Append("</select>" & vbCrLf)
            If Me.left <> -1 Then
                strHTML.Append("</div>" & vbCrLf)
            End If
            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Time input driven by a timepicker plugin that uses the current culture's AM/PM designators
    ''' and time separator. Closing the picker posts '&lt;id&gt;=&lt;time&gt;' or the serialized
    ''' form.
    ''' </summary>
    Public Class jqTimePicker
        Inherits jqBase

        Public ampm As Boolean = False
        Public minutesSeconds As Boolean = False
        Public defaultValue As String = "12:00 PM"
        Public editable As Boolean = False
        Public submitForm As Boolean
        Public size As Integer = 8
        ''' <summary>
        ''' Adds the plugin's showSeconds option when set.
        ''' </summary>
        Public showSeconds As Boolean

        Public hourText As String = "Hour"
        Public minuteText As String = "Minute"
        Public secondText As String = "Second"

        Public Sub New(ByVal p_name As String, ByVal p_label As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            id = p_name & ID_IDENT
            name = p_name
            label = p_label
            page = p_page
            submitForm = p_submit_form
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            ' Clears the buffer so Build can be called again.
            script.Length = 0

            Dim ti As System.Globalization.DateTimeFormatInfo = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat
            ' A short time pattern containing 'H' (24-hour) forces ampm off. A 12-hour culture
            ' keeps whatever ampm was set to, false by default.
            If ti.ShortTimePattern.Contains("H") Then
                Me.ampm = False
            End If

            AddScript(vbCrLf & "<!-- jqTimePicker " & id & "-->" & vbCrLf)
            AddScript("<script>" & vbCrLf)
            AddScript("$(function() {" & vbCrLf)
            AddScript("$('#" & id & "').timepicker({" & vbCrLf)
            ' The designators and the separator are written unencoded inside quotes.
            AddScript("  amPmText:['" & ti.AMDesignator & "','" & ti.PMDesignator & "']," & vbCrLf)
            AddScript("  timeSeparator: '" & ti.TimeSeparator & "'," & vbCrLf)
            AddScript("  showLeadingZero: false," & vbCrLf)
            AddScript("  zIndex: 1000," & vbCrLf)
            AddScript("  minutes: { starts:0, ends:59, interval: 1 }," & vbCrLf)
            AddScript("")
            ' minutesSeconds relabels the picker for mm:ss input: the hour column becomes minutes
            ' 0–59 and the minute column becomes seconds.
            If Me.minutesSeconds Then
                AddScript("  hourText: '" & Me.minuteText & "'," & vbCrLf)
                AddScript("  minuteText: '" & Me.secondText & "'," & vbCrLf)
                AddScript("  hours: { starts:0, ends:59 }," & vbCrLf)
            Else
                AddScript("  hourText: '" & Me.hourText & "'," & vbCrLf)
                AddScript("  minuteText: '" & Me.minuteText & "'," & vbCrLf)
                AddScript("  secondText: '" & Me.secondText & "'," & vbCrLf)
                AddScript("  minutesSeconds: false," & vbCrLf)
            End If

            If Me.ampm Then
                AddScript("  showPeriodLabels: true," & vbCrLf)
                AddScript("  showPeriod: true," & vbCrLf)
            Else
                AddScript("  showPeriodLabels: false," & vbCrLf)
                AddScript("  showPeriod: false," & vbCrLf)
            End If
            If Me.showSeconds Then
                AddScript("  showSeconds: true," & vbCrLf)
            End If
            AddScript("  onClose: function() {" & vbCrLf)
            AddScript("   var theData;" & vbCrLf)
            AddScript("   var timeval=$('#" & id & "').timepicker('getTime');" & vbCrLf)
            Dim sec As String
            If Me.minutesSeconds Then
                sec = "ms"
            Else
                sec = "hs"
            End If
            ' theID is only used when submitForm is off; in form mode the input itself is
            ' serialized under name.
            AddScript("   var theID='" & id & "='+timeval;" & vbCrLf)
            If submitForm Then
                AddScript("   var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                AddScript("   var theData = theform.serialize();" & vbCrLf)
            Else
                AddScript("   theData=theID;" & vbCrLf)
            End If
            AddScript("   commonAjaxPost(theData,'" & page & "');" & vbCrLf)

            AddScript("  }" & vbCrLf)
            AddScript(" });" & vbCrLf)
            AddScript("});" & vbCrLf)
            AddScript("</script>" & vbCrLf)


            strHTML.Append(script)
            If Me.left <> -1 Then
                strHTML.Append("<div style='left:" & left & "; top:" & top & "; position:absolute;'>" & vbCrLf)
            End If
            ' Read-only unless editable, so by default the value only changes through the picker.
            ' defaultValue and label are written unencoded.
            If Not Me.editable Then
                strHTML.Append(label & "<input size='" & size.ToString() & "' " & buildDefaultAttrs() & " type='text' value='" & Me.defaultValue & "' readonly='readonly'>" & vbCrLf)
            Else
                strHTML.Append(label & "<input size='" & size.ToString() & "' " & buildDefaultAttrs() & " type='text' value='" & Me.defaultValue & "'>" & vbCrLf)
            End If
            If Me.left <> -1 Then
                strHTML.Append("</div>" & vbCrLf)
            End If
            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Date input using the jQuery UI datepicker with a format derived from the current culture.
    ''' Closing the picker posts '&lt;id&gt;=&lt;date text&gt;' or the serialized form.
    ''' </summary>
    Public Class jqDatePicker
        Inherits jqBase

        Public submitForm As Boolean
        Public size As Integer = 8
        Public multipleDates As Boolean
        Public allowWildcards As Boolean
        ''' <summary>
        ''' Evaluated when the instance is created, in the current culture's short format. Build
        ''' reads the same culture in GetDateFormats, so the initial text matches the picker format
        ''' whenever the conversion succeeds.
        ''' </summary>
        Public defaultDate As String = Now.ToShortDateString
        Public postSeperator As String = ","

        Public Sub New(ByVal p_name As String, _
                       ByVal p_label As String, _
                       ByVal p_page As String, _
                       ByVal p_submit_form As Boolean, _
                       ByVal p_post_seperator As String)
            name = p_name
            id = p_name & ID_IDENT
            label = p_label
            page = p_page
            submitForm = p_submit_form
            postSeperator = p_post_seperator
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder
            Dim DateFormatCsharp As String = ""
            Dim DateFormatJquery As String = ""

            script.Length = 0
            ' Only the script format is used; it is yy-mm-dd when the conversion fails.
            GetDateFormats(System.Globalization.CultureInfo.CurrentCulture, DateFormatCsharp, DateFormatJquery)

            AddScript(vbCrLf & "<!-- jqDatePicker " & id & "-->" & vbCrLf)
            AddScript("<script>" & vbCrLf)

            AddScript("$(function() {" & vbCrLf)

            AddScript("$('#" & id & "').datepicker({" & vbCrLf)
            ' These options are passed to the datepicker as given.
            If Me.multipleDates Then
                AddScript("    multipleDates: true," & vbCrLf)
                AddScript("    postSeperator: '" & Me.postSeperator & "'," & vbCrLf)
            End If
            If Me.allowWildcards Then
                AddScript("    allowWildcards: true," & vbCrLf)
            End If
            AddScript("    dateFormat: '" & DateFormatJquery & "'," & vbCrLf)
            AddScript("    onClose: function(dateText, inst) {" & vbCrLf)
            ' dateText is sent without URL encoding.
            AddScript("    var theID='" & id & "'+'='+dateText;" & vbCrLf)
            If submitForm Then
                AddScript("   var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                AddScript("   var theData = theform.serialize();" & vbCrLf)
            Else
                AddScript("   theData=theID;" & vbCrLf)
            End If
            AddScript("   commonAjaxPost(theData,'" & page & "');" & vbCrLf)
            AddScript("    }" & vbCrLf)
            AddScript("});" & vbCrLf)

            AddScript("});" & vbCrLf)
            AddScript("</script>" & vbCrLf)
            strHTML.Append(script)
            If Me.left <> -1 Then
                strHTML.Append("<div style='left:" & left & "; top:" & top & "; position:absolute;'>" & vbCrLf)
            End If
            ' The input shows defaultDate and takes its id and name from buildDefaultAttrs.
            strHTML.Append(label & "<input size='" & Me.size.ToString() & "' " & buildDefaultAttrs() & " type='text' value='" & defaultDate & "'>" & vbCrLf)
            If Me.left <> -1 Then
                strHTML.Append("</div>" & vbCrLf)
            End If
            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Time span editor: a pencil button opens a dialog of number fields for days, hours, minutes
    ''' and seconds. Submit builds 'd.h:m:s', rewrites the displayed value and its hidden input, and
    ''' posts either the form or '&lt;id&gt;=&lt;span&gt;'.
    ''' </summary>
    Public Class jqTimeSpanPicker
        Inherits jqBase

        Public submitForm As Boolean = True
        Public showSeconds As Boolean = True
        Public showDays As Boolean = True
        ''' <summary>
        ''' The arguments are days, hours, minutes, seconds and milliseconds, so the default is one
        ''' minute.
        ''' </summary>
        Public defaultTimeSpan As New TimeSpan(0, 0, 1, 0, 0)
        Public modal As Boolean = False

        Public Sub New(ByVal p_name As String, ByVal p_label As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            name = p_name
            id = p_name & ID_IDENT
            label = p_label
            page = p_page
            submitForm = p_submit_form
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            script.Length = 0

            AddScript(vbCrLf & "<!-- jqTimeSpanPicker " & id & "-->" & vbCrLf)
            AddScript("<script>" & vbCrLf)

            AddScript("var theForm;" & vbCrLf)

            AddScript("$(function() {" & vbCrLf)

            ' Icon-only jQuery UI button with a pencil icon.
            AddScript("$('#" & id & "').button({ icons: {primary:'ui-icon-pencil'},text: false });" & vbCrLf)
            ' The number pickers limit days to 0–60, hours to 0–23, and minutes and seconds to
            ' 0–59.
            AddScript("$('#" & id & "days').numberpicker({ numbers: {starts: 0,ends: 60},numberText: 'Days'});" & vbCrLf)
            AddScript("$('#" & id & "hours').numberpicker({ numbers: {starts: 0,ends: 23},numberText: 'Hours'});" & vbCrLf)
            AddScript("$('#" & id & "minutes').numberpicker({ numbers: {starts: 0,ends: 59},numberText: 'Minutes'});" & vbCrLf)
            AddScript("$('#" & id & "seconds').numberpicker({ numbers: {starts: 0,ends: 59},numberText: 'Seconds'});" & vbCrLf)

            AddScript("$('#" & id & "').click(function() {" & vbCrLf)
            AddScript("   if($(this)[0].form != undefined) {" & vbCrLf)
            AddScript("      theform =$('#'+$(this)[0].form.id);" & vbCrLf)
            AddScript("   }" & vbCrLf)
            ' Places the dialog under the button before opening it.
            AddScript("   positionDialog('" & id & "','" & id & "dialog');" & vbCrLf)
            AddScript("   $('#" & id & "dialog').dialog(""open"");" & vbCrLf)
            AddScript("   return false;" & vbCrLf)
            AddScript("});" & vbCrLf)

            AddScript("$('#" & id & "dialog').dialog({" & vbCrLf)
            AddScript("width: 250," & vbCrLf)
            AddScript("autoOpen: false," & vbCrLf)
            If Me.modal Then
                AddScript("modal: true," & vbCrLf)
            Else
                AddScript("modal: false," & vbCrLf)
            End If
            AddScript("resizable: false," & vbCrLf)
            AddScript(" open: function() {" & vbCrLf)
            ' Blurs the page's first input and hides any open timepicker panel when the dialog
            ' opens.
            AddScript("jQuery('input:first').blur();" & vbCrLf)
            AddScript("jQuery('#ui-timepicker-div').hide();" & vbCrLf)
            AddScript(" }," & vbCrLf)
            AddScript(" close: function() {" & vbCrLf)
            AddScript("}," & vbCrLf)
            AddScript(" buttons: {" & vbCrLf)

            AddScript(" ""Submit"": function() {" & vbCrLf)
            AddScript("  var errors = 0;" & vbCrLf)
            ' A value above 59 in hours, minutes or seconds stops the submit with an alert and
            ' leaves the dialog open. '75' is compared as a number and fails; days are not
            ' checked.
            AddScript("  if($('#" & id & "hours').val() > 59 || $('#" & id & "minutes').val() > 59 || $('#" & id & "seconds').val() > 59) {" & vbCrLf)
            AddScript("   alert('Please enter a value less than 60');" & vbCrLf)
            AddScript("   errors = 1;" & vbCrLf)
            AddScript("  }" & vbCrLf)
            AddScript("  if(errors==0) {" & vbCrLf)

            AddScript("   var secs=$('#" & id & "seconds').val();" & vbCrLf)
            ' A field that was not rendered (showSeconds or showDays off) reads as undefined and
            ' counts as 0.
            AddScript("   if(secs==undefined) secs=0;" & vbCrLf)
            AddScript("   var days=$('#" & id & "days').val();" & vbCrLf)
            AddScript("   if(days==undefined) days=0;" & vbCrLf)
            ' Builds the value in the days.hours:minutes:seconds shape that .NET TimeSpan parsing
            ' accepts, so 1 day, 2 hours, 30 minutes and 0 seconds give '1.2:30:0'.
            AddScript("   var theTimeSpan = days+'.'+$('#" & id & "hours').val()+':'+$('#" & id & "minutes').val()+':'+secs")
            AddScript("" & vbCrLf)
            AddScript("   var theID='" & id & "='+theTimeSpan;" & vbCrLf)

            ' days and secs are blanked after theTimeSpan is built, so hiding them only changes
            ' the display; the posted value keeps its zeros.
            If showDays Then
                AddScript("   var daysLabel='&nbsp;<font class=""timespan-label"">Days</font>';" & vbCrLf)
            Else
                AddScript("   var daysLabel='';" & vbCrLf)
                AddScript("   days=''" & vbCrLf)
            End If
            If Me.showSeconds Then
                AddScript("   var secsLabel='&nbsp;<font class=""timespan-label"">Seconds</font>';" & vbCrLf)
            Else
                AddScript("   var secsLabel='';" & vbCrLf)
                AddScript("   secs='';" & vbCrLf)
            End If

            ' A new hidden input named after id is built inside the summary span, replacing the
            ' old one, so a form serialization picks up the new value.
            AddScript("var hv='<input  name=""" & id & """ value=""'+theTimeSpan+'"" type=""hidden"">';" & vbCrLf)

            ' Rewrites the visible summary; label is inserted unencoded into a single-quoted
            ' script string.
            AddScript("   $('#" & id & "_value').empty().html(hv+'" & label & "&nbsp;<font class=""timespan-value"">'+days+'</font>'+daysLabel+'&nbsp;<font class=""timespan-value"">'+$('#" & id & "hours').val()+'</font>&nbsp;<font class=""timespan-label"">Hours</font>&nbsp;<font class=""timespan-value"">'+$('#" & id & "minutes').val()+'</font>&nbsp;<font class=""timespan-label"">Minutes</font>&nbsp;<font class=""timespan-value"">'+secs+'</font>'+secsLabel+'&nbsp;&nbsp;');" & vbCrLf)

            If submitForm Then
                AddScript("   var theData = theform.serialize();" & vbCrLf)
            Else
                AddScript("   var theData=theID;" & vbCrLf)
            End If

            AddScript("   commonAjaxPost(theData,'" & page & "');" & vbCrLf)
            AddScript("   $(this).dialog('close');" & vbCrLf)
            AddScript("   return false;" & vbCrLf)
            AddScript("   }" & vbCrLf)
            AddScript("  }" & vbCrLf)
            AddScript(" }" & vbCrLf)
            AddScript("});" & vbCrLf)

            AddScript("});" & vbCrLf)

            AddScript("</script>" & vbCrLf)

            strHTML.Append(script)
            strHTML.Append("<div id='" & id & "dialog' title='Select Time Span'>" & vbCrLf)
            strHTML.Append("<table><tr>" & vbCrLf)

            If Me.showDays Then
                ' The fields start from defaultTimeSpan; hours and minutes are always present.
                strHTML.Append("<td>Day(s):</td><td><input maxlength='3' size='3' id='" & id & "days' type='text' value='" & Me.defaultTimeSpan.Days.ToString & "'/></td>" & vbCrLf)
            End If
            strHTML.Append("<td>Hour(s):</td><td><input maxlength='2' size='2' id='" & id & "hours' type='text' value='" & Me.defaultTimeSpan.Hours.ToString & "'/></td>" & vbCrLf)
            ' An empty cell keeps the two-row table aligned when days are hidden.
            If Not showDays Then
                strHTML.Append("<td></td>" & vbCrLf)
            End If
            strHTML.Append("</tr><tr>" & vbCrLf)
            strHTML.Append("<td>Minute(s):</td><td><input maxlength='2' size='2' id='" & id & "minutes' type='text' value='" & Me.defaultTimeSpan.Minutes.ToString & "'/></td>" & vbCrLf)

            If showSeconds Then
                strHTML.Append("<td>Second(s):</td><td><input maxlength='2' size='2' id='" & id & "seconds' type='text' value='" & Me.defaultTimeSpan.Seconds.ToString & "'/></td>" & vbCrLf)
            Else
                strHTML.Append("<td></td><td></td>" & vbCrLf)
            End If
            strHTML.Append("</tr></table>" & vbCrLf)

            strHTML.Append("</div>" & vbCrLf)

            If Me.left <> -1 Then
                strHTML.Append("<div style='left:" & left & "; top:" & top & "; position:absolute;'>" & vbCrLf)
            End If

            strHTML.Append("<span class='timespan-content'>" & vbCrLf)
            ' The initial summary matches what Submit rebuilds: label, optional days, hours,
            ' minutes and optional seconds.
            strHTML.Append("<span " & IIf(Me.toolTip = "", "", " title='" & HttpUtility.HtmlEncode(Me.toolTip) & "'") & " id='" & id & "_value'>" & label & IIf(showDays, "&nbsp;<font class='timespan-value'>" & Me.defaultTimeSpan.Days.ToString & "</font>&nbsp;<font class='timespan-label'>Days</font>&nbsp;", "&nbsp;") & "<font class='timespan-value'>" & Me.defaultTimeSpan.Hours.ToString & "</font>&nbsp;<font class='timespan-label'>Hours</font>&nbsp;<font class='timespan-value'>" & Me.defaultTimeSpan.Minutes.ToString & "</font>&nbsp;<font class='timespan-label'>Minutes</font>&nbsp;" & IIf(Me.showSeconds, "<font class='timespan-value'>" & Me.defaultTimeSpan.Seconds.ToString & "</font>&nbsp;<font class='timespan-label'>Seconds</font>", "") & "&nbsp;&nbsp;" & vbCrLf)
            ' The hidden input inside the summary span carries the initial value in the same shape
            ' Submit posts, e.g. '0.0:1:0' for the one-minute default.
            strHTML.Append("<input  name=""" & id & """ value=""" & Me.defaultTimeSpan.Days.ToString & "." & Me.defaultTimeSpan.Hours.ToString & ":" & Me.defaultTimeSpan.Minutes.ToString & ":" & Me.defaultTimeSpan.Seconds.ToString & """ type=""hidden"">" & vbCrLf)
            ' The button id equals the control id, which the script above turns into the pencil
            ' button.
            strHTML.Append("</span><span><button class='timespan-button' id='" & id & "'>Edit Time Span</button>" & vbCrLf)

            strHTML.Append("</span></span>" & vbCrLf)

            If Me.left <> -1 Then
                strHTML.Append("</div>" & vbCrLf)
            End If

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Button that posts, navigates or only runs a script. It renders as an image input when
    ''' imagePathNormal is set, a link when hyperlink is set, and otherwise a submit button styled
    ''' by jQuery UI with optional icons. The click handler runs functionToCallOnClick, then either
    ''' opens url or posts '&amp;id=&lt;id&gt;&amp;&lt;name&gt;=Submit', with the form first when
    ''' submitForm is set.
    ''' </summary>
    Public Class jqButton
        Inherits jqBase

        Public primaryIcon As String = ""
        Public secondaryIcon As String = ""
        ''' <summary>
        ''' Controls the handler's return value; false lets the button submit its form normally
        ''' after the post.
        ''' </summary>
        Public stayOnPage As Boolean = True
        Public imagePathNormal As String = ""
        Public imagePathPressed As String = ""
        Public imagePathHover As String = ""
        Public hyperlink As Boolean
        Public submitForm As Boolean
        ''' <summary>
        ''' False writes neither the click handler nor the pressed-image swapping.
        ''' </summary>
        Public includeClickFunction As Boolean = True
        Public functionToCallOnClick As String = ""

        Public url As String = ""
        Public urlNewWindow As Boolean = False
        ''' <summary>
        ''' Opens url in a popup window named 'mywin' with the position, width and resizable flag
        ''' below.
        ''' </summary>
        Public urlNewWindowPopup As Boolean = False
        Public urlNewWindowPopupLeft As Integer = 20
        Public urlNewWindowPopupTop As Integer = 20
        Public urlNewWindowPopupWidth As Integer = 500
        Public urlNewWindowPopupResizable As Integer = 1

        Public Sub New(ByVal p_name As String, ByVal p_label As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            id = p_name & ID_IDENT
            name = p_name
            label = p_label
            page = p_page
            submitForm = p_submit_form
        End Sub

        ''' <summary>
        ''' Writes the button's whole script into the shared script buffer; Build resets the buffer
        ''' before calling this and appends the buffer afterwards.
        ''' </summary>
        Private Function AddClickHandler() As String
            Dim strHTML As New StringBuilder

            AddScript(vbCrLf & "<!-- jqButton " & id & "-->" & vbCrLf)
            AddScript("<script>" & vbCrLf)
            AddScript("$(function() {" & vbCrLf)
            ' Without images the button becomes a jQuery UI button; the icon classes may be empty.
            If Me.imagePathNormal = "" Then
                AddScript("$('#" & id & "').button({icons: {primary:'" & primaryIcon & "',secondary:'" & secondaryIcon & "'} });" & vbCrLf)
            Else
                ' Image swapping needs both a pressed image and the click function. The pressed
                ' image shows on mousedown, the normal one on mouseup and mouseleave, and the
                ' hover image on mouseenter when set. Paths go through fixPath.
                If Me.imagePathPressed <> "" And includeClickFunction Then
                    AddScript("$('#" & id & "').mousedown(function() {" & vbCrLf)
                    AddScript("$(this).attr('src', '" & clsJQuery.fixPath(imagePathPressed) & "');" & vbCrLf)
                    AddScript(" });" & vbCrLf)
                    AddScript("$('#" & id & "').mouseup(function() {" & vbCrLf)
                    AddScript("$(this).attr('src', '" & clsJQuery.fixPath(imagePathNormal) & "');" & vbCrLf)
                    AddScript(" });" & vbCrLf)
                    AddScript("$('#" & id & "').mouseleave(function() {" & vbCrLf)
                    AddScript("$(this).attr('src', '" & clsJQuery.fixPath(imagePathNormal) & "');" & vbCrLf)
                    AddScript(" });" & vbCrLf)
                    If imagePathHover <> "" Then
                        AddScript("$('#" & id & "').mouseenter(function() {" & vbCrLf)
                        AddScript("$(this).attr('src', '" & clsJQuery.fixPath(imagePathHover) & "');" & vbCrLf)
                        AddScript(" });" & vbCrLf)
                    End If
                End If
            End If

            ' Sets a fixed pixel width on the button element.
            If Me.width > 0 Then
                AddScript("$('#" & id & "').css({ width: '" & width.ToString & "px'});" & vbCrLf)
            End If

            If includeClickFunction Then
                AddScript("$('#" & id & "').click(function(e) {" & vbCrLf)

                If functionToCallOnClick Is Nothing Then functionToCallOnClick = ""
                If Not String.IsNullOrEmpty(functionToCallOnClick.Trim) Then
                    AddScript(functionToCallOnClick & vbCrLf)
                End If

                ' A url turns the click into navigation. A page-level stopTimer is called inside a
                ' try, so a missing one is ignored, and the handler returns false so no form
                ' submit follows.
                If url <> "" Then
                    AddScript("try {" & vbCrLf)
                    AddScript(" stopTimer();" & vbCrLf)
                    AddScript("} catch(err) {}" & vbCrLf)
                    If urlNewWindow Then
                        AddScript("window.open('" & url & "','_blank');" & vbCrLf)
                    ElseIf urlNewWindowPopup Then
                        AddScript("window.open('" & url & "','mywin','left=" & urlNewWindowPopupLeft.ToString & ",top=" & urlNewWindowPopupTop.ToString & ",width=" & urlNewWindowPopupWidth.ToString & ",toolbar=1,resizable=" & urlNewWindowPopupResizable.ToString & "');" & vbCrLf)
                    Else
                        AddScript("window.location.href='" & url & "';" & vbCrLf)
                    End If
                    AddScript("return false;" & vbCrLf)
                Else
                    If submitForm Then
                        AddScript("var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                        AddScript("var theData = theform.serialize();" & vbCrLf)
                    Else
                        AddScript("var theData='';" & vbCrLf)
                    End If
                    AddScript("returnTrue = false;" & vbCrLf)
                    ' Without a form theData starts empty, so a button named 'go' posts
                    ' '&id=go_ID598385&go=Submit'.
                    AddScript("theData = theData+'&id='+this.id+'&" & name & "=Submit';" & vbCrLf)
                    AddScript("commonAjaxPost(theData,'" & page & "');" & vbCrLf)
                    ' With stayOnPage both paths return false, so the browser never submits the
                    ' form itself. Otherwise the handler returns true and the submit button's
                    ' default submit goes ahead.
                    If stayOnPage Then
                        AddScript("if(returnTrue) {" & vbCrLf)
                        AddScript("location.reload();" & vbCrLf)
                        AddScript(" return false;" & vbCrLf)
                        AddScript("}" & vbCrLf)
                        AddScript("else {" & vbCrLf)
                        AddScript(" return false;" & vbCrLf)
                        AddScript("}" & vbCrLf)
                    Else
                        AddScript("return true;" & vbCrLf)
                    End If
                End If
                AddScript("});" & vbCrLf)

            End If
            AddScript("});" & vbCrLf)
            AddScript("</script>" & vbCrLf)
            Return (strHTML.ToString)

        End Function

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            ' Clears old script so repeated Build calls produce one copy.
            script.Length = 0
            strHTML.Append(AddClickHandler)
            strHTML.Append(script.ToString)
            If left <> -1 Then
                strHTML.Append("<div style='left:" & left & "px; top:" & top & "px; position:absolute;'>" & vbCrLf)
            End If
            If Me.imagePathNormal = "" Then
                If Me.hyperlink Then
                    ' Web_UI_Util.AddLink renders the label as a link to url, opened in the same
                    ' window.
                    strHTML.Append(Web_UI_Util.AddLink(Me.url, Me.label, Nothing, 0, 0, Me.className, "_self"))
                Else
                    strHTML.Append("<button type='submit'  " & buildDefaultAttrs() & ">" & label & "</button>" & vbCrLf)
                End If
            Else
                ' An image input submits its form when clicked unless the handler returns false.
                strHTML.Append("<input type=""image"" " & buildDefaultAttrs() & " src=""" & Me.imagePathNormal & """>" & vbCrLf)
            End If
            If left <> -1 Then
                strHTML.Append("</div>" & vbCrLf)
            End If
            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Group of radio inputs inside a div that carries the control's id. values maps each label to
    ''' its value, and the input whose value matches checked, ignoring case, starts checked. With
    ''' buttonset the group is styled as jQuery UI buttons; when enabled, each click posts the
    ''' choice.
    ''' </summary>
    Public Class jqRadioButton
        Inherits jqBase

        Public submitForm As Boolean
        ''' <summary>
        ''' Keys are labels and values are posted values; adding a label twice joins its values with
        ''' a comma, giving 'a,b'.
        ''' </summary>
        Public values As New NameValueCollection
        Public checked As String = ""
        ''' <summary>
        ''' When disabled, buttonset styling also disables the set through script.
        ''' </summary>
        Public buttonset As Boolean = True

        Public Sub New(ByVal p_name As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            name = p_name
            id = p_name & ID_IDENT
            page = p_page
            submitForm = p_submit_form
        End Sub

        Private Function AddClickHandler() As String
            Dim strHTML As New StringBuilder

            AddScript(vbCrLf & "<!-- jqRadioButton " & id & "-->" & vbCrLf)
            AddScript("<script>" & vbCrLf)
            AddScript("$(function() {" & vbCrLf)
            If Me.enabled Then

                If buttonset Then
                    AddScript("$('#" & id & "').buttonset();" & vbCrLf)
                End If
            Else
                If buttonset Then
                    AddScript("$('#" & id & "').buttonset();" & vbCrLf)
                    AddScript("$('#" & id & "').buttonset('disable');" & vbCrLf)
                End If
            End If


            If Me.width > 0 Then
                AddScript("$('#" & id & "').css({ width: '" & width.ToString & "px'});" & vbCrLf)
            End If

            If Me.enabled Then
                ' A click posts the form plus '&id=<radio id>', or '&id=<radio id>&<name>=<value>'
                ' when the form is not used; the radio ids are '<id>_0', '<id>_1' and so on.
                ' Returning true lets the radio become checked.
                AddScript("$('#" & id & " :radio').click(function() {" & vbCrLf)
                If submitForm Then
                    AddScript("var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                    AddScript("var theData = theform.serialize();" & vbCrLf)
                    AddScript("theData = theData+'&id='+this.id;" & vbCrLf)
                Else
                    AddScript("var theData='';" & vbCrLf)
                    AddScript("theData = theData+'&id='+this.id+'&" & name & "='+$(this).attr('value');" & vbCrLf)
                End If
                AddScript("returnTrue = false" & vbCrLf)
                AddScript("commonAjaxPost(theData,'" & page & "');" & vbCrLf)
                AddScript("return true;" & vbCrLf)
                AddScript("});" & vbCrLf)
            End If
            AddScript("});" & vbCrLf)
            AddScript("</script>" & vbCrLf)
            Return (strHTML.ToString)

        End Function

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            script.Length = 0
            strHTML.Append(AddClickHandler)
            strHTML.Append(script.ToString)

            If left <> -1 Then
                strHTML.Append("<div style='left:" & left & "px; top:" & top & "px; position:absolute;'>" & vbCrLf)
            End If
            ' name is cleared while the wrapper div's attributes are built and restored right
            ' after, so only the radios carry the name and they form one group.
            Dim saveName As String = name
            name = ""
            strHTML.Append("<div " & buildDefaultAttrs() & ">" & vbCrLf)
            name = saveName
            Dim strLabel As String
            Dim i As Integer
            ' NameValueCollection returns keys in insertion order, so the radios appear in the
            ' order they were added.
            For Each strLabel In values
                Dim strValue As String = values(strLabel)
                Dim checked As String = ""
                If Me.checked.ToLower = strValue.ToLower Then
                    checked = " checked='checked' "
                End If
                ' Labels are written unencoded and tied to their radio by id.
                strHTML.Append("<input type='radio'" & checked & " id='" & id & "_" & i.ToString & "' name='" & name & "' value='" & HttpUtility.HtmlEncode(strValue) & "' /><label for='" & id & "_" & i.ToString & "'>" & strLabel & "</label>" & vbCrLf)
                i += 1
            Next
            strHTML.Append("</div>" & vbCrLf)

            If left <> -1 Then
                strHTML.Append("</div>" & vbCrLf)
            End If

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Horizontal or vertical jQuery UI slider. When the user releases the handle, the value is
    ''' posted as 'id=&lt;id&gt;&amp;&lt;name&gt;=&lt;value&gt;', after the serialized form when
    ''' submitForm is set.
    ''' </summary>
    Public Class jqSlider
        Inherits jqBase

        Enum jqSliderOrientation
            horizontal
            vertical
        End Enum

        Private rangeStart As Integer
        Private rangeEnd As Integer
        Private orientation As jqSliderOrientation = jqSliderOrientation.horizontal
        Private value As Integer
        Private heightWidth As Integer
        Private submitForm As Boolean

        Public Sub New(ByVal p_name As String, _
                       ByVal p_rangeStart As Integer, _
                       ByVal p_rangeEnd As Integer, _
                       ByVal p_value As Integer, _
                       ByVal p_orientation As jqSliderOrientation, _
                       ByVal p_height_width As Integer, _
                       ByVal p_page As String, _
                       ByVal p_submit_form As Boolean)
            id = p_name & ID_IDENT
            name = p_name
            rangeStart = p_rangeStart
            rangeEnd = p_rangeEnd
            value = p_value
            heightWidth = p_height_width
            orientation = p_orientation
            page = p_page
            submitForm = p_submit_form
        End Sub

        Public Function build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append("<script>" + vbCrLf)
            strHTML.Append("$(function() {" + vbCrLf)

            strHTML.Append("$( '#" + id + "' ).slider({" + vbCrLf)
            If Me.orientation = jqSliderOrientation.horizontal Then
                strHTML.Append("orientation: 'horizontal'," & vbCrLf)
            Else
                strHTML.Append("orientation: 'vertical'," & vbCrLf)
            End If
            ' range 'min' fills the bar from the minimum up to the handle.
            strHTML.Append("range: 'min'," + vbCrLf)
            strHTML.Append("min: " + rangeStart.ToString + "," + vbCrLf)
            strHTML.Append("max: " + rangeEnd.ToString + "," + vbCrLf)
            strHTML.Append("value: " + value.ToString + ",")
            strHTML.Append("stop: function( event, ui ) {" & vbCrLf)
            ' Inside the stop callback, this is the slider element, so this.id is the control id.
            If submitForm Then
                strHTML.Append("var formid = $('#" & id & "').closest('form').attr('id');" & vbCrLf)
                strHTML.Append(" var theform =$('#'+formid);" + vbCrLf)
                strHTML.Append(" var theData = theform.serialize();" + vbCrLf)
                strHTML.Append(" theData = theData+'&id='+this.id+'&" & name & "='+ui.value;" + vbCrLf)
            Else
                strHTML.Append(" theData = 'id='+this.id+'&" & name & "='+ui.value;" + vbCrLf)
            End If
            strHTML.Append(" commonAjaxPost(theData,'" + page + "');" + vbCrLf)
            strHTML.Append(" }," & vbCrLf)
            ' While sliding, the value is copied into an element with id 'amount', if the page has
            ' one.
            strHTML.Append("slide: function( event, ui ) {" & vbCrLf)
            strHTML.Append(vbTab & "$( '#amount' ).val( ui.value );" & vbCrLf)
            strHTML.Append(" }" & vbCrLf)
            strHTML.Append("});" + vbCrLf)

            strHTML.Append("$( '#amount' ).val( $( '#" + id + "' ).slider( 'value' ) );" + vbCrLf)
            strHTML.Append("});" + vbCrLf)
            strHTML.Append("</script>" + vbCrLf)

            If left <> -1 Then
                strHTML.Append("<span style='left:" & left & "; top:" & top & "; position:absolute;'>" & vbCrLf)
            End If

            ' The span's width or height, depending on orientation, sets the slider's length in
            ' pixels.
            strHTML.Append("<span " & buildDefaultAttrs() & " style=" & IIf(Me.orientation = jqSliderOrientation.horizontal, "'width:", "'height:") & heightWidth & "px; display:inline-block;'>&nbsp&nbsp</span>" & vbCrLf)
            If left <> -1 Then
                strHTML.Append("</span>" & vbCrLf)
            End If

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' File upload button built on qq.FileUploaderBasic. The plugin posts files to page with the
    ''' params in values and reports progress in the span upload_progress. It hands the server's
    ''' JSON reply to handleResponse without decoding, so the server answers with the same key/value
    ''' array as for ordinary posts.
    ''' </summary>
    Public Class jqFileUploader
        Inherits jqBase

        ''' <summary>
        ''' Extra parameters sent with each upload; the constructor adds id.
        ''' </summary>
        Public values As New NameValueCollection

        ''' <summary>
        ''' Allowed extensions, with the same text as key and value.
        ''' </summary>
        Private extensions As New NameValueCollection

        ''' <summary>
        ''' Passed as the acceptFiles option when not empty.
        ''' </summary>
        Public acceptFiles As String = ""
        Public allowMultipleFiles As Boolean = False

        Public Sub New(ByVal p_name As String, ByVal p_page As String)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
            label = "Upload File"
            values.Add("id", id)
            className = "qq-upload-button"
        End Sub

        Public Sub AddExtension(ByVal ext As String)
            ' Adding the same extension twice makes its collection value the two joined with a
            ' comma, e.g. '*.png,*.png'.
            extensions.Add(ext, ext)
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append(vbCrLf & "<!-- jqFileUploader " & id & "-->" & vbCrLf)
            strHTML.Append("<script>" & vbCrLf)
            strHTML.Append("$(function() {" & vbCrLf)

            strHTML.Append("var uploader = new qq.FileUploaderBasic({" & vbCrLf)
            strHTML.Append("button: document.getElementById('" & id & "')," & vbCrLf)
            strHTML.Append("action:  '" & page & "'," & vbCrLf)
            strHTML.Append("label: '" & Me.label & "'," & vbCrLf)

            If Me.allowMultipleFiles Then
                strHTML.Append("multiple: true," & vbCrLf)
            Else
                strHTML.Append("multiple: false," & vbCrLf)
            End If

            If Me.acceptFiles <> "" Then
                strHTML.Append("acceptFiles: '" & acceptFiles & "'," & vbCrLf)
            End If

            strHTML.Append("allowedExtensions: [")
            Dim ext As String, first As Boolean = True, val As String
            For Each ext In extensions
                If Not first Then
                    strHTML.Append(",")
                End If
                ' Replace removes only a '*.' prefix, so '*.png' becomes 'png' while '.png' stays
                ' as it is.
                strHTML.Append("'" & extensions(ext).Replace("*.", "") & "'")
                first = False
            Next
            strHTML.Append("]," & vbCrLf)

            strHTML.Append("params: {" & vbCrLf)
            first = True
            For Each ext In values
                If Not first Then
                    strHTML.Append(",")
                End If
                val = values(ext)
                ' Parameter values are written unencoded inside quotes; the default entry gives
                ' id:'<id>'.
                strHTML.Append(ext & ":'" & val & "'")
                first = False
            Next
            strHTML.Append("}," & vbCrLf)

            strHTML.Append("debug: 'false'," & vbCrLf)
            strHTML.Append("onProgress: function(id, fileName, loaded, total) {" & vbCrLf)

            ' Sizes are converted from bytes to megabytes of 1,000,000 bytes. 2,500,000 loaded of
            ' 5,000,000 shows 'Total: 5 MB Complete: 3 MB', because Math.round rounds 2.5 up.
            strHTML.Append("if(total>0) { total=total/1000000; }")
            strHTML.Append("if(loaded>0) { loaded=loaded/1000000; }")
            strHTML.Append("var msg;")
            ' Once loaded equals total, the message switches to a wait note while the server
            ' handles the file.
            strHTML.Append("if(loaded == total) {")
            strHTML.Append("  msg=' Complete, Please Wait...'")
            strHTML.Append("}")
            strHTML.Append("else {")
            strHTML.Append("  msg=' Total: ' + Math.round(total) + ' MB Complete: ' + Math.round(loaded) + ' MB'")
            strHTML.Append("}")
            strHTML.Append("$('#upload_progress').html(msg);" & vbCrLf)

            strHTML.Append("}," & vbCrLf)
            strHTML.Append("onSubmit: function(id, fileName) {" & vbCrLf)
            strHTML.Append("$('#upload_progress').html('Uploading file, please wait...');" & vbCrLf)
            strHTML.Append("}," & vbCrLf)


            ' Clears the progress text and applies the server's reply.
            strHTML.Append("onComplete: function(id, fileName, responseJSON) {$('#upload_progress').html(''); handleResponse(responseJSON,'',false) }" & vbCrLf)

            strHTML.Append("});" & vbCrLf)
            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)
            strHTML.Append("<span " & Me.buildDefaultAttrs() & ">" & Me.label & vbCrLf)
            strHTML.Append("</span>" & vbCrLf)

            ' The progress span has a fixed id, so several uploaders on one page share it.
            strHTML.Append("<span id='upload_progress'></span>" & vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Server-side file chooser. A button opens a dialog with a fileTree view rooted at path and a
    ''' text box; clicking a file copies its path into the box. Submit posts
    ''' '&lt;id&gt;=&lt;path&gt;', after the form when submitForm is set.
    ''' </summary>
    Public Class jqLocalFileSelector
        Inherits jqBase

        Public submitForm As Boolean = True
        Public dialogCaption As String = "Select File"
        ''' <summary>
        ''' Root folder for the tree; Build normalizes it to forward slashes ending in '/'.
        ''' </summary>
        Public path As String = "\"
        Private extensions As New NameValueCollection
        Public modal As Boolean = False

        Public Sub New(ByVal p_name As String, _
                        ByVal p_page As String, _
                        ByVal p_submit_form As Boolean)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
            submitForm = p_submit_form
            label = "Edit"
        End Sub

        Public Sub AddExtension(ByVal ext As String)
            extensions.Add(ext, ext)
        End Sub


        Public Function Build() As String
            Dim strHTML As New StringBuilder
            Dim extensionList As New StringBuilder

            ' Adds a trailing slash and converts backslashes: the default '\' becomes '/', and
            ' 'media\music' becomes 'media/music/'.
            If path.EndsWith("\") = False And path.EndsWith("/") = False Then
                path = path & "/"
            End If

            path = clsJQuery.fixPath(path)

            Dim first As Boolean = True
            Dim strKey As String
            ' Extensions are joined with commas, e.g. '*.wav,*.mp3'; with none, '*.*' is used.
            For Each strKey In extensions
                If Not first Then
                    extensionList.Append(",")
                End If
                extensionList.Append(extensions(strKey))
                first = False
            Next
            If extensionList.ToString = "" Then
                extensionList.Append("*.*")
            End If


            strHTML.Append(vbCrLf & "<!-- jqLocalFileSelector " & id & "-->" & vbCrLf)
            strHTML.Append("<script>" & vbCrLf)
            strHTML.Append("var theForm;" & vbCrLf)
            strHTML.Append("$(function() {" & vbCrLf)

            ' fileTree requests folder listings from the URL '_files', and the chosen path goes
            ' into <id>_filepath.
            strHTML.Append("$('#" & id & "_files').fileTree({ext: '" & extensionList.ToString & "', root: '" & path.Replace("\", "/") & "',script: '_files'  }, function(file) {" & vbCrLf)
            strHTML.Append(" $('#" & id & "_filepath').val(file);" & vbCrLf)
            strHTML.Append(" });" & vbCrLf)

            strHTML.Append("$('#" & id & "').button();" & vbCrLf)

            strHTML.Append(" $('#" & id & "').on('click',function() {" & vbCrLf)
            strHTML.Append("   if($(this)[0].form != undefined) {" & vbCrLf)
            strHTML.Append("      theForm =$('#'+$(this)[0].form.id);" & vbCrLf)
            strHTML.Append("   }" & vbCrLf)
            strHTML.Append(" $('#" & id & "dialog').dialog(""open"");" & vbCrLf)
            strHTML.Append(" return(false);" & vbCrLf)
            strHTML.Append(" });" & vbCrLf)

            strHTML.Append("$('#" & id & "dialog').dialog({" & vbCrLf)
            strHTML.Append("width: 'auto'," & vbCrLf)
            strHTML.Append("height: 'auto'," & vbCrLf)
            strHTML.Append("autoOpen: false," & vbCrLf)
            If Me.modal Then
                strHTML.Append("modal: true," & vbCrLf)
            Else
                strHTML.Append("modal: false," & vbCrLf)
            End If
            strHTML.Append("resizable: false," & vbCrLf)
            strHTML.Append(" close: function() {" & vbCrLf)
            strHTML.Append("}," & vbCrLf)
            strHTML.Append(" buttons: {" & vbCrLf)
            strHTML.Append(" ""Cancel"":function() {" & vbCrLf)
            strHTML.Append("   $(this).dialog('close');" & vbCrLf)
            strHTML.Append("   return false;" & vbCrLf)
            strHTML.Append("   }," & vbCrLf)

            strHTML.Append(" ""Submit"": function() {" & vbCrLf)
            strHTML.Append("   var theText=$('#" & id & "_filepath').val();" & vbCrLf)
            strHTML.Append("   var theID='" & id & "='+theText;" & vbCrLf)
            If submitForm Then
                strHTML.Append("   var theData = '';" & vbCrLf)
                ' Without a captured form the user is alerted, and only '<id>=<path>' is posted.
                strHTML.Append("   if(theForm==undefined) {" & vbCrLf)
                strHTML.Append("     alert('No Form!');" & vbCrLf)
                strHTML.Append("   } else {" & vbCrLf)
                strHTML.Append("     theData = theForm.serialize();" & vbCrLf)
                strHTML.Append("   }" & vbCrLf)
                ' theID is appended with '&' only when the form produced fields.
                strHTML.Append("   if(theData=='') {" & vbCrLf)
                strHTML.Append("     theData=theID;" & vbCrLf)
                strHTML.Append("   }" & vbCrLf)
                strHTML.Append("   else {" & vbCrLf)
                strHTML.Append("     theData = theData+'&'+theID;" & vbCrLf)
                strHTML.Append("   }" & vbCrLf)
            Else
                strHTML.Append("   var theData=theID;" & vbCrLf)
            End If

            strHTML.Append("   commonAjaxPost(theData,'" & page & "');" & vbCrLf)
            strHTML.Append("   $(this).dialog('close');" & vbCrLf)
            strHTML.Append("   return false;" & vbCrLf)
            strHTML.Append("   }" & vbCrLf)
            strHTML.Append("  }" & vbCrLf)

            strHTML.Append("});" & vbCrLf)

            strHTML.Append("});" & vbCrLf)

            strHTML.Append("</script>" & vbCrLf)
            strHTML.Append("<div id='" & Me.id & "dialog' title='" & Me.dialogCaption & "'>" & vbCrLf)

            ' For a hidden control only the button is hidden, with the caller's style added.
            Dim strStyle As String = ""
            If Not visible Then
                strStyle = " style='display: none; " & Me.style & "'"
            End If
            ' The path box starts with the root path and is posted under the name 'path' when its
            ' form is serialized.
            strHTML.Append("<input class='filetreetextbox' id='" & id & "_filepath' name='path' value='" & path & "'>")
            strHTML.Append("<br>")
            strHTML.Append(PageBuilderAndMenu.clsPageBuilder.DivStart(Me.id & "_files", "class='filetreeview'"))

            strHTML.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd)

            strHTML.Append("</div>" & vbCrLf)
            strHTML.Append("<button " & IIf(Me.toolTip = "", "", "title='" & HttpUtility.HtmlEncode(Me.toolTip) & "'") & " id='" & id & "'" & strStyle & ">" & label & "</button>")

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Button that opens an overlay panel through the overlay plugin; the panel div holds
    ''' overlayHTML. A modal overlay adds a light mask and ignores clicks outside the panel.
    ''' </summary>
    Public Class jqOverlay
        Inherits jqBase

        Private modal As Boolean
        ''' <summary>
        ''' Raw HTML placed inside the overlay's contentWrap div.
        ''' </summary>
        Public overlayHTML As String

        ''' <summary>
        ''' Empty means the built-in 'overlay_default' class, whose rules are written out with the
        ''' control.
        ''' </summary>
        Private overlay_class As String

        Public Sub New(ByVal p_name As String, _
                       ByVal p_page As String, _
                       ByVal p_modal As Boolean, _
                       ByVal p_overlay_class As String)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
            modal = p_modal
            overlay_class = p_overlay_class
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append(vbCrLf & "<!-- jqOverlay " & id & "-->" & vbCrLf)
            strHTML.Append("<script>" & vbCrLf)
            strHTML.Append("$(document).ready(function() {" & vbCrLf)

            strHTML.Append("$('#" & id & "_button').button();" & vbCrLf)

            ' The plugin is attached to the button, whose rel attribute names the overlay div.
            strHTML.Append("$('#" & id & "_button').overlay({" & vbCrLf)
            If modal Then
                strHTML.Append("mask: {" & vbCrLf)
                strHTML.Append("color:  '#ebecff'," & vbCrLf)
                strHTML.Append("loadSpeed: 200," & vbCrLf)
                strHTML.Append("opacity: 0.9" & vbCrLf)
                strHTML.Append("}," & vbCrLf)
                strHTML.Append(" closeOnClick: false" & vbCrLf)
            Else
            End If
            strHTML.Append(" });" & vbCrLf)
            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)

            ' The default class's style block is written each time this branch runs, including the
            ' close button image and position.
            If overlay_class = "" Then
                overlay_class = "overlay_default"
                strHTML.Append("<style>" & vbCrLf)
                strHTML.Append(".overlay_default {" & vbCrLf)
                strHTML.Append("display:none;" & vbCrLf)
                strHTML.Append("z-index:1000;" & vbCrLf)
                strHTML.Append("background-color:#cccccc;" & vbCrLf)
                strHTML.Append("width:675px;" & vbCrLf)
                strHTML.Append("min-height:200px;" & vbCrLf)
                strHTML.Append("border:3px solid #666;" & vbCrLf)
                strHTML.Append("-moz-box-shadow:0 0 90px 5px #000;" & vbCrLf)
                strHTML.Append("-webkit-box-shadow: 0 0 90px #000;" & vbCrLf)
                strHTML.Append("}" & vbCrLf)
                'closeButton
                strHTML.Append(".overlay_default .close {" & vbCrLf)
                strHTML.Append("background-image:url(/images/HomeSeer/ui/overlay/close.png);" & vbCrLf)
                strHTML.Append("position:absolute;" & vbCrLf)
                strHTML.Append("right:-15px;" & vbCrLf)
                strHTML.Append("top:-15px;" & vbCrLf)
                strHTML.Append("cursor:pointer;" & vbCrLf)
                strHTML.Append("height:35px;" & vbCrLf)
                strHTML.Append("width:35px;" & vbCrLf)
                strHTML.Append("}" & vbCrLf)
                strHTML.Append("</style>" & vbCrLf)
            End If

            ' rel='#<id>_overlay' ties the button to the div written below.
            strHTML.Append("<button " & IIf(Me.toolTip = "", "", "title='" & HttpUtility.HtmlEncode(Me.toolTip) & "'") & " id=" & id & "_button " & " rel='#" & id & "_overlay'>")
            strHTML.Append(label)
            strHTML.Append("</button>")

            strHTML.Append("<div class='" & overlay_class & "' id='" & id & "_overlay'>" & vbCrLf)
            strHTML.Append("<div class='contentWrap'>" & vbCrLf)
            strHTML.Append(Me.overlayHTML)

            strHTML.Append("</div>" & vbCrLf)
            strHTML.Append("</div>" & vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Help icon: an image whose title is the encoded text, inside a span with id. Only when id or
    ''' tipClass differs from 'tooltip' does it also write a script that applies enableToolTip to
    ''' titled images inside that span.
    ''' </summary>
    Public Class jqToolTip
        Inherits jqBase

        ''' <summary>
        ''' Buffer reused across calls; build clears it first.
        ''' </summary>
        Private stb As New StringBuilder
        Public tipClass As String = "tooltip"
        Public image As String = "images/HomeSeer/ui/help.png"

        ''' <summary>
        ''' The text is HTML-encoded once here and written into the title as stored.
        ''' </summary>
        Public Sub New(ByVal p_text As String)
            id = "tooltip"
            If p_text Is Nothing Then p_text = ""
            toolTip = HttpUtility.HtmlEncode(p_text)
        End Sub

        Public Function build() As String
            stb.Length = 0
            ' With both defaults in place, no script is written.
            If Me.tipClass <> "tooltip" Or Me.id <> "tooltip" Then
                stb.Append("<script>" + vbCrLf)
                stb.Append("$(function() {" + vbCrLf)
                stb.Append("enableToolTip('#" & Me.id & " img[title]','" & Me.tipClass & "');")
                stb.Append(" });" + vbCrLf)
                stb.Append("</script>" + vbCrLf)
            End If

            ' An empty image writes the span without an img element.
            If Me.image <> "" Then
                stb.Append("<span id='" & Me.id & "'><img src='" & Me.image & "' title='" & Me.toolTip & "' /></span>")
            Else
                stb.Append("<span id='" & Me.id & "'><title='" & Me.toolTip & "' /></span>")
            End If
            Return (stb.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Progress bar: a div with the given id, without suffix, initialized by jQuery UI. Later
    ''' values can arrive through a 'progressbar' PROP_ reply.
    ''' </summary>
    Public Class jqProgressBar
        Inherits jqBase

        Public value As Integer = 0

        Public Sub New(ByVal p_name As String, ByVal p_initial_value As Integer)
            id = p_name
            value = p_initial_value
            ' The default width of 50 goes into the div's width attribute.
            width = 50
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append("<script>" + vbCrLf)
            strHTML.Append("$(function() {" + vbCrLf)
            strHTML.Append("$( '#" & id & "' ).progressbar({ value: " & value & " });" + vbCrLf)
            strHTML.Append(" });" + vbCrLf)
            strHTML.Append("</script>" + vbCrLf)

            strHTML.Append("<div " & buildDefaultAttrs() & "></div>" + vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' One tab for jqTabs: its title, HTML content and optional pane id.
    ''' </summary>
    Public Class Tab

        Public Sub New()
            tabTitle = ""
            tabContent = ""
            tabDIVID = ""
        End Sub

        Public tabTitle As String
        Public tabContent As String
        Public tabDIVID As String
    End Class

    ''' <summary>
    ''' Tab strip using a tabs plugin: a ul of titles followed by a panes div with one child per
    ''' tab, in the same order. defaultTab picks the initial pane by id, and postOnTabClick posts
    ''' '&lt;id&gt;=&lt;pane id&gt;&amp;id=&lt;pane id&gt;' on each tab click.
    ''' </summary>
    Public Class jqTabs
        Inherits jqBase

        Public tabs As New List(Of Tab)
        Public defaultTab As String = ""
        ''' <summary>
        ''' Off by default, in which case tabs switch only in the browser.
        ''' </summary>
        Public postOnTabClick As Boolean = False
        Public panesClass As String = "panes"
        ''' <summary>
        ''' CSS class put on every title link.
        ''' </summary>
        Public titleWidthClass As String = "m"


        Public Sub New(ByVal p_name As String, ByVal p_page As String)
            MyBase.id = p_name
            MyBase.page = p_page
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder
            Dim index As Integer
            Dim cnt As Integer
            Dim t As Tab

            ' Spaces in pane ids become underscores, which changes the Tab objects themselves. The
            ' initial index is that of the last tab whose id equals defaultTab, ignoring case;
            ' with no match it stays 0. defaultTab is not converted, so a pane 'Net Config' needs
            ' defaultTab 'net_config'.
            For Each t In tabs
                t.tabDIVID = t.tabDIVID.Replace(" ", "_")
                If t.tabDIVID.ToLower = Me.defaultTab.ToLower Then
                    index = cnt
                End If
                cnt += 1
            Next

            strHTML.Append(vbCrLf & "<!-- jqTabs " & Me.id & "-->" & vbCrLf)
            strHTML.Append("<script>" & vbCrLf)
            strHTML.Append("$(function() {" & vbCrLf)

            ' The plugin pairs the ul with the div children of <id>_panes and starts at index.
            strHTML.Append("$('#" & id & "').tabs('#" & id & "_panes > div',{initialIndex:" & index.ToString & "});" & vbCrLf)

            If Me.postOnTabClick Then
                strHTML.Append("var api = $('#" & id & "').data('tabs');" & vbCrLf)
                strHTML.Append("api.onClick(function(index) {" & vbCrLf)
                strHTML.Append("var pane = api.getCurrentPane();" & vbCrLf)
                strHTML.Append("var tabid = pane[0].id;" & vbCrLf)
                ' The pane's id is sent as both the value and the id field; a pane without an id
                ' posts an empty one.
                strHTML.Append(" var theData='" + id + "='+tabid+'&id='+tabid;" + vbCrLf)
                strHTML.Append(" commonAjaxPost(theData,'" + page + "');" + vbCrLf)
                strHTML.Append(" });" & vbCrLf)
            End If

            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)

            strHTML.Append("<ul class='tabs' id='" & id & "'>" & vbCrLf)

            For Each t In tabs
                ' Titles longer than 14 characters also get a title attribute that shows the whole
                ' text on hover; titles are written unencoded.
                If t.tabTitle.Length > 14 Then
                    strHTML.Append("<li title='" & t.tabTitle & "'><a href='#' class='" & Me.titleWidthClass & "' >" & t.tabTitle & "</a></li>" & vbCrLf)

                Else
                    strHTML.Append("<li><a href='#' class='" & Me.titleWidthClass & "'>" & t.tabTitle & "</a></li>" & vbCrLf)
                End If
            Next
            strHTML.Append("</ul>" & vbCrLf)

            strHTML.Append("<div class='" & Me.panesClass & "' id='" & id & "_panes'>" & vbCrLf)
            cnt = 0
            For Each t In tabs
                ' A pane with no id is written without an id attribute.
                If t.tabDIVID = "" Then
                    strHTML.Append("<div>" & vbCrLf)
                Else
                    strHTML.Append("<div id='" & t.tabDIVID & "'>" & vbCrLf)
                End If
                strHTML.Append(t.tabContent & vbCrLf)
                strHTML.Append("</div>" & vbCrLf)
                cnt += 1
            Next
            strHTML.Append("</div>" & vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Scrollable content region: a div with class scroll-pane wrapping content, preceded by a
    ''' script block whose ready function is empty.
    ''' </summary>
    Public Class jqScrollingRegion
        Inherits jqBase

        Public content As String = ""

        Public Sub New(ByVal p_name As String)

            id = p_name
            className = "scroll-pane"
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append(vbCrLf & "<!-- jqScrollingRegion " & Me.id & "-->" & vbCrLf)

            strHTML.Append("<script>" & vbCrLf)
            strHTML.Append("$(function() {" & vbCrLf)
            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)

            strHTML.Append("<div " & buildDefaultAttrs() & ">" & vbCrLf)
            strHTML.Append(Me.content)
            strHTML.Append("</div>" & vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' List of plain strings shown with a JSListBox widget. Clicking an item posts
    ''' 'id=&lt;id&gt;&amp;&lt;name&gt;=&lt;text&gt;', and double-clicking adds '&amp;click=double';
    ''' each runs its optional caller script first.
    ''' </summary>
    Public Class jqListBox
        Inherits jqBase

        Public items As New List(Of String)
        ''' <summary>
        ''' The item whose raw text equals this starts selected.
        ''' </summary>
        Public SelectedValue As String = ""

        Public functionToCallOnClick As String = ""
        Public functionToCallOnDoubleClick As String = ""

        Public Sub New(ByVal p_name As String, ByVal p_page As String)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append(vbCrLf & "<!-- jqListBox " & id & "-->" & vbCrLf)

            strHTML.Append("<script type='text/javascript'>" & vbCrLf)
            strHTML.Append("$(function() {" & vbCrLf)
            ' The widget object is stored on window under the control id, so the id must be a
            ' valid script identifier.
            strHTML.Append("  window." & id & " = new JSListBox({'containerSelector':'" & id & "'});" & vbCrLf)

            ' The item class is named after the id, so several list boxes on a page get separate
            ' classes.
            strHTML.Append("MyListBoxItem" & id & " = JSListBox.Item.extend({" & vbCrLf)
            strHTML.Append("text: """"," & vbCrLf)
            strHTML.Append("id: """"," & vbCrLf)
            strHTML.Append("name: """"," & vbCrLf)
            strHTML.Append("init: function(text,id,name) {" & vbCrLf)
            strHTML.Append(vbTab & "this.text = text;" & vbCrLf)
            strHTML.Append("    this.id = id;" & vbCrLf)
            strHTML.Append("    this.name = name;" & vbCrLf)
            strHTML.Append("}," & vbCrLf)
            strHTML.Append("render: function() {" & vbCrLf)
            ' render output is inserted as markup, which is why item text is HTML-encoded below.
            strHTML.Append("var r='<a href=>' + this.text + '</a>';" & vbCrLf)
            strHTML.Append("return(r);" & vbCrLf)
            strHTML.Append("}," & vbCrLf)
            strHTML.Append("onClick: function() {" & vbCrLf)
            strHTML.Append("console.log('single click');" & vbCrLf)

            If Not String.IsNullOrEmpty(functionToCallOnClick.Trim) Then
                strHTML.Append(functionToCallOnClick & vbCrLf)
            End If
            ' The text is URL-encoded in the post.
            strHTML.Append("    var theData='id='+this.id+'&'+this.name+'='+encodeURIComponent(this.text)" & vbCrLf)
            strHTML.Append("    commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)

            strHTML.Append("}," & vbCrLf)
            strHTML.Append("onDblClick: function() {" & vbCrLf)
            If Not String.IsNullOrEmpty(functionToCallOnDoubleClick.Trim) Then
                strHTML.Append(functionToCallOnDoubleClick & vbCrLf)
            End If
            strHTML.Append("    var theData='id='+this.id+'&'+this.name+'='+encodeURIComponent(this.text)+'&'+'click=double'" & vbCrLf)
            strHTML.Append("    commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
            strHTML.Append("}" & vbCrLf)
            strHTML.Append("});" & vbCrLf)

            strHTML.Append("var allItems = [];" & vbCrLf)
            For Each strText As String In items
                Dim strRaw As String = strText
                ' Apostrophes are escaped for the single-quoted script literal, then the text is
                ' HTML-encoded because render inserts it as markup.
                strText = Replace(strText, "'", "\'")
                strText = HttpUtility.HtmlEncode(strText)
                strHTML.Append("var lbi=new MyListBoxItem" & id & "('" & strText & "','" & id & "','" & name & "');" & vbCrLf)
                strHTML.Append("allItems.push(lbi);" & vbCrLf)
                ' Compared with the raw text, before escaping and encoding.
                If Me.SelectedValue = strRaw Then
                    strHTML.Append("window." & id & ".setSelectedItem(lbi);" & vbCrLf)
                End If
            Next

            ' Items are added in list order after any selection has been recorded.
            strHTML.Append("window." & id & ".addItems(allItems);" & vbCrLf)

            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)

            ' Empty container div that the widget fills.
            strHTML.Append("<div " & buildDefaultAttrs() & "></div>" & vbCrLf)

            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Like jqListBox, but items are name/value pairs and the value is posted instead of the text.
    ''' Single-click posts can include the form, and single and double clicks can be told apart.
    ''' </summary>
    Public Class jqListBoxEx
        Inherits jqBase

        Public items As New List(Of Pair)
        ''' <summary>
        ''' Zero-based and defaulting to 0; AddItem with selected set moves it to that item.
        ''' </summary>
        Public selectedItemIndex As Integer

        Public functionToCallOnClick As String = ""
        Public functionToCallOnDoubleClick As String = ""

        ''' <summary>
        ''' Delays the single-click post by WaitTime milliseconds; a double-click within that time
        ''' cancels it, so a double-click sends only the double-click data.
        ''' </summary>
        Public UseBothClickEvents As Boolean
        Public WaitTime As Integer = 250
        ''' <summary>
        ''' Single-click posts include the serialized form first; double-click posts never do.
        ''' </summary>
        Public submitForm As Boolean = True

        Public Sub New(ByVal p_name As String, ByVal p_page As String)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
            ' Default size of 200 by 100 pixels, used by the style block in Build.
            width = 200
            height = 100
        End Sub

        Public Sub AddItem(ByVal p_name As String, ByVal p_value As String, ByVal p_selected As Boolean)
            Dim nP As New Pair
            nP.Name = p_name
            nP.Value = p_value

            items.Add(nP)
            If p_selected Then
                selectedItemIndex = items.Count - 1
            End If
        End Sub

        Public Function Build() As String
            Dim strHTML As New StringBuilder

            strHTML.Append(vbCrLf & "<!-- jqListBox " & id & "-->" & vbCrLf)

            strHTML.Append("<script type='text/javascript'>" & vbCrLf)
            If UseBothClickEvents Then
                ' One timer variable shared by every jqListBoxEx on the page that uses this
                ' option.
                strHTML.Append("var clicktimer;" & vbCrLf)
            End If
            strHTML.Append("$(function() {" & vbCrLf)
            strHTML.Append("  window." & id & " = new JSListBox({'containerSelector':'" & id & "'});" & vbCrLf)

            strHTML.Append("MyListBoxItem" & id & " = JSListBox.Item.extend({" & vbCrLf)
            strHTML.Append("text: """"," & vbCrLf)
            strHTML.Append("id: """"," & vbCrLf)
            strHTML.Append("name: """"," & vbCrLf)
            strHTML.Append("value: """"," & vbCrLf)
            strHTML.Append("init: function(text,id,name,value) {" & vbCrLf)
            strHTML.Append(vbTab & "this.text = text;" & vbCrLf)
            strHTML.Append("    this.id = id;" & vbCrLf)
            strHTML.Append("    this.name = name;" & vbCrLf)
            strHTML.Append("    this.value = value;" & vbCrLf)
            strHTML.Append("}," & vbCrLf)
            strHTML.Append("render: function() {" & vbCrLf)
            strHTML.Append("var r='<a href=>' + this.text + '</a>';" & vbCrLf)
            strHTML.Append("return(r);" & vbCrLf)
            strHTML.Append("}," & vbCrLf)
            strHTML.Append("onClick: function() {" & vbCrLf)
            strHTML.Append("var $this = $(this);" & vbCrLf)
            If UseBothClickEvents Then
                strHTML.Append("     if (clicktimer) clearTimeout(clicktimer);" & vbCrLf)
                ' $.proxy keeps this bound to the item inside the timeout, so this.id, this.name
                ' and this.value still resolve.
                strHTML.Append("     clicktimer = setTimeout($.proxy(function() {" & vbCrLf)
            End If
            If Not String.IsNullOrEmpty(functionToCallOnClick.Trim) Then
                strHTML.Append(functionToCallOnClick & vbCrLf)
            End If
            If Me.submitForm Then
                strHTML.Append("   var formid = $('#" & id & "').closest('form').attr('id');" & vbCrLf)
                strHTML.Append("   var theform =$('#'+formid);" & vbCrLf)
                strHTML.Append("   var theData = theform.serialize();" & vbCrLf)
                strHTML.Append("   theData = theData+'&id='+this.id+'&'+this.name+'='+this.value" & vbCrLf)
            Else
                ' The value is posted raw, without URL encoding.
                strHTML.Append("    var theData='id='+this.id+'&'+this.name+'='+this.value" & vbCrLf)
            End If
            strHTML.Append("    commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
            If UseBothClickEvents Then
                strHTML.Append("}, this), " & WaitTime.ToString & ");" & vbCrLf)
            End If

            strHTML.Append("}," & vbCrLf) 'onclick
            strHTML.Append("onDblClick: function() {" & vbCrLf)
            If UseBothClickEvents Then
                strHTML.Append("    clearTimeout(clicktimer);" & vbCrLf)
            End If
            If Not String.IsNullOrEmpty(functionToCallOnDoubleClick.Trim) Then
                strHTML.Append(functionToCallOnDoubleClick & vbCrLf)
            End If
            ' Double-click data: 'id=<id>&<name>=<value>&click=double'.
            strHTML.Append("    var theData='id='+this.id+'&'+this.name+'='+this.value+'&'+'click=double'" & vbCrLf)
            strHTML.Append("    commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
            strHTML.Append("}" & vbCrLf)
            strHTML.Append("});" & vbCrLf)

            strHTML.Append("var allItems = [];" & vbCrLf)
            Dim i As Integer = 0
            For Each p As Pair In items
                Dim strName As String = ""
                strName = HttpUtility.HtmlEncode(p.Name)
                ' Names and values are HTML-encoded before going into single-quoted literals.
                strHTML.Append("var lbi=new MyListBoxItem" & id & "('" & strName & "','" & id & "','" & name & "','" & HttpUtility.HtmlEncode(p.Value) & "');" & vbCrLf)
                strHTML.Append("allItems.push(lbi);" & vbCrLf)
                ' Only the item at selectedItemIndex is marked selected; an index outside the list
                ' marks none.
                If i = Me.selectedItemIndex Then
                    strHTML.Append("window." & id & ".setSelectedItem(lbi);" & vbCrLf)
                End If
                i += 1
            Next

            strHTML.Append("window." & id & ".addItems(allItems);" & vbCrLf)

            strHTML.Append("});" & vbCrLf)
            strHTML.Append("</script>" & vbCrLf)

            ' The style rule targets the class menuContainerJSListBox, not this control's id. With
            ' several list boxes on a page, the last emitted sizes apply to all of them.
            If height > 0 Or width > 0 Then
                strHTML.Append("<style type='text/css'>" & vbCrLf)
                strHTML.Append(".menuContainerJSListBox {  " & vbCrLf)
                If height > 0 Then strHTML.Append("height: " & height & "px; " & vbCrLf)
                If width > 0 Then strHTML.Append("width: " & width & "px; " & vbCrLf)
                strHTML.Append("overflow:auto;}" & vbCrLf)

                strHTML.Append("</style>" & vbCrLf)
            End If
            strHTML.Append("<div " & buildDefaultAttrs() & "></div>" & vbCrLf)


            Return (strHTML.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Name/value/selected entry used by jqMultiSelect; Name and Value hold HTML-encoded text.
    ''' </summary>
    Public Structure pairsel
        Dim Name As String
        Dim Value As String
        Dim Selected As Boolean
    End Structure

End Class
