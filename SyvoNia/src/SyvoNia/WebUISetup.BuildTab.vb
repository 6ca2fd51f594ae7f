' Builds the HTML for one tab of a setup page and returns it as a string. It walks every row of
' the shared TabLayout.TabLayout table and skips rows for certain log, time-zone, Ethernet and
' WiFi variables and two section labels. Each remaining row whose tab name matches gets a label
' cell and a control cell. Every input control sits in its own post form with hidden section and
' INI-file fields, all named from the row's variable name, so a post identifies exactly one
' setting. A per-row method named in the layout is found by reflection and supplies either custom
' HTML or the control's enabled state. Some tabs get extra blocks before or after the table.
Imports System.Security.Cryptography
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports Scheduler.clsJQuery
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.IO
Imports System.Net.Mail

Namespace SyvoNia
''' <summary>
''' Two view layouts for devices, with Grid stored as 0 and List as 1.
''' </summary>
Public Enum DeviceViewFormat
    Grid = 0
    List = 1
End Enum


Partial Class WebUISetup
    Inherits clsPageBuilder


 

    ''' <summary>
    ''' Returns the tab's complete markup, or, if any step inside the Try fails, a one-line error
    ''' text in place of the whole tab.
    ''' </summary>
    Private Function BuildTab(ByVal tabName As String) As String
        Dim stb As New Text.StringBuilder

        ' The Network tab's users block is built before the Try, so an exception from
        ' BuildWebUsersTab propagates to the caller instead of becoming the error text below.
        If tabName = "Network" Then
            stb.Append(DivStart("Web12345Users", ""))
            stb.Append(BuildWebUsersTab())
            stb.Append(DivEnd())
        End If

        ' Any exception from here on discards everything appended so far, including the Network
        ' users block, and returns only the error message.
        Try
            stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100))
            ' UBound is inclusive, so every layout row is visited on every call and the tab filter
            ' is applied per row; an empty array (UBound -1) renders just an empty table.
            For i = 0 To UBound(TabLayout.TabLayout)
                ' Stays False throughout and is passed as the third argument to every reflected
                ' method call below.
                Dim inHomeSeer As Boolean = False
                ' An element that is not a TabRow makes CType throw, which turns the whole tab
                ' into the error text.
                Dim tr As SetupLayout.TabRow = CType(TabLayout.TabLayout(i), SetupLayout.TabRow)
                'remove H-S setting from Config "Setup" page, use INI file for such globals... 
                Select Case tr.StrVarName
                    ' These cases and the ones below have empty bodies, so a row with any of these
                    ' variable names produces no output on any tab.
                    Case "gUseNormalLogFolder"
                    Case "gLocationTimeZone"
                    Case "gWIFIIPDNS"
                    Case "gEthDHCP"
                    Case "gIPAddress"
                    Case "gIPSubnetMask"
                    Case "gIPGateway"
                    Case "gIPDNS"
                    Case "gWIFISSID"
                    Case "gWIFISecurity"
                    Case "gWIFIPhrase"
                    Case "gWIFIDHCP"
                    Case "gWIFIIPAddress"
                    Case "gWIFIIPSubnetMask"
                    Case "gWIFIIPGateway"

                    Case Else
                        ' Rows labelled exactly "Ethernet Settings" or "WIFI Settings" are also
                        ' dropped; the match is case-sensitive.
                        Select Case tr.StrLabel
                            Case "Ethernet Settings"
                            Case "WIFI Settings"
                            Case Else
                                ' Exact, case-sensitive comparison, so a row whose tab name
                                ' differs only in case never appears.
                                If tr.StrTabName = tabName Then

                                    Select Case tr.StrVarName.ToLower
                                        Case "gspeechport"
                                    End Select

                                    ' A control type not handled below produces no row at all.
                                    Select Case tr.Control
                                        ' For CUSTOM rows the reflected method returns the cell's
                                        ' HTML, which is appended as-is; with no method name, or
                                        ' no method found, the cell is left empty.
                                        Case SetupLayout.ControlType.CUSTOM
                                            stb.Append(Web_UI_Util.HTML_StartRow)
                                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, HTML_Align.Right, False, 0, LEFT_CELL_WIDTH))
                                            stb.Append(tr.StrLabel)
                                            stb.Append("</td>")
                                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                                            If tr.FunctionToCallOnPost <> "" Then
                                                ' GetMethod by name finds only public methods. The
                                                ' target must take (variable name, "", inHomeSeer);
                                                ' a wrong signature or ambiguous overloads throw,
                                                ' and the whole tab becomes the error text.
                                                Dim MI As System.Reflection.MethodInfo = GetType(WebUISetup).GetMethod(tr.FunctionToCallOnPost)
                                                If Not MI Is Nothing Then
                                                    Dim value As String = CType(MI.Invoke(Me, New Object() {tr.StrVarName, "", inHomeSeer}), String)
                                                    stb.Append(value)
                                                End If
                                            End If
                                            stb.Append("</td>")
                                            stb.Append("</tr>" & vbCrLf)

                                        ' A header spans both columns and has no form, so it posts
                                        ' nothing.
                                        Case SetupLayout.ControlType.HEADER
                                            stb.Append(Web_UI_Util.HTML_StartRow)
                                            stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 2))
                                            stb.Append(tr.StrLabel)
                                            stb.Append("</td>")
                                            stb.Append("</tr>" & vbCrLf)
                                        Case SetupLayout.ControlType.CHECKBOX

                                            stb.Append(Web_UI_Util.HTML_StartRow)
                                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, HTML_Align.Right, False, 0, LEFT_CELL_WIDTH))
                                            stb.Append(tr.StrLabel)
                                            stb.Append("</td>")
                                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                                            ' One form per setting, with id setupform_<variable>,
                                            ' so a change posts only this control and its hidden
                                            ' fields.
                                            stb.Append(clsPageBuilder.FormStart("setupform_" & tr.StrVarName, "setupform_" & tr.StrVarName, "post"))

                                            ' The SETRESETSECTION_ and SETRESETINIFILE_ prefixes
                                            ' share the suffix with the SETRESET_ control, so a
                                            ' post handler can strip the prefix to recover the
                                            ' variable name and know where the value belongs.
                                            stb.Append("<input name='SETRESETSECTION_" & tr.StrVarName & "' value='" & tr.StrSection & "' type='hidden'>")
                                            stb.Append("<input name='SETRESETINIFILE_" & tr.StrVarName & "' value='" & tr.INIFile & "' type='hidden'>")
                                            ' The control id SETRESET_<variable> ties the posted
                                            ' value back to the setting named in the hidden fields
                                            ' above.
                                            Dim jqCB As New clsJQuery.jqCheckBox("SETRESET_" & tr.StrVarName, "", PAGE_NAME, True, True)
                                            ' The stored value must convert to Boolean; a value
                                            ' CBool cannot convert throws and replaces the tab
                                            ' with the error text.
                                            jqCB.checked = CBool(SettingsManager.getVar(tr.StrVarName))

                                            jqCB.toolTip = tr.ToolTip
                                            If tr.FunctionToCallOnPost <> "" Then
                                                Dim MI As System.Reflection.MethodInfo = GetType(WebUISetup).GetMethod(tr.FunctionToCallOnPost)
                                                If Not MI Is Nothing Then
                                                    ' Here the reflected method's result is read as a
                                                    ' Boolean that enables or disables the control,
                                                    ' unlike the CUSTOM case where it is markup.
                                                    jqCB.enabled = CBool(MI.Invoke(Me, New Object() {tr.StrVarName, "", inHomeSeer}))
                                                End If
                                            End If
                                            stb.Append(jqCB.Build)

                                            stb.Append(clsPageBuilder.FormEnd)
                                            stb.Append("</td>")
                                            stb.Append("</tr>" & vbCrLf)
                                        Case SetupLayout.ControlType.TEXTBOX, SetupLayout.ControlType.TEXTBOXPASSWORD
                                            stb.Append(Web_UI_Util.HTML_StartRow)
                                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, HTML_Align.Right, False, 0, LEFT_CELL_WIDTH))
                                            stb.Append(tr.StrLabel)
                                            stb.Append("</td>")
                                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                                            stb.Append(clsPageBuilder.FormStart("setupform_" & tr.StrVarName, "setupform_" & tr.StrVarName, "post"))
                                            Dim t As String = "text"
                                            Dim value As String = ""
                                            ' Password rows never read the stored setting; the box
                                            ' gets a fixed value, so the real secret is not
                                            ' written into the page.
                                            If tr.Control = SetupLayout.ControlType.TEXTBOXPASSWORD Then
                                                t = "password"
                                                value = "5555"
                                            Else
                                                value = CStr(SettingsManager.getVar(tr.StrVarName))
                                            End If
                                            ' CStr of a missing setting gives Nothing, so this
                                            ' guarantees the text box receives a string.
                                            If value Is Nothing Then value = ""
                                            stb.Append("<input name='SETRESETSECTION_" & tr.StrVarName & "' value='" & tr.StrSection & "' type='hidden'>")
                                            stb.Append("<input name='SETRESETINIFILE_" & tr.StrVarName & "' value='" & tr.INIFile & "' type='hidden'>")
                                            Dim jqTB As New clsJQuery.jqTextBox("SETRESET_" & tr.StrVarName, t, value, PAGE_NAME, tr.TextBoxSize, True)
                                            jqTB.toolTip = tr.ToolTip
                                            Dim dialogCaption As String = tr.StrLabel
                                            ' The caption is cut before the first "(" only when
                                            ' the parenthesis is not at position 0. For example,
                                            ' "Port (default 80)" becomes "Port " with the
                                            ' trailing space kept, while a label starting with "("
                                            ' stays whole.
                                            If dialogCaption.IndexOf("(") > 0 Then
                                                dialogCaption = dialogCaption.Substring(0, dialogCaption.IndexOf("("))
                                            End If
                                            jqTB.dialogCaption = dialogCaption
                                            If tr.FunctionToCallOnPost <> "" Then
                                                Dim MI As System.Reflection.MethodInfo = GetType(WebUISetup).GetMethod(tr.FunctionToCallOnPost)
                                                If Not MI Is Nothing Then
                                                    jqTB.enabled = CBool(MI.Invoke(Me, New Object() {tr.StrVarName, "", inHomeSeer}))
                                                End If
                                            End If
                                            stb.Append(jqTB.Build)
                                            stb.Append(clsPageBuilder.FormEnd)
                                            stb.Append("</td>")
                                            stb.Append("</tr>" & vbCrLf)
                                        Case SetupLayout.ControlType.DROPLIST

                                            stb.Append(Web_UI_Util.HTML_StartRow)
                                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, HTML_Align.Right, False, 0, LEFT_CELL_WIDTH))
                                            stb.Append(tr.StrLabel)
                                            stb.Append("</td>")
                                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                                            stb.Append(clsPageBuilder.FormStart("setupform_" & tr.StrVarName, "setupform_" & tr.StrVarName, "post"))

                                            stb.Append("<input name='SETRESETSECTION_" & tr.StrVarName & "' value='" & tr.StrSection & "' type='hidden'>")
                                            stb.Append("<input name='SETRESETINIFILE_" & tr.StrVarName & "' value='" & tr.INIFile & "' type='hidden'>")
                                            Dim jqDL As New clsJQuery.jqDropList("SETRESET_" & tr.StrVarName, PAGE_NAME, True)
                                            jqDL.toolTip = tr.ToolTip
                                            ' Kept as Object and compared with each item's value
                                            ' by late-bound equality; if nothing matches, no item
                                            ' is marked selected.
                                            Dim selvalue As Object = SettingsManager.getVar(tr.StrVarName)
                                            ' A missing or empty value list renders a drop list
                                            ' with no items.
                                            If Not tr.DropListValues Is Nothing AndAlso tr.DropListValues.Count > 0 Then
                                                For Each dp As dropPair In tr.DropListValues
                                                    Dim sel As Boolean = False
                                                    If selvalue = dp.value Then sel = True
                                                    jqDL.AddItem(dp.name, dp.value, sel)
                                                Next
                                            End If
                                            If tr.FunctionToCallOnPost <> "" Then
                                                Dim MI As System.Reflection.MethodInfo = GetType(WebUISetup).GetMethod(tr.FunctionToCallOnPost)
                                                If Not MI Is Nothing Then
                                                    jqDL.enabled = CBool(MI.Invoke(Me, New Object() {tr.StrVarName, "", inHomeSeer}))
                                                End If
                                            End If
                                            stb.Append(jqDL.Build)
                                            ' The config-file row also closes its cell and row
                                            ' here and opens a second row for backup and restore.
                                            ' The form opened above is therefore closed by the
                                            ' shared FormEnd and closing tags after this block,
                                            ' inside the second row.
                                            If tr.StrVarName = "gConfigFilename" Then
                                                Dim NewButtonID As String = "new_config"
                                                Dim jqNewButton As New clsJQuery.jqButton(NewButtonID, "New Config", PAGE_NAME, False)
                                                stb.Append(jqNewButton.Build)

                                                Dim RenameButtonID As String = "rename_config"
                                                Dim jqRenameButton As New clsJQuery.jqButton(RenameButtonID, "Rename Config", PAGE_NAME, False)
                                                stb.Append(jqRenameButton.Build)
                                                stb.Append("</td>")
                                                stb.Append("</tr>" & vbCrLf)

                                                stb.Append(Web_UI_Util.HTML_StartRow)
                                                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, HTML_Align.Right, False, 0, LEFT_CELL_WIDTH))
                                                stb.Append("Backup/Restore: ")
                                                stb.Append("</td>")
                                                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                                                Dim jqBackupButton As New clsJQuery.jqButton("backup_config", "Backup Config", PAGE_NAME, False)
                                                jqBackupButton.toolTip = "Creates a backup of the Data and Config folders and downloads a single zip file. This can be restored later with the Restore Config button."
                                                'Do not add postBackElementName to navigate the page to a full page reload.

                                                jqBackupButton.functionToCallOnClick = "$.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" /> Creating backup file...</h2>' });"
                                                ' The click handler blocks the page with a spinner
                                                ' message while the server builds the backup zip.
                                                stb.Append(jqBackupButton.Build)

                                                'This is used by jqFileUploader to filter what action to apply when a file is uploaded.
                                                stb.Append("<input name='uploadaction' value='uploadactionvalue' type='hidden'>")
                                                ' The hidden uploadaction field and the uploadfile
                                                ' value let server code recognise this post as a
                                                ' configuration restore upload.
                                                Dim jqUploadButton As New clsJQuery.jqFileUploader("upload_config", PAGE_NAME)
                                                jqUploadButton.toolTip = "This will upload a previously saved configuration and apply it. System will need to be restarted after the restore is complete."

                                                'Do not add postBackElementName to navigate the page to a full page reload.
                                                jqUploadButton.values.Add("uploadfile", "true") 'this is used by server code to identify file uploads
                                                ' Limits the file picker to .zip files, matching the
                                                ' archive that the backup button produces.
                                                jqUploadButton.AddExtension("*.zip")
                                                jqUploadButton.label = "Restore Config..."
                                                stb.Append(jqUploadButton.Build)

                                            End If
                                            stb.Append(clsPageBuilder.FormEnd)
                                            stb.Append("</td>")
                                            stb.Append("</tr>" & vbCrLf)
                                    End Select
                                End If
                        End Select

                End Select
            Next

            ' The settings table is closed before any per-tab extras, so those blocks render below
            ' it and outside it.
            stb.Append("</table>" & vbCrLf)

            ' Only the General tab gets the log colour table, wrapped in its own div.
            If tabName = "General" Then
                stb.Append(DivStart("divlogcolorstable", ""))
                stb.Append(BuildLogColorsTable())
                stb.Append(DivEnd())
            End If

            If tabName = "Network" Then
                ' The Network tab thus has content on both sides of the settings table: the users
                ' block before it and the connected speaker clients after it.
                stb.Append(BuildConnectedSpeakerClientsTable())
            End If

            ' The Cameras tab's content is wrapped in its own div after the settings table.
            If tabName = "Cameras" Then
                stb.Append(DivStart("Web1234Cameras", ""))
                stb.Append(BuildCamerasTab())
                stb.Append(DivEnd())
            End If

        Catch ex As Exception
            ' The tab name and exception message are concatenated into the returned text without
            ' HTML encoding.
            Return "Error building tab " & tabName & ": " & ex.Message
        End Try
        ' On success, the accumulated markup is returned in the order it was appended.
        Return stb.ToString

    End Function


End Class

End Namespace
