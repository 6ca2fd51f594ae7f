' Builds the HTML for a device utility page and for an image-picker dialog that goes with it.
' GetPage reads the query string, stores the return target in backto, and saves the hide-marked
' setting when the query gives one. In edit mode it hands the device reference and flags to
' DeviceProperties, and any other request gets "Not Supported". The dialog builder returns no
' markup. It puts its form into divToUpdate under the dialog's div and queues an "opendialog"
' command in pageCommands for that div. The two location builders make drop lists from the
' location lists that SetLocationsList fills for the given user.
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports Scheduler.clsPluginApi

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Builds the modal file selection dialog.
    ''' </summary>
    ''' <param name="path">The path.</param>
    ''' <param name="dialogDIV">The dialog div.</param>
    ''' <param name="page">The page.</param>
    ''' <param name="values">The values.</param>
    ''' <param name="size_width">Width of the size.</param>
    ''' <param name="size_height">Height of the size.</param>
    ''' <param name="enablesizing">if set to <c>true</c> [enablesizing].</param>
    ''' <param name="small_image">if set to <c>true</c> [small image].</param>
    ''' <returns>System.String.</returns>
    Private Function BuildAndShowFileSelectionDialog(ByVal path As String,
                                                     ByVal dialogDIV As String,
                                                     ByVal page As String,
                                                     ByVal values As clsKeyValueCollection,
                                                     ByVal size_width As String,
                                                     ByVal size_height As String,
                                                     ByVal enablesizing As Boolean,
                                                     ByVal small_image As Boolean) As String
        ' The dialog's markup collects here and is handed over through divToUpdate, not as the
        ' return value.
        Dim sb As New Text.StringBuilder
        ' Backslashes become slashes so the "images" trim and the browser image source use
        ' URL-style separators.
        path = path.Replace("\", "/")

        sb.Append("<script>" & vbCrLf)
        sb.Append("$(function() {" & vbCrLf)
        ' The jQuery file tree lists entries under 'html/' by posting back to this page. Picking a
        ' file calls the callback below.
        sb.Append("$('#files').fileTree({ root: 'html/',script: '" & PAGE_NAME & "'  }, function(file) {" & vbCrLf)
        ' JavaScript's replace with a string removes only the first 'html/', so
        ' "html/images/a.png" becomes "images/a.png", relative to the web root.
        sb.Append(" file=file.replace('html/','');" & vbCrLf)
        sb.Append(" $('#_filepath').val(file);" & vbCrLf)
        sb.Append(" $('#image').attr('src', file);" & vbCrLf)
        sb.Append(" });" & vbCrLf)
        sb.Append("});" & vbCrLf)
        sb.Append("</script>" & vbCrLf)

        sb.Append(FormStart("fileselectiondialog", "controlform", "post", ""))
        If path = "" Then
            path = "/"
        End If

        Dim vals As clsKeyValue = Nothing
        If values IsNot Nothing Then
            ' Each caller-supplied pair is written back as a hidden input, so the submitted form
            ' returns it along with the chosen path.
            For Each vals In values.col
                sb.Append("<input  name='" & HttpUtility.HtmlAttributeEncode(vals.Key) & "' value='" & HttpUtility.HtmlAttributeEncode(vals.Value) & "' type='hidden'>")
            Next
        End If

        If small_image Then
            sb.Append("Note: The thumbnail image is automatically created<br>unless an alternate is selected here." &
                "<br>Select image from file system or enter a URL.<br><br>")
        Else
            sb.Append("Note: Select image from file system or enter a URL.<br><br>")
        End If
        If small_image Then
            sb.Append("Current device image for status views:<br>" & vbCrLf)
        Else
            sb.Append("Current device image for device information:<br>" & vbCrLf)
        End If
        ' Drops everything before the first "images", for example "/html/images/x/a.png" becomes
        ' "images/x/a.png".
        If path.Contains("images") Then
            path = path.Substring(path.IndexOf("images"))
        End If

        ' The text box gets the path before the existence check below, so it keeps what was stored
        ' even when the preview falls back.
        sb.Append("<input id='_filepath' name='path' size=60 value='" & HttpUtility.HtmlAttributeEncode(path) & "'>")


        ' The width and height inputs appear only when sizing is enabled, so the posted form has
        ' the sizewidth and sizeheight fields only in that case.
        If enablesizing = True Then

            sb.Append("<br>Image Width:<br>")
            sb.Append("<input id='_sizewidth' name='sizewidth' value='" & HttpUtility.HtmlAttributeEncode(size_width) & "'>")
            sb.Append("<br>Image Height:<br>")
            sb.Append("<input id='_sizeheight' name='sizeheight' value='" & HttpUtility.HtmlAttributeEncode(size_height) & "'>")
        End If
        sb.Append("<br><br>")
        If path <> "" Then
            ' The preview looks for the file under the executable's html folder. If it is missing,
            ' for example when the path is the "/" default, the unknown-status GIF is shown
            ' instead.
            If System.IO.File.Exists(Global_Utils.FixPath(gExePath & "\html\" & path)) = False Then path = "images\HomeSeer\status\unknown.gif"
            sb.Append("<img id='image' class='filetree-image' style='max-width:64px; max-height:64px;'  src=""" & HttpUtility.HtmlAttributeEncode(path) & """/>")
        End If

        sb.Append("<br><br>")
        sb.Append(DivStart("files", "class='filetreeviewdeviceconfig'"))
        sb.Append(DivEnd)
        ' The dialog's only difference between thumbnail and full device image is its title. The
        ' other AddDialog arguments are the same.
        If small_image Then
            sb.Append(clsJQuery.AddDialog(dialogDIV, "", 0, True, PAGE_NAME, "", "Select Thumbnail Image", "Submit", -1, -1, False, False, False))
        Else
            sb.Append(clsJQuery.AddDialog(dialogDIV, "", 0, True, PAGE_NAME, "", "Select Device Image", "Submit", -1, -1, False, False, False))
        End If
        sb.Append(FormEnd)
        divToUpdate.Add(dialogDIV, sb.ToString)
        ' The client opens the dialog through this queued command. The empty return tells the
        ' caller to add nothing inline.
        pageCommands.Add("opendialog", dialogDIV)

        Return ""
    End Function


    ''' <summary>
    ''' Builds the device utility page.
    ''' </summary>
    ''' <param name="state">The state.</param>
    ''' <param name="queryString">The query string.</param>
    Public Overrides Function GetPage(ByRef state As Scheduler.StateObject, ByVal queryString As String) As String
        Dim stb As New Text.StringBuilder
        PostBusy = False

        'add a dialog for general uses
        Me.UsesJqAll = True
        ' Empty containers that dialogs built elsewhere can fill through div updates.
        stb.Append(DivStart("dyndialog", ""))
        stb.Append(DivEnd)
        stb.Append(DivStart("textinputdialog", ""))
        stb.Append(DivEnd)

        Dim parts As Collections.Specialized.NameValueCollection = Nothing

        parts = HttpUtility.ParseQueryString(queryString)
        If parts.Item("backto") IsNot Nothing Then
            ' The return URL travels inside this query string, so its own separators are coded as
            ' "--". For example, "deviceutility?ref=5--edit=1" becomes
            ' "deviceutility?ref=5&edit=1".
            backto = parts.Item("backto")
            backto = backto.Replace("--", "&")
        Else

            backto = PAGE_NAME

        End If
        Dim hidemarked = parts.Item("hidemarked")
        ' The setting changes and is saved only when hidemarked is present. "yes" in any letter
        ' case sets it, and any other value clears it.
        If hidemarked IsNot Nothing Then
            If hidemarked.ToLower = "yes" Then
                gHideDevices = True
            Else
                gHideDevices = False
            End If

            Scheduler.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gHideDevices", gHideDevices.ToString, False, "")
        End If

        Dim tab = parts.Item("tab")
        If tab Is Nothing Then tab = ""

        ' Only edit=1 builds device properties. Every other request gets the "Not Supported" text.
        If parts.Item("edit") = "1" Then

            Try
                MenuClass = "HSMenu"
                LogoTableClass = "logotable"
                PageFooterFile = sOEM & "tail.htm"
                Me.reset()

                Dim iRef As Integer
                ' A missing ref gives 0 and a missing justplugins gives False. A malformed value
                ' throws, and the catch below shows an error in place of the device properties.
                iRef = Convert.ToInt32(parts.Item("ref"))
                Dim justPlugins As Boolean = Convert.ToBoolean(parts.Item("justplugins"))

                Dim sRef As String
                ' In VB a missing backto (Nothing) counts as equal to "", so the Back button is
                ' added only when a return URL was given.
                If parts("backto") <> "" Then
                    sRef = "<div class='BackButton'>"

                    Dim jq As New clsJQuery.jqButton("back", "Back", PAGE_NAME, False)
                    jq.url = parts("backto").Replace("--", "&")
                    sRef &= jq.Build
                    sRef &= "</div>"
                    AddHeader(sRef)
                End If



                'add the body html to the page
                Dim addDefault = False
                ' Only the exact lowercase "true" turns on the new-device defaults.
                If Not StringIsNullOrEmpty(parts("newdev")) AndAlso parts("newdev") = "true" Then
                    addDefault = True

                End If


                stb.Append(DeviceProperties(iRef, state.UserName, state.UserRights, tab, justPlugins, addDefault, parts("plugname")))
            Catch ex As Exception
                ' The failure is logged, and the page is still built around a short error text, so
                ' the client gets a page rather than an exception.
                WriteMon("Error", "In device utility page: " & ex.Message)
                stb.Append("Error building device properties.")
            End Try

        Else
            stb.Append("Not Supported")
        End If

        ' The web page is completely built now, so we send it to the client.
        AddBody(stb.ToString)
        Return BuildPage()

    End Function

    ''' <summary>
    ''' Builds the drop list of the second location level for the device.
    ''' </summary>
    ''' <param name="dv">The dv.</param>
    ''' <param name="user">The user.</param>
    Private Function location2DropListDiv(ByRef dv As Classes.DeviceClass, ByVal user As String) As String
        ' Fills the "location2" drop list from master_locations and selects the entry that matches
        ' the device's HSLocation2, ignoring letter case.
        Dim loc_dlist As clsJQuery.jqDropList
        Dim i As Integer
        Dim de As DictionaryEntry

        Dim location As String = ""
        Dim master_locations_addedfromdevices As New SortedList
        Dim master_locations As New SortedList
        Dim master_locations_index As New SortedList

        Global_Utils.SetLocationsList(master_locations_addedfromdevices, master_locations, master_locations_index, user, True)

        loc_dlist = New clsJQuery.jqDropList("location2", PAGE_NAME, True)
        ' Index 0 is a blank entry, so counting starts at 1 and no selection is made when nothing
        ' matches.
        loc_dlist.AddItem("", "", False)
        i = 1
        For Each de In master_locations
            location = CStr(de.Value)
            ' "All" is skipped and does not advance the index. For example, with values All,
            ' Kitchen and Office, and a device location of "office", the blank is 0, Kitchen is 1
            ' and Office is selected at 2.
            If location.ToLower <> "all" Then
                loc_dlist.AddItem(location, location, False)
                If location.ToLower = dv.HSLocation2.ToLower Then
                    loc_dlist.selectedItemIndex = i
                End If
                i += 1
            End If
        Next

        Return loc_dlist.Build
    End Function


    ''' <summary>
    ''' Builds the "location" drop list the same way, but from master_locations_addedfromdevices,
    ''' matched against the device's HSLocation.
    ''' </summary>
    Private Function locationDropListDiv(ByRef dv As Classes.DeviceClass, ByVal user As String) As String
        Dim loc_dlist As clsJQuery.jqDropList
        Dim i As Integer
        Dim de As DictionaryEntry

        Dim location As String = ""
        Dim master_locations_addedfromdevices As New SortedList
        Dim master_locations As New SortedList
        Dim master_locations_index As New SortedList

        Global_Utils.SetLocationsList(master_locations_addedfromdevices, master_locations, master_locations_index, user, True)

        loc_dlist = New clsJQuery.jqDropList("location", PAGE_NAME, True)
        loc_dlist.AddItem("", "", False)
        i = 1
        ' SortedList enumerates by key, so the entries and their indexes follow key order, not
        ' value order.
        For Each de In master_locations_addedfromdevices
            location = CStr(de.Value)
            If location.ToLower <> "all" Then
                loc_dlist.AddItem(location, location, False)
                If location.ToLower = dv.HSLocation.ToLower Then
                    loc_dlist.selectedItemIndex = i
                End If
                i += 1
            End If
        Next

        Return loc_dlist.Build

    End Function


End Class
End Namespace
