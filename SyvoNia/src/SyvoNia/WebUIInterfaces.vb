Imports HomeSeerAPI
Imports System.IO
Imports System.IO.Path
Imports System.IO.Compression
Imports System.Text
Imports System.Threading
Imports System.Security.Principal
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia

Friend Class WebUIInterfaces
    Inherits clsPageBuilder

    Public Shared RefreshPendingDownloadTable As Boolean
    Public Shared RefeshInstalledInterfacesTable As Boolean
    Public Shared RefreshUpdater As Boolean

    Public Shared ProgressBarValue As Integer
    Public Shared ProgressBarValueValid As Boolean

    Public Shared DivsToUpdate As New clsKeyValueCollection

    Private Shared Control_Last_Downloaded As Date = Date.MinValue
    Private Shared Updater_Control_Download_Last_Status As String = ""
    Private Shared StatusText As New List(Of String)
    Private Shared StatusText_New As Boolean = True
    Private UpdateBusy As Boolean

    Private Shared Control_Download_Thread As System.Threading.Thread
    Public Shared UpdaterFetchInProgress As Boolean
    Private Shared LoadedUpdaterSlidingTab As Boolean


    Friend Shared colUpdaterLines As SortedList = New SortedList ' of clsUpdaterLine

    Friend Shared Cart_URL As String = ""


    Private Shared relid As Integer
    Private Shared UpdatedLinesQueue As Queue = New Queue ' of clsUpdaterLine

    Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String

        Return MyBase.postBackProc(state, Data)

    End Function
#Region "Updater Pending List"

    Public Shared Function AddPluginToDownload(ByVal plugin_name As String) As Boolean
        Dim li As Integer
        Dim culine As Web_UI_Util.clsUpdaterLine = Nothing

        For li = 0 To colUpdaterLines.Count - 1
            culine = colUpdaterLines.GetByIndex(li)
            If culine.LineSource(12).ToLower = plugin_name.ToLower Then
                Dim tln As String = ""
                tln = Join(culine.LineSource, ",").Replace(vbCrLf, "").Replace(vbTab, "")
                DownloadParts.Add(New DownloadPart With {.update = tln, .ULineKey = culine.Key})
                culine.IsDownloadPending = True
                Return True
            End If
        Next
        Return False
    End Function

#End Region

    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Return "Not Supported"
    End Function


