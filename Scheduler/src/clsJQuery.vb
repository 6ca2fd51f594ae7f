Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes

<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class clsJQuery
    ''' <summary>
    ''' Suffix that most constructors append to the control name to form the element id, so the id
    ''' differs from the posted field name. jqTextBox compares its id against name &amp; ID_IDENT to
    ''' tell whether the caller changed the id after construction, and jqMultiSelect relies on the
    ''' id/name split to pair its plugin select with a hidden input.
    ''' </summary>
    Public Const ID_IDENT As String = "_ID598385"

    ''' <summary>
    ''' Returns a single script block that defines the client functions every control calls:
    ''' commonAjaxPost, handleResponse, makeDraggable, makeResizable, positionDialog, enableToolTip,
    ''' onUiDialogOpen and onUiDialogClose. It also declares the page-wide globals returnTrue,
    ''' timerdelay and delayid. Emit it once per page, ahead of any control markup, because control
    ''' scripts refer to these names as soon as their ready handlers run.
    ''' </summary>
    Public Shared Function AddCommonJavaScript() As String
        Dim sb As New System.Text.StringBuilder

        sb.Append("<script>" & vbCrLf)

        sb.Append("$(document).ready(function() {" & vbCrLf)
        ' Removes any blockUI overlay as soon as every outstanding jQuery request has finished.
        ' This is what dismisses the wait messages shown by AddDialog with useBlockUI and by
        ' jqBlockUI, so neither of them needs an explicit unblock call.
        sb.Append("$(document).ajaxStop($.unblockUI); " & vbCrLf)
        sb.Append("$('.slidingDivHeader').addClass( ""ui-corner-all"" );" & vbCrLf)
        sb.Append("$('.slidingDiv').addClass( ""ui-corner-all"" );" & vbCrLf)
        sb.Append("});" & vbCrLf)

        ' Used by jqContainer in edit mode. An empty parentID lets the element move anywhere on
        ' the page; otherwise dragging is confined to that parent. When a drag ends it posts
        ' action=container_drag with the element id and its new left and top in pixels. The grid
        ' argument is a script array literal, e.g. [10, 10] makes the element move in 10-pixel
        ' steps.
        sb.Append("function makeDraggable(id,parentID,page,grid) {" & vbCrLf)
        sb.Append(" if(parentID=='') {" & vbCrLf)
        sb.Append("  $( '#'+id ).draggable({ grid: grid,stop: function(event, ui) {" & vbCrLf)
        sb.Append("    theData='action=container_drag'+'&id='+ui.helper[0].id+'&left='+ui.position.left+'&top='+ui.position.top;" & vbCrLf)
        sb.Append("    commonAjaxPost(theData,page);" & vbCrLf)
        sb.Append("  }});" & vbCrLf)
        sb.Append(" }" & vbCrLf)
        sb.Append(" else {" & vbCrLf)
        sb.Append("  $( '#'+id ).draggable({ containment:'#'+parentID,grid: grid,stop: function(event, ui) {" & vbCrLf)
        sb.Append("    theData='action=container_drag'+'&id='+ui.helper[0].id+'&left='+ui.position.left+'&top='+ui.position.top;" & vbCrLf)
        sb.Append("    commonAjaxPost(theData,page);" & vbCrLf)
        sb.Append("  }});" & vbCrLf)
        sb.Append(" }" & vbCrLf)
        sb.Append("}" & vbCrLf)

        ' When a resize ends, posts action=container_resize with the id, new width, height, top
        ' and left, so the server can store both size and position. Handles sit on the north,
        ' east, south and west edges and the south-east corner, resizing snaps to single pixels,
        ' and keep_aspect_ratio true locks the proportions.
        sb.Append("function makeResizable(id,page,keep_aspect_ratio) {" & vbCrLf)
        sb.Append(" $( '#'+id ).resizable({aspectRatio: keep_aspect_ratio,grid: [1, 1],handles: 'n, e, s, w, se',stop: function(event, ui) {" & vbCrLf)
        sb.Append("   theData='action=container_resize'+'&id='+ui.element[0].id+'&width='+ui.size.width+'&height='+ui.size.height+'&top='+ui.position.top+'&left='+ui.position.left;" & vbCrLf)
        sb.Append("   commonAjaxPost(theData,page);" & vbCrLf)
        sb.Append(" }});" & vbCrLf)
        sb.Append("}" & vbCrLf)

        ' returnTrue is cleared by jqButton and jqRadioButton click handlers before they post and
        ' is set by a 'refresh' reply. timerdelay and delayid let a 'timerdelay' command in one
        ' reply control a 'delayhide' command in the same or a later reply.
        sb.Append("var returnTrue = false" & vbCrLf)
        sb.Append("var timerdelay" & vbCrLf)
        sb.Append("var delayid" & vbCrLf)

        ' Single entry point for posting. postData must already be a URL-encoded query string; it
        ' is sent asynchronously as the body of a POST to '/'+page, so page is a path relative to
        ' the site root. A failed request shows a refresh notice and empties div#contentdiv; a
        ' successful one passes the raw text to handleResponse with decode set, so parsing happens
        ' there.
        sb.Append("function commonAjaxPost(postData,page) {" & vbCrLf)
        sb.Append(" $.ajax({" & vbCrLf)
        sb.Append("  type: ""POST""," & vbCrLf)
        sb.Append("  async: true," & vbCrLf)
        sb.Append("  url: '/'+page," & vbCrLf)
        sb.Append("  data: postData," & vbCrLf)
        sb.Append("  error: function() {" & vbCrLf)
        sb.Append("      $('div#errormessage').html('Page is refreshing...');" & vbCrLf)
        sb.Append("      $('div#contentdiv').html('');" & vbCrLf)
        sb.Append("  }," & vbCrLf)
        sb.Append("  beforeSend: function() {" & vbCrLf)
        sb.Append("  }," & vbCrLf)
        sb.Append("  success: function(response) { handleResponse(response,postData,true);}" & vbCrLf)
        sb.Append(" });" & vbCrLf)
        sb.Append("}" & vbCrLf)


        ' Expects the reply to evaluate to a flat array of alternating keys and values, e.g.
        ' ['PAGE_popmessage','Saved','status_div','<b>ok</b>'], and walks it two entries at a
        ' time. Keys starting with PAGE_ are page commands, keys starting with PROP_ target the
        ' element whose id follows the prefix, and any other key is an element id whose contents
        ' are replaced by the paired value.
        sb.Append("function handleResponse(response,postData,decode) {" & vbCrLf)
        sb.Append("   $('div#errormessage').html('');" & vbCrLf)
        sb.Append("   var sResponse;" & vbCrLf)
        sb.Append("   var id;" & vbCrLf)
        sb.Append("   try {" & vbCrLf)
        ' decode is false when the caller already holds a parsed object, as the file uploader's
        ' onComplete does. A reply that cannot be evaluated becomes an empty string, whose length
        ' of 0 skips the command loop entirely. The error banner is still cleared first in that
        ' case.
        sb.Append("    if(decode)" & vbCrLf)
        sb.Append("     sResponse = eval('(' + response + ')');" & vbCrLf)
        sb.Append("    else" & vbCrLf)
        sb.Append("     sResponse=response;" & vbCrLf)
        sb.Append("   } catch(err) {sResponse='';}" & vbCrLf)
        ' Recovers the id field from the posted query string so that 'opendialog' can place the
        ' dialog next to the element that triggered the request. If there is no id field, id stays
        ' undefined and the positioning attempt fails inside its own try block.
        sb.Append("   var nvPairs = postData.split('&');" & vbCrLf)
        sb.Append("   for (i = 0; i < nvPairs.length; i++)" & vbCrLf)
        sb.Append("   {" & vbCrLf)
        sb.Append("   var nvPair = nvPairs[i].split('=');" & vbCrLf)
        sb.Append("   var name = nvPair[0];" & vbCrLf)
        sb.Append("   var value = nvPair[1];" & vbCrLf)
        sb.Append("   if(name=='id') id=value;" & vbCrLf)
        sb.Append("   }" & vbCrLf)
        sb.Append("   for(i=0; i<sResponse.length; i+=2)" & vbCrLf)
        sb.Append("    {" & vbCrLf)
        ' Null keys are skipped, so the server may leave gaps in the pair array.
        sb.Append("     if(sResponse[i]==null) continue;" & vbCrLf)
        sb.Append("     if(sResponse[i].substr(0,5) == 'PAGE_') {" & vbCrLf)
        sb.Append("      var pageCmd=sResponse[i].substr(5);" & vbCrLf)
        sb.Append("      switch(pageCmd.toLowerCase()) {" & vbCrLf)
        ' executefunction evaluates the paired value as script. The three timer commands call
        ' global functions of those names and ignore the paired value.
        sb.Append("       case 'executefunction':" & vbCrLf)
        sb.Append("           eval(sResponse[i+1]);" & vbCrLf)
        sb.Append("           break;" & vbCrLf)
        sb.Append("       case 'stoptimer':" & vbCrLf)
        sb.Append("           stopTimer();" & vbCrLf)
        sb.Append("           break;" & vbCrLf)
        sb.Append("       case 'starttimer':" & vbCrLf)
        sb.Append("           startTimer();" & vbCrLf)
        sb.Append("           break;" & vbCrLf)
        sb.Append("       case 'starttimerrunonce':" & vbCrLf)
        sb.Append("           startTimerRunOnce();" & vbCrLf)
        sb.Append("           break;" & vbCrLf)
        ' jqSlidingTab defines global functions named <id>_open and <id>_close, so the paired
        ' value here is the tab id and the function is looked up on window by that name, e.g.
        ' value 'opts' calls window['opts_open'].
        sb.Append("       case 'slidingtabopen':" & vbCrLf)
        sb.Append("           var strFun = sResponse[i+1] + '_open';" & vbCrLf)
        sb.Append("           var fn = window[strFun];" & vbCrLf)
        sb.Append("           fn();" & vbCrLf)
        sb.Append("           break;" & vbCrLf)
        sb.Append("       case 'slidingtabclose':" & vbCrLf)
        sb.Append("           var strFun = sResponse[i+1] + '_close';" & vbCrLf)
        sb.Append("           var fn = window[strFun];" & vbCrLf)
        sb.Append("           fn();" & vbCrLf)
        sb.Append("           break;" & vbCrLf)
        sb.Append("       case 'popmessage':" & vbCrLf)
        sb.Append("           alert(sResponse[i+1]);" & vbCrLf)
        sb.Append("           break;" & vbCrLf)
        sb.Append("       case 'stopspinner':" & vbCrLf)
        sb.Append("          $('#'+sResponse[i+1]).data('spinner').stop();" & vbCrLf)
        sb.Append("          break;" & vbCrLf)
        ' Closes the dialog whose id is the value after timerdelay milliseconds, so a 'timerdelay'
        ' pair has to arrive earlier in this reply or in an earlier one. delayid is a single
        ' global, so a later delayhide replaces the target that the pending close will act on.
        sb.Append("       case 'delayhide':" & vbCrLf)
        sb.Append("         delayid = sResponse[i+1];" & vbCrLf)
        sb.Append("         $('#'+delayid).oneTime(timerdelay, function() {" & vbCrLf)
        sb.Append("          $('#'+delayid).dialog('close');" & vbCrLf)
        sb.Append("         });" & vbCrLf)
        sb.Append("         break;" & vbCrLf)
        sb.Append("       case 'canceltimer':" & vbCrLf)
        sb.Append("         $('#'+sResponse[i+1]).stopTime();" & vbCrLf)
        sb.Append("         break;" & vbCrLf)
        ' The value is parsed as an integer; e.g. '3000' makes subsequent delayhide commands wait
        ' three seconds.
        sb.Append("       case 'timerdelay':" & vbCrLf)
        sb.Append("         timerdelay=parseInt(sResponse[i+1]);" & vbCrLf)
        sb.Append("         break;" & vbCrLf)
        sb.Append("       case 'closedialog':" & vbCrLf)
        sb.Append("         $('#'+sResponse[i+1]).dialog('close');" & vbCrLf)
        sb.Append("         break;" & vbCrLf)
        ' Moves the dialog 20 pixels to the right of the triggering element's offset before
        ' opening it. Any failure there, such as no id in the post or a missing element, is
        ' swallowed, and the dialog opens at its current position.
        sb.Append("       case 'opendialog':" & vbCrLf)
        sb.Append("         try {" & vbCrLf)
        sb.Append("          var offset = $('#'+id).offset();" & vbCrLf)
        sb.Append("          $('#'+sResponse[i+1]).dialog( 'option', 'position', [offset.left+20,offset.top] );" & vbCrLf)
        sb.Append("         } catch(err) {}" & vbCrLf)
        sb.Append("         $('#'+sResponse[i+1]).dialog('open');" & vbCrLf)
        sb.Append("         break;" & vbCrLf)
        sb.Append("       case 'newpage':" & vbCrLf)
        sb.Append("         location.assign(sResponse[i+1]);" & vbCrLf)
        sb.Append("         break;" & vbCrLf)
        ' Only the value 'true', in any letter case, reloads the page. The shared returnTrue flag
        ' that jqButton handlers test is set before the reload.
        sb.Append("       case 'refresh':" & vbCrLf)
        sb.Append("        if(sResponse[i+1].toLowerCase() == 'true') {" & vbCrLf)
        sb.Append("         returnTrue = true;" & vbCrLf)
        sb.Append("         location.reload();" & vbCrLf)
        sb.Append("        }" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        sb.Append("      }" & vbCrLf)
        sb.Append("     }" & vbCrLf)
        ' The value is split on '=': allArray[0] is the property keyword, allArray[1] its argument
        ' and allArray[2] an optional third part. For key 'PROP_title1' with value
        ' 'setcss=color=red', element title1 gets the CSS color red. For button, propid and
        ' propclass the literal strings 'true' and 'false' in the third part become booleans.
        sb.Append("     else if(sResponse[i].substr(0,5) == 'PROP_') {" & vbCrLf)
        sb.Append("      var allParts = sResponse[i+1];" & vbCrLf)
        sb.Append("      var allArray = allParts.split('=');" & vbCrLf)
        sb.Append("      var property = allArray[0];" & vbCrLf)
        sb.Append("      var value = allArray[1];" & vbCrLf)
        sb.Append("      var valueint = parseInt(allArray[1]);" & vbCrLf)
        sb.Append("      var elementID=sResponse[i].substr(5);" & vbCrLf)
        sb.Append("      switch(property.toLowerCase()) {" & vbCrLf)
        sb.Append("       case 'button':" & vbCrLf)
        sb.Append("        if(allArray[2]=='false') allArray[2]=false;" & vbCrLf)
        sb.Append("        if(allArray[2]=='true') allArray[2]=true;" & vbCrLf)
        sb.Append("        $('#' + elementID).button('option',value,allArray[2]);" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        ' These two read the raw value after the keyword instead of the split parts, because
        ' inserted HTML may itself contain '='. 'prependdiv=' is 11 characters and 'appenddiv=' is
        ' 10, so each substr skips exactly the keyword and its equals sign.
        sb.Append("       case 'prependdiv':" & vbCrLf)
        sb.Append("        $('#' + elementID).prepend(allParts.substr(11));" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        sb.Append("       case 'appenddiv':" & vbCrLf)
        sb.Append("        $('#' + elementID).append(allParts.substr(10));" & vbCrLf)
        ' After appending, the element scrolls to its full scroll height over 500 ms, bringing the
        ' newly added content into view.
        sb.Append("        var height = $('#' + elementID).get(0).scrollHeight;" & vbCrLf)
        sb.Append("        $('#' + elementID).animate({" & vbCrLf)
        sb.Append("         scrollTop: height" & vbCrLf)
        sb.Append("        }, 500);" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        sb.Append("       case 'setcss':" & vbCrLf)
        sb.Append("        $('#' + elementID).css(value,allArray[2]);" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        sb.Append("       case 'addattr':" & vbCrLf)
        sb.Append("        $('#' + elementID).attr(value,allArray[2]);" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        sb.Append("       case 'removeattr':" & vbCrLf)
        sb.Append("        $('#' + elementID).removeAttr(value);" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        ' propid sets a DOM property on one element found by id, while propclass applies the same
        ' property to every element whose class equals the name after PROP_.
        sb.Append("       case 'propid':" & vbCrLf)
        sb.Append("        if(allArray[2]=='false') allArray[2]=false;" & vbCrLf)
        sb.Append("        if(allArray[2]=='true') allArray[2]=true;" & vbCrLf)
        sb.Append("        $('#' + elementID).prop(value, allArray[2]);" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        sb.Append("       case 'propclass':" & vbCrLf)
        sb.Append("        if(allArray[2]=='false') allArray[2]=false;" & vbCrLf)
        sb.Append("        if(allArray[2]=='true') allArray[2]=true;" & vbCrLf)
        sb.Append("        $('.' + elementID).prop(value, allArray[2]);" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        ' valueint is the parsed second part, e.g. 'progressbar=40' moves a jqProgressBar to 40.
        sb.Append("       case 'progressbar':" & vbCrLf)
        sb.Append("        $('#' + elementID).progressbar('option', 'value', valueint);" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        ' 'expand=0' hides the element's _content part and swaps its icon and _sel/_unsel labels
        ' to the closed state; any other value opens it. The ids match the markup jqSlidingTab
        ' produces, but this path only changes the display and posts nothing to the server.
        sb.Append("       case 'expand':" & vbCrLf)
        sb.Append("        var optionValue = allArray[1];" & vbCrLf)
        sb.Append("        if(optionValue=='0') {" & vbCrLf)
        sb.Append("         $('#' + elementID + '_content').hide();" & vbCrLf)
        sb.Append("         var divs = $('#' + elementID).find('div');" & vbCrLf)
        sb.Append("         $('#' + elementID + '_span').removeClass('ui-icon-circle-minus').addClass('ui-icon-circle-plus');" & vbCrLf)
        sb.Append("         $('#' + elementID + '_sel').hide();" & vbCrLf)
        sb.Append("         $('#' + elementID + '_unsel').show();" & vbCrLf)
        sb.Append("        }" & vbCrLf)
        sb.Append("        else {" & vbCrLf)
        sb.Append("         $('#' + elementID + '_content').show();" & vbCrLf)
        sb.Append("         var divs = $('#' + elementID).find('div');" & vbCrLf)
        sb.Append("         $('#' + elementID + '_span').removeClass('ui-icon-circle-plus').addClass('ui-icon-circle-minus');" & vbCrLf)
        sb.Append("         $('#' + elementID + '_sel').show();" & vbCrLf)
        sb.Append("         $('#' + elementID + '_unsel').hide();" & vbCrLf)
        sb.Append("        }" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        ' 'option' sets the accordion's animated option from the third part, turning 'false' into
        ' boolean false. 'activate' opens the accordion panel whose numeric index is in the second
        ' part, passing the string 'false' through unchanged.
        sb.Append("       case 'option':" & vbCrLf)
        sb.Append("        var optionValue = allArray[2];" & vbCrLf)
        sb.Append("        if(optionValue.toLowerCase()=='false') optionValue=false;" & vbCrLf)
        sb.Append("        $('#' + elementID).accordion('option', 'animated', optionValue);" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        sb.Append("       case 'activate':" & vbCrLf)
        sb.Append("        if(value.toLowerCase()!='false') value = parseInt(value);" & vbCrLf)
        sb.Append("        $('#' + elementID).accordion('activate', value);" & vbCrLf)
        sb.Append("        break;" & vbCrLf)
        sb.Append("      }" & vbCrLf)
        sb.Append("     }" & vbCrLf)
        ' Plain element update. Before the HTML is replaced, each element with class selector555
        ' (the dialogs jqSelector builds) whose id occurs anywhere in the new HTML has its dialog
        ' destroyed and is removed. jQuery UI moves dialog elements out of their original
        ' container, so otherwise a stale copy with the same id would remain.
        sb.Append("     else {" & vbCrLf)
        sb.Append("       var str = sResponse[i+1]" & vbCrLf)
        sb.Append("       $('.selector555').each(function(){" & vbCrLf)
        sb.Append("       var tmpID = this.id;" & vbCrLf)
        sb.Append("       if (str.indexOf(tmpID) >= 0)" & vbCrLf)
        sb.Append("       {" & vbCrLf)
        sb.Append("      $('#' + tmpID).dialog('destroy');" & vbCrLf)
        sb.Append("      $('#' + tmpID).remove();" & vbCrLf)
        sb.Append("       }" & vbCrLf)
        sb.Append("       });" & vbCrLf)
        sb.Append("      $('#' + sResponse[i]).empty();" & vbCrLf)
        sb.Append("      $('#' + sResponse[i]).html(sResponse[i+1]);" & vbCrLf)
        sb.Append("     }" & vbCrLf)
        sb.Append("    }" & vbCrLf)
        sb.Append("   }" & vbCrLf)

        ' Places the dialog centred horizontally just below the element. With offset left 100,
        ' width 40, top 50 and height 20, the dialog goes to [120, 70]. jqTimeSpanPicker calls
        ' this before opening its dialog.
        sb.Append("function positionDialog(elementid,dialogid) {" & vbCrLf)
        sb.Append(" linkOffset = $('#'+elementid).offset();" & vbCrLf)
        sb.Append(" linkWidth = $('#'+elementid).width();" & vbCrLf)
        sb.Append(" linkHeight = $('#'+elementid).height();" & vbCrLf)
        sb.Append(" scrolltop = $(window).scrollTop();" & vbCrLf)
        sb.Append(" $('#'+dialogid).dialog('option', 'position', [linkOffset.left + linkWidth/2, linkOffset.top + linkHeight]);" & vbCrLf)
        sb.Append("}" & vbCrLf)

        ' Attaches the tooltip plugin to the matched elements: it appears at their bottom right
        ' after a one-second delay, fades in over 400 ms at 0.9 opacity, and uses tipClass for
        ' styling.
        sb.Append("function enableToolTip(selector,tipClass) {" & vbCrLf)
        sb.Append(" $(selector).tooltip({position: 'bottom right',predelay: 1000,fadeInSpeed: 400,opacity: 0.9,effect: 'fade',tipClass: tipClass});" & vbCrLf)
        sb.Append("}" & vbCrLf)

        ' Hooks for jQuery UI dialog open and close events. hideX hides the close buttons of every
        ' dialog on the page, not only this one. With actionFirstButtonOnEnterKey, Enter clicks
        ' the button at index 1 of the dialog's button pane, which in AddDialog is the submit
        ' button after Cancel. The handler is bound under the justWhileOpen namespace so
        ' onUiDialogClose can remove it without touching other keydown handlers.
        sb.Append("onUiDialogOpen = function (event, ui, hideX, actionFirstButtonOnEnterKey) {" & vbCrLf)
        sb.Append("if (hideX) {" & vbCrLf)
        sb.Append("$('.ui-dialog-titlebar-close').hide();" & vbCrLf)
        sb.Append("}" & vbCrLf)
        sb.Append("if (actionFirstButtonOnEnterKey) {" & vbCrLf)
        sb.Append("$(event.target).parent().bind('keydown.justWhileOpen', function (e) {" & vbCrLf)
        sb.Append("if (e.keyCode === $.ui.keyCode.ENTER) {" & vbCrLf)
        sb.Append(" e.stopPropagation();" & vbCrLf)
        sb.Append(" e.preventDefault();" & vbCrLf)
        sb.Append(" $(event.target).next('.ui-dialog-buttonpane').find('button:eq(1)').click();" & vbCrLf)
        sb.Append(" }" & vbCrLf)
        sb.Append("});" & vbCrLf)
        sb.Append("}" & vbCrLf)
        sb.Append("};" & vbCrLf)
        sb.Append("onUiDialogClose = function (event, ui) {" & vbCrLf)
        sb.Append("$(event.target).parent().unbind('.justWhileOpen');" & vbCrLf)
        sb.Append("};" & vbCrLf)

        sb.Append("</script>" & vbCrLf)

        Return sb.ToString
    End Function


    Public Shared Function fixPath(ByVal path As String) As String
        Return path.Replace("\", "/")
    End Function


    ''' <summary>
    ''' Derives two equivalent date formats from the culture's short date pattern: the .NET pattern
    ''' itself and its jQuery UI datepicker spelling. This lets a date formatted on the server match
    ''' what the picker writes back. Both outputs start as the ISO pair and are overwritten only if
    ''' every character of the pattern is understood.
    ''' </summary>
    Private Shared Sub GetDateFormats(ByVal xiCulture As System.Globalization.CultureInfo, _
                                      ByRef xoCSharpFormat As String, _
                                      ByRef xoJQueryFormat As String)

        xoCSharpFormat = "yyyy-MM-dd"
        xoJQueryFormat = "yy-mm-dd"

        ' Neutral cultures such as 'en' are replaced by a specific culture built from the same
        ' name before the pattern is read. If that creation fails, the ISO defaults are returned.
        If (xiCulture.IsNeutralCulture) Then
            Try
                xiCulture = System.Globalization.CultureInfo.CreateSpecificCulture(xiCulture.Name)
            Catch
                Return
            End Try
        End If

        Dim lsPattern As String = xiCulture.DateTimeFormat.ShortDatePattern
        Dim lsJQuery As Text.StringBuilder = New Text.StringBuilder

        Dim lbIssue As Boolean = False

        ' Scans the pattern and advances i past each run it consumes; VB allows the For variable
        ' to be changed inside the loop, and Next then steps one further. d and dd copy through, M
        ' and MM become m and mm, yy becomes y, yyyy becomes yy, and space, dash, dot and slash
        ' copy through. Any other letter or run length (ddd, MMM, a lone y, yyy, five y's, quoted
        ' text) sets lbIssue and ends the scan.
        For i As Integer = 0 To lsPattern.Length - 1
            Select Case (lsPattern(i))
                Case "d"c
                    If (i < lsPattern.Length - 1 AndAlso lsPattern(i + 1) = "d"c) Then
                        If (i < lsPattern.Length - 2 AndAlso lsPattern(i + 2) = "d"c) Then
                            lbIssue = True
                        Else : lsJQuery.Append("dd") : i += 1
                        End If
                    Else : lsJQuery.Append("d"c)
                    End If
                Case "M"c
                    If (i < lsPattern.Length - 1 AndAlso lsPattern(i + 1) = "M"c) Then
                        If (i < lsPattern.Length - 2 AndAlso lsPattern(i + 2) = "M"c) Then
                            lbIssue = True
                        Else : lsJQuery.Append("mm") : i += 1
                        End If
                    Else : lsJQuery.Append("m"c)
                    End If
                Case "y"c
                    If (i < lsPattern.Length - 1 AndAlso lsPattern(i + 1) = "y"c) Then
                        If (i < lsPattern.Length - 2 AndAlso lsPattern(i + 2) = "y"c) Then
                            ' For 'yyyy', i += 3 plus the loop's own step skips all four
                            ' characters. For example, 'dd.MM.yyyy' becomes 'dd.mm.yy' and
                            ' 'M/d/yyyy' becomes 'm/d/yy'.
                            If (i < lsPattern.Length - 3 AndAlso lsPattern(i + 3) = "y"c) Then
                                If (i < lsPattern.Length - 4 AndAlso lsPattern(i + 4) = "y"c) Then
                                    lbIssue = True
                                Else : lsJQuery.Append("yy") : i += 3
                                End If
                            Else : lbIssue = True
                            End If
                        Else : lsJQuery.Append("y") : i += 1
                        End If
                    Else : lbIssue = True
                    End If
                Case " "c, "-"c, "."c, "/"c
                    lsJQuery.Append(lsPattern(i))
                Case Else
                    lbIssue = True
            End Select

            If (lbIssue) Then Exit For
        Next

        ' If any token was unsupported, both outputs keep 'yyyy-MM-dd' and 'yy-mm-dd', which
        ' describe the same layout in the two notations.
        If (Not lbIssue) Then
            xoCSharpFormat = lsPattern
            xoJQueryFormat = lsJQuery.ToString
        End If
    End Sub
    ''' <summary>
    ''' Returns a ready script that makes the list sortable and blocks text selection inside it,
    ''' followed by the opening ul with class sortableList. Items go between startListItem and
    ''' endListItem calls, and endSortedList closes the list. The script waits for document ready,
    ''' so it can come before the ul in the page.
    ''' </summary>
    Public Shared Function startSortedList(ByVal p_id As String) As String
        Dim sb As New System.Text.StringBuilder

        sb.Append("<script>" & vbCrLf)
        sb.Append("$(function() {" & vbCrLf)
        sb.Append("$( '#" & p_id & "' ).sortable();" & vbCrLf)
        sb.Append("$( '#" & p_id & "' ).disableSelection();" & vbCrLf)
        sb.Append("});" & vbCrLf)
        sb.Append("</script>" & vbCrLf)


        sb.Append("<ul class='sortableList'  id='" & p_id & "'>" & vbCrLf)

        Return sb.ToString
    End Function
    Public Shared Function endSortedList() As String
        Return "</ul>" & vbCrLf
    End Function
    Public Shared Function startListItem() As String
        Return "<li>"
    End Function

    Public Shared Function endListItem() As String
        Return "</li>"
    End Function
    ''' <summary>
    ''' Opens a div and, when it is draggable or droppable, prepends the jQuery UI setup for it.
    ''' Draggables snap back when released outside a valid target and are stacked above other divs.
    ''' A drop posts action=dragdrop&amp;&lt;dropID&gt;=dropped&amp;&lt;dragID&gt;=dragged to
    ''' p_page, so the server receives both ids as field names. Close the div with DivEnd.
    ''' </summary>
    Public Shared Function DivStart(ByVal p_id As String, ByVal p_class As String, ByVal p_draggable As Boolean, ByVal p_droppable As Boolean, ByVal p_accept As String, ByVal p_hover_class As String, ByVal p_page As String) As String
        Dim sb As New System.Text.StringBuilder

        ' An empty hover class falls back to drag-hover, and an empty accept selector becomes '*',
        ' which lets any draggable drop here.
        If p_hover_class = "" Then p_hover_class = "drag-hover"

        If p_draggable = True Or p_droppable = True Then
            sb.Append("<script>" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)

            If p_draggable = True Then
                sb.Append(" $( '#" & p_id & "' ).draggable({revert:'invalid',stack:'div'});" & vbCrLf)
            End If

            If p_droppable = True Then

                sb.Append(" $( '#" & p_id & "' ).droppable({hoverClass:'" & p_hover_class & "',accept:'" & IIf(p_accept = "", "*", p_accept) & "'," & vbCrLf)

                sb.Append(" drop: function( event, ui ) {" & vbCrLf)
                sb.Append("   var dropID=$(this).attr('id');" & vbCrLf)
                sb.Append("   var dragID=ui.draggable[0].id;" & vbCrLf)
                sb.Append("   var theData='action=dragdrop&'+dropID+'=dropped&'+dragID+'=dragged';" & vbCrLf)
                sb.Append("   commonAjaxPost(theData,'" & p_page & "');" & vbCrLf)
                sb.Append(" }" & vbCrLf)
                sb.Append("});" & vbCrLf)
            End If
            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)
        End If

        ' The id and class attributes are left out entirely when their arguments are empty.
        sb.Append("<div " & IIf(p_id = "", "", "id='" & p_id & "'") & IIf(p_class = "", "", " class='" & p_class & "'") & ">" & vbCrLf)
        Return sb.ToString

    End Function

    Public Shared Function DivEnd() As String
        Return "</div>"
    End Function

    ''' <summary>
    ''' Returns only a script; the caller supplies a div with id p_id, normally containing a form.
    ''' The dialog starts closed, sizes to its content and cannot be resized, and an empty p_class
    ''' becomes 'alert'. Cancel and the submit button post through commonAjaxPost and then close the
    ''' dialog.
    ''' </summary>
    Public Shared Function AddDialog(ByVal p_id As String, ByVal p_class As String, ByVal p_selected_index As Integer, ByVal p_add_submit_cancel As Boolean, ByVal p_page As String, ByVal p_form_post_id As String, ByVal p_title As String, ByVal p_submit_button_label As String, Optional ByVal x As Integer = -1, Optional ByVal y As Integer = -1, Optional ByVal modal As Boolean = False, Optional ByVal submit_on_cancel As Boolean = False, Optional ByVal useBlockUI As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder

        If p_class = "" Then p_class = "alert"

        sb.Append("<script>" & vbCrLf)
        sb.Append("$(function() {" & vbCrLf)
        sb.Append("$('#" & p_id & "').dialog({" & vbCrLf)
        sb.Append("width: 'auto'," & vbCrLf)
        sb.Append("height: 'auto'," & vbCrLf)
        sb.Append("autoOpen: false," & vbCrLf)

        If modal = True Then
            sb.Append("modal: true," & vbCrLf)
        Else
            sb.Append("modal: false," & vbCrLf)
        End If
        sb.Append("dialogClass: '" & p_class & "'," & vbCrLf)
        sb.Append("title: '" & p_title & "'," & vbCrLf)
        sb.Append("resizable: false," & vbCrLf)

        ' A non-negative p_selected_index focuses that button when the dialog opens and turns on
        ' Enter-to-submit through onUiDialogOpen. Otherwise the open handler only removes focus
        ' from dialog buttons and radios. An x of 0 or more pins the dialog at [x, y] on each
        ' open.
        If p_selected_index >= 0 Then
            sb.Append(" open: function(e,ui) {" & vbCrLf)
            If x >= 0 Then
                sb.Append("$('#" & p_id & "').dialog('option', { position: [" & x.ToString & "," & y.ToString & "] });" & vbCrLf)
            End If
            sb.Append("   $('.ui-dialog :button').blur();" & vbCrLf)
            sb.Append("   $('#" & p_id & " button:eq(" & p_selected_index.ToString & ")').focus();" & vbCrLf)
            sb.Append("   onUiDialogOpen(e, ui, false, true);" & vbCrLf)
            sb.Append(" }," & vbCrLf)
        Else
            sb.Append(" open: function(e) {" & vbCrLf)
            If x >= 0 Then
                sb.Append("$('#" & p_id & "').dialog('option', { position: [" & x.ToString & "," & y.ToString & "] });" & vbCrLf)
            End If
            sb.Append("   $('.ui-dialog :button').blur();" & vbCrLf)
            sb.Append("   $('.ui-dialog :radio').blur();" & vbCrLf)
            sb.Append(" }," & vbCrLf)
        End If

        ' Button keys are their labels, so Cancel comes first and the submit label second; this
        ' order is why Enter, which clicks index 1, triggers submit. p_form_post_id is written
        ' without quotes, so it is evaluated as a script expression yielding the form id. When it
        ' is empty, the id of the dialog's first child form is used.
        If p_add_submit_cancel = True Then
            sb.Append(" buttons: {" & vbCrLf)
            sb.Append(" ""Cancel"":function() {" & vbCrLf)
            ' With submit_on_cancel, Cancel also posts the form, prefixed with Cancel=True so the
            ' server can tell it apart from a submit.
            If submit_on_cancel Then
                If p_form_post_id <> "" Then
                    sb.Append("    var formid=" & p_form_post_id & ";" & vbCrLf)
                Else
                    sb.Append("    var formid = $('#" & p_id & "').children('form').attr('id');" & vbCrLf)
                End If
                sb.Append("    var theform =$('#'+formid);" & vbCrLf)
                sb.Append("    var theData = 'Cancel=True&' + theform.serialize();" & vbCrLf)
                sb.Append("    commonAjaxPost(theData,'" & p_page & "');" & vbCrLf)
            End If
            sb.Append("   $(this).dialog('close');" & vbCrLf)
            sb.Append("   return false;" & vbCrLf)
            sb.Append("   }," & vbCrLf)
            sb.Append(" """ & p_submit_button_label & """" & ": function() {" & vbCrLf)
            If p_form_post_id <> "" Then
                sb.Append("    var formid=" & p_form_post_id & ";" & vbCrLf)
            Else
                sb.Append("    var formid = $('#" & p_id & "').children('form').attr('id');" & vbCrLf)
            End If
            sb.Append("    var theform =$('#'+formid);" & vbCrLf)
            sb.Append("    var theData = theform.serialize();" & vbCrLf)
            ' Shows a blocking wait message; the ajaxStop handler from AddCommonJavaScript lifts
            ' it once the post completes.
            If useBlockUI Then
                sb.Append("    $.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" /> Please Wait...</h2>' });" & vbCrLf)
            End If
            sb.Append("    commonAjaxPost(theData,'" & p_page & "');" & vbCrLf)
            sb.Append("    $(this).dialog('close');" & vbCrLf)
            sb.Append("    return false;" & vbCrLf)
            sb.Append("   }" & vbCrLf)
            sb.Append("  }," & vbCrLf)
        End If

        ' The close handler always unbinds the justWhileOpen namespace, which does nothing when
        ' the Enter handler was never bound.
        sb.Append(" close: function(event,ui) {" & vbCrLf)
        sb.Append("  onUiDialogClose(event, ui);" & vbCrLf)
        sb.Append("}" & vbCrLf)

        sb.Append("});" & vbCrLf)

        ' Clicking a modal overlay closes this dialog. The selector matches every overlay present
        ' when the ready handler runs.
        sb.Append("$('.ui-widget-overlay').click(function() { $('#" & p_id & "').dialog('close'); });" & vbCrLf)

        sb.Append("});" & vbCrLf)


        ' Suppresses the browser context menu on the dialog element.
        sb.Append(" $('#" & p_id & "').bind('contextmenu',function(e){" & vbCrLf)
        sb.Append("  return false;" & vbCrLf)
        sb.Append(" });" & vbCrLf)

        sb.Append("</script>" & vbCrLf)

        Return sb.ToString
    End Function

    'Base class for jQuery classes.
    Public MustInherit Class jqBase
        ''' <summary>
        ''' name becomes the posted field name, and id the element id, which constructors usually
        ''' set to name &amp; ID_IDENT. Both are inserted into attributes and script strings as
        ''' given.
        ''' </summary>
        Public name As String = ""
        Public enabled As Boolean = True
        Public id As String = "not_set"
        Public className As String = ""
        ''' <summary>
        ''' A left or top of -1 means no absolute placement; several subclasses wrap the control in
        ''' a positioned div only when left differs from -1.
        ''' </summary>
        Public left As Integer = -1
        Public top As Integer = -1
        ''' <summary>
        ''' A width or height of 0 or less leaves the size attributes out of buildDefaultAttrs.
        ''' </summary>
        Public width As Integer = 0
        Public height As Integer = 0
        Public page As String
        Public label As String = ""
        Public visible As Boolean = True
        ''' <summary>
        ''' Script buffer filled through AddScript. jqTimePicker, jqDatePicker, jqTimeSpanPicker,
        ''' jqButton and jqRadioButton clear it at the start of Build and then write their script
        ''' into it. jqSlidingTab instead emits whatever the caller added after its generated block.
        ''' </summary>
        Friend script As New System.Text.StringBuilder
        ''' <summary>
        ''' Placed inside a style attribute by buildDefaultAttrs. AddStyle concatenates without a
        ''' separator, so each piece should end with its own semicolon.
        ''' </summary>
        Public style As String = ""
        Public toolTip As String = ""

        Public Sub AddScript(ByVal p_script As String)
            script.Append(p_script)
        End Sub

        Public Sub AddStyle(ByVal p_style As String)
            style &= p_style
        End Sub

        ''' <summary>
        ''' Builds the shared attribute string in the fixed order id, name, class, width, height,
        ''' title, disabled, style, each part carrying its own padding spaces. Empty strings and
        ''' non-positive sizes are left out. The tooltip is HTML-encoded, while id, name, class and
        ''' style are inserted as given. omitToolTip lets a caller that puts the title on a wrapper
        ''' element avoid a duplicate title.
        ''' </summary>
        Friend Function buildDefaultAttrs(Optional ByVal omitToolTip As Boolean = False) As String
            Dim s As New System.Text.StringBuilder
            Dim vis As String = ""
            Dim cn As String = ""
            Dim oid As String = ""
            Dim tipAttr As String = ""
            Dim nm As String = ""
            Dim sizeW As String = ""
            Dim sizeH As String = ""
            Dim enab As String = ""

            If Me.visible = False Then
                vis = " style='display: none' " & style
            ElseIf style <> "" Then
                vis = " style='" & style & "'"
            End If

            If Me.id.Contains(" ") Or Me.name.Contains(" ") Then
                Try
                    Throw New Exception("Jquery control created with a space in the name or id, name: " & name & " ID: " & id)
                Catch ex As Exception
                End Try
            End If

            If Me.id <> "" Then oid = " id='" & id & "' "
            If Me.name <> "" Then nm = " name='" & Me.name & "' "
            If Me.className <> "" Then cn = " class='" & className & "' "
            ' Sizes are emitted as HTML attributes such as width='120px', not as CSS.
            If Me.width > 0 Then sizeW = " width='" & Me.width & "px' "
            If Me.height > 0 Then sizeH = " height='" & Me.height & "px' "
            If Me.enabled = False Then enab = " disabled='disabled' "
            If Not omitToolTip And Not Me.toolTip = "" Then tipAttr = " title='" & System.Web.HttpUtility.HtmlEncode(Me.toolTip) & "' "

            Return oid & nm & cn & sizeW & sizeH & tipAttr & enab & vis

        End Function
    End Class

    ''' <summary>
    ''' Static wait indicator: an image beside a message, each in its own inline-block div with ids
    ''' derived from the name, so a reply can later replace the message or the graphic. Every
    ''' dimension setter raises values below 5 to 5.
    ''' </summary>
    Public Class jqSpinner
        Private mvmessage As String = ""
        Private mvdivname As String = ""
        Private image As String = ""
        Private Const TransImage As String = "images/HomeSeer/ui/5-x-5_trans_spacer.gif"
        Private iWidth As Integer = 16
        Private iWDesired As Integer = 16
        Private iHeight As Integer = 16
        Private iHDesired As Integer = 16

        ''' <summary>
        ''' Nothing arguments fall back to defaults: name 'SpinnerDiv', an empty message, and the
        ''' stock spinner image for a missing or blank file.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal initial_message As String, ByVal ImageFile As String)
            If initial_message Is Nothing Then initial_message = ""
            If Name Is Nothing Then Name = "SpinnerDiv"
            If ImageFile Is Nothing Then ImageFile = ""
            If String.IsNullOrEmpty(ImageFile.Trim) = True Then ImageFile = "images/HomeSeer/ui/spinner.gif"

            Me.image = ImageFile
            If Me.image.Trim.ToLower = "images/HomeSeer/ui/spinner.gif" Then Me.iWidth = 16

            Me.mvmessage = initial_message
            Me.mvdivname = Name

        End Sub

        Public Property Message() As String
            Get
                Return mvmessage
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                mvmessage = value
            End Set
        End Property

        Public ReadOnly Property DivName() As String
            Get
                Return Me.mvdivname
            End Get
        End Property

        ''' <summary>
        ''' Id of the div that holds the image. DivName is the id of the message div, and
        ''' &lt;name&gt;_content wraps both.
        ''' </summary>
        Public ReadOnly Property DivNameGraphic() As String
            Get
                Return Me.mvdivname.Trim & "_graphic"
            End Get
        End Property

        Public WriteOnly Property ImageWidth() As Integer
            Set(ByVal value As Integer)
                If value < 5 Then value = 5
                Me.iWidth = value
            End Set
        End Property

        Public Property ImageWidthDesired() As Integer
            Get
                Return iWDesired
            End Get
            Set(ByVal value As Integer)
                If value < 5 Then value = 5
                Me.iWDesired = value
            End Set
        End Property

        Public WriteOnly Property ImageHeight() As Integer
            Set(ByVal value As Integer)
                If value < 5 Then value = 5
                Me.iHeight = value
            End Set
        End Property

        Public Property ImageHeightDesired() As Integer
            Get
                Return iHDesired
            End Get
            Set(ByVal value As Integer)
                If value < 5 Then value = 5
                Me.iHDesired = value
            End Set
        End Property

        Public Property ImageFile() As String
            Get
                Return Me.image
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                If String.IsNullOrEmpty(value.Trim) = True Then value = "images/HomeSeer/ui/spinner.gif"
                Me.image = value
                If Me.image.Trim.ToLower = "images/homeseer/ui/spinner.gif" Then Me.iWidth = 16
            End Set
        End Property

        ''' <summary>
        ''' All ids here use the trimmed name, which keeps them consistent with DivNameGraphic.
        ''' </summary>
        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append("<div style='display: inline-block; vertical-align: middle;' id='" & Me.mvdivname.Trim & "_content'>")
            sb.Append("<div style='display: inline-block; vertical-align: middle;' id='" & Me.mvdivname.Trim & "_graphic'>")
            sb.Append(Me.BuildImage)
            sb.Append("</div>")
            sb.Append("<div style='display: inline-block; vertical-align: middle;' id='" & Me.mvdivname.Trim & "'>")
            sb.Append("&nbsp;&nbsp;" & Me.mvmessage)
            sb.Append("</div>")
            sb.Append("</div>")
            Return sb.ToString

        End Function

        ''' <summary>
        ''' Pads the image with margins so it fills the desired box. Each desired size is first
        ''' raised to at least the actual size, which keeps the padding non-negative. Extra width is
        ''' split with any odd pixel on the right: 5 extra pixels give Convert.ToInt32(2.5), which
        ''' rounds to 2, so ml = 2 and mr = 3; 4 extra give 2 and 2. Extra height is split the same
        ''' way, with the odd pixel at the bottom.
        ''' </summary>
        Public Function BuildImage() As String
            Dim sb As New System.Text.StringBuilder
            Dim mar As Integer = 0
            Dim ml As Integer = 0
            Dim mr As Integer = 0
            Dim mt As Integer = 0
            Dim mb As Integer = 0
            Dim dw As Integer = 0
            Dim dh As Integer = 0

            ' The raised values are written back to the fields, so they persist for later calls.
            If Me.iWDesired < Me.iWidth Then Me.iWDesired = Me.iWidth
            If Me.iHDesired < Me.iHeight Then Me.iHDesired = Me.iHeight

            dw = Me.iWDesired - Me.iWidth
            If dw < 0 Then dw = 0
            If dw > 0 Then
                Try
                    mar = Convert.ToInt32(dw / 2)
                Catch ex As Exception
                    mar = 0
                End Try
                If dw Mod 2 = 0 Then
                    ml = mar
                    mr = mar
                Else
                    ml = mar
                    mr = mar + 1
                End If
            End If

            dh = Me.iHDesired - Me.iHeight
            If dh < 0 Then dh = 0
            If dh > 0 Then
                Try
                    mar = Convert.ToInt32(dh / 2)
                Catch ex As Exception
                    mar = 0
                End Try
                If dh Mod 2 = 0 Then
                    mt = mar
                    mb = mar
                Else
                    mt = mar
                    mb = mar + 1
                End If
            End If


            If Me.mvmessage Is Nothing Then Me.mvmessage = ""
            ' With no message text, a transparent spacer is drawn at the image's width and height
            ' in place of the spinner, keeping the layout while showing nothing. With a message,
            ' the configured image is drawn with only its width set.
            If String.IsNullOrEmpty(Me.mvmessage.Trim) = True Then

                sb.Append("<img src='" & TransImage & "' alt='Wait' width='" & Me.iWidth.ToString _
                & "' height='" & Me.iHeight.ToString)

                sb.Append("' style='margin-right: " & mr.ToString)
                sb.Append("px; margin-left: " & ml.ToString & "px;")
                sb.Append(" margin-top: " & mt.ToString & "px;")
                sb.Append(" margin-bottom: " & mb.ToString & "px;")
                sb.Append("' />")

            Else
                sb.Append("<img src='" & Me.image & "' alt='Wait' width='" & Me.iWidth.ToString)
                sb.Append("' style='margin-right: " & mr.ToString & "px;")
                sb.Append(" margin-left: " & ml.ToString & "px;")
                sb.Append(" margin-top: " & mt.ToString & "px;")
                sb.Append(" margin-bottom: " & mb.ToString & "px;")

                sb.Append("' />")

            End If

            Return sb.ToString

        End Function

    End Class


    ''' <summary>
    ''' Animated spinner drawn by the spin plugin into an empty div whose id is the name exactly as
    ''' given. lines, length, radius, colour, speed, trail and shadow go straight into the plugin
    ''' options. The inherited width field, set to 2 in the constructor, is the line thickness
    ''' rather than an element width.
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

        Public Sub New(ByVal p_name As String)
            top = -1
            left = -1
            width = 2
            elementID = p_name
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append(vbCrLf & "<!-- jqDynSpinner -->" & vbCrLf)

            sb.Append("<script type='text/javascript'>" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)

            sb.Append("var opts = {" & vbCrLf)
            sb.Append(vbTab & "  lines: " & lines.ToString & "," & vbCrLf) ' The number of lines to draw
            sb.Append(vbTab & "  length: " & length.ToString & "," & vbCrLf) ' The length of each line
            sb.Append(vbTab & "  width: " & width.ToString & "," & vbCrLf) ' The line thickness
            sb.Append(vbTab & "  radius: " & radius.ToString & "," & vbCrLf) ' The radius of the inner circle
            sb.Append("      color: '" & color & "'," & vbCrLf) ' #rgb or #rrggbb
            sb.Append(vbTab & "  speed: " & speed.ToString & "," & vbCrLf) ' Rounds per second
            sb.Append(vbTab & "  trail: " & trail.ToString & "," & vbCrLf)  ' Afterglow percentage
            ' A top or left of -1 is written as 'auto' so the plugin positions the spinner itself;
            ' other values are pixel offsets relative to the parent.
            If top = -1 Then
                sb.Append(vbTab & "  top: 'auto'," & vbCrLf) ' Top position relative to parent in px
            Else
                sb.Append(vbTab & "  top: " & top & "," & vbCrLf) ' Top position relative to parent in px
            End If
            If left = -1 Then
                sb.Append(vbTab & "  left: 'auto'," & vbCrLf) ' Left position relative to parent in px
            Else
                sb.Append(vbTab & "  left: " & left & "," & vbCrLf) ' Left position relative to parent in px
            End If
            sb.Append(vbTab & "  shadow: " & IIf(shadow = True, "true", "false") & vbCrLf)
            sb.Append(vbTab & "};" & vbCrLf)

            sb.Append(" $('#" & elementID & "').spin(opts);" & vbCrLf)

            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)

            ' Visibility and style are written the same way as in buildDefaultAttrs, but only
            ' style and class are used, so id and size come from the spinner's own fields.
            Dim vis As String = ""
            If Me.visible = False Then
                vis = " style='display: none' " & style
            ElseIf style <> "" Then
                vis = " style='" & style & "'"
            End If

            Dim cn As String = ""
            If Me.className <> "" Then cn = " class='" & className & "' "

            sb.Append("<div id='" & elementID & "'" & vis & cn & " ></div>" & vbCrLf)

            Return sb.ToString

        End Function


    End Class


    ''' <summary>
    ''' Produces a script that, on page load, blocks the page with a wait message and fetches url
    ''' with GET and caching disabled, writing the reply into the div with id div. The ajaxStop
    ''' handler from AddCommonJavaScript lifts the block when that request ends.
    ''' </summary>
    Public Class jqBlockUI
        Private url As String
        Private div As String
        Private message As String

        ''' <summary>
        ''' Returns only the blocking call, for use inside other generated scripts. message is
        ''' placed as HTML inside a single-quoted script string, so it must not contain an unescaped
        ''' single quote.
        ''' </summary>
        Public Shared Function functionDisplayMessage(message As String) As String
            Return "$.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" />" & message & "</h2>' });"
        End Function

        Public Sub New(ByVal p_url_source As String, ByVal p_div_to_update As String, p_message As String)
            url = p_url_source
            div = p_div_to_update
            message = p_message
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append(vbCrLf & "<!-- jqBlockUI -->" & vbCrLf)

            sb.Append("<script type='text/javascript'>" & vbCrLf)
            sb.Append("$(document).ready(function() { " & vbCrLf)

            If message = "" Then
                sb.Append(" $.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" /> Please wait...</h2>' });" & vbCrLf)
            Else
                sb.Append(" $.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" />" & message & "</h2>' });" & vbCrLf)
            End If
            sb.Append(" $.ajax({" & vbCrLf)
            sb.Append("  type: ""GET""," & vbCrLf)
            sb.Append("  cache: false," & vbCrLf)
            sb.Append("  url: '" & url & "'," & vbCrLf)
            sb.Append("  success: function(response) {" & vbCrLf)
            sb.Append("   $('#" & div & "').html(response);" & vbCrLf)
            sb.Append("  }" & vbCrLf)
            sb.Append(" });" & vbCrLf)
            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)

            Return sb.ToString
        End Function
    End Class

    ''' <summary>
    ''' Multi-select list with two modes chosen by Size. Items are HTML-encoded when added, so Build
    ''' writes them without encoding again.
    ''' </summary>
    Public Class jqMultiSelect
        Inherits jqBase
        Public items As New List(Of pairsel)
        Public Size As Integer = 0
        Private submitForm As Boolean

        Public Sub New(ByVal p_name As String, ByVal p_page As String, p_submit_form As Boolean)
            Me.id = p_name & ID_IDENT
            Me.name = p_name
            Me.page = p_page
            Me.submitForm = p_submit_form
        End Sub

        Public Sub AddItem(ByVal p_name As String, ByVal p_value As String, ByVal p_selected As Boolean)
            Dim p As New pairsel
            p.Name = System.Web.HttpUtility.HtmlEncode(p_name)
            p.Value = System.Web.HttpUtility.HtmlEncode(p_value)
            p.Selected = p_selected
            Me.items.Add(p)
        End Sub
        Public Sub ClearItems()
            Me.items.Clear()
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder
            Dim Wid As String = ""
            Dim Sz As String = ""
            Dim v As String = ""
            Dim tID As String = Me.id
            Dim nm As String = Me.name
            ' Size of 0 or less selects dropdown plugin mode. The select then gets id ms_<name>_1
            ' and name msn_<name>_1, which leaves the control's own id and name for a hidden input
            ' carrying the selection. For name 'days' the select is ms_days_1 / msn_days_1 and the
            ' hidden input is days<ID_IDENT> / days. A positive Size renders a plain multi-row
            ' select with no script and no hidden input.
            If Size <= 0 Then
                tID = "ms_" & Me.name & "_1" 'so I can recover the real name with msn
                nm = tID.Replace("ms_", "msn_")
            End If
            sb.Append(vbCrLf & "<!-- jqMultiSelect " & tID & "-->" & vbCrLf)
            If Size <= 0 Then
                sb.Append("<script type='text/javascript'>" & vbCrLf)
                sb.Append("$(function() {" & vbCrLf)
                Dim lb As String = Me.label
                ' The label, defaulting to 'Select Options', is shown both when nothing and when
                ' something is selected, so the button text never lists the choices.
                If lb = "" Then lb = "Select Options"
                sb.Append("$('#" & tID & "').multiselect({" & vbCrLf)
                sb.Append("noneSelectedText:  '" & lb & "'," & vbCrLf)
                sb.Append("selectedText:   '" & lb & "'," & vbCrLf)
                Dim count As Integer = 0
                If Not IsNothing(items) Then count = items.Count
                ' With a positive height and more than 16 items, the list gets that fixed height.
                ' With fewer than 16 it is sized 'auto'. With exactly 16 items, or more than 16
                ' and no height, no height option is written and the plugin default applies.
                If Me.height > 0 AndAlso count > 16 Then
                    sb.Append("height: '" & height.ToString & "'," & vbCrLf)
                Else
                    If count < 16 Then sb.Append("height: 'auto'," & vbCrLf)
                End If
                ' Each tick posts at once as <name>_<value>=checked or unchecked; for name 'days'
                ' and value 3 that is days_3=checked.
                sb.Append("click: function(event, ui){" & vbCrLf)
                sb.Append("commonAjaxPost('" & name & "_'+ui.value+'='+(ui.checked ? 'checked' : 'unchecked'),'" & page & "');" & vbCrLf)
                sb.Append("}" & vbCrLf)
                sb.Append("});" & vbCrLf)

                ' When the dropdown closes, the selected values are joined with '|' (e.g.
                ' '1|3|5'), stored in the hidden input and posted as <id>.close=<encoded list>.
                ' With submitForm, the whole form's serialization comes first. An empty selection
                ' posts an empty list.
                sb.Append("$('#" & tID & "').bind('multiselectclose', function(event, ui){" & vbCrLf)
                sb.Append("var values = $('#" & tID & "').val();" & vbCrLf)
                sb.Append("var v='" & id & ".close=';" & vbCrLf)
                sb.Append("var vals='';" & vbCrLf)
                sb.Append("if(values != null) {" & vbCrLf)
                sb.Append(" var i;" & vbCrLf)
                sb.Append(" for(i=0; i<values.length; i++) {" & vbCrLf)
                sb.Append("  if(vals=='') {" & vbCrLf)
                sb.Append("   vals=values[i];" & vbCrLf)
                sb.Append("  }" & vbCrLf)
                sb.Append("  else {" & vbCrLf)
                sb.Append("   vals=vals+'|'+values[i];" & vbCrLf)
                sb.Append("  }" & vbCrLf)
                sb.Append(" }" & vbCrLf)
                sb.Append("}" & vbCrLf)
                sb.Append("v=v+encodeURIComponent(vals);" & vbCrLf)
                sb.Append("$('#" & id & "').val(vals);" & vbCrLf)

                If submitForm Then
                    sb.Append("var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                    sb.Append("var theData = theform.serialize();" & vbCrLf)
                    sb.Append("v=theData+'&'+v;" & vbCrLf)
                End If

                sb.Append("commonAjaxPost(v,'" & page & "');" & vbCrLf)
                sb.Append("});" & vbCrLf)
                sb.Append("});" & vbCrLf)
                sb.Append("</script>" & vbCrLf)
            End If

            If Me.width > 0 Then Wid = " style='width: " & Me.width.ToString & "px'"
            If Me.Size > 0 Then Sz = " size=" & Me.Size.ToString
            sb.Append("<select id='" & tID & "' name='" & nm & "' multiple='multiple'" & Wid & Sz & ">" & vbCrLf)
            Dim selected As String = ""
            If items.Count > 0 Then
                Dim p As pairsel
                ' v collects the selected values, each followed by '|'; the trailing pipe is
                ' removed afterwards, so 'a|b|' becomes 'a|b'. This seeds the hidden input in the
                ' same format the close handler writes.
                For Each p In items
                    If p.Selected Then
                        selected = "selected='selected'"
                        v &= p.Value & "|"
                    Else
                        selected = ""
                    End If
                    sb.Append("<option " & selected & " value='" & p.Value & "'>" & p.Name & "</option>")
                Next
            End If
            sb.Append("</select>" & vbCrLf)
            If Size <= 0 Then
                If InStr(v, "|") > 0 Then
                    v = Strings.Left(v, Len(v) - 1)
                End If
                sb.Append("<input type='hidden' value='" & v & "' id='" & Me.id & "' name='" & Me.name & "'>")
            End If
            Return sb.ToString
        End Function
    End Class

    ''' <summary>
    ''' Colour picker built on jPicker, attached to a text input whose value is the starting colour.
    ''' </summary>
    Public Class jqColorPicker
        Inherits jqBase
        Private size As Integer
        Public color As String = ""
        Public submitForm As Boolean = False
        Public x As String = "screenCenter"
        Public y As String = "10"

        Public Sub New(ByVal p_name As String, ByVal p_page As String, ByVal p_size As Integer, ByVal p_color As String)
            Me.id = p_name & ID_IDENT
            Me.name = p_name
            Me.page = p_page
            Me.size = p_size
            Me.color = p_color

            If color Is Nothing Then color = "eeeeee"    'we default to a missing color to gray
            If color.ToLower = "transparent" Then color = "" 'there is no way to know when a color has been selected to transparent

        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append(vbCrLf & "<!-- jqColorPicker " & Me.id & "-->" & vbCrLf)

            sb.Append("<script type='text/javascript'>" & vbCrLf)

            sb.Append("$(document).ready(" & vbCrLf)
            sb.Append("function()" & vbCrLf)
            sb.Append("{" & vbCrLf)
            ' The jPicker commit callback posts <name>=#<hex>, or <name>=none when no colour is
            ' chosen. With submitForm, the form's fields are placed before it.
            sb.Append("$('#" & Me.id & "').jPicker(" & vbCrLf)
            ' x and y are passed as strings to the picker window's position option, so
            ' 'screenCenter' and '10' are emitted as quoted values.
            sb.Append(" {window:{position:{x:'" & Me.x & "',y:'" & Me.y & "'}}}," & vbCrLf)
            sb.Append(" function(color, context)" & vbCrLf)
            sb.Append(" {" & vbCrLf)
            sb.Append(" var all = color.val('all');" & vbCrLf)
            sb.Append(" var theData=''" & vbCrLf)
            sb.Append(" theData='" & Me.name & "=' + (all && '#' + all.hex || 'none')" & vbCrLf)

            If Me.submitForm Then
                sb.Append("var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                sb.Append("var theformdata = theform.serialize();" & vbCrLf)
                sb.Append("theData=theformdata+'&'+theData;" & vbCrLf)
            End If
            sb.Append(" commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
            sb.Append(" }" & vbCrLf)
            sb.Append(");" & vbCrLf)
            sb.Append("});" & vbCrLf)

            sb.Append("</script>" & vbCrLf)

            ' The input carries the starting colour as its value, and the picker reads it from
            ' there.
            sb.Append("<input size='" & Me.size.ToString & "' " & Me.buildDefaultAttrs & " value='" & Me.color & "' />" & vbCrLf)

            Return sb.ToString
        End Function
    End Class

    ''' <summary>
    ''' Two-list selector edited in a modal dialog: available items on the left, selected items on
    ''' the right, optionally with free-text additions. Opening is triggered by a button or by a
    ''' read-only text box that shows the current selection.
    ''' </summary>
    Public Class jqSelector
        Inherits jqBase
        Friend items As New List(Of Pair)
        Friend selectedItems As New List(Of Pair)
        Private inputType As String = "text"
        Private defaultText As String = ""
        Public size As Integer = 40
        Public submitForm As Boolean = True
        Public dialogCaption As String = "Edit Selections"
        Public labelLeft As String = "Available Items"
        Public labelRight As String = "Selected Items"
        Public listSeperatorChar As String = ","
        Public allowAddingMoreSelections As Boolean = True
        Public defaultDisplayUseButton As Boolean = True
        Public IncludeValues As Boolean
        Public JustValues As Boolean

        Public Sub New(ByVal p_name As String, ByVal p_page As String, p_submit_form As Boolean)
            Me.id = p_name & ID_IDENT
            Me.name = p_name
            Me.page = p_page
            Me.submitForm = p_submit_form
            Me.label = "Edit"
        End Sub

        ''' <summary>
        ''' Selected items go to the right-hand list, and their names accumulate in defaultText,
        ''' each followed by the separator current at the time of the call. All other items go to
        ''' the left-hand list.
        ''' </summary>
        Public Sub AddItem(p_name As String, p_value As String, p_selected As Boolean)
            Dim s As New Pair
            s.Name = p_name
            s.Value = p_value
            If p_selected Then
                Me.selectedItems.Add(s)
                Me.defaultText &= p_name & Me.listSeperatorChar
            Else
                Me.items.Add(s)
            End If
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            ' Removes trailing commas, then one trailing separator. With separator ';' and
            ' selected A and B, defaultText 'A;B;' becomes 'A;B'.
            Me.defaultText = Me.defaultText.TrimEnd(","c)
            If Me.listSeperatorChar <> "" AndAlso Me.defaultText.EndsWith(Me.listSeperatorChar) Then Me.defaultText = Me.defaultText.Substring(0, Me.defaultText.Length - Me.listSeperatorChar.Length)

            sb.Append(vbCrLf & "<!-- jqSelector " & Me.id & "-->" & vbCrLf)

            ' since each selector may have its own look, it is easier for users to include the script below right after each control, so
            ' we can just pass it (the script) back with every build.
            sb.Append("<script>" & vbCrLf)
            sb.Append("var theForm;" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)

            ' The move buttons, the dialog opener and the Add button are styled as jQuery UI
            ' buttons. Either a double-click on a list or an arrow button moves the highlighted
            ' options across; jQuery's append moves existing option elements instead of copying
            ' them.
            sb.Append("$('#" & id & "_buttonmoveright').button();" & vbCrLf)
            sb.Append("$('#" & id & "_buttonmoveleft').button();" & vbCrLf)

            If defaultDisplayUseButton Then
                sb.Append("$('#" & Me.id & "').button();" & vbCrLf)
            End If

            If allowAddingMoreSelections Then
                sb.Append("$('#" & id & "_add" & "').button();" & vbCrLf)
            End If

            sb.Append(" $('#" & id & "_normal" & "').dblclick(function() {" & vbCrLf)
            sb.Append(" var selectedItems = $('#" & id & "_normal" & "' + ' :selected').toArray();" & vbCrLf)
            sb.Append(" $('#" & id & "_selected" & "').append(selectedItems);" & vbCrLf)
            sb.Append(" });" & vbCrLf)

            sb.Append(" $('#" & id & "_selected" & "').dblclick(function() {" & vbCrLf)
            sb.Append(" var selectedItems = $('#" & id & "_selected" & "' + ' :selected').toArray();" & vbCrLf)
            sb.Append(" $('#" & id & "_normal" & "').append(selectedItems);" & vbCrLf)
            sb.Append(" });" & vbCrLf)

            sb.Append(" $('#" & id & "_buttonmoveright').click(function() {" & vbCrLf)
            sb.Append(" var selectedItems = $('#" & id & "_normal" & "' + ' :selected').toArray();" & vbCrLf)
            sb.Append(" $('#" & id & "_selected" & "').append(selectedItems);" & vbCrLf)
            sb.Append(" });" & vbCrLf)

            sb.Append(" $('#" & id & "_buttonmoveleft').click(function() {" & vbCrLf)
            sb.Append(" var selectedItems = $('#" & id & "_selected" & "' + ' :selected').toArray();" & vbCrLf)
            sb.Append(" $('#" & id & "_normal" & "').append(selectedItems);" & vbCrLf)
            sb.Append(" });" & vbCrLf)

            If allowAddingMoreSelections Then
                ' Add creates an option from the text box with no value attribute, so its value
                ' reads back as its text when Submit collects values.
                sb.Append(" $('#" & id & "_add" & "').click(function() {" & vbCrLf)
                sb.Append(" $('#" & id & "_selected" & "').append($('<option></option>').text($('#" & id & "_text" & "').val()));" & vbCrLf)
                sb.Append(" });" & vbCrLf)
            End If

            ' Opening the dialog records the control's form in the global theform, which the
            ' Submit handler serializes later. The handler returns false so the button does not
            ' submit the form itself.
            sb.Append(" $('#" & id & "').click(function() {" & vbCrLf)
            sb.Append("   if($(this)[0].form != undefined) {" & vbCrLf)
            sb.Append("      theform =$('#'+$(this)[0].form.id);" & vbCrLf)
            sb.Append("   }" & vbCrLf)
            sb.Append(" $('#" & id & "dialog').dialog(" & Chr(34) & "open" & Chr(34) & ");" & vbCrLf)
            sb.Append(" return(false);" & vbCrLf)
            sb.Append(" });" & vbCrLf)

            sb.Append("$('#" & id & "dialog').dialog({" & vbCrLf)
            sb.Append("width: 'auto'," & vbCrLf)
            sb.Append("height: 'auto'," & vbCrLf)
            sb.Append("autoOpen: false," & vbCrLf)
            sb.Append("modal: true," & vbCrLf)
            sb.Append("resizable: false," & vbCrLf)
            sb.Append("title: '" & dialogCaption & "'," & vbCrLf)
            sb.Append(" close: function() {" & vbCrLf)
            sb.Append("}," & vbCrLf)

            sb.Append(" buttons: {" & vbCrLf)
            sb.Append(" ""Cancel"":function() {" & vbCrLf)
            sb.Append("   $(this).dialog('close');" & vbCrLf)
            sb.Append("   return false;" & vbCrLf)
            sb.Append("   }," & vbCrLf)
            ' Submit walks the right-hand list and joins each option with listSeperatorChar. Each
            ' entry is its text, text|value when IncludeValues is set, or only the value when
            ' JustValues is set; IncludeValues wins when both are set. For text 'Kitchen' with
            ' value 7, IncludeValues gives 'Kitchen|7'.
            sb.Append(" ""Submit""" & ": function() {" & vbCrLf)
            sb.Append("var theText='';" & vbCrLf)
            sb.Append("    $('#" & Me.id & "_selected').children('option').each(function() {" & vbCrLf)
            sb.Append("      var $this = $(this);" & vbCrLf)
            If Me.IncludeValues Then
                sb.Append("      var txt = $this.text() + '|' + $this.val();" & vbCrLf)
            ElseIf Me.JustValues Then
                sb.Append("      var txt = $this.val();" & vbCrLf)
            Else
                sb.Append("      var txt = $this.text();" & vbCrLf)
            End If
            sb.Append("      if(theText!='') theText = theText+'" & Me.listSeperatorChar & "';" & vbCrLf)
            sb.Append("      theText = theText+txt;" & vbCrLf)
            sb.Append("     });" & vbCrLf)
            ' With the read-only text box, the joined text is written into that box and theID
            ' stays empty, so the choice reaches the server only as part of the serialized form.
            ' With the button, <id>=<text> is posted.
            If defaultDisplayUseButton = False Then
                sb.Append("   $('#" & id & "').val(theText);" & vbCrLf)
                sb.Append("   var theID='';" & vbCrLf)
            Else
                sb.Append("   var theID='" & Me.id & "='+theText;" & vbCrLf)
            End If

            ' When serializing, an empty form sends only theID, and otherwise theID is appended
            ' with '&'. Without submitForm, only theID is sent.
            If submitForm Then
                sb.Append("   var theData = theform.serialize();" & vbCrLf)
                If defaultDisplayUseButton Then
                    sb.Append("   if(theData=='') {" & vbCrLf)
                    sb.Append("     theData=theID;" & vbCrLf)
                    sb.Append("   }" & vbCrLf)
                    sb.Append("   else {" & vbCrLf)
                    sb.Append("     theData = theData+'&'+theID;" & vbCrLf)
                    sb.Append("   }" & vbCrLf)
                End If
            Else
                sb.Append("   var theData=theID;" & vbCrLf)
            End If

            sb.Append("   commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
            sb.Append("   $(this).dialog('close');" & vbCrLf)
            sb.Append("   return false;" & vbCrLf)
            sb.Append("   }" & vbCrLf)
            sb.Append("  }" & vbCrLf)
            sb.Append("});" & vbCrLf)

            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)


            'Build dialog
            sb.Append("<div class='selector555' id='" & id & "dialog' >" & vbCrLf)
            ' The dialog is a table: a label row, then the available list, the move buttons and
            ' the selected list, plus an optional free-text row. Web_UI_Util helpers open the
            ' table, rows and cells, and the closing tags are written directly here.
            sb.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "", "", HTML_TableAlign.NOT_SET, -1, -1))
            sb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NOT_SET, "", HTML_VertAlign.NOT_SET))
            sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.NOT_SET, False, 0, "", HTML_VertAlign.NOT_SET, 0, ""))
            sb.Append(Me.labelLeft)
            sb.Append("</td>")

            sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.NOT_SET, False, 0, "", HTML_VertAlign.NOT_SET, 0, ""))
            sb.Append("</td>")

            sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.NOT_SET, False, 0, "", HTML_VertAlign.NOT_SET, 0, ""))
            sb.Append(Me.labelRight)
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)

            sb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NOT_SET, "", HTML_VertAlign.NOT_SET))
            sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.NOT_SET, False, 0, "", HTML_VertAlign.NOT_SET, 0, ""))
            ' Option values and names are HTML-encoded here at build time, unlike jqMultiSelect,
            ' which encodes them when they are added.
            sb.Append("<select id='" & id & "_normal' size='10' class='selectorleft' style='display: block !important;'>" & vbCrLf)
            If items.Count > 0 Then
                Dim p As Pair
                For Each p In items
                    sb.Append("<option  value='" & HttpUtility.HtmlEncode(p.Value) & "'>" & HttpUtility.HtmlEncode(p.Name) & "</option>")
                Next
            End If
            sb.Append("</select>" & vbCrLf)
            sb.Append("</td>")

            sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.CENTER, False, 0, "", HTML_VertAlign.NOT_SET, 0, ""))
            sb.Append("<button id='" & id & "_buttonmoveright' class='selectorbuttonmoveright' >-></button>" & vbCrLf)
            sb.Append("<br><br>")
            sb.Append("<button id='" & id & "_buttonmoveleft' class='selectorbuttonmoveleft' ><-</button>" & vbCrLf)
            sb.Append("</td>")

            sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.NOT_SET, False, 0, "", HTML_VertAlign.NOT_SET, 0, ""))
            sb.Append("<select id='" & id & "_selected' size='10' class='selectorright' style='display: block !important;'>" & vbCrLf)
            If selectedItems.Count > 0 Then
                Dim p As Pair
                For Each p In selectedItems
                    sb.Append("<option  value='" & HttpUtility.HtmlEncode(p.Value) & "'>" & HttpUtility.HtmlEncode(p.Name) & "</option>")
                Next
            End If
            sb.Append("</select>" & vbCrLf)
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)

            If allowAddingMoreSelections Then
                sb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NOT_SET, "", HTML_VertAlign.NOT_SET))
                sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.NOT_SET, False, 0, "", HTML_VertAlign.NOT_SET, 0, ""))
                sb.Append("</td>")

                sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.NOT_SET, False, 0, "", HTML_VertAlign.NOT_SET, 0, ""))  'Seperator
                sb.Append("&nbsp;&nbsp;&nbsp;")
                sb.Append("</td>")

                sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.NOT_SET, False, 0, "", HTML_VertAlign.NOT_SET, 0, ""))
                sb.Append("<input class='selectoraddtextbox' type='text' size='22'  id=" & id & "_text value=''/>" & vbCrLf)
                sb.Append("<button class='selectoraddbutton' id='" & id & "_add" & "' >Add</button>" & vbCrLf)

                sb.Append("</td>")
                sb.Append("</tr>" & vbCrLf)
            End If

            sb.Append("</table>" & vbCrLf)

            sb.Append("</div>" & vbCrLf)

            ' With the button, the current selection is not shown on the page. The read-only input
            ' shows defaultText and takes its name from buildDefaultAttrs, so it is posted with
            ' the form.
            If defaultDisplayUseButton = True Then
                sb.Append("<button id='" & Me.id & "'>" & Me.label & "</button>")
            Else
                sb.Append("<input readonly=true type='" & Me.inputType & "' size='" & Me.size.ToString & "' " & Me.buildDefaultAttrs & " value='" & HttpUtility.HtmlEncode(Me.defaultText) & "'/>" & vbCrLf)
            End If

            Return sb.ToString

        End Function

    End Class

    ''' <summary>
    ''' Emits only an input and a floating label inside an md-form wrapper. No script is generated,
    ''' so this control sends its text only when its form is submitted. The value is HTML-encoded;
    ''' the label is inserted as given.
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
        Public editable As Boolean = False  'This only applies to non-dialog textboxes
        Public Sub New(ByVal p_name As String, ByVal p_inputType As String, ByVal p_defaultText As String, ByVal p_page As String, ByVal p_size As Integer, ByVal p_submit_form As Boolean)
            Me.id = p_name & ID_IDENT
            Me.name = p_name
            Me.inputType = p_inputType
            Me.defaultText = p_defaultText
            Me.page = p_page
            Me.size = p_size
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder
            sb.Append(vbCrLf & "<!-- jqTextBoxBootstrap " & id & "-->" & vbCrLf)

            ' Begin Bootstrap 4

            sb.Append("<div class='md-form mr-1'>")
            sb.Append("<input type='text' id='" & id & "' class='form-control' name='" & name & "' value='" & HttpUtility.HtmlEncode(defaultText) & "'>" & vbCrLf)
            sb.Append("<label for='" & id & "'>" & label & "</label>" & vbCrLf)
            sb.Append("</div>" & vbCrLf)

            ' End Bootstrap 4

            Return sb.ToString
        End Function


    End Class

    ''' <summary>
    ''' Text box that is either directly editable or read-only and edited through a small dialog.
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
        Public editable As Boolean = False  'This only applies to non-dialog textboxes
        Public Sub New(ByVal p_name As String, ByVal p_inputType As String, ByVal p_defaultText As String, ByVal p_page As String, ByVal p_size As Integer, ByVal p_submit_form As Boolean)
            Me.id = p_name & ID_IDENT
            Me.name = p_name
            Me.inputType = p_inputType
            Me.defaultText = p_defaultText
            Me.page = p_page
            Me.size = p_size
            Me.submitForm = p_submit_form
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder
            Dim [readonly] As String
            Dim onClickAddition As String = ""

            sb.Append(vbCrLf & "<!-- jqTextBox " & id & "-->" & vbCrLf)

            ' A non-editable box is read-only and opens a dialog on click. The dialog holds a
            ' second input with id <id>_text that starts with defaultText. An editable box gets no
            ' script at all.
            If Me.editable = False Then
                sb.Append("<script>" & vbCrLf)
                sb.Append("var theForm;" & vbCrLf)
                sb.Append("$(function() {" & vbCrLf)

                sb.Append(" $('#" & id & "').click(function() {" & vbCrLf)
                sb.Append("   if($(this)[0].form != undefined) {" & vbCrLf)
                sb.Append("      theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                sb.Append("   }" & vbCrLf)
                sb.Append("   $('#" & id & "dialog').dialog(" & Chr(34) & "open" & Chr(34) & ");" & vbCrLf)
                sb.Append("   var target = $('#" & id & "');" & vbCrLf)
                ' The dialog is opened first and then aligned so its left side sits at the input's
                ' left side; the inner input is then focused and its text selected.
                sb.Append("   $('#" & id & "dialog').dialog({ position: {" & vbCrLf)
                sb.Append("    my:             'left'," & vbCrLf)
                sb.Append("    at:             'left'," & vbCrLf)
                sb.Append("    of: $('#" & id & "')" & vbCrLf)
                sb.Append("   }});" & vbCrLf)
                sb.Append("   $('#" & id & "_text').focus();" & vbCrLf)
                sb.Append("   $('#" & id & "_text').select();" & vbCrLf)
                ' With no fixed dialogWidth, the dialog width follows the inner input: at least
                ' 130 pixels, plus 40. A 100-pixel input gives 170 and a 200-pixel input gives
                ' 240.
                If Me.dialogWidth = 0 Then  'This can resize the dialog box based on input size
                    sb.Append("   var w=$('#" & id & "_text').width();" & vbCrLf)
                    sb.Append("   if(w<130) w=130;" & vbCrLf)
                    sb.Append("   $('#" & id & "dialog').dialog( 'option', 'width', w+40);" & vbCrLf)
                End If
                sb.Append("   return(false);" & vbCrLf)
                sb.Append(" });" & vbCrLf)

                sb.Append("var d=$('#" & id & "dialog').dialog({" & vbCrLf)
                If Me.dialogWidth > 0 Then sb.Append("width: " & Me.dialogWidth.ToString & "," & vbCrLf)
                sb.Append("autoOpen: false," & vbCrLf)
                If modal = True Then
                    sb.Append("modal: true," & vbCrLf)
                Else
                    sb.Append("modal: false," & vbCrLf)
                End If
                sb.Append("resizable: false," & vbCrLf)
                sb.Append(" close: function() {" & vbCrLf)
                sb.Append("}," & vbCrLf)
                sb.Append(" buttons: {" & vbCrLf)
                sb.Append(" ""Cancel"":function() {" & vbCrLf)
                sb.Append("   $(this).dialog('close');" & vbCrLf)
                sb.Append("   return false;" & vbCrLf)
                sb.Append("   }," & vbCrLf)
                sb.Append(" ""Submit""" & ": function() {" & vbCrLf)
                ' Submit copies the dialog text into the visible input before posting, so the page
                ' shows the new value even though the server reply may not re-render it.
                sb.Append("   var theText=$('#" & id & "_text').val();" & vbCrLf)
                sb.Append("   $('#" & id & "').val(theText);" & vbCrLf)
                sb.Append("   theText=encodeURIComponent(theText);" & vbCrLf)

                ' If the caller gave the control an id other than name & ID_IDENT, that id is
                ' added as &id=... so the server can tell which box was edited.
                If id <> name & ID_IDENT Then onClickAddition = "+'&id=" & id & "'"
                ' With submitForm, the posted data is the serialized form, which already holds the
                ' updated visible input under the control's name. Otherwise only <name>=<encoded
                ' text> is sent.
                If submitForm Then
                    sb.Append("   var theData = theform.serialize();" & vbCrLf)
                    sb.Append("   theData = theData" & onClickAddition & ";" & vbCrLf)
                Else
                    sb.Append("   var theData='" & name & "='+theText" & onClickAddition & ";" & vbCrLf)
                End If
                sb.Append("   commonAjaxPost(theData,'" & page & "');" & vbCrLf)
                sb.Append("   $(this).dialog('close');" & vbCrLf)
                sb.Append("   return false;" & vbCrLf)
                sb.Append("   }" & vbCrLf)
                sb.Append("  }" & vbCrLf)
                sb.Append("});" & vbCrLf)

                ' Enter in any dialog present when this runs clicks the second button of whichever
                ' dialog is visible. Here that is Submit, which follows Cancel.
                sb.Append("$('.ui-dialog').keypress(function(e) {" & vbCrLf)
                sb.Append("  if ((e.which && e.which == 13) || (e.keyCode && e.keyCode == 13)) {" & vbCrLf)
                sb.Append("   $("".ui-dialog:visible"").find('.ui-dialog-buttonpane').find('button:eq(1)').click();" & vbCrLf)
                sb.Append("  }" & vbCrLf)
                sb.Append("});" & vbCrLf)

                sb.Append("});" & vbCrLf)
                sb.Append("</script>" & vbCrLf)

                sb.Append("<div id='" & id & "dialog' title='" & Me.dialogCaption & "'>" & vbCrLf)
                If promptText <> "" Then
                    sb.Append(promptText & "<br><br>")
                End If
                sb.Append("<input type='" & Me.inputType & "' size='" & Me.size.ToString & "'  id=" & id & "_text" & " value='" & HttpUtility.HtmlEncode(defaultText) & "'/>" & vbCrLf)
                sb.Append("</div>" & vbCrLf)
            End If

            ' The tooltip goes on a wrapping span, which is why buildDefaultAttrs is called with
            ' omitToolTip.
            If Me.toolTip <> "" Then sb.Append("<span title='" & HttpUtility.HtmlEncode(Me.toolTip) & "'>" & vbCrLf)
            [readonly] = IIf(Me.editable, "", "readonly='readonly'")
            If Me.label <> "" Then
                sb.Append(label & "<br>")
            End If
            sb.Append("<input " & [readonly] & " type='" & Me.inputType & "' size='" & Me.size.ToString & "' " & Me.buildDefaultAttrs(True) & " value='" & HttpUtility.HtmlEncode(defaultText) & "'/>" & vbCrLf)
            If Me.toolTip <> "" Then sb.Append("</span>")
            Return sb.ToString
        End Function
    End Class

    ''' <summary>
    ''' Absolutely or relatively positioned panel with an optional header and HTML content. In edit
    ''' mode it can be dragged and resized, and changes are reported through makeDraggable and
    ''' makeResizable.
    ''' </summary>
    Public Class jqContainer
        Inherits jqBase
        Public title As String = ""
        Public titleImage As String = ""
        Public content As String = ""
        Public nested As Boolean
        Public parentID As String = ""
        Public edit As Boolean
        Public clickNameValue As String = ""
        Public backgroundImage As String = ""
        Public backgroundColor As String = "transparent"
        Public stretchBackgroundImage As Boolean
        Public contextMenuPostData As String = ""
        Public positionAbsolute As Boolean = True
        Public keepAspectRatio As Boolean = False
        Public grid As String = "[1, 1]"

        ''' <summary>
        ''' Position and size arguments are stored in the inherited left/top/width/height fields,
        ''' and the element id is the name plus ID_IDENT.
        ''' </summary>
        Public Sub New(ByVal p_name As String, ByVal p_parentID As String, ByVal p_title As String, ByVal p_title_image As String, ByVal p_top As Integer, ByVal p_left As Integer, ByVal p_width As Integer, ByVal p_height As Integer, ByVal p_content As String, ByVal p_nested As Boolean, ByVal p_page As String, ByVal p_edit As Boolean)
            Me.title = p_title
            Me.titleImage = p_title_image
            Me.top = p_top
            Me.left = p_left
            Me.width = p_width
            Me.height = p_height
            Me.content = p_content
            Me.id = p_name & ID_IDENT
            Me.name = p_name
            Me.parentID = p_parentID
            Me.nested = p_nested
            Me.page = p_page
            Me.edit = p_edit

            ' If we always set a class, there seems to be some weird JQuery that will add default JQuery formatting
            '  if we don't set the class right, we can turn off all that formatting.
            If Me.nested Then
                If p_edit Then
                    className = "status-content-edit ui-widget-content"
                Else
                    className = "status-content"
                End If
            Else
                If p_edit Then
                    className = "status-parent-edit ui-widget-content"
                Else
                    className = "status-parent"
                End If
            End If

        End Sub

        Public Function build() As String
            Dim sb As New System.Text.StringBuilder
            Dim bk_image As String = ""
            Dim bk_color As String = ""

            sb.Append(vbCrLf & "<!-- jqContainer " & Me.id & "-->" & vbCrLf)

            ' Edit mode uses the grid array and the parent id for dragging limits. A click posts
            ' clickNameValue plus &id=<element id> when set, and always returns false so the click
            ' goes no further.
            If Me.edit = True Then
                sb.Append("<script type=""text/javascript"">" & vbCrLf)

                sb.Append("$(function() {" & vbCrLf)
                sb.Append(" makeDraggable('" & Me.id & "'," & IIf(Me.parentID = "", "''", "'" & Me.parentID & "'") & ",'" & page & "'," & grid & ");" & vbCrLf)
                sb.Append(" makeResizable('" & Me.id & "','" & page & "'," & IIf(Me.keepAspectRatio = True, "true", "false") & ");" & vbCrLf)

                sb.Append("$('#" & Me.id & "').click(function() {" & vbCrLf)
                If Me.clickNameValue <> "" Then
                    sb.Append("  theData='" & Me.clickNameValue & "&id='+this.id;" & vbCrLf)
                    sb.Append("  commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
                End If
                sb.Append(" return false;" & vbCrLf)
                sb.Append("});" & vbCrLf)

                ' The context menu is suppressed. When contextMenuPostData is set, it is posted as
                ' given to the page 'status', not to the control's page.
                sb.Append(" $('#" & Me.id & "').bind('contextmenu',function(e){" & vbCrLf)
                If Me.contextMenuPostData <> "" Then
                    sb.Append("   commonAjaxPost('" & Me.contextMenuPostData & "','status');" & vbCrLf)
                End If
                sb.Append("  return false;" & vbCrLf)
                sb.Append(" });" & vbCrLf)
                sb.Append("});" & vbCrLf)
                sb.Append("</script>" & vbCrLf)

            Else
                If clickNameValue <> "" Then
                    sb.Append("<script type=""text/javascript"">" & vbCrLf)
                    sb.Append("$(function() {" & vbCrLf)

                    sb.Append("$('#" & Me.id & "').click(function() {" & vbCrLf)
                    sb.Append("  theData='" & Me.clickNameValue & "&id='+this.id;" & vbCrLf)
                    sb.Append("  commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
                    sb.Append("});" & vbCrLf)
                    sb.Append("});" & vbCrLf)
                    sb.Append("</script>" & vbCrLf)

                End If
            End If

            ' A background colour applies only when there is no background image. 'transparent' is
            ' written as is, and outside edit mode it also removes the border. Any other value is
            ' taken as hex without '#': 'ff0000' becomes background:#ff0000.
            If Me.backgroundColor <> "" And Me.backgroundImage = "" Then
                If Me.backgroundColor.ToLower = "transparent" Then
                    If Me.edit = True Then
                        bk_color = " background:" & Me.backgroundColor & "; "
                    Else
                        bk_color = " background:" & Me.backgroundColor & "; border: 0px;  "
                    End If
                Else
                    bk_color = " background:#" & Me.backgroundColor & ";"
                End If
            End If

            ' The image is not repeated; stretchBackgroundImage scales it to 100% of the
            ' container.
            If Me.backgroundImage <> "" Then
                bk_image = "background-image: url(" & Me.backgroundImage & "); background-repeat: no-repeat; "

                If Me.stretchBackgroundImage = True Then
                    bk_image &= " background-size:100%;"
                End If
            End If

            ' Top-level containers take absolute or relative position from positionAbsolute and
            ' may show a title image. Nested ones are always absolute with overflow hidden, so
            ' content cannot spill outside the parent.
            If Me.nested = False Then
                sb.Append("<div " & Me.buildDefaultAttrs & " style='" & bk_image & bk_color & " position:" & IIf(Me.positionAbsolute = True, "absolute", "relative") & "; top: " & Me.top.ToString & "px; left: " & Me.left.ToString & "px; width:" & Me.width.ToString & "px; height:" & Me.height.ToString & "px;' >" & vbCrLf)
                If Me.titleImage <> "" Then
                    sb.Append("<img class='status-icon' src='" & titleImage & "'/>" & vbCrLf)
                End If
            Else
                sb.Append("<div " & Me.buildDefaultAttrs & " style='" & bk_image & bk_color & " position:absolute; overflow:hidden; top: " & Me.top.ToString & "px; left: " & Me.left.ToString & "px; width:" & Me.width.ToString & "px; height:" & Me.height.ToString & "px;' >" & vbCrLf)
            End If

            ' The header div is shown only when a title is set, with a different id in edit mode.
            If Me.title <> "" Then
                If Me.edit = True Then
                    sb.Append("<div id='header_status_edit' class='ui-widget-header' style='overflow:hidden;' >" & vbCrLf)
                Else
                    sb.Append("<div id='header_status' class='ui-widget-header' style='overflow:hidden;' >" & vbCrLf)
                End If
                sb.Append(title)
                sb.Append("</div>" & vbCrLf)
            End If

            If Me.edit = True Then
                sb.Append(Me.content)
            Else
                sb.Append(Me.content)
            End If
            sb.Append("</div>" & vbCrLf)
            Return sb.ToString
        End Function
    End Class

    ''' <summary>
    ''' Holds the content and the two labels of a jqSlidingTab; name is the suffix posted as &lt;tab
    ''' id&gt;=&lt;name&gt;_open or _close.
    ''' </summary>
    Public Class tabContent
        Public ID As String = ""
        Public name As String = "tab"
        Public contentID As String = "0"
        Private mvarContent As New System.Text.StringBuilder()
        Public tabName As New tName()

        Public Class tName
            Private mvarSel As String = ""
            Private mvarUnsel As String = ""

            ''' <summary>
            ''' Setting either label also fills the other when the other is empty or blank. Setting
            ''' Selected to 'Open' while Unselected is empty makes both 'Open', so a single label is
            ''' enough. Setting Nothing or '' clears only that label.
            ''' </summary>
            Public Property Selected() As String
                Get
                    If String.IsNullOrEmpty(mvarSel) Then Return ""
                    Return mvarSel
                End Get
                Set(ByVal Value As String)
                    If String.IsNullOrEmpty(Value) Then
                        mvarSel = ""
                        Exit Property
                    End If
                    mvarSel = Value
                    If String.IsNullOrEmpty(mvarUnsel) Then
                        mvarUnsel = mvarSel
                        Exit Property
                    End If
                    If String.IsNullOrEmpty(mvarUnsel.Trim) Then mvarUnsel = mvarSel
                End Set
            End Property

            Public Property Unselected() As String
                Get
                    If String.IsNullOrEmpty(mvarUnsel) Then Return ""
                    Return mvarUnsel
                End Get
                Set(ByVal Value As String)
                    If String.IsNullOrEmpty(Value) Then
                        mvarUnsel = ""
                        Exit Property
                    End If
                    mvarUnsel = Value
                    If String.IsNullOrEmpty(mvarSel) Then
                        mvarSel = mvarUnsel
                        Exit Property
                    End If
                    If String.IsNullOrEmpty(mvarSel.Trim) Then mvarSel = mvarUnsel
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Reading returns all content so far. Assigning replaces it, and assigning Nothing or ''
        ''' clears it. AddContent appends only non-empty text.
        ''' </summary>
        Public Property t() As String
            Get
                Return mvarContent.ToString
            End Get

            Set(ByVal Value As String)
                If String.IsNullOrEmpty(Value) = True Then
                    mvarContent.Length = 0
                    Exit Property
                End If
                mvarContent.Length = 0
                mvarContent.Append(Value)
            End Set
        End Property

        Public Sub AddContent(ByVal TabContent As String)
            If String.IsNullOrEmpty(TabContent) = False Then mvarContent.Append(TabContent)
        End Sub
    End Class

    ''' <summary>
    ''' Checkbox whose state is posted as checked or unchecked. A separate hidden input carries the
    ''' value because a plain checkbox sends nothing when it is unticked.
    ''' </summary>
    Public Class jqCheckBox
        Inherits jqBase
        Public autoPostBack As Boolean = False
        Public checked As Boolean
        Public submitForm As Boolean = True
        Public functionToCallOnClick As String = ""
        Public sliderStyle As Boolean = False
        Public labelStyle As String = ""
        Public LabelOnLeft As Boolean

        Public Sub New(ByVal p_name As String, ByVal p_label As String, ByVal p_page As String, ByVal p_autoPostBack As Boolean, ByVal p_submit_form As Boolean)
            Me.id = p_name & ID_IDENT
            Me.name = p_name
            Me.label = p_label
            Me.page = p_page
            Me.autoPostBack = p_autoPostBack
            Me.submitForm = p_submit_form
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder
            Dim t As String = ""
            Dim chkd As String = ""
            Dim nm As String = ""
            ' When submitting or posting back, the visible checkbox's id and name get the prefix
            ' cb_. This leaves the plain id and name for the hidden input: for name 'night', the
            ' checkbox becomes cb_night... and the hidden input keeps night.
            t = buildDefaultAttrs()
            If Me.submitForm Or Me.autoPostBack Then
                nm = "cb_"
                t = Replace(t, "id='", "id='" & nm)
                t = Replace(t, "name='", "name='" & nm)
            End If

            sb.Append(vbCrLf & "<!-- jqCheckBox " & Me.id & "-->" & vbCrLf)

            sb.Append("<script>" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)

            If Me.sliderStyle Then
                sb.Append("$('#" & nm & id & "').checkbox({tooltip:'" & HttpUtility.HtmlEncode(toolTip) & "'});" & vbCrLf)
            Else
                sb.Append("$('#" & nm & id & "').checkbox({cls:'jquery-safari-checkbox',tooltip:'" & HttpUtility.HtmlEncode(toolTip) & "'});" & vbCrLf)
            End If

            ' The check and uncheck handlers run functionToCallOnClick first, then write the new
            ' state into the hidden input. They then build either the serialized form or
            ' <name>=<state>, each followed by &id=<id>, and post only when autoPostBack is set.
            sb.Append("$('#" & nm & id & "').bind('check',function() {" & vbCrLf)
            sb.Append(Me.functionToCallOnClick & vbCrLf)
            sb.Append(" var value='checked';" & vbCrLf)
            sb.Append("  var theID='" & Me.name & "='+value;" & vbCrLf)
            If Me.submitForm Or Me.autoPostBack Then
                sb.Append("   $('#" & id & "').val('checked');" & vbCrLf)
            End If
            If Me.submitForm Then
                sb.Append("   var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                sb.Append("   var theData = theform.serialize();" & vbCrLf)
                sb.Append("   theData = theData+'&id=" & id & "';" & vbCrLf)
            Else
                sb.Append("   theData=theID+'&id=" & id & "';" & vbCrLf)
            End If
            If Me.autoPostBack Then
                sb.Append("commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
            End If
            sb.Append(" });" & vbCrLf)

            sb.Append("$('#" & nm & id & "').bind('uncheck',function() {" & vbCrLf)
            sb.Append(Me.functionToCallOnClick & vbCrLf)
            sb.Append(" var value='unchecked';" & vbCrLf)
            sb.Append(" var theID='" & Me.name & "='+value;" & vbCrLf)
            If Me.submitForm Or Me.autoPostBack Then
                sb.Append("   $('#" & id & "').val('unchecked');" & vbCrLf)
            End If
            If Me.submitForm Then
                sb.Append("   var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                sb.Append("   var theData = theform.serialize();" & vbCrLf)
                sb.Append("   theData=theData+'&id=" & id & "';" & vbCrLf)
            Else
                sb.Append("   theData=theID+'&id=" & id & "';" & vbCrLf)
            End If
            If Me.autoPostBack Then
                sb.Append("commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
            End If
            sb.Append(" });" & vbCrLf)

            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)

            'this hidden control will transfer the value of the checkbox to the submit in either "checked"/"unchecked"
            'since you can't pick it up from the form post from a checkbox control
            If (Me.submitForm Or Me.autoPostBack) And (Me.enabled = True) Then
                ' A disabled box gets no hidden input, so nothing under the control's name is sent
                ' with the form.
                chkd = IIf(checked = True, "checked", "unchecked")
                sb.Append("<input type='hidden' value='" & chkd & "' id='" & Me.id & "' name='" & Me.name & "'>")
            End If

            sb.Append("<span class='custom-control custom-checkbox'>" & vbCrLf)
            ' The label may sit before or after the box and points at the prefixed checkbox id so
            ' that clicking it toggles the box.
            If Me.label <> "" And Me.LabelOnLeft Then
                sb.Append("<label class='custom-control-label' for='" & nm & id & "' style='" & Me.labelStyle & "'>" & Me.label & "</label>" & vbCrLf)
            End If
            If checked Then
                sb.Append("<input class='custom-control-input' type='checkbox' " & t & " checked>")
            Else
                sb.Append("<input class='custom-control-input' type='checkbox' " & t & ">")
            End If
            If Me.label <> "" And Not Me.LabelOnLeft Then
                sb.Append("<label class='custom-control-label' for='" & nm & id & "' style='" & Me.labelStyle & "'>" & Me.label & "</label>" & vbCrLf)
            End If
            sb.Append("</span>" & vbCrLf)

            Return sb.ToString
        End Function


    End Class

    ''' <summary>
    ''' Collapsible section with a header, two labels and a content panel. Its open and close
    ''' functions are global so handleResponse can call them by name.
    ''' </summary>
    Public Class jqSlidingTab
        Inherits jqBase
        Public tab As New tabContent
        Public submitForm As Boolean
        Public debug As Boolean = False
        Public initiallyOpen As Boolean = False
        Public callGetOnOpenClose As Boolean = False ' If this set to true, then a JQuery .get to page will be done on a close and open with a parameter of {id}=Open or {id}=Close

        ''' <summary>
        ''' The element id is the name exactly as given, without ID_IDENT, because the generated
        ''' global function names &lt;id&gt;_open and &lt;id&gt;_close are built from it.
        ''' </summary>
        Public Sub New(ByVal p_name As String, ByVal p_page As String, p_submit_form As Boolean)

            Me.id = p_name
            Me.page = p_page
            Me.submitForm = p_submit_form

        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append(vbCrLf & "<!-- jqSlidingTab " & Me.id & "-->" & vbCrLf)

            sb.Append("<script type=""text/javascript"">" & vbCrLf)

            sb.Append("$(document).ready(function(){" & vbCrLf)

            ' Sets the initial state on load: either shows the content with the collapse icon and
            ' the selected label, or hides the content and the selected label. The header itself
            ' is shown in both cases.
            If initiallyOpen Then
                sb.Append(" $('#" & id & "_span').removeClass('ui-icon-expand').addClass('ui-icon-collapse');" & vbCrLf)
                sb.Append(" $('#" & id & "_unsel').hide();" & vbCrLf)
                sb.Append(" $('#" & id & "_sel').show();" & vbCrLf)
                sb.Append("$('#" & id & "_content').show();" & vbCrLf)
            Else
                sb.Append("$('#" & id & "_content').hide();" & vbCrLf)
                sb.Append("$('#" & id & "_sel').hide();" & vbCrLf)
            End If
            sb.Append("$('#" & id & "').show();" & vbCrLf)

            ' A disabled tab closes the ready block here and gets neither the click handler nor
            ' the open and close functions.
            If Me.enabled = False Then
                sb.Append("});" & vbCrLf)
            End If
            If Me.enabled = True Then
                sb.Append("$('#" & id & "_span').click(function(){" & vbCrLf)
                sb.Append("var divs = $('#" & id & "').find('div');" & vbCrLf)
                sb.Append("if($('#" & id & "_content').is("":visible"")) {" & vbCrLf)
                sb.Append("var formid=$(this).closest('form').attr('id');" & vbCrLf)
                sb.Append(id & "_close(formid);" & vbCrLf)
                sb.Append("}" & vbCrLf)
                sb.Append("else {" & vbCrLf)
                sb.Append("var formid=$(this).closest('form').attr('id');" & vbCrLf)
                sb.Append(id & "_open(formid);" & vbCrLf)
                sb.Append("}" & vbCrLf)
                sb.Append("});" & vbCrLf)
                sb.Append("});" & vbCrLf)

                ' Both functions return early if the panel is already in the target state, so
                ' repeated calls from replies change nothing. Each posts <id>=<tab name>_open or
                ' _close, after the serialized form of the nearest enclosing form when submitForm
                ' is set, and then slides the panel over 200 ms.
                sb.Append("function " & id & "_open(formid) {" & vbCrLf)
                sb.Append(" if ($('#" & id & "_content').is(':visible')) return;" & vbCrLf)
                sb.Append(" $('#" & id & "_span').removeClass('ui-icon-expand').addClass('ui-icon-collapse');" & vbCrLf)
                sb.Append(" $('#" & id & "_unsel').hide();" & vbCrLf)
                sb.Append(" $('#" & id & "_sel').show();" & vbCrLf)
                ' With callGetOnOpenClose, opening shows 'Loading...' and after 100 ms fetches
                ' page?<id>=<tab name>_open with GET, replacing the content with the reply;
                ' closing fetches the _close variant at once.
                If Me.callGetOnOpenClose Then
                    sb.Append("$('div#" & id & "_content').html('Loading...');" & vbCrLf)
                    sb.Append(" setTimeout(function(){" & vbCrLf)
                    sb.Append(" $.get('" & page & "?" & id & "=" & tab.name & "_open', function(data) {" & vbCrLf)
                    sb.Append("  $('div#" & id & "_content').empty().html(data);" & vbCrLf)
                    sb.Append(" });" & vbCrLf)
                    sb.Append("}, 100);" & vbCrLf)
                End If
                sb.Append(" var theID='" & id & "=" & tab.name & "_open';" & vbCrLf)
                If submitForm Then
                    sb.Append("if(formid==null) {" & vbCrLf)
                    sb.Append("alert('Could not find form for this control!');" & vbCrLf)
                    sb.Append("}" & vbCrLf)
                    sb.Append("   var theform =$('#'+formid);" & vbCrLf)
                    sb.Append("   var theData = theform.serialize();" & vbCrLf)
                    sb.Append("   theData = theData+'&'+theID;" & vbCrLf)
                Else
                    sb.Append("   theData=theID;" & vbCrLf)
                End If
                sb.Append(" commonAjaxPost(theData,'" & page & "');" & vbCrLf)
                sb.Append(" $('#" & id & "_content').slideToggle(200);" & vbCrLf)
                sb.Append("}" & vbCrLf)

                sb.Append("function " & id & "_close(formid) {" & vbCrLf)
                sb.Append(" if (!($('#" & id & "_content').is(':visible'))) return;" & vbCrLf)
                sb.Append(" $('#" & id & "_span').removeClass('ui-icon-collapse').addClass('ui-icon-expand');" & vbCrLf)
                sb.Append(" $('#" & id & "_sel').hide();" & vbCrLf)
                sb.Append(" $('#" & id & "_unsel').show();" & vbCrLf)
                If Me.callGetOnOpenClose Then
                    sb.Append(" $.get('" & page & "?" & id & "=" & tab.name & "_close', function(data) {" & vbCrLf)
                    sb.Append("  $('div#" & id & "_content').empty().html(data);" & vbCrLf)
                    sb.Append(" });" & vbCrLf)
                End If
                sb.Append(" var theIDc='" & id & "=" & tab.name & "_close';" & vbCrLf)
                If submitForm Then
                    sb.Append("if(formid==null) {" & vbCrLf)
                    sb.Append("alert('Could not find form for this control!');" & vbCrLf)
                    sb.Append("}" & vbCrLf)
                    sb.Append("   var theform =$('#'+formid);" & vbCrLf)
                    sb.Append("   var theData = theform.serialize();" & vbCrLf)
                    sb.Append("   theData = theData+'&'+theIDc;" & vbCrLf)
                Else
                    sb.Append("   theData=theIDc;" & vbCrLf)
                End If
                sb.Append(" commonAjaxPost(theData,'" & page & "');" & vbCrLf)
                sb.Append("  $('#" & id & "_content').slideToggle(200);" & vbCrLf)
                sb.Append("}" & vbCrLf)

            End If

            sb.Append("</script>" & vbCrLf)

            ' Script the caller added with AddScript is emitted right after the generated block
            ' and before the markup.
            sb.Append(script)

            ' A left other than -1 wraps the whole tab in an absolutely placed div at left/top.
            If Me.left <> -1 Then
                sb.Append("<div style='left:" & left & "px; top:" & Me.top & "px; position:absolute;'>" & vbCrLf)
            End If

            If enabled Then
                ' A disabled header loses its pointer cursor and gets the ui-state-disabled class;
                ' the tooltip is placed on the icon span.
                sb.Append("<div id='" & id & "' class='slidingDivHeader ui-state-default '>" & "<span " & IIf(Me.toolTip = "", "", "title='" & HttpUtility.HtmlEncode(toolTip) & "'") & " id='" & id & "_span' style='cursor:pointer;display:inline-block' class='ui-icon-expand'></span>" & vbCrLf)
            Else
                sb.Append("<div id='" & id & "' class='slidingDivHeader ui-state-default ui-state-disabled'>" & "<span " & IIf(Me.toolTip = "", "", "title='" & HttpUtility.HtmlEncode(toolTip) & "'") & " id='" & id & "_span' style='display:inline-block' class='ui-icon-expand'></span>" & vbCrLf)
            End If

            ' A disabled tab renders only the unselected label.
            If enabled Then
                sb.Append("<div class='slidingDivLabel'  id='" & id & "_unsel" & "'>" & tab.tabName.Unselected & "</div>" & "<div id='" & id & "_sel" & "' class='slidingDivLabel'>" & tab.tabName.Selected & "</div>" & vbCrLf)
            Else
                sb.Append("<div class='slidingDivLabel'  id='" & id & "_unsel" & "'>" & tab.tabName.Unselected & "</div>" & vbCrLf)
            End If
            sb.Append("<div class='slidingDivContent' id='" & id & "_content" & "'>" & vbCrLf)
            sb.Append(tab.t & vbCrLf)
            sb.Append("</div>" & vbCrLf)
            sb.Append("</div>" & vbCrLf)

            If Me.left <> -1 Then sb.Append("</div>" & vbCrLf)

            Return sb.ToString

        End Function
    End Class


    ''' <summary>
    ''' Single-choice dropdown that can post on every change.
    ''' </summary>
    Public Class jqDropList
        Inherits jqBase
        Public items As New List(Of Pair)
        Public selectedItemIndex As Integer
        Public autoPostBack As Boolean = True
        Public submitForm As Boolean
        Public stayOnPage As Boolean = True
        Public Repost As Boolean = False
        Public functionToCallOnClick As String = ""

        Public Sub New(ByVal p_name As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            Me.name = p_name
            Me.id = p_name & ID_IDENT
            Me.page = p_page
            Me.submitForm = p_submit_form
            Me.className = "jqDropList"
        End Sub

        ''' <summary>
        ''' selectedItemIndex records the last item added with p_selected. It starts at 0, so with
        ''' no item flagged the first option is selected.
        ''' </summary>
        Public Sub AddItem(ByVal p_name As String, ByVal p_value As String, ByVal p_selected As Boolean)
            Dim s As New Pair
            s.Name = p_name
            s.Value = p_value
            Me.items.Add(s)
            If p_selected Then selectedItemIndex = Me.items.Count - 1
        End Sub

        Public Sub ClearItems()
            Me.items.Clear()
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder
            Dim sel As String = ""

            sb.Append(vbCrLf & "<!-- jqDropList " & Me.id & "-->" & vbCrLf)

            ' The change handler runs functionToCallOnClick, then posts either the serialized form
            ' plus &id=<id> or id=<id>&<name>=<encoded value>.
            If Me.autoPostBack = True Then
                sb.Append("<script>" & vbCrLf)
                ' With Repost, the change handler is bound as soon as the script runs instead of
                ' waiting for document ready.
                If Me.Repost = False Then
                    sb.Append("$(function() {" & vbCrLf)
                End If
                sb.Append(" $('#" & id & "').change( function() {" & vbCrLf)

                If String.IsNullOrEmpty(Me.functionToCallOnClick.Trim) = False Then
                    sb.Append(Me.functionToCallOnClick & vbCrLf)
                End If
                sb.Append("  var value = $(this).val();" & vbCrLf)
                sb.Append("  value = encodeURIComponent(value);" & vbCrLf)
                sb.Append("  var theID;" & vbCrLf)
                If submitForm Then
                    sb.Append("   var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                    sb.Append("   var theData = theform.serialize()+'&id='+'" & id & "';" & vbCrLf)
                Else
                    sb.Append("  theID='id=" & id & "&" & name & "='+value;" & vbCrLf)
                    sb.Append("   theData=theID;" & vbCrLf)
                End If
                sb.Append("commonAjaxPost(theData,'" & page & "');" & vbCrLf)
                ' With stayOnPage false, the page reloads right after the post is started.
                If Me.stayOnPage = False Then
                    sb.Append("location.reload();" & vbCrLf)
                    sb.Append(" return false;" & vbCrLf)
                End If
                sb.Append(" });" & vbCrLf)
                If Me.Repost = False Then
                    sb.Append("});" & vbCrLf)
                End If
                sb.Append("</script>" & vbCrLf)
            End If
            If Me.left <> -1 Then
                sb.Append("<div style='left:" & left & "px; top:" & Me.top & "px; position:absolute;'>" & vbCrLf)
            End If

            If Me.label <> "" Then
                sb.Append(label & "<br>")
            End If

            ' The select takes its attributes from buildDefaultAttrs, including the jqDropList
            ' class set in the constructor.
            sb.Append("<select " & buildDefaultAttrs() & ">" & vbCrLf)
            Dim p As Pair
            Dim i As Integer
            ' i counts options so that exactly the one at selectedItemIndex is marked selected;
            ' values and names are HTML-encoded.
            If items.Count > 0 Then
                For Each p In items
                    If i = selectedItemIndex Then
                        sel = "selected='selected'"
                    End If
                    sb.Append("<option " & sel & " value='" & HttpUtility.HtmlEncode(p.Value) & "'>" & HttpUtility.HtmlEncode(p.Name) & "</option>")
                    sel = ""
                    i += 1
                Next
            End If
            sb.Append("</select>" & vbCrLf)

            If Me.left <> -1 Then sb.Append("</div>" & vbCrLf)
            Return sb.ToString

        End Function


    End Class

    ''' <summary>
    ''' Time input driven by the timepicker plugin and set up from the current culture's AM/PM
    ''' designators and time separator.
    ''' </summary>
    Public Class jqTimePicker
        Inherits jqBase
        Public ampm As Boolean = False
        Public minutesSeconds As Boolean = False
        Public defaultValue As String = "12:00 PM"
        Public editable As Boolean = False
        Public submitForm As Boolean
        Public size As Integer = 8
        Public showSeconds As Boolean
        Public hourText As String = "Hour"
        Public minuteText As String = "Minute"
        Public secondText As String = "Second"

        Public Sub New(ByVal p_name As String, ByVal p_label As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            Me.id = p_name & ID_IDENT
            Me.name = p_name
            Me.label = p_label
            Me.page = p_page
            Me.submitForm = p_submit_form
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            ' The script buffer is cleared first so a second Build does not repeat the script.
            Me.script.Length = 0
            Dim an As System.Globalization.DateTimeFormatInfo = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat
            ' A short time pattern containing H is a 24-hour format, so the AM/PM display is
            ' turned off: 'HH:mm' forces ampm to false, while 'h:mm tt' leaves the caller's
            ' choice.
            If an.ShortTimePattern.Contains("H") Then Me.ampm = False

            AddScript(vbCrLf & "<!-- jqTimePicker " & Me.id & "-->" & vbCrLf)

            Me.AddScript("<script>" & vbCrLf)
            Me.AddScript("$(function() {" & vbCrLf)
            Me.AddScript("$('#" & id & "').timepicker({" & vbCrLf)

            ' AM/PM text and the separator come from the current culture, so the picker writes
            ' times the server can read back in that culture.
            Me.AddScript("  amPmText:['" & an.AMDesignator & "','" & an.PMDesignator & "']," & vbCrLf)
            Me.AddScript("  timeSeparator: '" & an.TimeSeparator & "'," & vbCrLf)
            Me.AddScript("  showLeadingZero: false," & vbCrLf)
            Me.AddScript("  zIndex: 1000," & vbCrLf)
            Me.AddScript("  minutes: { starts:0, ends:59, interval: 1 }," & vbCrLf)
            Me.AddScript("")

            ' minutesSeconds reuses the picker for minutes and seconds: the hour column is
            ' labelled with minuteText and runs 0 to 59, and the minute column is labelled with
            ' secondText.
            If Me.minutesSeconds = True Then
                Me.AddScript("  hourText: '" & Me.minuteText & "'," & vbCrLf)
                Me.AddScript("  minuteText: '" & Me.secondText & "'," & vbCrLf)
                Me.AddScript("  hours: { starts:0, ends:59 }," & vbCrLf)
            Else
                Me.AddScript("  hourText: '" & Me.hourText & "'," & vbCrLf)
                Me.AddScript("  minuteText: '" & Me.minuteText & "'," & vbCrLf)
                Me.AddScript("  secondText: '" & Me.secondText & "'," & vbCrLf)
                Me.AddScript("  minutesSeconds: false," & vbCrLf)
            End If

            If ampm Then
                Me.AddScript("  showPeriodLabels: true," & vbCrLf)
                Me.AddScript("  showPeriod: true," & vbCrLf)
            Else
                Me.AddScript("  showPeriodLabels: false," & vbCrLf)
                Me.AddScript("  showPeriod: false," & vbCrLf)
            End If

            If showSeconds Then Me.AddScript("  showSeconds: true," & vbCrLf)

            Me.AddScript("  onClose: function() {" & vbCrLf)
            Me.AddScript("   var theData;" & vbCrLf)
            ' On close, posts the serialized form or <id>=<time>, with the time read from the
            ' picker.
            Me.AddScript("   var timeval=$('#" & Me.id & "').timepicker('getTime');" & vbCrLf)

            Me.AddScript("   var theID='" & Me.id & "='+timeval;" & vbCrLf)
            If submitForm Then
                Me.AddScript("   var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                Me.AddScript("   var theData = theform.serialize();" & vbCrLf)
            Else
                Me.AddScript("   theData=theID;" & vbCrLf)
            End If
            Me.AddScript("   commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)

            Me.AddScript("  }" & vbCrLf)

            Me.AddScript(" });" & vbCrLf)
            Me.AddScript("});" & vbCrLf)    'docReady
            Me.AddScript("</script>" & vbCrLf)

            sb.Append(Me.script)
            If Me.left <> -1 Then
                sb.Append("<div style='left:" & left & "px; top:" & Me.top & "px; position:absolute;'>" & vbCrLf)
            End If
            ' The input is read-only unless editable is set, so values normally come only from the
            ' picker. label is written before it as plain text.
            If editable = False Then
                sb.Append(label & "<input size='" & size.ToString & "' " & Me.buildDefaultAttrs() & " type='text' value='" & defaultValue & "' readonly='readonly'>" & vbCrLf)
            Else
                sb.Append(label & "<input size='" & size.ToString & "' " & Me.buildDefaultAttrs() & " type='text' value='" & defaultValue & "'>" & vbCrLf)
            End If

            If Me.left <> -1 Then sb.Append("</div>" & vbCrLf)
            Return sb.ToString

        End Function
    End Class


    ''' <summary>
    ''' Date input driven by the datepicker plugin, using a date format derived from the current
    ''' culture by GetDateFormats.
    ''' </summary>
    Public Class jqDatePicker
        Inherits jqBase
        Public submitForm As Boolean
        Public size As Integer = 8
        Public multipleDates As Boolean
        Public allowWildcards As Boolean
        ''' <summary>
        ''' Evaluated when the control is constructed, giving today's date as the current culture's
        ''' short date text.
        ''' </summary>
        Public defaultDate As String = Now.ToShortDateString
        Public postSeperator As String = ","

        Public Sub New(ByVal p_name As String, ByVal p_label As String, ByVal p_page As String, ByVal p_submit_form As Boolean, ByVal p_post_seperator As String)
            Me.name = p_name
            Me.id = p_name & ID_IDENT
            Me.label = p_label
            Me.page = p_page
            Me.submitForm = p_submit_form
            Me.postSeperator = p_post_seperator
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            Me.script.Length = 0
            Dim csharpFormat As String = ""
            Dim jqueryFormat As String = ""

            ' Gets matching .NET and picker formats; for an unsupported culture pattern both fall
            ' back to the ISO layout.
            GetDateFormats(System.Globalization.CultureInfo.CurrentCulture, csharpFormat, jqueryFormat)
            Dim shownDate As String = Me.defaultDate
            Dim parsedDate As Date
            ' The default date is parsed in the current culture and re-rendered in the .NET format
            ' with the invariant culture, so the initial text matches the picker's dateFormat. If
            ' parsing fails, the text is shown unchanged.
            If Date.TryParse(Me.defaultDate, parsedDate) Then shownDate = parsedDate.ToString(csharpFormat, System.Globalization.CultureInfo.InvariantCulture)

            AddScript(vbCrLf & "<!-- jqDatePicker " & Me.id & "-->" & vbCrLf)
            AddScript("<script>" & vbCrLf)
            AddScript("$(function() {" & vbCrLf)
            AddScript("$('#" & id & "').datepicker({" & vbCrLf)
            ' multipleDates, postSeperator and allowWildcards are passed to the picker as options
            ' only when enabled.
            If Me.multipleDates Then
                AddScript("    multipleDates: true," & vbCrLf)
                AddScript("    postSeperator: '" & Me.postSeperator & "'," & vbCrLf)
            End If
            If Me.allowWildcards Then
                AddScript("    allowWildcards: true," & vbCrLf)
            End If
            AddScript("    dateFormat: '" & jqueryFormat & "'," & vbCrLf)
            AddScript("    onClose: function(dateText, inst) {" & vbCrLf)
            ' On close, posts the serialized form or <id>=<date text>, with dateText as written by
            ' the picker in dateFormat.
            AddScript("    var theID='" & Me.id & "'+'='+dateText;" & vbCrLf)
            If Me.submitForm Then
                AddScript("   var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                AddScript("   var theData = theform.serialize();" & vbCrLf)
            Else
                AddScript("   theData=theID;" & vbCrLf)
            End If
            AddScript("   commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)


            AddScript("    }" & vbCrLf)
            AddScript("});" & vbCrLf)
            AddScript("});" & vbCrLf)
            AddScript("</script>" & vbCrLf)

            sb.Append(Me.script)

            If Me.left <> -1 Then
                sb.Append("<div style='left:" & left & "px; top:" & Me.top & "px; position:absolute;'>" & vbCrLf)
            End If

            sb.Append(Me.label & "<input size='" & size.ToString & "' " & Me.buildDefaultAttrs() & " type='text' value='" & shownDate & "'>" & vbCrLf)

            If Me.left <> -1 Then sb.Append("</div>" & vbCrLf)

            Return sb.ToString

        End Function

    End Class


    ''' <summary>
    ''' Edits a TimeSpan through a dialog of number fields. Both the visible summary and a hidden
    ''' input are rewritten on Submit, so the value posts in the days.hours:minutes:seconds form.
    ''' </summary>
    Public Class jqTimeSpanPicker
        Inherits jqBase

        Public submitForm As Boolean = True
        Public showSeconds As Boolean = True
        Public showDays As Boolean = True
        ''' <summary>
        ''' Defaults to one minute, giving the initial hidden value 0.0:1:0.
        ''' </summary>
        Public defaultTimeSpan As TimeSpan = New TimeSpan(0, 0, 1, 0, 0)
        Public modal As Boolean = False

        Public Sub New(ByVal p_name As String, ByVal p_label As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            Me.name = p_name
            Me.id = p_name & ID_IDENT
            Me.label = p_label
            Me.page = p_page
            Me.submitForm = p_submit_form
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder
            Me.script.Length = 0

            AddScript(vbCrLf & "<!-- jqTimeSpanPicker " & Me.id & "-->" & vbCrLf)

            AddScript("<script>" & vbCrLf)
            AddScript("var theForm;" & vbCrLf)
            AddScript("$(function() {" & vbCrLf)

            ' The opener is an icon-only pencil button. Days accept 0 to 60, hours 0 to 23, and
            ' minutes and seconds 0 to 59.
            AddScript("$('#" & id & "').button({ icons: {primary:'ui-icon-pencil'},text: false });" & vbCrLf)
            AddScript("$('#" & id & "days').numberpicker({ numbers: {starts: 0,ends: 60},numberText: 'Days'});" & vbCrLf)
            AddScript("$('#" & id & "hours').numberpicker({ numbers: {starts: 0,ends: 23},numberText: 'Hours'});" & vbCrLf)
            AddScript("$('#" & id & "minutes').numberpicker({ numbers: {starts: 0,ends: 59},numberText: 'Minutes'});" & vbCrLf)
            AddScript("$('#" & id & "seconds').numberpicker({ numbers: {starts: 0,ends: 59},numberText: 'Seconds'});" & vbCrLf)

            ' Clicking records the form in the global theform, places the dialog under the button
            ' with positionDialog, then opens it.
            AddScript("$('#" & id & "').click(function() {" & vbCrLf)
            AddScript("   if($(this)[0].form != undefined) {" & vbCrLf)
            AddScript("      theform =$('#'+$(this)[0].form.id);" & vbCrLf)
            AddScript("   }" & vbCrLf)
            AddScript("   positionDialog('" & Me.id & "','" & Me.id & "dialog');" & vbCrLf)
            AddScript("   $('#" & id & "dialog').dialog(" & Chr(34) & "open" & Chr(34) & ");" & vbCrLf)
            AddScript("   return false;" & vbCrLf)
            AddScript("});" & vbCrLf)


            AddScript("$('#" & id & "dialog').dialog({" & vbCrLf)
            AddScript("width: 250," & vbCrLf)
            AddScript("autoOpen: false," & vbCrLf)
            If modal = True Then
                AddScript("modal: true," & vbCrLf)
            Else
                AddScript("modal: false," & vbCrLf)
            End If
            AddScript("resizable: false," & vbCrLf)
            ' On open, the first input on the page loses focus and any timepicker popup is hidden.
            AddScript(" open: function() {" & vbCrLf)
            AddScript("jQuery('input:first').blur();" & vbCrLf)
            AddScript("jQuery('#ui-timepicker-div').hide();" & vbCrLf)
            AddScript(" }," & vbCrLf)
            AddScript(" close: function() {" & vbCrLf)
            AddScript("}," & vbCrLf)
            AddScript(" buttons: {" & vbCrLf)

            AddScript(" ""Submit""" & ": function() {" & vbCrLf)
            AddScript("  var errors = 0;" & vbCrLf)

            ' Submit refuses hours above 23 or minutes or seconds above 59; the field text is
            ' compared numerically by the script.
            AddScript("  if($('#" & id & "hours').val() > 23 || $('#" & id & "minutes').val() > 59 || $('#" & id & "seconds').val() > 59) {" & vbCrLf)
            AddScript("   alert('Please enter a value less than 60');" & vbCrLf)
            AddScript("   errors = 1;" & vbCrLf)
            AddScript("  }" & vbCrLf)

            AddScript("  if(errors==0) {" & vbCrLf)
            AddScript("   var secs=$('#" & id & "seconds').val();" & vbCrLf)
            AddScript("   if(secs==undefined) secs=0;" & vbCrLf)
            AddScript("   var days=$('#" & id & "days').val();" & vbCrLf)
            AddScript("   if(days==undefined) days=0;" & vbCrLf)
            ' Builds the value as days.hours:minutes:seconds, e.g. 2.3:4:5. Missing day or second
            ' fields read as undefined and are replaced by 0, so hiding them still yields a
            ' four-part value.
            AddScript("   var theTimeSpan = days+'.'+$('#" & id & "hours').val()+':'+$('#" & id & "minutes').val()+':'+secs")
            AddScript(vbCrLf)
            AddScript("   var theID='" & Me.id & "='+theTimeSpan;" & vbCrLf)
            ' Hidden fields blank their display text and labels only after theTimeSpan is built,
            ' so the posted value keeps its zeros.
            If Me.showDays Then
                AddScript("   var daysLabel='&nbsp;<font class=" & Chr(34) & "timespan-label" & Chr(34) & ">Days</font>';" & vbCrLf)
            Else
                AddScript("   var daysLabel='';" & vbCrLf)
                AddScript("   days=''" & vbCrLf)
            End If
            If Me.showSeconds Then
                AddScript("   var secsLabel='&nbsp;<font class=" & Chr(34) & "timespan-label" & Chr(34) & ">Seconds</font>';" & vbCrLf)
            Else
                AddScript("   var secsLabel='';" & vbCrLf)
                AddScript("   secs='';" & vbCrLf)
            End If

            ' The summary span is rebuilt with a fresh hidden input named after the id holding
            ' theTimeSpan, replacing the old one, so a later form serialization picks up the new
            ' value.
            AddScript("var hv='<input  name=" & Chr(34) & id & Chr(34) & " value=" & Chr(34) & "'+theTimeSpan+'" & Chr(34) & " type=""hidden"">';" & vbCrLf)


            AddScript("   $('#" & id & "_value').empty().html(hv+'" & label & "&nbsp;<font class=" & Chr(34) & "timespan-value" & Chr(34) & ">'+days+'</font>'+daysLabel+'&nbsp;<font class=" & Chr(34) & "timespan-value" & Chr(34) & ">'+$('#" & id & "hours').val()+'</font>&nbsp;<font class=" & Chr(34) & "timespan-label" & Chr(34) & ">Hours</font>&nbsp;<font class=" & Chr(34) & "timespan-value" & Chr(34) & ">'+$('#" & id & "minutes').val()+'</font>&nbsp;<font class=" & Chr(34) & "timespan-label" & Chr(34) & ">Minutes</font>&nbsp;<font class=" & Chr(34) & "timespan-value" & Chr(34) & ">'+secs+'</font>'+secsLabel+'&nbsp;&nbsp;');" & vbCrLf)

            ' With submitForm, the serialized form carries the hidden input; otherwise
            ' <id>=<timespan> is posted.
            If Me.submitForm Then
                AddScript("   var theData = theform.serialize();" & vbCrLf)
            Else
                AddScript("   var theData=theID;" & vbCrLf)
            End If
            AddScript("   commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
            AddScript("   $(this).dialog('close');" & vbCrLf)
            AddScript("   return false;" & vbCrLf)
            AddScript("   }" & vbCrLf)
            AddScript("  }" & vbCrLf)
            AddScript(" }" & vbCrLf)
            AddScript("});" & vbCrLf)
            AddScript("});" & vbCrLf)
            AddScript("</script>" & vbCrLf)

            sb.Append(Me.script)

            ' Dialog markup: day and second fields appear only when enabled, with empty cells
            ' keeping the table aligned.
            sb.Append("<div id='" & id & "dialog' title='Select Time Span'>" & vbCrLf)
            sb.Append("<table><tr>" & vbCrLf)
            If showDays Then
                sb.Append("<td>Day(s):</td><td><input maxlength='3' size='3' id='" & id & "days' type='text' value='" & defaultTimeSpan.Days.ToString & "'/></td>" & vbCrLf)
            End If
            sb.Append("<td>Hour(s):</td><td><input maxlength='2' size='2' id='" & id & "hours' type='text' value='" & defaultTimeSpan.Hours.ToString & "'/></td>" & vbCrLf)
            If Not showDays Then
                sb.Append("<td></td>" & vbCrLf)
            End If
            sb.Append("</tr><tr>" & vbCrLf)
            sb.Append("<td>Minute(s):</td><td><input maxlength='2' size='2' id='" & id & "minutes' type='text' value='" & defaultTimeSpan.Minutes.ToString & "'/></td>" & vbCrLf)
            If showSeconds Then
                sb.Append("<td>Second(s):</td><td><input maxlength='2' size='2' id='" & id & "seconds' type='text' value='" & defaultTimeSpan.Seconds.ToString & "'/></td>" & vbCrLf)
            Else
                sb.Append("<td></td><td></td>" & vbCrLf)
            End If
            sb.Append("</tr></table>" & vbCrLf)
            sb.Append("</div>" & vbCrLf)

            If Me.left <> -1 Then
                sb.Append("<div style='left:" & left & "px; top:" & Me.top & "px; position:absolute;'>" & vbCrLf)
            End If
            sb.Append("<span class='timespan-content'>" & vbCrLf)

            ' The initial summary mirrors what Submit writes: label, optional days, hours, minutes
            ' and optional seconds, each value in a timespan-value font.
            sb.Append("<span " & IIf(Me.toolTip = "", "", " title='" & HttpUtility.HtmlEncode(toolTip) & "'") & " id='" & id & "_value'>" & label & IIf(showDays, "&nbsp;<font class='timespan-value'>" & defaultTimeSpan.Days.ToString & "</font>&nbsp;<font class='timespan-label'>Days</font>&nbsp;", "&nbsp;") & "<font class='timespan-value'>" & defaultTimeSpan.Hours.ToString & "</font>&nbsp;<font class='timespan-label'>Hours</font>&nbsp;<font class='timespan-value'>" & defaultTimeSpan.Minutes.ToString & "</font>&nbsp;<font class='timespan-label'>Minutes</font>&nbsp;" & IIf(showSeconds, "<font class='timespan-value'>" & defaultTimeSpan.Seconds.ToString & "</font>&nbsp;<font class='timespan-label'>Seconds</font>", "") & "&nbsp;&nbsp;" & vbCrLf)

            ' The initial hidden value is written in the same days.hours:minutes:seconds form
            ' Submit uses, including all four parts.
            sb.Append("<input  name=""" & id & """ value=""" & defaultTimeSpan.Days.ToString & "." & defaultTimeSpan.Hours.ToString & ":" & defaultTimeSpan.Minutes.ToString & ":" & defaultTimeSpan.Seconds.ToString & """ type=""hidden"">" & vbCrLf)

            sb.Append("</span><span><button class='timespan-button' id='" & id & "'>Edit Time Span" & "</button>" & vbCrLf)

            sb.Append("</span></span>" & vbCrLf)

            If Me.left <> -1 Then sb.Append("</div>" & vbCrLf)
            Return sb.ToString

        End Function


    End Class


    ''' <summary>
    ''' Button rendered as a jQuery UI button, a link or an image. A click either navigates to url
    ''' or posts to page.
    ''' </summary>
    Public Class jqButton
        Inherits jqBase
        Public primaryIcon As String = ""
        Public secondaryIcon As String = ""
        Public stayOnPage As Boolean = True
        Public imagePathNormal As String = ""
        Public imagePathPressed As String = ""
        Public imagePathHover As String = ""
        Public hyperlink As Boolean
        Public submitForm As Boolean
        Public includeClickFunction As Boolean = True
        Public functionToCallOnClick As String = ""
        Public url As String = ""
        Public urlNewWindow As Boolean = False
        Public urlNewWindowPopup As Boolean = False
        Public urlNewWindowPopupLeft As Integer = 20
        Public urlNewWindowPopupTop As Integer = 20
        Public urlNewWindowPopupWidth As Integer = 500
        Public urlNewWindowPopupResizable As Integer = 1
        Public Sub New(ByVal p_name As String, ByVal p_label As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            Me.id = p_name & ID_IDENT
            Me.name = p_name
            Me.label = p_label
            Me.page = p_page
            Me.submitForm = p_submit_form
        End Sub

        ''' <summary>
        ''' Writes the button's script into the inherited script buffer and returns an empty string.
        ''' Build must clear the buffer before calling this and read it afterwards.
        ''' </summary>
        Private Function AddClickHandler() As String

            Dim sb As New System.Text.StringBuilder

            AddScript(vbCrLf & "<!-- jqButton " & Me.id & "-->" & vbCrLf)

            AddScript("<script>" & vbCrLf)
            AddScript("$(function() {" & vbCrLf)

            ' Without an image, the button is styled with the given primary and secondary icons.
            If imagePathNormal = "" Then
                AddScript("$('#" & Me.id & "').button({icons: {primary:'" & primaryIcon & "',secondary:'" & secondaryIcon & "'} });" & vbCrLf)
            Else
                ' With both a pressed image and a click function, mouse events swap the src:
                ' pressed on mousedown, normal on mouseup and mouseleave, hover on mouseenter when
                ' set. Paths are converted with fixPath.
                If Not imagePathPressed = "" And Me.includeClickFunction = True Then

                    AddScript("$('#" & Me.id & "').mousedown(function() {" & vbCrLf)
                    AddScript("$(this).attr('src', '" & fixPath(imagePathPressed) & "');" & vbCrLf)
                    AddScript(" });" & vbCrLf)

                    AddScript("$('#" & Me.id & "').mouseup(function() {" & vbCrLf)
                    AddScript("$(this).attr('src', '" & fixPath(imagePathNormal) & "');" & vbCrLf)
                    AddScript(" });" & vbCrLf)

                    AddScript("$('#" & Me.id & "').mouseleave(function() {" & vbCrLf)
                    AddScript("$(this).attr('src', '" & fixPath(imagePathNormal) & "');" & vbCrLf)
                    AddScript(" });" & vbCrLf)

                    If imagePathHover <> "" Then
                        AddScript("$('#" & Me.id & "').mouseenter(function() {" & vbCrLf)
                        AddScript("$(this).attr('src', '" & fixPath(imagePathHover) & "');" & vbCrLf)
                        AddScript(" });" & vbCrLf)
                    End If
                End If
            End If

            If Me.width > 0 Then
                AddScript("$('#" & id & "').css({ width: '" & Me.width.ToString & "px'});" & vbCrLf)
            End If

            ' The click handler runs functionToCallOnClick first; a Nothing or blank value adds
            ' nothing.
            If Me.includeClickFunction = True Then
                AddScript("$('#" & Me.id & "').click(function(e) {" & vbCrLf)

                If Me.functionToCallOnClick Is Nothing Then Me.functionToCallOnClick = ""
                If String.IsNullOrEmpty(Me.functionToCallOnClick.Trim) = False Then
                    AddScript(Me.functionToCallOnClick & vbCrLf)
                End If

                ' With a url, the page timer is stopped if one exists. The browser then opens the
                ' url in a new tab, in a popup named mywin at the configured left, top and width,
                ' or in the same window, and the click returns false.
                If Me.url <> "" Then
                    AddScript("try {" & vbCrLf)
                    AddScript(" stopTimer();" & vbCrLf)
                    AddScript("} catch(err) {}" & vbCrLf)


                    If Me.urlNewWindow Then
                        AddScript("window.open('" & Me.url & "','_blank');" & vbCrLf)
                    Else
                        If Me.urlNewWindowPopup Then
                            AddScript("window.open('" & Me.url & "','mywin','left=" & Me.urlNewWindowPopupLeft.ToString & ",top=" & Me.urlNewWindowPopupTop.ToString & ",width=" & Me.urlNewWindowPopupWidth.ToString & ",toolbar=1,resizable=" & Me.urlNewWindowPopupResizable.ToString & "');" & vbCrLf)
                        Else
                            AddScript("window.location.href='" & Me.url & "';" & vbCrLf)
                        End If
                    End If
                    AddScript("return false;" & vbCrLf)
                Else
                    ' Without a url, posts the serialized form or nothing, followed by
                    ' &id=<element id>&<name>=Submit, so the server sees which button was pressed.
                    If submitForm Then
                        AddScript("var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                        AddScript("var theData = theform.serialize();" & vbCrLf)
                    Else
                        AddScript("var theData='';" & vbCrLf)
                    End If
                    AddScript("returnTrue = false;" & vbCrLf)
                    AddScript("theData = theData+'&id='+this.id+'&" & Me.name & "=Submit';" & vbCrLf)
                    AddScript("commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
                    ' With stayOnPage, the click always returns false, reloading first if
                    ' returnTrue is set. Otherwise it returns true and the browser carries out the
                    ' button's default submit.
                    If Me.stayOnPage Then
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
                AddScript("});" & vbCrLf)      'click
            End If
            AddScript("});" & vbCrLf)      'docready
            AddScript("</script>" & vbCrLf)

            Return sb.ToString
        End Function
        ''' <summary>
        ''' The buffer is cleared so repeated Build calls do not duplicate the script.
        ''' </summary>
        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder
            Me.script.Length = 0
            sb.Append(AddClickHandler)

            sb.Append(Me.script.ToString)

            If Me.left <> -1 Then
                sb.Append("<div style='left:" & left & "px; top:" & Me.top & "px; position:absolute;'>" & vbCrLf)
            End If

            ' A hyperlink button is delegated to Web_UI_Util.AddLink with the url and label.
            ' Otherwise a submit button is used, or an image input when imagePathNormal is set.
            If Me.imagePathNormal = "" Then
                If Me.hyperlink Then
                    sb.Append(Web_UI_Util.AddLink(Me.url, Me.label, Nothing, 0, 0, Me.className, "_self"))
                Else
                    sb.Append("<button type='submit'  " & Me.buildDefaultAttrs() & ">" & Me.label & "</button>" & vbCrLf)
                End If
            Else
                sb.Append("<input type=""image"" " & Me.buildDefaultAttrs() & " src=""" & Me.imagePathNormal & """>" & vbCrLf)
            End If

            If Me.left <> -1 Then sb.Append("</div>" & vbCrLf)

            Return sb.ToString
        End Function
    End Class

    ''' <summary>
    ''' Group of radio buttons, optionally shown as a jQuery UI buttonset, that posts the chosen
    ''' value on click.
    ''' </summary>
    Public Class jqRadioButton
        Inherits jqBase
        Public submitForm As Boolean
        ''' <summary>
        ''' Each key is a visible label and its value the posted value, e.g. values.Add("On", "1").
        ''' Adding the same label twice merges the values into one comma-joined entry, as
        ''' NameValueCollection does.
        ''' </summary>
        Public values As New System.Collections.Specialized.NameValueCollection
        Public checked As String = ""
        Public buttonset As Boolean = True

        Public Sub New(ByVal p_name As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            Me.name = p_name

            Me.id = p_name & ID_IDENT
            Me.page = p_page
            Me.submitForm = p_submit_form
        End Sub

        Private Function AddClickHandler() As String
            Dim sb As New System.Text.StringBuilder

            AddScript(vbCrLf & "<!-- jqRadioButton " & Me.id & "-->" & vbCrLf)

            AddScript("<script>" & vbCrLf)
            AddScript("$(function() {" & vbCrLf)
            ' A disabled control is still turned into a buttonset and then disabled, so it keeps
            ' the same look but gets no click handler.
            If Me.enabled Then
                If Me.buttonset Then AddScript("$('#" & Me.id & "').buttonset();" & vbCrLf)
            Else
                If Me.buttonset Then
                    AddScript("$('#" & Me.id & "').buttonset();" & vbCrLf)
                    AddScript("$('#" & Me.id & "').buttonset('disable');" & vbCrLf)
                End If
            End If

            If Me.width > 0 Then
                AddScript("$('#" & id & "').css({ width: '" & Me.width.ToString & "px'});" & vbCrLf)
            End If

            ' A click posts the serialized form plus &id=<radio id>, or &id=<radio
            ' id>&<name>=<value> when not submitting the form. It returns true so the radio still
            ' becomes checked.
            If Me.enabled Then
                AddScript("$('#" & Me.id & " :radio').click(function() {" & vbCrLf)
                If Me.submitForm Then
                    AddScript("var theform =$('#'+$(this)[0].form.id);" & vbCrLf)
                    AddScript("var theData = theform.serialize();" & vbCrLf)
                    AddScript("theData = theData+'&id='+this.id;" & vbCrLf)
                Else
                    AddScript("var theData='';" & vbCrLf)
                    AddScript("theData = theData+'&id='+this.id+'&" & Me.name & "='+$(this).attr('value');" & vbCrLf)
                End If
                AddScript("returnTrue = false" & vbCrLf)
                AddScript("commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
                AddScript("return true;" & vbCrLf)
                AddScript("});" & vbCrLf)
            End If

            AddScript("});" & vbCrLf)
            AddScript("</script>" & vbCrLf)

            Return sb.ToString
        End Function

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            Me.script.Length = 0
            sb.Append(AddClickHandler)
            sb.Append(Me.script.ToString)

            If Me.left <> -1 Then
                sb.Append("<div style='left:" & left & "px; top:" & Me.top & "px; position:absolute;'>" & vbCrLf)
            End If

            ' name is blanked while the container div's attributes are built so that only the
            ' radio inputs carry the group name, then restored.
            Dim n As String = Me.name
            Me.name = ""
            sb.Append("<div " & Me.buildDefaultAttrs() & ">" & vbCrLf)
            Me.name = n
            Dim key As String
            Dim i As Integer
            For Each key In values
                Dim val As String = values(key)
                Dim ch As String = ""
                ' The radio whose value matches checked, ignoring case, starts checked. Ids are
                ' <id>_0, <id>_1 and so on in collection order, so each label is tied to its
                ' input.
                If Me.checked.ToLower = val.ToLower Then
                    ch = " checked='checked' "
                End If
                sb.Append("<input type='radio'" & ch & " id='" & Me.id & "_" & i.ToString & "' name='" & Me.name & "' value='" & val & "' /><label for='" & Me.id & "_" & i.ToString & "'>" & key & "</label>" & vbCrLf)
                i += 1
            Next
            sb.Append("</div>" & vbCrLf)
            If Me.left <> -1 Then sb.Append("</div>" & vbCrLf)
            Return sb.ToString
        End Function
    End Class

    ''' <summary>
    ''' Slider with range 'min' fill between rangeStart and rangeEnd, posting its value when the
    ''' user releases it.
    ''' </summary>
    Public Class jqSlider
        Inherits jqBase

        Public Enum jqSliderOrientation
            horizontal = 0
            vertical = 1
        End Enum

        ''' <summary>
        ''' p_height_width is the slider's length: its width when horizontal, its height when
        ''' vertical.
        ''' </summary>
        Public Sub New(ByVal p_name As String, ByVal p_rangeStart As Integer, ByVal p_rangeEnd As Integer, ByVal p_value As Integer, ByVal p_orientation As jqSliderOrientation, ByVal p_height_width As Integer, ByVal p_page As String, p_submit_form As Boolean)
            id = p_name & ID_IDENT
            name = p_name
            Me.rangeStart = p_rangeStart
            Me.rangeEnd = p_rangeEnd
            Me.value = p_value
            Me.heightWidth = p_height_width
            Me.orientation = p_orientation
            Me.page = p_page
            Me.submitForm = p_submit_form
        End Sub

        Private rangeStart As Integer
        Private rangeEnd As Integer
        Private orientation As jqSliderOrientation = jqSliderOrientation.horizontal
        Private value As Integer
        Private heightWidth As Integer
        Private submitForm As Boolean

        Public Function build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append("<script>" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)
            sb.Append("$( '#" & id & "' ).slider({" & vbCrLf)
            If Me.orientation = jqSliderOrientation.horizontal Then
                sb.Append("orientation: 'horizontal'," & vbCrLf)
            Else
                sb.Append("orientation: 'vertical'," & vbCrLf)
            End If
            sb.Append("range: 'min'," & vbCrLf)
            sb.Append("min: " & rangeStart.ToString & "," & vbCrLf)
            sb.Append("max: " & rangeEnd.ToString & "," & vbCrLf)
            sb.Append("value: " & value.ToString & ",")
            ' On release, posts id=<slider id>&<name>=<value>, after the serialized enclosing form
            ' when submitForm is set.
            sb.Append("stop: function( event, ui ) {" & vbCrLf)
            If submitForm Then
                sb.Append("var formid = $('#" & Me.id & "').closest('form').attr('id');" & vbCrLf)
                sb.Append(" var theform =$('#'+formid);" & vbCrLf)
                sb.Append(" var theData = theform.serialize();" & vbCrLf)
                sb.Append(" theData = theData+'&id='+this.id+'&" & name & "='+ui.value;" & vbCrLf)
            Else
                sb.Append(" theData = 'id='+this.id+'&" & name & "='+ui.value;" & vbCrLf)
            End If
            sb.Append(" commonAjaxPost(theData,'" & page & "');" & vbCrLf)
            sb.Append(" }," & vbCrLf)
            ' While sliding, the live value is written into an element with id amount, and that
            ' element also gets the initial value on load.
            sb.Append("slide: function( event, ui ) {" & vbCrLf)
            sb.Append(vbTab & "$( '#amount' ).val( ui.value );" & vbCrLf)
            sb.Append(" }" & vbCrLf)
            sb.Append("});" & vbCrLf)
            sb.Append("$( '#amount' ).val( $( '#" & id & "' ).slider( 'value' ) );" & vbCrLf)
            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)
            If Me.left <> -1 Then
                sb.Append("<span style='left:" & left & "px; top:" & Me.top & "px; position:absolute;'>" & vbCrLf)
            End If
            ' The slider element is a span given only a width or height and inline-block display;
            ' the plugin builds its parts inside it.
            sb.Append("<span " & Me.buildDefaultAttrs & " style=" & IIf(Me.orientation = jqSliderOrientation.horizontal, "'width:", "'height:") & Me.heightWidth & "px; display:inline-block;'>" & "&nbsp&nbsp</span>" & vbCrLf)
            If Me.left <> -1 Then sb.Append("</span>" & vbCrLf)
            Return sb.ToString
        End Function


    End Class

    ''' <summary>
    ''' File upload button based on qq.FileUploaderBasic, posting files to page and passing the
    ''' reply to handleResponse.
    ''' </summary>
    Public Class jqFileUploader
        Inherits jqBase
        Public values As New System.Collections.Specialized.NameValueCollection
        Private extensions As New System.Collections.Specialized.NameValueCollection
        Public acceptFiles As String = ""
        Public allowMultipleFiles As Boolean = False

        Public Sub New(ByVal p_name As String, ByVal p_page As String)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
            label = "Upload File"
            ' values starts with id set to the element id, so every upload request carries it as a
            ' parameter; callers may add more pairs.
            values.Add("id", id)
            className = "qq-upload-button"
        End Sub
        ''' <summary>
        ''' Extensions are keyed by themselves, so adding the same one twice merges into one
        ''' comma-joined entry.
        ''' </summary>
        Public Sub AddExtension(ByVal ext As String)
            Me.extensions.Add(ext, ext)
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append(vbCrLf & "<!-- jqFileUploader " & Me.id & "-->" & vbCrLf)

            sb.Append("<script>" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)

            sb.Append("var uploader = new qq.FileUploaderBasic({" & vbCrLf)
            sb.Append("button: document.getElementById('" & Me.id & "')," & vbCrLf)
            sb.Append("action:  '" & Me.page & "'," & vbCrLf)
            sb.Append("label: '" & Me.label & "'," & vbCrLf)

            If allowMultipleFiles = True Then
                sb.Append("multiple: true," & vbCrLf)
            Else
                sb.Append("multiple: false," & vbCrLf)
            End If

            If Me.acceptFiles <> "" Then
                sb.Append("acceptFiles: '" & acceptFiles & "'," & vbCrLf)
            End If

            ' Strips a leading '*.' pattern so '*.jpg' becomes 'jpg', the form the uploader
            ' expects.
            sb.Append("allowedExtensions: [")
            Dim key As String
            Dim first As Boolean = True
            For Each key In extensions
                If Not first Then
                    sb.Append(",")
                End If
                sb.Append("'" & extensions(key).Replace("*.", "") & "'")
                first = False
            Next
            sb.Append("]," & vbCrLf)

            ' Each values pair becomes key:'value' inside the params object literal, with keys
            ' written as bare names.
            sb.Append("params: {" & vbCrLf)
            first = True
            For Each key In values
                If Not first Then
                    sb.Append(",")
                End If
                Dim v As String = values(key)
                sb.Append(key & ":'" & v & "'")
                first = False
            Next
            sb.Append("}," & vbCrLf)

            sb.Append("debug: 'false'," & vbCrLf)

            ' Sizes are shown in megabytes by dividing by 1,000,000 and rounding: 2,500,000 bytes
            ' loaded shows 3 MB. When loaded equals total, a completion message is shown instead.
            sb.Append("onProgress: function(id, fileName, loaded, total) {" & vbCrLf)
            sb.Append("if(total>0) { total=total/1000000; }")
            sb.Append("if(loaded>0) { loaded=loaded/1000000; }")
            sb.Append("var msg;")
            sb.Append("if(loaded == total) {")
            sb.Append("  msg=' Complete, Please Wait...'")
            sb.Append("}")
            sb.Append("else {")
            sb.Append("  msg=' Total: ' + Math.round(total) + ' MB Complete: ' + Math.round(loaded) + ' MB'")
            sb.Append("}")

            sb.Append("$('#upload_progress').html(msg);" & vbCrLf)
            sb.Append("}," & vbCrLf)

            sb.Append("onSubmit: function(id, fileName) {" & vbCrLf)
            sb.Append("$('#upload_progress').html('Uploading file, please wait...');" & vbCrLf)
            sb.Append("}," & vbCrLf)

            ' The uploader delivers parsed JSON, so handleResponse is called with decode false and
            ' an empty postData.
            sb.Append("onComplete: function(id, fileName, responseJSON) {$('#upload_progress').html(''); handleResponse(responseJSON,'',false) }" & vbCrLf)

            sb.Append("});" & vbCrLf)
            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)

            sb.Append("<span " & Me.buildDefaultAttrs & ">" & Me.label & vbCrLf)
            sb.Append("</span>" & vbCrLf)
            ' Every uploader writes progress to the single element id upload_progress.
            sb.Append("<span id='upload_progress'></span>" & vbCrLf)
            Return sb.ToString

        End Function
    End Class

    ''' <summary>
    ''' Server-side file browser in a dialog: a fileTree view fills a path box, and Submit posts the
    ''' chosen path.
    ''' </summary>
    Public Class jqLocalFileSelector
        Inherits jqBase
        Public submitForm As Boolean = True
        Public dialogCaption As String = "Select File"
        Public path As String = "\"
        Private extensions As New System.Collections.Specialized.NameValueCollection
        Public modal As Boolean = False

        Public Sub New(ByVal p_name As String, ByVal p_page As String, ByVal p_submit_form As Boolean)
            Me.id = p_name & ID_IDENT
            Me.name = p_name
            Me.page = p_page
            Me.submitForm = p_submit_form
            Me.label = "Edit"
        End Sub

        Public Sub AddExtension(ByVal ext As String)
            Me.extensions.Add(ext, ext)
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder
            Dim ex As New System.Text.StringBuilder

            ' The path is given a trailing slash unless it already ends in either slash, then
            ' backslashes become '/': 'C:\data' becomes 'C:/data/'.
            If Not path.EndsWith("\") And Not path.EndsWith("/") Then path = path & "/"
            path = fixPath(path)
            Dim key As String
            Dim first As Boolean = True
            For Each key In extensions
                If Not first Then
                    ex.Append(",")
                End If
                ex.Append(extensions(key))
                first = False
            Next

            ' With no extensions registered, the tree shows '*.*'; otherwise the extensions are
            ' joined with commas.
            If ex.ToString = "" Then ex.Append("*.*")

            sb.Append(vbCrLf & "<!-- jqLocalFileSelector " & Me.id & "-->" & vbCrLf)

            sb.Append("<script>" & vbCrLf)
            sb.Append("var theForm;" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)
            ' The tree loads listings through the '_files' script starting at root, and clicking a
            ' file writes its path into the path box.
            sb.Append("$('#" & id & "_files').fileTree({ext: '" & ex.ToString & "', root: '" & path.Replace("\", "/") & "',script: '_files'  }, function(file) {" & vbCrLf)
            sb.Append(" $('#" & id & "_filepath" & "').val(file);" & vbCrLf)
            sb.Append(" });" & vbCrLf)
            sb.Append("$('#" & id & "').button();" & vbCrLf)
            sb.Append(" $('#" & id & "').on('click',function() {" & vbCrLf)
            sb.Append("   if($(this)[0].form != undefined) {" & vbCrLf)
            sb.Append("      theForm =$('#'+$(this)[0].form.id);" & vbCrLf)
            sb.Append("   }" & vbCrLf)
            sb.Append(" $('#" & id & "dialog').dialog(" & Chr(34) & "open" & Chr(34) & ");" & vbCrLf)
            sb.Append(" return(false);" & vbCrLf)
            sb.Append(" });" & vbCrLf)

            sb.Append("$('#" & id & "dialog').dialog({" & vbCrLf)
            sb.Append("width: 'auto'," & vbCrLf)
            sb.Append("height: 'auto'," & vbCrLf)
            sb.Append("autoOpen: false," & vbCrLf)
            If modal = True Then
                sb.Append("modal: true," & vbCrLf)
            Else
                sb.Append("modal: false," & vbCrLf)
            End If
            sb.Append("resizable: false," & vbCrLf)
            sb.Append(" close: function() {" & vbCrLf)
            sb.Append("}," & vbCrLf)
            sb.Append(" buttons: {" & vbCrLf)
            sb.Append(" ""Cancel"":function() {" & vbCrLf)
            sb.Append("   $(this).dialog('close');" & vbCrLf)
            sb.Append("   return false;" & vbCrLf)
            sb.Append("   }," & vbCrLf)
            sb.Append(" ""Submit""" & ": function() {" & vbCrLf)
            sb.Append("   var theText=$('#" & id & "_filepath').val();" & vbCrLf)
            sb.Append("   var theID='" & id & "='+theText;" & vbCrLf)
            ' Submit posts <id>=<path>. With submitForm, it is appended to the serialized form
            ' captured when the dialog was opened, and an alert warns if no form was found.
            If Me.submitForm Then
                sb.Append("   var theData = '';" & vbCrLf)
                sb.Append("   if(theForm==undefined) {" & vbCrLf)
                sb.Append("     alert('No Form!');" & vbCrLf)
                sb.Append("   } else {" & vbCrLf)
                sb.Append("     theData = theForm.serialize();" & vbCrLf)
                sb.Append("   }" & vbCrLf)
                sb.Append("   if(theData=='') {" & vbCrLf)
                sb.Append("     theData=theID;" & vbCrLf)
                sb.Append("   }" & vbCrLf)
                sb.Append("   else {" & vbCrLf)
                sb.Append("     theData = theData+'&'+theID;" & vbCrLf)
                sb.Append("   }" & vbCrLf)
            Else
                sb.Append("   var theData=theID;" & vbCrLf)
            End If

            sb.Append("   commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
            sb.Append("   $(this).dialog('close');" & vbCrLf)
            sb.Append("   return false;" & vbCrLf)
            sb.Append("   }" & vbCrLf)
            sb.Append("  }" & vbCrLf)
            sb.Append("});" & vbCrLf)

            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)

            ' The dialog holds the path box (posted as 'path' when inside a form) and the tree
            ' container; visibility applies only to the opener button.
            sb.Append("<div id='" & Me.id & "dialog" & "' title='" & Me.dialogCaption & "'>" & vbCrLf)

            Dim vis As String = ""
            If Me.visible = False Then
                vis = " style='display: none' " & style
            End If
            sb.Append("<input class='filetreetextbox' id='" & Me.id & "_filepath'" & " name='path'" & " value='" & path & "'>")
            sb.Append("<br>")
            sb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart(Me.id & "_files", "class='filetreeview'"))
            sb.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd)
            sb.Append("</div>" & vbCrLf)
            sb.Append("<button " & IIf(Me.toolTip = "", "", "title='" & HttpUtility.HtmlEncode(Me.toolTip) & "'") & " id='" & Me.id & "'" & vis & ">" & Me.label & "</button>")
            Return sb.ToString
        End Function


    End Class

    ''' <summary>
    ''' Button that opens an overlay panel holding overlayHTML, using the overlay plugin, which
    ''' finds the panel through the button's rel attribute.
    ''' </summary>
    Public Class jqOverlay
        Inherits jqBase
        Private modal As Boolean
        Public overlayHTML As String
        Private overlay_class As String

        Public Sub New(ByVal p_name As String, ByVal p_page As String, p_modal As Boolean, ByVal p_overlay_class As String)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
            modal = p_modal
            overlay_class = p_overlay_class
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append(vbCrLf & "<!-- jqOverlay " & Me.id & "-->" & vbCrLf)

            sb.Append("<script>" & vbCrLf)
            sb.Append("$(document).ready(function() {" & vbCrLf)
            sb.Append("$('#" & id & "_button" & "').button();" & vbCrLf)
            ' A modal overlay gets a light-coloured mask at 0.9 opacity and cannot be closed by
            ' clicking outside it.
            sb.Append("$('#" & id & "_button" & "').overlay({" & vbCrLf)
            If modal = True Then
                sb.Append("mask: {" & vbCrLf)
                sb.Append("color:  '#ebecff'," & vbCrLf)
                sb.Append("loadSpeed: 200," & vbCrLf)
                sb.Append("opacity: 0.9" & vbCrLf)
                sb.Append("}," & vbCrLf)
                sb.Append(" closeOnClick: false" & vbCrLf)
            End If
            sb.Append(" });" & vbCrLf)
            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)

            ' An empty class selects a built-in overlay_default style block. Because overlay_class
            ' is overwritten here, a later Build on the same instance does not emit the style
            ' again.
            If overlay_class = "" Then
                overlay_class = "overlay_default"
                sb.Append("<style>" & vbCrLf)
                sb.Append(".overlay_default {" & vbCrLf)
                sb.Append("display:none;" & vbCrLf)
                sb.Append("z-index:1000;" & vbCrLf)
                sb.Append("background-color:#cccccc;" & vbCrLf)
                sb.Append("width:675px;" & vbCrLf)
                sb.Append("min-height:200px;" & vbCrLf)
                sb.Append("border:3px solid #666;" & vbCrLf)
                sb.Append("-moz-box-shadow:0 0 90px 5px #000;" & vbCrLf)
                sb.Append("-webkit-box-shadow: 0 0 90px #000;" & vbCrLf)
                sb.Append("}" & vbCrLf)
                sb.Append(".overlay_default .close {" & vbCrLf)
                sb.Append("background-image:url(/images/HomeSeer/ui/overlay/close.png);" & vbCrLf)
                sb.Append("position:absolute;" & vbCrLf)
                sb.Append("right:-15px;" & vbCrLf)
                sb.Append("top:-15px;" & vbCrLf)
                sb.Append("cursor:pointer;" & vbCrLf)
                sb.Append("height:35px;" & vbCrLf)
                sb.Append("width:35px;" & vbCrLf)
                sb.Append("}" & vbCrLf)
                sb.Append("</style>" & vbCrLf)
            End If

            sb.Append("<button " & IIf(Me.toolTip = "", "", "title='" & HttpUtility.HtmlEncode(Me.toolTip) & "'") & " id=" & Me.id & "_button " & " rel='#" & Me.id & "_overlay'>")
            sb.Append(label)
            sb.Append("</button>")

            sb.Append("<div class='" & overlay_class & "' id='" & Me.id & "_overlay'>" & vbCrLf)
            sb.Append("<div class='contentWrap'>" & vbCrLf)
            sb.Append(overlayHTML)
            sb.Append("</div>" & vbCrLf)
            sb.Append("</div>" & vbCrLf)
            Return sb.ToString


        End Function
    End Class

    ' For tool tips to be enabled automatically, use this function inside the span or where-ever the control is, on the page or in the partial.
    ' This function creates a tooltip for the parent page, it only needs to be called once per page, therefore it cannot
    ' be put into a JQuery control if there are more than one JQuery control on a specific page
    Public Class jqToolTip
        Inherits jqBase
        Private stb As New System.Text.StringBuilder
        Public tipClass As String = "tooltip"
        Public image As String = "images/HomeSeer/ui/help.png"

        ''' <summary>
        ''' The id is fixed as 'tooltip', so every instance shares one container id, and the text is
        ''' HTML-encoded once here.
        ''' </summary>
        Public Sub New(ByVal p_text As String)
            id = "tooltip"   'every tooltip uses the same container
            If p_text Is Nothing Then p_text = ""
            Me.toolTip = HttpUtility.HtmlEncode(p_text)
        End Sub

        Public Function build() As String

            ' The tooltip script is emitted only when tipClass or id has been changed from
            ' 'tooltip', and it targets images with a title inside that element.
            If (tipClass <> "tooltip") Or (id <> "tooltip") Then
                stb.Append("<script>" & vbCrLf)
                stb.Append("$(function() {" & vbCrLf)
                stb.Append("enableToolTip('#" & id & " img[title]','" & tipClass & "');")
                stb.Append(" });" & vbCrLf)
                stb.Append("</script>" & vbCrLf)
            End If

            If image <> "" Then
                stb.Append("<span id='" & id & "'><img src='" & image & "' title='" & Me.toolTip & "' /></span>")
            Else
                stb.Append("<span id='" & id & "'><title='" & Me.toolTip & "' /></span>")
            End If
            Return stb.ToString

        End Function
    End Class

    Public Class jqProgressBar
        Inherits jqBase
        ''' <summary>
        ''' Starting value written into the plugin options; replies can change it later with a PROP_
        ''' progressbar command.
        ''' </summary>
        Public value As Integer = 0

        ''' <summary>
        ''' The id is the name exactly as given, and width 50 becomes a width='50px' attribute
        ''' through buildDefaultAttrs.
        ''' </summary>
        Public Sub New(ByVal p_name As String, p_initial_value As Integer)
            id = p_name
            value = p_initial_value
            width = 50
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append("<script>" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)
            sb.Append("$( '#" & id & "' ).progressbar({ value: " & value & " });" & vbCrLf)
            sb.Append(" });" & vbCrLf)
            sb.Append("</script>" & vbCrLf)
            sb.Append("<div " & buildDefaultAttrs() & "></div>" & vbCrLf)

            Return sb.ToString
        End Function
    End Class


    ' just create items in a tab which will all be wrapped with a div that has a class of pane
    Public Class Tab
        Public tabTitle As String = ""
        Public tabContent As String = ""
        Public tabDIVID As String = ""
    End Class

    ''' <summary>
    ''' Tab strip for the tabs plugin: titles in a ul and panes in a div, opened at defaultTab and
    ''' optionally posting each tab change.
    ''' </summary>
    Public Class jqTabs
        Inherits jqBase
        Public tabs As New List(Of Tab)
        Public defaultTab As String = "" 'just set this to the one you like best in a tab
        Public postOnTabClick As Boolean = False
        Public panesClass As String = "panes"   'class which is wrapped around the DIV with class panes, you can use this to add a border
        Public titleWidthClass As String = "m"

        Public Sub New(ByVal p_name As String, ByVal p_page As String)
            id = p_name
            page = p_page
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder
            Dim t As Tab
            Dim cnt As Integer
            Dim index As Integer

            ' Spaces in pane ids become underscores, and defaultTab is matched case-insensitively
            ' against the cleaned ids. With no match the first tab opens, and with several matches
            ' the last one wins.
            For Each t In tabs
                t.tabDIVID = t.tabDIVID.Replace(" ", "_")
                If t.tabDIVID.ToLower = Me.defaultTab.ToLower Then
                    index = cnt
                End If
                cnt += 1
            Next

            sb.Append(vbCrLf & "<!-- jqTabs " & Me.id & "-->" & vbCrLf)

            sb.Append("<script>" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)
            ' The panes are the direct child divs of <id>_panes, taken in the same order as the
            ' title list.
            sb.Append("$('#" & Me.id & "').tabs('#" & Me.id & "_panes > div',{initialIndex:" & index.ToString & "});" & vbCrLf)

            ' On a tab click, posts <id>=<pane id>&id=<pane id> for the current pane, so panes
            ' need ids for the server to tell them apart.
            If Me.postOnTabClick = True Then
                sb.Append("var api = $('#" & Me.id & "').data('tabs');" & vbCrLf)
                sb.Append("api.onClick(function(index) {" & vbCrLf)
                sb.Append("var pane = api.getCurrentPane();" & vbCrLf)
                sb.Append("var tabid = pane[0].id;" & vbCrLf)
                sb.Append(" var theData='" & Me.id & "='+tabid+'&id='+tabid;" & vbCrLf)
                sb.Append(" commonAjaxPost(theData,'" & Me.page & "');" & vbCrLf)
                sb.Append(" });" & vbCrLf)
            End If

            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)

            sb.Append("<ul class='tabs' id='" & Me.id & "'>" & vbCrLf)
            For Each t In tabs
                ' Titles longer than 14 characters also get a title attribute, so the full text
                ' shows on hover.
                If t.tabTitle.Length > 14 Then
                    sb.Append("<li title='" & t.tabTitle & "'><a href='#' class='" & Me.titleWidthClass & "' >" & t.tabTitle & "</a></li>" & vbCrLf)
                Else
                    sb.Append("<li><a href='#' class='" & Me.titleWidthClass & "'>" & t.tabTitle & "</a></li>" & vbCrLf)
                End If
            Next
            sb.Append("</ul>" & vbCrLf)

            sb.Append("<div class='" & Me.panesClass & "' id='" & Me.id & "_panes'>" & vbCrLf)
            cnt = 0
            For Each t In tabs
                If t.tabDIVID = "" Then
                    sb.Append("<div>" & vbCrLf)
                Else
                    sb.Append("<div id='" & t.tabDIVID & "'>" & vbCrLf)
                End If
                sb.Append(t.tabContent & vbCrLf)
                sb.Append("</div>" & vbCrLf)
                cnt += 1
            Next
            sb.Append("</div>" & vbCrLf)
            Return sb.ToString

        End Function

    End Class

    ''' <summary>
    ''' Plain div with class scroll-pane wrapping content; its ready handler is empty.
    ''' </summary>
    Public Class jqScrollingRegion
        Inherits jqBase
        Public content As String = ""

        Public Sub New(ByVal p_name As String)
            id = p_name
            className = "scroll-pane"
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append(vbCrLf & "<!-- jqScrollingRegion " & Me.id & "-->" & vbCrLf)

            sb.Append("<script>" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)

            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)

            sb.Append("<div " & Me.buildDefaultAttrs & ">" & vbCrLf)
            sb.Append(content)
            sb.Append("</div>" & vbCrLf)

            Return sb.ToString

        End Function

    End Class

    ''' <summary>
    ''' Clickable list of strings drawn by JSListBox. Each item posts id=&lt;list
    ''' id&gt;&amp;&lt;name&gt;=&lt;encoded text&gt;, and a double-click adds click=double.
    ''' </summary>
    Public Class jqListBox
        Inherits jqBase
        Public items As New List(Of String)
        Public SelectedValue As String = ""
        Public functionToCallOnClick As String = ""
        Public functionToCallOnDoubleClick As String = ""

        Public Sub New(ByVal p_name As String, ByVal p_page As String)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append(vbCrLf & "<!-- jqListBox " & Me.id & "-->" & vbCrLf)
            sb.Append("<script type='text/javascript'>" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)


            ' The list object is stored on window under the element id so other scripts can reach
            ' it.
            sb.Append("  window." & id & " = new JSListBox({'containerSelector':'" & Me.id & "'});" & vbCrLf)
            ' An item class is created per control, so several lists on a page keep separate
            ' render and click handlers.
            sb.Append("MyListBoxItem" & Me.id & " = JSListBox.Item.extend({" & vbCrLf)
            sb.Append("text: """"," & vbCrLf)
            sb.Append("id: """"," & vbCrLf)
            sb.Append("name: """"," & vbCrLf)

            sb.Append("init: function(text,id,name) {" & vbCrLf)
            sb.Append(vbTab & "this.text = text;" & vbCrLf)
            sb.Append("    this.id = id;" & vbCrLf)
            sb.Append("    this.name = name;" & vbCrLf)
            sb.Append("}," & vbCrLf)

            sb.Append("render: function() {" & vbCrLf)
            sb.Append("var r='<a href=>' + this.text + '</a>';" & vbCrLf)
            sb.Append("return(r);" & vbCrLf)
            sb.Append("}," & vbCrLf)

            sb.Append("onClick: function() {" & vbCrLf)

            sb.Append("console.log('single click');" & vbCrLf)

            If String.IsNullOrEmpty(Me.functionToCallOnClick.Trim) = False Then
                sb.Append(Me.functionToCallOnClick & vbCrLf)
            End If

            sb.Append("    var theData='id='+this.id+'&'+this.name+'='+encodeURIComponent(this.text)" & vbCrLf)
            sb.Append("    commonAjaxPost(theData,'" & page & "');" & vbCrLf)
            sb.Append("}," & vbCrLf)

            sb.Append("onDblClick: function() {" & vbCrLf)

            If String.IsNullOrEmpty(Me.functionToCallOnDoubleClick.Trim) = False Then
                sb.Append(Me.functionToCallOnDoubleClick & vbCrLf)
            End If

            sb.Append("    var theData='id='+this.id+'&'+this.name+'='+encodeURIComponent(this.text)+'&'+'click=double'" & vbCrLf)
            sb.Append("    commonAjaxPost(theData,'" & page & "');" & vbCrLf)
            sb.Append("}" & vbCrLf)

            sb.Append("});" & vbCrLf)

            sb.Append("var allItems = [];" & vbCrLf)
            Dim v As String
            ' Single quotes are backslash-escaped and the text HTML-encoded before it is placed in
            ' the script. The item whose raw text equals SelectedValue is marked selected.
            For Each v In items
                Dim rawValue As String = v
                v = Replace(v, "'", "\'")
                v = HttpUtility.HtmlEncode(v)
                sb.Append("var lbi=new MyListBoxItem" & Me.id & "('" & v & "','" & Me.id & "','" & Me.name & "');" & vbCrLf)
                sb.Append("allItems.push(lbi);" & vbCrLf)
                If Me.SelectedValue = rawValue Then
                    sb.Append("window." & id & ".setSelectedItem(lbi);" & vbCrLf)
                End If
            Next
            sb.Append("window." & id & ".addItems(allItems);" & vbCrLf)
            sb.Append("});" & vbCrLf) 'jQuery ready function
            sb.Append("</script>" & vbCrLf)

            sb.Append("<div " & Me.buildDefaultAttrs & "></div>" & vbCrLf)


            Return sb.ToString
        End Function
    End Class

    ''' <summary>
    ''' JSListBox variant whose items have separate display text and posted values, with optional
    ''' deferral of single clicks when double-clicks are also used.
    ''' </summary>
    Public Class jqListBoxEx
        Inherits jqBase
        Public items As New List(Of Pair)
        Public selectedItemIndex As Integer
        Public functionToCallOnClick As String = ""
        Public functionToCallOnDoubleClick As String = ""
        Public UseBothClickEvents As Boolean
        Public WaitTime As Integer = 250
        Public submitForm As Boolean = True

        Public Sub New(ByVal p_name As String, ByVal p_page As String)
            id = p_name & ID_IDENT
            name = p_name
            page = p_page
            width = 200
            height = 100
        End Sub

        Public Sub AddItem(ByVal p_name As String, ByVal p_value As String, ByVal p_selected As Boolean)
            Dim s As New Pair
            s.Name = p_name
            s.Value = p_value
            Me.items.Add(s)
            If p_selected Then selectedItemIndex = Me.items.Count - 1
        End Sub

        Public Function Build() As String
            Dim sb As New System.Text.StringBuilder

            sb.Append(vbCrLf & "<!-- jqListBox " & Me.id & "-->" & vbCrLf)
            sb.Append("<script type='text/javascript'>" & vbCrLf)

            ' clicktimer is a global shared by every list that uses both click events.
            If Me.UseBothClickEvents Then
                sb.Append("var clicktimer;" & vbCrLf)
            End If
            sb.Append("$(function() {" & vbCrLf)


            sb.Append("  window." & id & " = new JSListBox({'containerSelector':'" & Me.id & "'});" & vbCrLf)
            sb.Append("MyListBoxItem" & Me.id & " = JSListBox.Item.extend({" & vbCrLf)
            sb.Append("text: """"," & vbCrLf)
            sb.Append("id: """"," & vbCrLf)
            sb.Append("name: """"," & vbCrLf)
            sb.Append("value: """"," & vbCrLf)

            sb.Append("init: function(text,id,name,value) {" & vbCrLf)
            sb.Append(vbTab & "this.text = text;" & vbCrLf)
            sb.Append("    this.id = id;" & vbCrLf)
            sb.Append("    this.name = name;" & vbCrLf)
            sb.Append("    this.value = value;" & vbCrLf)
            sb.Append("}," & vbCrLf)

            sb.Append("render: function() {" & vbCrLf)
            sb.Append("var r='<a href=>' + this.text + '</a>';" & vbCrLf)
            sb.Append("return(r);" & vbCrLf)
            sb.Append("}," & vbCrLf)

            sb.Append("onClick: function() {" & vbCrLf)
            sb.Append("var $this = $(this);" & vbCrLf)
            sb.Append("var that = this;" & vbCrLf)
            ' With UseBothClickEvents, a single click waits WaitTime milliseconds (250 by default)
            ' before posting. A double-click inside that window cancels it, so only the
            ' double-click posts.
            If Me.UseBothClickEvents Then
                sb.Append("     if (clicktimer) clearTimeout(clicktimer);" & vbCrLf)
                sb.Append("     clicktimer = setTimeout(function() {" & vbCrLf)
            End If

            If String.IsNullOrEmpty(Me.functionToCallOnClick.Trim) = False Then
                sb.Append(Me.functionToCallOnClick & vbCrLf)
            End If
            ' A single click posts id=<list id>&<name>=<value>, after the serialized enclosing
            ' form when submitForm is set.
            If Me.submitForm Then
                sb.Append("   var formid = $('#" & Me.id & "').closest('form').attr('id');" & vbCrLf)
                sb.Append("   var theform =$('#'+formid);" & vbCrLf)
                sb.Append("   var theData = theform.serialize();" & vbCrLf)
                sb.Append("   theData = theData+'&id='+that.id+'&'+that.name+'='+that.value" & vbCrLf)
            Else
                sb.Append("    var theData='id='+that.id+'&'+that.name+'='+that.value" & vbCrLf)
            End If
            sb.Append("    commonAjaxPost(theData,'" & page & "');" & vbCrLf)

            If Me.UseBothClickEvents Then
                sb.Append("}, " & Me.WaitTime.ToString & ");" & vbCrLf)
            End If
            sb.Append("}," & vbCrLf)

            sb.Append("onDblClick: function() {" & vbCrLf)
            If Me.UseBothClickEvents Then
                sb.Append("    clearTimeout(clicktimer);" & vbCrLf)
            End If

            If String.IsNullOrEmpty(Me.functionToCallOnDoubleClick.Trim) = False Then
                sb.Append(Me.functionToCallOnDoubleClick & vbCrLf)
            End If

            sb.Append("    var theData='id='+this.id+'&'+this.name+'='+this.value+'&'+'click=double'" & vbCrLf)
            sb.Append("    commonAjaxPost(theData,'" & page & "');" & vbCrLf)
            sb.Append("}" & vbCrLf)

            sb.Append("});" & vbCrLf)

            sb.Append("var allItems = [];" & vbCrLf)
            Dim i As Integer = 0
            ' Item text and value are HTML-encoded, and the item at selectedItemIndex (the first
            ' one if none was flagged) is marked selected.
            For Each p As Pair In items
                Dim v As String = ""
                v = HttpUtility.HtmlEncode(p.Name)
                sb.Append("var lbi=new MyListBoxItem" & Me.id & "('" & v & "','" & Me.id & "','" & Me.name & "','" & HttpUtility.HtmlEncode(p.Value) & "');" & vbCrLf)
                sb.Append("allItems.push(lbi);" & vbCrLf)
                If i = selectedItemIndex Then
                    sb.Append("window." & id & ".setSelectedItem(lbi);" & vbCrLf)
                End If
                i += 1
            Next
            sb.Append("window." & id & ".addItems(allItems);" & vbCrLf)
            sb.Append("});" & vbCrLf) 'jQuery ready function
            sb.Append("</script>" & vbCrLf)

            ' The size rule targets the class menuContainerJSListBox, so it applies to every such
            ' list on the page, not only this one.
            If Me.height > 0 Or Me.width > 0 Then
                sb.Append("<style type='text/css'>" & vbCrLf)
                sb.Append(".menuContainerJSListBox {  " & vbCrLf)
                If Me.height > 0 Then sb.Append("height: " & Me.height & "px; " & vbCrLf)
                If Me.width > 0 Then sb.Append("width: " & Me.width & "px; " & vbCrLf)
                sb.Append("overflow:auto;}" & vbCrLf)
                sb.Append("</style>" & vbCrLf)
            End If

            sb.Append("<div " & Me.buildDefaultAttrs & "></div>" & vbCrLf)


            Return sb.ToString
        End Function

    End Class

    ''' <summary>
    ''' Item record for jqMultiSelect: display name, posted value and whether it starts selected.
    ''' </summary>
    Public Structure pairsel
        Public Name As String
        Public Value As String
        Public Selected As Boolean
    End Structure

End Class