#Region "Util Functions"

    Public Function PluginStatus(ByVal Plug As clsPlugInfo, ByVal InstanceName As String) As String
        Dim PMsg As IPlugInAPI.strInterfaceStatus

        If Plug.ID <> "" Then
            PMsg = gHSPI.InterfaceStatus(Plug.ID)
        Else
            If InstanceName <> "" Then
                PMsg = gHSPI.InterfaceStatus(Plug.PluginName, InstanceName)
            Else
                PMsg = gHSPI.InterfaceStatus(Plug.PluginName, Plug.InstanceName)
            End If

        End If
        If PMsg.sStatus Is Nothing Then PMsg.sStatus = ""
        Select Case PMsg.intStatus
            Case IPlugInAPI.enumInterfaceStatus.OK
                Return "<FONT COLOR='#00CC00'>OKAY</FONT>"
            Case IPlugInAPI.enumInterfaceStatus.INFO
                Return "<FONT COLOR='#000099'>INFO: " & PMsg.sStatus & "</FONT>"
            Case IPlugInAPI.enumInterfaceStatus.WARNING
                Return "<FONT COLOR='#FF9900'>WARNING: " & PMsg.sStatus & "</FONT>"
            Case IPlugInAPI.enumInterfaceStatus.CRITICAL
                Return "<FONT COLOR='#FF0000'>CRITICAL: " & PMsg.sStatus & "</FONT>"
            Case IPlugInAPI.enumInterfaceStatus.FATAL
                Return "<FONT COLOR='#FF0000'>**FATAL**: " & PMsg.sStatus & "</FONT>"
            Case Else
                Return " <FONT COLOR='#99CC00'>Status=" & PMsg.intStatus.ToString & ", Msg=" & PMsg.sStatus & "</FONT>"
        End Select
    End Function


    Public Shared Sub StartUpdaterProcess()

        InitUpdater()
        'Check if we are already working on this information.
        SyncLock GetType(WebUIInterfaces)
            If UpdaterFetchInProgress Then
                Exit Sub
            End If
            UpdaterFetchInProgress = True
        End SyncLock

        'start a seperate thread to fetch the control file from the net so the main thread can still process web pages.
        Control_Download_Thread = New System.Threading.Thread(AddressOf Check_Updater_Lines_Status_and_Download_Proc)
        Control_Download_Thread.Name = "Updater_Control_File_Downloader_" & Now.ToShortTimeString
        Control_Download_Thread.Start()

    End Sub

    Private Shared Sub Check_Updater_Lines_Status_and_Download_Proc()
        Dim Status_Output As New StringBuilder
        Dim rStr As String = ""

        UpdaterFetchInProgress = True
        Try

            ProgressBarValue = 0
            ProgressBarValueValid = True

            StatusText.Add("Downloading control file...")
            rStr = Download_and_Load_Control_File()
            If Not StringIsNullOrEmpty(rStr) Then
                Status_Output.Append(Web_UI_Util.HTML_StartFont("#FF0000") & vbCrLf)
                Status_Output.Append("<b>" & vbCrLf)
                Status_Output.Append("The updater control file failed to be downloaded or parsed.  The error returned is: ")
                Status_Output.Append(rStr)
                Status_Output.Append("</b>" & vbCrLf)
                Status_Output.Append("</font>" & vbCrLf)

                Updater_Control_Download_Last_Status = Status_Output.ToString
                StatusText.Add(Status_Output.ToString)
                Status_Output.Clear()
                StatusText_New = True
                Control_Last_Downloaded = Now
            Else
                StatusText.Clear()
                StatusText_New = True

                Updater_Control_Download_Last_Status = ""
                Control_Last_Downloaded = Now

                Call UpdaterPrepForUpdates()
            End If

            If StringIsNullOrEmpty(rStr) Then Updater_Control_Download_Last_Status = ""
            If colUpdaterLines Is Nothing Then colUpdaterLines = New SortedList

            BuildUpdaterPage_Load_Updater_Lines_to_Collection()
            RefreshUpdater = True
            ProgressBarValue = 100
            ProgressBarValueValid = True
            RefeshInstalledInterfacesTable = True
            StatusText.Add("Done processing update information.")

        Catch ex As Exception
            WriteMon("Error", "Processing update information: " & ex.Message)
            StatusText.Add("Error processing update information: " & ex.Message)
            StatusText_New = True
            ProgressBarValue = 100
            RefreshUpdater = True
        End Try
        UpdaterFetchInProgress = False
    End Sub

    Public Shared Function CheckUpdateAvailable(ByVal filename As String, ByVal version As String) As Scheduler.Web_UI_Util.clsUpdaterLine

        Try
            Dim culine As Scheduler.Web_UI_Util.clsUpdaterLine = Nothing

            For li As Integer = 0 To colUpdaterLines.Count - 1
                culine = colUpdaterLines.GetByIndex(li)
                Try
                    If culine.LineSource(1).ToLower = filename.ToLower Then
                        If CompareFileVersion(version, culine.LineSource(3)) = -1 Then
                            Return culine
                        Else
                            Return Nothing
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    Friend Shared Sub AddStatusText(ByVal s As String, ByVal Color As String)

    End Sub

    Friend Shared Function ValidForProduct(ByVal product As Integer) As Boolean
        Dim myreturn = False
        'bitshift
        'standard edition = 1
        'professional edition = 2

        If Edition.Trim.ToLower = "standard" Then
            If product And 1 Then
                'only read update if it is in the right category.
                myreturn = True
            End If
        ElseIf Edition.Trim.ToLower = "hometroller" Then
            If product And 8 Then
                'only read update if this is the right edition
                myreturn = True
            End If
        Else
            If product And 2 Then
                myreturn = True
            End If
        End If

        If (product And 16) <> 16 Then
            myreturn = False
        End If

        Return myreturn
    End Function


    Friend Shared Sub BuildUpdaterPage_Load_Updater_Lines_to_Collection()
        Dim rcol As Boolean
        Dim i As Integer
        Dim item_parts() As String
        Dim aculine As Web_UI_Util.clsUpdaterLine = Nothing
        Dim STDHeader As String = ""
        Dim STDHeaderID As Integer = -1
        Dim SubCatHeader As String = ""
        Dim SubCatHeaderID As Integer = 1
        Dim title As String = ""
        Dim type As String = ""
        Dim itemKey As String = ""
        Dim pending_text As String = ""

        If colUpdaterLines Is Nothing Then colUpdaterLines = New SortedList

        colUpdaterLines.Clear()

        If UpdatesFileLines Is Nothing OrElse UpdatesFileLines.Length < 4 Then Exit Sub

        Dim ServerWait As New clsJQuery.jqSpinner("ServerWait", "Waiting for Server...", "")

        For i = 2 To UBound(UpdatesFileLines)
            If StringIsNullOrEmpty(UpdatesFileLines(i)) Then Continue For
            Dim mask As Integer

            itemKey = "U" & (i).ToString("0000")

            title = ""
            type = ""
            aculine = New Web_UI_Util.clsUpdaterLine
            aculine.RawLine = UpdatesFileLines(i)
            item_parts = Split(UpdatesFileLines(i), ",")

            If UBound(item_parts) < 9 And Not UpdatesFileLines(i).TrimStart.StartsWith("%") Then
                'is this a header line?
                If item_parts(0).StartsWith("@") Then
                    aculine.Invalid = True

                    If pending_text <> "" Then
                        ServerWait.Message = pending_text & " Waiting for Server..."
                    Else
                        ServerWait.Message = "Waiting for Server..."
                    End If
                    item_parts = (ServerWait.Build & ",,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,incorrectformat.htm").Split(",")
                Else
                    aculine.Invalid = True
                    item_parts = "Plug-in information is not formatted correctly,,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,incorrectformat.htm".Split(",")
                End If
                pending_text = ""

            Else
                aculine.Invalid = False
            End If

            If UpdatesFileLines(i).Trim.StartsWith("%") Then
                'The line starts with %.  
                title = Mid(UpdatesFileLines(i).Trim, 2)
                type = "STD"
                'does the item contain "<HS"
                If Mid(UpdatesFileLines(i).TrimStart.ToUpper, 2, 4) = "<HS " And InStr(UpdatesFileLines(i), ">") > 0 Then
                    type = ""
                    Dim line_parts As String = Mid(UpdatesFileLines(i).Trim, 6, InStr(UpdatesFileLines(i).Trim, ">") - 6)
                    title = Mid(UpdatesFileLines(i).Trim, InStr(UpdatesFileLines(i).Trim, ">") + 1)
                    If line_parts.Trim <> "" Then
                        For Each s1 As String In line_parts.Split(";")
                            If InStr(s1, "=") Then
                                Dim s2() As String = s1.Trim.Split("=")
                                Select Case s2(0).Trim.ToUpper
                                    Case "TYPE"
                                        Select Case s2(1).Trim.ToUpper
                                            Case "SUBCAT"
                                                type = "SUBCAT"
                                            Case "CARTURL"
                                                Cart_URL = Mid(UpdatesFileLines(i).Trim, InStr(UpdatesFileLines(i).Trim, ">") + 1)
                                                type = ""
                                                Continue For
                                        End Select
                                End Select
                            End If
                        Next
                    End If
                End If


                If type <> "" Then
                    If type = "STD" Then
                        STDHeaderID += 1
                        STDHeader = title
                    ElseIf type = "SUBCAT" Then
                        SubCatHeaderID += 1
                        SubCatHeader = title
                    End If
                End If
            ElseIf UpdatesFileLines(i).Trim.StartsWith("''") Then
                pending_text = UpdatesFileLines(i).Trim.Substring(2)
            Else
                Try
                    mask = Convert.ToInt32(Val(item_parts(4).Trim))
                Catch ex As Exception

                End Try
                aculine.ProductMask = mask
                If ValidForProduct(mask) Then
                    aculine.IsDownloadPending = IsDownloadPending(item_parts(0).Trim)
                    aculine.rcol = rcol


                    aculine.RestOfLine = BuildUpdaterPage_Render_Control_Line(item_parts, rcol)
                    aculine.Key = itemKey
                    aculine.STDHeader = STDHeader
                    aculine.STDHeaderID = STDHeaderID
                    aculine.SubCatHeader = SubCatHeader
                    aculine.SubCatHeaderID = SubCatHeaderID
                    aculine.Index = i
                    aculine.LineSource = item_parts
                    aculine.filename = item_parts(1).Trim
                    aculine.version = item_parts(3).Trim
                    colUpdaterLines.Add(itemKey, aculine)

                End If
            End If

        Next

    End Sub

    Shared Function BuildUpdaterPage_Render_Control_Line_Checkbox(ByVal Item_Key As String, ByRef item_parts() As String, ByRef rcol As Boolean) As String
        Dim sb As New StringBuilder
        Dim is_project As Boolean

        If String.IsNullOrEmpty(Item_Key) Then Return "Invalid Item Key Provided to the render procedure."

        Try
            sb.Append(HTML_StartCell("tablecell", 1, 2, False, 0, "style='border-style:solid;'") & vbCrLf)
            If is_project Then
                'Project.
                sb.Append(AddNBSP(2) & vbCrLf)
            Else
                'Is the item pending installation

                If IsPendingInstall(item_parts(0).Trim) Then
                    sb.Append("Pending Install" & vbCrLf)
                Else
                    Dim cb As New clsJQuery.jqCheckBox("Install_" & Item_Key, "", "interfaces", True, False)


                    If IsDownloadPending(item_parts(0).Trim) Then
                        cb.checked = True
                    End If
                    sb.Append(cb.Build)
                End If
            End If
            sb.Append("</td>" & vbCrLf)


            Dim image As String = ""
            sb.Append(HTML_StartCell("tablecell", 1, 2, False, 0, "style='border-style:solid;'") & vbCrLf)
            If UBound(item_parts) < 13 Then
                image = "http://updater.example/Updates3/icons/blank.gif"
            Else
                If item_parts(13).Trim.Length > 0 Then
                    If item_parts(13).Trim.ToLower.StartsWith("http:") Then
                        image = item_parts(13).Trim
                    Else
                        image = "http://updater.example/Updates3/icons/blank.gif"
                    End If
                Else
                    image = "http://updater.example/Updates3/icons/blank.gif"
                End If
            End If
            If Not StringIsNullOrEmpty(image) Then
                sb.Append("<img src='" & image & "'  style='border-width:0px;height:32px;width:32px;' />")
            Else
                sb.Append("&nbsp;" & vbCrLf)
            End If
            sb.Append("</td>" & vbCrLf)

        Catch ex As Exception
            WriteMon("Error", "Render_Control_Line at " & Erl().ToString & " Ex=" & ex.Message)
        End Try

        Return sb.ToString
    End Function

    Public Shared Function BuildUpdaterPage_Render_Name(ByRef item_parts() As String, ByRef rcol As Boolean) As String
        Dim sb As New StringBuilder

        Try
            If UBound(item_parts) >= 16 Then
                If item_parts(16).Trim.ToLower.StartsWith("http:") Then
                End If
            End If
        Catch ex As Exception

        End Try

        sb.Append(HTML_StartCell("tablecell", 1, 2, False, 0, "style='border-style:solid;'") & vbCrLf)
        sb.Append("<style=""font-family:Verdana;font-size:10pt;"">")
        sb.Append(item_parts(0).Trim)

        sb.Append("<br>" & vbCrLf & vbCrLf)

        If UBound(item_parts) >= 14 Then
            sb.Append(("<a href='" & item_parts(14) & "' rel='#overlay' target='_blank' >Release Info"))
            sb.Append("</a>")
        End If

        sb.Append("</td>" & vbCrLf)

        Return sb.ToString
    End Function
    ''' <summary>
    ''' return everything but the name.
    ''' </summary>
    ''' <param name="item_parts"></param>
    ''' <param name="rcol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function BuildUpdaterPage_Render_Control_Line(ByRef item_parts() As String, ByRef rcol As Boolean) As String
        Dim sb As New StringBuilder
        Dim cart_link As String = ""
        Dim type As String = ""
        Dim version As String = ""
        Dim filename As String = ""


        Try
            cart_link = ""
            If UBound(item_parts) >= 15 Then
                cart_link = item_parts(15).Trim
            Else
                cart_link = ""
            End If
        Catch ex As Exception
            cart_link = ""
        End Try

        Try
            If UBound(item_parts) >= 16 Then
                If item_parts(16).Trim.ToLower.StartsWith("http:") Then
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            filename = item_parts(3)
            If StringIsNullOrEmpty(filename) Then filename = ""
            type = item_parts(9).Trim
            If type = "5" Or type = "3" Then
                version = GetScriptsVersion(FixPath(gExePath), item_parts(0).Trim)
            Else
                version = GetFileVersion(FixPath(gExePath & "\" & item_parts(1).Trim))
            End If
            If StringIsNullOrEmpty(version) Then version = ""


            Select Case item_parts(9).Trim
                Case 1
                    type = "EXE"
                Case 2
                    type = "Installer"
                Case 3
                    type = "Script"
                Case 4
                    type = "Plug-in"
                Case 5
                    type = "Other"
                Case Else
                    type = "Unknown"
            End Select
            rcol = Not rcol
            sb.Append(HTML_StartCell("tablecell", 1, 2, False, 0, "style='border-style:solid;'") & vbCrLf)
            sb.Append(type & vbCrLf)
            sb.Append("</td>" & vbCrLf)

            'Updater Version
            sb.Append(HTML_StartCell("tablecell", 1, 2, False, 0, "style='border-style:solid;'") & vbCrLf)
            If Not String.IsNullOrEmpty(version) Then
                sb.Append(version & vbCrLf)
            End If
            sb.Append("</td>" & vbCrLf)

            'Category
            sb.Append(HTML_StartCell("tablecell", 1, 2, False, 0, "style='border-style:solid;'") & vbCrLf)
            If Not String.IsNullOrEmpty(filename) Then
                sb.Append(filename & vbCrLf)
            End If
            sb.Append("</td>" & vbCrLf)

            'Version
            sb.Append(HTML_StartCell("tablecell", 1, 2, False, 0, "style='border-style:solid;'") & vbCrLf)
            Dim included As Boolean = False
            If UBound(item_parts) >= 10 Then
                If Edition.Trim.ToLower = "standard" Or Edition.Trim.ToLower = "hometroller" Then
                    sb.Append(item_parts(10).Trim & vbCrLf)
                Else
                    If Val(item_parts(5).Trim) > 1 Then
                        sb.Append(item_parts(10).Trim & vbCrLf)
                    Else
                        sb.Append("Included" & vbCrLf)
                        included = True
                    End If
                End If

            Else
                sb.Append("Unknown" & vbCrLf)
            End If

            If included = False And cart_link.Length > 2 And Cart_URL <> "" Then
                sb.Append("<br>" & vbCrLf & vbCrLf)
                sb.Append((UpdaterUtils.Updater_Hyperlink(Cart_URL.Replace("<SKU>", cart_link), "", "/images/HomeSeer/ui/buy-now-70x13.png", 70, 13, 0) & vbCrLf))
            End If
            sb.Append("</td>" & vbCrLf)

            'Requires
            sb.Append(HTML_StartCell("tablecell", 1, 2, False, 0, "style='border-style:solid;'") & vbCrLf)
            If UBound(item_parts) >= 11 Then
                sb.Append(item_parts(11).Trim & vbCrLf)
            Else
                sb.Append("Unknown" & vbCrLf)
            End If
            sb.Append("</td>" & vbCrLf)

        Catch ex As Exception
            WriteMon("Error", "Render_Control_Line at " & Erl().ToString & " Ex=" & ex.Message)
        End Try

        Return sb.ToString
    End Function


#End Region


End Class
End Namespace
