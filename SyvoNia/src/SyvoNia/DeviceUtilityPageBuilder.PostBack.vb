Imports System.IO
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports SyvoNia.AlvoTra
Imports HomeSeer.PluginSdk.Systems

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
	Inherits clsPageBuilder

	Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
		Dim blnMovedSuccess As Boolean
		Dim s As String = ""
		Dim EditMode As Boolean = False

		Try
			If PostBusy Then
				PostBusy = False
				Exit Try
			End If

			PostBusy = True

			Dim collection As Collections.Specialized.NameValueCollection

			collection = System.Web.HttpUtility.ParseQueryString(Data)

			Dim postAction As String = collection("id")
			If postAction = "devdonestatusgraphics" Or postAction = "devdoneadvanced" Then
				pageCommands.Add("newpage", backto)
				postBackProcStatusGraphics(state, Data)
				PostBusy = False
				Exit Try
			End If

			Dim dvRef As Integer = CInt(collection("ref"))
			Dim dv_action As String = collection("action")
			If dv_action Is Nothing Then dv_action = ""

			Dim dv_name As String = collection("name")

			Dim username As String = state.UserName
			If username = "" Then username = "Unknown"


			Dim dv As DeviceClass = Nothing

			Dim ds As clsSelector.clsViewSortStateData.ViewDeviceStateData
			Dim vssd As clsSelector.clsViewSortStateData = Nothing

			' Selectors

			Dim sd As clsSelector.clsSelectorData = Nothing
			Dim FilterReset As Boolean = False

			Try

				' this will only work with 1 selector for now!!!!
				sd = gSelectors.GetSelector(state.UserName, clsSelector.D_or_E.Device)

			Catch ex As Exception
				sd = Nothing
			End Try

			If sd Is Nothing Then
				' create a new selector data object and save it
				sd = New clsSelector.clsSelectorData(state.UserName)
				PostBusy = False

				If sd Is Nothing Then
					Return "Error: creating storage for the view state failed"
				End If

				' use this selectorID to save the view mode (by name, location, etc)
				gSelectors.Save(sd, clsSelector.D_or_E.Device)

			End If

			Dim key As String = ""
			Dim val As String = ""
			Dim i As Integer

			If collection IsNot Nothing Then
				If collection.Count > 0 Then
					For i = 0 To collection.Count - 1
						key = collection.GetKey(i)
						val = collection.Item(key).Trim
						If val Is Nothing Then val = ""

						If Not StringIsNullOrEmpty(key) Then

							If (key = "devices") Then
								' do nothing, its handled below
							ElseIf key = "action" Then
								' do nothing, its a hidden field in a dialog
							ElseIf key = "device_count" Then
								' do nothing, need to see
							ElseIf key = "update_status" Then
								' do nothing, just sends the gauge percent value
							ElseIf key.StartsWith("devicetypestring_") Then
								Try
									Dim drv_ref = Convert.ToInt32(key.Substring(17))
									GetDeviceByRef(drv_ref).HSDevice_Type_String = val
								Catch ex As Exception
								End Try
							ElseIf key.Trim.ToLower = "viewkey" Then
								Try
									Dim sd_ref = Convert.ToInt32(val.Trim)
								Catch ex As Exception
								End Try
							ElseIf key.Trim.ToLower = "filter_reset" Then
								FilterReset = True
							End If

						End If

					Next
				End If
			End If

			If FilterReset Then
				' reset all filters
				If sd IsNot Nothing Then
					Dim vals As String() = New String(0) {"All"}
					sd.Select1 = vals
					sd.Select2 = vals
					sd.Select4 = vals

					gSelectors.Save(sd, clsSelector.D_or_E.Device)
				End If
			Else
				If collection IsNot Nothing Then
					If collection.Count > 0 Then
						For i = 0 To collection.Count - 1
							key = collection.GetKey(i)
							val = collection.Item(key).Trim
							If val Is Nothing Then val = ""

							If Not StringIsNullOrEmpty(key) Then

								If (key = "devices") Then
								ElseIf key = "action" Then
								ElseIf key = "device_count" Then
								ElseIf key = "update_status" Then
								ElseIf key.Trim.ToLower.StartsWith("set_location_") AndAlso key.Trim.ToLower.EndsWith(".close") Then

									If sd IsNot Nothing Then
										Dim loc As String = key.Trim.ToLower
										loc = Replace(loc, ".close", "")
										loc = Replace(loc, "set_location_", "")
										Try
											Dim loc_ref = Convert.ToInt32(loc)
										Catch ex As Exception
										End Try
										If Not val.Contains("|") Then
											Dim vals As String() = New String(0) {val.Trim}
											sd.Select1 = vals
										Else
											Dim vals As String() = Split(val, "|")
											sd.Select1 = vals
										End If
										gSelectors.Save(sd, clsSelector.D_or_E.Device)
									End If

								ElseIf key.Trim.ToLower.StartsWith("set_location2_") AndAlso key.Trim.ToLower.EndsWith(".close") Then
									If sd IsNot Nothing Then
										Dim loc As String = key.Trim.ToLower
										loc = Replace(loc, ".close", "")
										loc = Replace(loc, "set_location2_", "")
										Try
											Dim loc_ref = Convert.ToInt32(loc)
										Catch ex As Exception
										End Try
										If Not val.Contains("|") Then
											Dim vals As String() = New String(0) {val.Trim}
											sd.Select2 = vals
										Else
											Dim vals As String() = Split(val, "|")
											sd.Select2 = vals
										End If
										gSelectors.Save(sd, clsSelector.D_or_E.Device)
									End If
								ElseIf key.Trim.ToLower.StartsWith("type_filter_") AndAlso key.Trim.ToLower.EndsWith(".close") Then
									If sd IsNot Nothing Then
										Dim loc As String = key.Trim.ToLower
										loc = Replace(loc, ".close", "")
										loc = Replace(loc, "type_filter_", "")
										Try
											Dim loc_ref = Convert.ToInt32(loc)
										Catch ex As Exception
										End Try
										If Not val.Contains("|") Then
											Dim vals As String() = New String(0) {val.Trim}
											sd.Select4 = vals
										Else
											Dim vals As String() = Split(val, "|")
											sd.Select4 = vals
										End If
										gSelectors.Save(sd, clsSelector.D_or_E.Device)
									End If
								End If
							End If
						Next

					End If
				End If
			End If

			' we have and sd/ssd now , need to handle key/vals, to get/restore last settings

			vssd = Nothing

			If dv_action IsNot Nothing Then
				Try
					dv = CType(DeviceListSync("K" & dvRef.ToString), DeviceClass)
				Catch ex As Exception

				End Try
			End If

			If collection("dir") <> "" Then
				Dim sb As New StringBuilder
				Dim labelName As String
				labelName = "*.*"

				Dim Directory As String = System.Web.HttpUtility.UrlDecode(collection("dir"))
				If collection("ext") IsNot Nothing Then labelName = System.Web.HttpUtility.UrlDecode(collection("ext"))
				Dim dInfo As DirectoryInfo = Nothing
				Try
					dInfo = New DirectoryInfo(FixPath(Directory))
					sb.Append("<ul class=""jqueryFileTree"" style=""display: none;"">" + vbLf)

					For Each d As DirectoryInfo In dInfo.GetDirectories()
						sb.Append("" + vbTab + "<li class=""directory collapsed""><a href=""#"" rel=""" & System.Web.HttpUtility.HtmlEncode(Directory & d.Name & "/") & """>" & System.Web.HttpUtility.HtmlEncode(d.Name) & "</a></li>" + vbLf)
					Next

				Catch ex As Exception
					PostBusy = False
					Return ""
				End Try
				For Each k As String In Split(labelName, ",")

					For Each f As FileInfo In dInfo.GetFiles(k)
						Dim exten As String = ""

						If f.Extension.Length > 1 Then
							exten = f.Extension.Substring(1).ToLower
							If Not exten.StartsWith("*") Then exten = "*" & exten
						End If
						Dim rel As String = Directory
						If Not f.Name.Contains("_64_64") Then
							sb.Append("" + vbTab + "<li class=""file ext_" + System.Web.HttpUtility.HtmlEncode(exten) + """><a href=""#"" rel=""" + System.Web.HttpUtility.HtmlEncode(rel + f.Name) + """>" + System.Web.HttpUtility.HtmlEncode(f.Name) + "</a></li>" + vbLf)
						End If
					Next
				Next
				sb.Append("</ul>" + vbCrLf)
				PostBusy = False
				Return sb.ToString
			End If

			Select Case dv_action

				Case "setdeviceimagepathlarge"
					dvRef = Convert.ToInt32(collection("ref"))

					Dim dvc = collection("path")
					If (dv Is Nothing) Then Exit Select

					Dim filepath = ""
					Dim altfilepath As String = ""

					If dvc.ToLower.StartsWith("http") Then
						dv.HSImageLarge = dvc
						GetDeviceImagePaths(dv, filepath, altfilepath, True, True)
					Else
						dv.HSImageLarge = FixPath(dvc)
						GetDeviceImagePaths(dv, filepath, altfilepath, True, True)
					End If
					divToUpdate.Add("Configuration", DeviceConfig(dv, False, username))
					divToUpdate.Add("Device_InformationID", DeviceInfo(dv))

				Case "setdeviceimagepathsmall"
					dvRef = Convert.ToInt32(collection("ref"))

					Dim dvc = collection("path")
					If (dv Is Nothing) Then Exit Select
					dv.HSImage = dvc

					divToUpdate.Add("Configuration", DeviceConfig(dv, False, username))
					divToUpdate.Add("Device_InformationID", DeviceInfo(dv))

				Case "devicecontrol"

					Dim AnyExceptions As Boolean = False

					dvRef = Convert.ToInt32(collection("ref"))

					' See if we are working with a CAPI device
					For i = 0 To collection.Count - 1
						key = collection.GetKey(i)
						If (key.StartsWith("slider_")) Then
							' found the slider control, get its value
							s = Convert.ToInt32(collection.Item(key).Trim)
							EditMode = True
							Exit For
						End If
					Next

					' Abort if there is no ref
					If dvRef = 0 Then Exit Select
					Dim cc As CAPI.CAPIControl = Nothing

					Try
						cc = CAPICode.CAPIGetControlByRefAndIndex(dvRef, Convert.ToInt32(collection("CAPIControl")))
					Catch ex As Exception
					End Try

					' See if we found a CAPI control object
					If cc IsNot Nothing Then
						' Found it, if editing set the value
						If EditMode Then cc.ControlValue = CDbl(s)

						' See if we need to drill down to find any other control values
						For i = 0 To collection.Count - 1
							key = collection.GetKey(i)
							If (key.StartsWith("droplist") Or key.StartsWith("capi_action_radio_")) Then
								' Found a dropdown
								val = collection.Item(key).Trim
								cc.ControlValue = Convert.ToDouble(val)
							ElseIf key.StartsWith("textbox") Then
								val = collection.Item(key).Trim
								If (cc.ControlType = Enums.CAPIControlType.TextBox_Number) Then
									Try
										cc.ControlValue = Convert.ToDouble(val.Trim)
									Catch ex As Exception
										cc.ControlValue = 0.0
										AnyExceptions = True
									End Try
								Else
									cc.ControlString = val
								End If
							ElseIf key.StartsWith("multiselect") And key.EndsWith("close") Then
								val = collection(key)
								cc.ControlStringList = val.Split("|"c)
							ElseIf key.StartsWith("colorpicker") Then
								val = collection(key)
								If val.Contains(",") Then
									val = val.Split(","c)(0)
									cc.ControlString = val
								End If
							End If
						Next


						If cc IsNot Nothing AndAlso Not AnyExceptions Then
							' Now handle the CAPI control
							Dim r = CAPICode.CAPIControlHandler(cc)

							If r <> CAPI.CAPIControlResponse.All_Success Then
								' we have a problem
								WriteMon("Error", "CAPIControlHandler reports a failure to carry out a control command(aa) - see the log for more information.", String.Empty)
							End If
						End If
					End If

					' Write a log error if we had any exceptions
					If AnyExceptions Then
						WriteMon("Error", "A CAPI device action for " & IIf(dvRef > 0, DeviceName(dvRef), "(Unknown Device)") & " could not be carried out because of a bad value in the CAPIControl object.", String.Empty)
					End If

				Case "dev_delete_confirmed"
					If dv.HSRelationship = Enums.eRelationship.Parent_Root Then
						For Each id As Integer In dv.HSAssociatedDevices()
							hsiface.DeleteDevice(Convert.ToInt32(id))
						Next
					End If
					hsiface.DeleteDevice(Convert.ToInt32(dvRef))
					pageCommands.Add("newpage", PAGE_NAME)

				Case "update_status"
					PostBusy = False
					Exit Try

				Case "editnote"
					If dv Is Nothing Then Exit Select
					Dim note As String = collection("notetext")
					dv.HSUserNote = note
					SaveDevice(dv)
					divToUpdate.Add("noteimage_" & dv.HSRef.ToString, BuildUserNoteSpan(dv))

				Case "PROCESS_CATEGORY"
					If collection("Cancel") = "True" Then Exit Select

					If Not collection("categorydisplay") Is Nothing Then
						s = collection("categorydisplay")
						SyncLock checkedDevices.SyncRoot
							For Each Dev As String In checkedDevices
								dv = CType(DeviceListSync("K" & Dev), DeviceClass)
								If dv IsNot Nothing Then
									gCategories.RemoveAllCategoriesFromDevice(dv.HSRef)
									If s.Contains("|") Then
										Dim cats As String() = s.Split("|"c)
										For Each ct As String In cats
											If ct <> "" Then
												gCategories.AddCategoryToDevice(dv.HSRef, ct)
											End If
										Next
									Else
										gCategories.AddCategoryToDevice(dv.HSRef, s)
									End If
								End If
							Next
						End SyncLock
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)

				Case "PROCESS_ACCESS"
					If collection("Cancel") = "True" Then Exit Select

					If Not collection("multiuseraccess") Is Nothing Then
						s = collection("multiuseraccess")
						SyncLock checkedDevices.SyncRoot
							For Each Dev As String In checkedDevices
								dv = CType(DeviceListSync("K" & Dev), DeviceClass)
								If dv IsNot Nothing Then
									dv.HSUserAccess = s
								End If
							Next
						End SyncLock
						If s.Contains("|") Then
							Dim cats As String() = s.Split("|"c)
							For Each ct As String In cats
								If ct <> "" Then
									If ct = "Any" Then
										SyncLock checkedDevices.SyncRoot
											For Each Dev As String In checkedDevices
												dv = CType(DeviceListSync("K" & Dev), DeviceClass)
												If dv IsNot Nothing Then
													dv.HSUserAccess = "Any"
												End If
											Next
										End SyncLock
										Exit For
									End If
								End If
							Next
						End If
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)

				Case "PROCESS_MOVE"
					If collection("Cancel") <> "True" Then
						Dim blnNeedsVoiceUpdate As Boolean
						Dim s1 As String = collection("dl_location")
						Dim s2 As String = collection("txt_location")
						Dim strLoc As String
						If s2 = "" Then
							strLoc = s1
						Else
							strLoc = s2
						End If
						SyncLock checkedDevices.SyncRoot
							For Each de As String In checkedDevices
								dv = CType(DeviceListSync("K" & de), DeviceClass)
								If dv IsNot Nothing Then
									WriteMon("MultiDevice Move", "Old " & gLocLabel & ": " & dv.HSLocation & ", New " & gLocLabel & ": " & strLoc & ", Device name is: " & dv.HSName)
									' HS3 change, once per device
									dv.HSLocation = strLoc
									DoDBConfigItem(DBDoWhat.kDevUpdate, dv)
									blnMovedSuccess = True
									If ((dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND) Then
										blnNeedsVoiceUpdate = True
									End If
									DoDBConfigItem(DBDoWhat.kDevUpdate, dv)
								End If
							Next
						End SyncLock

						If blnMovedSuccess Then
							If blnNeedsVoiceUpdate Then gSpeech.CreateVoiceCommands()
						End If
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)
				Case "PROCESS_MOVE2"
					If collection("Cancel") <> "True" Then
						Dim blnNeedsVoiceUpdate As Boolean
						Dim s1 As String = collection("dl_location2")
						Dim s2 As String = collection("txt_location2")
						Dim strLoc As String
						If s2 = "" Then
							strLoc = s1
						Else
							strLoc = s2
						End If
						SyncLock checkedDevices.SyncRoot
							For Each de As String In checkedDevices
								dv = CType(DeviceListSync("K" & de), DeviceClass)
								If dv IsNot Nothing Then
									WriteMon("MultiDevice Move", "Old " & gLocLabel2 & ": " & dv.HSLocation2 & ", New " & gLocLabel2 & ": " & strLoc & ", Device name is: " & dv.HSName)
									' HS3 change, once per device
									dv.HSLocation2 = strLoc
									DoDBConfigItem(DBDoWhat.kDevUpdate, dv)
									blnMovedSuccess = True
									If ((dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND) Then
										blnNeedsVoiceUpdate = True
									End If
									DoDBConfigItem(DBDoWhat.kDevUpdate, dv)
								End If
							Next
						End SyncLock

						If blnMovedSuccess Then
							If blnNeedsVoiceUpdate Then gSpeech.CreateVoiceCommands()
						End If
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)
				Case "PROCESS_HIDE"
					If collection("Cancel") <> "True" Then
						SyncLock checkedDevices.SyncRoot
							For Each de As String In checkedDevices
								dv = CType(DeviceListSync("K" & de), DeviceClass)
								If dv IsNot Nothing Then
									If Not (dv.Misc And Enums.dvMISC.HIDDEN) > 0 Then
										WriteMon("MultiDevice Hide", "Device: " & DeviceName(dv) & " is being hidden.")
										dv.Misc = dv.Misc Or Enums.dvMISC.HIDDEN
										DoDBConfigItem(DBDoWhat.kDevUpdate, dv)
										SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Modified, "Device Hidden")
									End If
									blnMovedSuccess = True
								End If
							Next
						End SyncLock
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)
				Case "PROCESS_HIDE_MOBILE"
					If collection("Cancel") <> "True" Then
						SyncLock checkedDevices.SyncRoot
							For Each de As String In checkedDevices
								dv = CType(DeviceListSync("K" & de), DeviceClass)
								If dv IsNot Nothing Then
									If Not (dv.Misc And Enums.dvMISC.HIDE_IN_MOBILE) > 0 Then
										WriteMon("MultiDevice Hide from Mobile", "Device: " & DeviceName(dv) & " is being hidden from mobile views.")
										dv.Misc = dv.Misc Or Enums.dvMISC.HIDE_IN_MOBILE
										DoDBConfigItem(DBDoWhat.kDevUpdate, dv)
										SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Modified, "HIDE MOBILE")
									End If
									blnMovedSuccess = True
								End If
							Next
						End SyncLock
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)
				Case "PROCESS_UNHIDE"
					If collection("Cancel") <> "True" Then
						SyncLock checkedDevices.SyncRoot
							For Each de As String In checkedDevices
								dv = CType(DeviceListSync("K" & de), DeviceClass)
								If dv IsNot Nothing Then
									If (dv.Misc And Enums.dvMISC.HIDDEN) > 0 Then
										WriteMon("MultiDevice UnHide", "Device: " & DeviceName(dv) & " is being unhidden.")
										dv.Misc = dv.Misc And (Not Enums.dvMISC.HIDDEN)
										DoDBConfigItem(DBDoWhat.kDevUpdate, dv)
										SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Modified, "Device Unhidden")
									End If
									blnMovedSuccess = True
								End If
							Next
						End SyncLock
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)
				Case "PROCESS_UNHIDE_MOBILE"
					If collection("Cancel") <> "True" Then
						SyncLock checkedDevices.SyncRoot
							For Each de As String In checkedDevices
								dv = CType(DeviceListSync("K" & de), DeviceClass)
								If dv IsNot Nothing Then
									If (dv.Misc And Enums.dvMISC.HIDE_IN_MOBILE) > 0 Then
										WriteMon("MultiDevice Show in Mobile", "Device: " & DeviceName(dv) & " is being shown in mobile views.")
										dv.Misc = dv.Misc And (Not Enums.dvMISC.HIDE_IN_MOBILE)
										DoDBConfigItem(DBDoWhat.kDevUpdate, dv)
										SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Modified, "SHOW MOBILE")
									End If
									blnMovedSuccess = True
								End If
							Next
						End SyncLock
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)
				Case "PROCESS_COPY"
					If collection("Cancel") <> "True" Then
						Dim blnNeedsVoiceUpdate As Boolean
						Dim s1 As String = collection("dl_location")
						Dim s2 As String = collection("txt_location")
						Dim strLoc As String
						If s2 = "" Then
							strLoc = s1
						Else
							strLoc = s2
						End If
						SyncLock checkedDevices.SyncRoot
							For Each de As String In checkedDevices
								dv = CType(DeviceListSync("K" & de), DeviceClass)
								If dv IsNot Nothing Then
									WriteMon("MultiDevice Copy", "Source: " & DeviceName(dv) & ", Destination location: " & strLoc)
									Dim DC As New DeviceClass
									CopyDeviceClass(DC, dv)
									DC.HSRef = GenDevRef()
									DC.HSLocation = strLoc
									If Not DC.HSName.Contains(" Copy") Then DC.HSName &= " Copy"
									Dim copyNum As Integer = 1
									Dim newName As String
									Do
										Dim copyIndex As Integer
										If DC.HSName.Contains(" Copy(") Then
											copyIndex = InStr(DC.HSName, " Copy(")
										Else
											copyIndex = InStr(DC.HSName, " Copy")
										End If
										If copyIndex = 0 Then
											newName = DC.HSName & " Copy(" & copyNum.ToString & ")"
										Else
											newName = DC.HSName.Substring(0, copyIndex - 1) & " Copy(" & copyNum.ToString & ")"
										End If
										If Not DeviceExistsLocationName(DC.HSLocation, DC.HSLocation2, newName) Then Exit Do
										If copyNum > 150 Then Exit Do
										copyNum += 1
									Loop
									DC.HSName = newName
									DV_Request(DeviceList_Request.kAdd, DC)

									DoDBConfigItem(DBDoWhat.kDevUpdate, DC)
									SetConfigChangeEvent(EConfigChangeTarget.Device, 0, DC.HSRef, EConfigChangeAction.Create, "Device Added")
									blnMovedSuccess = True
									If ((dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND) Then
										blnNeedsVoiceUpdate = True
									End If
								End If
							Next
						End SyncLock

						If blnMovedSuccess Then
							If blnNeedsVoiceUpdate Then gSpeech.CreateVoiceCommands()
						End If
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)

				Case "PROCESS_DELETE"
					If collection("Cancel") = "True" Then
						checkedDevices.Clear()
						pageCommands.Add("newpage", PAGE_NAME)
						Exit Select
					End If
					Dim blnNeedsVoiceUpdate As Boolean
					Dim DVCount As Integer = 0
					SyncLock checkedDevices.SyncRoot
						For Each devKey As String In checkedDevices
							If devKey IsNot Nothing Then
								dv = CType(DeviceListSync("K" & devKey), DeviceClass)
								If dv IsNot Nothing Then
									If (dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND Then
										blnNeedsVoiceUpdate = True
									End If
									If dv.HSRelationship = Enums.eRelationship.Parent_Root Then
										For Each id As Integer In dv.HSAssociatedDevices()
											hsiface.DeleteDevice(Convert.ToInt32(id))
										Next
									End If
									hsiface.DeleteDevice(dv.HSRef)
									DVCount += 1
									blnMovedSuccess = True
								End If
							End If
						Next
					End SyncLock

					If blnMovedSuccess Then
						If blnNeedsVoiceUpdate Then gSpeech.CreateVoiceCommands()
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)
				Case "PROCESS_ENABLEV"
					If collection("Cancel") <> "True" Then
						SyncLock checkedDevices.SyncRoot
							For Each de As String In checkedDevices
								dv = CType(DeviceListSync("K" & de), DeviceClass)
								If dv IsNot Nothing Then
									If Not (dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) > 0 Then
										WriteMon("MultiDevice Enable Voice Control", "Device: " & DeviceName(dv) & " is enabled.")
										dv.Misc = dv.Misc Or Enums.dvMISC.AUTO_VOICE_COMMAND
										DoDBConfigItem(DBDoWhat.kDevUpdate, dv)
										SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Modified, "Device Voice Enabled")
									End If
									blnMovedSuccess = True
								End If
							Next
						End SyncLock
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)
				Case "PROCESS_DISABLEV"
					If collection("Cancel") <> "True" Then
						SyncLock checkedDevices.SyncRoot
							For Each de As String In checkedDevices
								dv = CType(DeviceListSync("K" & de), DeviceClass)
								If dv IsNot Nothing Then
									If (dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) > 0 Then
										WriteMon("MultiDevice Disabe Voice Control", "Device: " & DeviceName(dv) & " is disable.")
										dv.Misc = dv.Misc And Not (Enums.dvMISC.AUTO_VOICE_COMMAND)
										DoDBConfigItem(DBDoWhat.kDevUpdate, dv)
										SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Modified, "Device Voice Disabled")
									End If
									blnMovedSuccess = True
								End If
							Next
						End SyncLock
					End If
					checkedDevices.Clear()
					pageCommands.Add("newpage", PAGE_NAME)
				Case "PROCESS_DVREF"
					pageCommands.Add("popwarningmessage", "TBD")

				Case "polling"
					If pollBusy Then Exit Select
					pollBusy = True
					Try
						Dim swPoll As New Stopwatch
						Dim dev As DeviceClass
						Dim sb As New StringBuilder
						swPoll.Start()
						Do
							If pollDeviceCollection IsNot Nothing AndAlso pollDeviceCollection.Count > 0 Then
								dev = CType(pollDeviceCollection.Dequeue, DeviceClass)
								If dev IsNot Nothing Then
									' poll single device here
									sb.Append("<br>" & vbCrLf & pollDeviceCollection.Count.ToString & " @ " & RM.GS("Polling") & " <b>" & DeviceName(dev) & "</b>")
									sb.Append(RM.GS("Stat") & gHSPI.PollPluginDevice(dev) & ")")
								End If
								If pollDeviceCollection.Count < 1 Then
									sb.Append("<br>Done<br>")
									pageCommands.Add("stoptimer", "")
									Exit Do
								End If
							Else
								pageCommands.Add("stoptimer", "")
								Exit Do
							End If
						Loop While swPoll.ElapsedMilliseconds <= 1000
						swPoll.Stop()
						propertySet.Add("pollcontent", "appenddiv=" & sb.ToString)
					Finally
						pollBusy = False
					End Try

				Case "pluginpost"
					Dim plugName As String = collection("plugin")
					Dim IOname As String = collection("instance")
					If IOname Is Nothing Then
						'If the instancename is passed in as Nothing (missing property), assign it empty string
						IOname = ""
					End If

					If PluginUtil.IOobjs Is Nothing Then
						PostBusy = False
						Exit Try
					End If

					Dim i2 As Integer = 0
					Dim PIHolder As AbstractPluginHolder

					While i2 < PluginUtil.IOobjs.Count
						PIHolder = PluginUtil.IOobjs.Values(i2)
						If PIHolder IsNot Nothing Then
							If (PIHolder.PluginName.ToLower = plugName.ToLower And PIHolder.InstanceName.ToLower = IOname.ToLower) Then
								Try
									Dim r As Enums.ConfigDevicePostReturn = gHSPI.PluginConfigDevicePost(plugName, IOname, dv, username, state.UserRights, Data)
									Select Case r
										Case Enums.ConfigDevicePostReturn.DoneAndSave
											SaveDevice(dv)
											pageCommands.Add("stoptimer", "")
											pageCommands.Add("newpage", backto)
										Case Enums.ConfigDevicePostReturn.DoneAndCancelAndStay
											pageCommands.Add("stoptimer", "")
										Case Enums.ConfigDevicePostReturn.DoneAndCancel
											pageCommands.Add("stoptimer", "")
											pageCommands.Add("newpage", backto)
										Case Enums.ConfigDevicePostReturn.CallbackOnce
											Dim idstring As String = ""
											If IOname <> "" Then
												idstring = plugName.Replace(" ", "_") & "_" & IOname.Replace(" ", "_")
											Else
												idstring = plugName.Replace(" ", "_")
											End If
											Dim s3 As String = gHSPI.GetPlugConfigDevice(PIHolder.PluginName, PIHolder.InstanceName, dv, username, state.UserRights, False)
											divToUpdate.Add(idstring, BuildPluginDeviceTab(s3, dvRef, PIHolder.PluginName, PIHolder.InstanceName))
											pageCommands.Add("stoptimer", "")
										Case Enums.ConfigDevicePostReturn.CallbackTimer
											Dim idstring As String = plugName.Replace(" ", "_")
											Dim s3 As String = gHSPI.GetPlugConfigDevice(PIHolder.PluginName, PIHolder.InstanceName, dv, username, state.UserRights, False)
											divToUpdate.Add(idstring, BuildPluginDeviceTab(s3, dvRef, PIHolder.PluginName, ""))
											pageCommands.Add("starttimerrunonce", "")
									End Select
								Catch ex As Exception
									WriteMon("Error", "Posting device config web page for plugin " & PIHolder.PluginName & ": " & ex.Message)
								End Try
							End If
						End If
						i2 += 1
					End While
					PostBusy = False
					Exit Try

				Case "newcategory"
					If collection("category") Is Nothing Then Exit Select
					Dim nc As String = collection("category").Trim
					If nc = "" Then Exit Select
					If gCategories.AddCategoryByName(collection("category"), "") <> "" Then
						' we added the category, add it to the device
						gCategories.AddCategoryToDevice(dv.HSRef, nc)
						pageCommands.Add("newpage", "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1")
					End If

				Case "newlocation2"
					Dim nl2 = collection("location2")
					If (Not dv Is Nothing) And nl2 <> "" Then
						dv.HSLocation2 = nl2
					End If
					Dim s3 = location2DropListDiv(dv, username)
					divToUpdate.Add("location2droplist", s3)

				Case "newlocation"
					Dim nl = collection("location")
					If dv IsNot Nothing Then
						dv.HSLocation = nl
					End If
					Dim s3 = locationDropListDiv(dv, username)
					divToUpdate.Add("locationdroplist", s3)

				Case "edit_device"
					If Not collection("categoryselect") Is Nothing AndAlso collection("categoryselect.close") IsNot Nothing Then
						Dim newcats As String() = collection("categoryselect").Split("|"c)

						gCategories.RemoveAllCategoriesFromDevice(dv.HSRef())

						For Each ct As String In newcats
							gCategories.AddCategoryToDevice(dv.HSRef(), ct)
						Next

						pageCommands.Add("newpage", "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1")

					End If
					If Not collection("userselect") Is Nothing AndAlso collection("userselect.close") IsNot Nothing Then
						Dim newusertypes As String = collection("userselect")
						dv.HSUserAccess = newusertypes
						If newusertypes.Contains("|") Then
							Dim users As String() = newusertypes.Split("|"c)
							For Each st As String In users
								If st <> "" Then
									If st = "Any" Then
										dv.HSUserAccess = "Any"
										Exit For
									End If
								End If
							Next
						End If
						pageCommands.Add("newpage", "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1")
					End If

					If Not collection("devname") Is Nothing Then dv.HSName = collection("devname")
					If Not collection("location2") Is Nothing Then dv.HSLocation2 = collection("location2")
					If Not collection("location") Is Nothing Then dv.HSLocation = collection("location")
					If Not collection("voice_command_text") Is Nothing Then dv.HSVoiceCommand = collection("voice_command_text")
					If Not collection("dvmisc_statusonly") Is Nothing Then
						If collection("dvmisc_statusonly") = "checked" Then
							dv.dvMISC_Set(Enums.dvMISC.STATUS_ONLY)
						Else
							dv.dvMISC_Clear(Enums.dvMISC.STATUS_ONLY)
						End If
					End If
					If Not collection("dvmisc_dimmable") Is Nothing Then
						If collection("dvmisc_dimmable") = "checked" Then
							dv.HSCan_Dim = True
						Else
							dv.HSCan_Dim = False
						End If
					End If

					If Not collection("hide_device") Is Nothing Then
						If collection("hide_device") = "checked" Then
							dv.dvMISC_Set(Enums.dvMISC.HIDDEN)

						Else
							dv.dvMISC_Clear(Enums.dvMISC.HIDDEN)
						End If
					End If
					If Not collection("hide_device_mobile") Is Nothing Then
						If collection("hide_device_mobile") = "checked" Then
							dv.dvMISC_Set(Enums.dvMISC.HIDE_IN_MOBILE)
						Else
							dv.dvMISC_Clear(Enums.dvMISC.HIDE_IN_MOBILE)
						End If
					End If
					If Not collection("no_logging") Is Nothing Then
						If collection("no_logging") = "checked" Then
							dv.dvMISC_Set(Enums.dvMISC.NO_LOG)
						Else
							dv.dvMISC_Clear(Enums.dvMISC.NO_LOG)
						End If
					End If
					If Not collection("voice_command") Is Nothing Then
						If collection("voice_command") = "checked" Then
							dv.dvMISC_Set(Enums.dvMISC.AUTO_VOICE_COMMAND)
						Else
							dv.dvMISC_Clear(Enums.dvMISC.AUTO_VOICE_COMMAND)
						End If
					End If
					If Not collection("is_light") Is Nothing Then
						If collection("is_light") = "checked" Then
							dv.dvMISC_Set(Enums.dvMISC.IS_LIGHT)
						Else
							dv.dvMISC_Clear(Enums.dvMISC.IS_LIGHT)
						End If
					End If
					'Control voice confirm
					If Not collection("voice_confirm") Is Nothing Then
						If collection("voice_confirm") = "checked" Then
							dv.dvMISC_Set(Enums.dvMISC.VOICE_COMMAND_CONFIRM)
						Else
							dv.dvMISC_Clear(Enums.dvMISC.VOICE_COMMAND_CONFIRM)
						End If
					End If

					If Not collection("include_pf") Is Nothing Then
						If collection("include_pf") = "checked" Then
							dv.dvMISC_Set(Enums.dvMISC.INCLUDE_POWERFAIL)
						Else
							dv.dvMISC_Clear(Enums.dvMISC.INCLUDE_POWERFAIL)
						End If
					End If
					If Not collection("use_popup") Is Nothing Then
						If collection("use_popup") = "checked" Then
							dv.dvMISC_Set(Enums.dvMISC.CONTROL_POPUP)
						Else
							dv.dvMISC_Clear(Enums.dvMISC.CONTROL_POPUP)
						End If
					End If

					If Not collection("no_lastchange_update") Is Nothing Then
						If collection("no_lastchange_update") = "checked" Then
							dv.dvMISC_Set(Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE)
						Else
							dv.dvMISC_Clear(Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE)
						End If
					End If

					If postAction <> "devdelete" Then
						SaveDevice(dv)
					End If

					Select Case postAction
						Case "deveditdeviceimagelarge"
							Dim filepath = ""
							Dim altfilepath As String = ""
							Dim modalprops As New clsPageBuilder.clsKeyValueCollection
							modalprops.Add("action", "setdeviceimagepathlarge")
							modalprops.Add("ref", collection("ref"))
							GetDeviceImagePaths(dv, filepath, altfilepath, False, False)
							BuildAndShowFileSelectionDialog(filepath, "textinputdialog", PAGE_NAME, modalprops, 64, 64, False, False)
							PostBusy = False
							Exit Try
						Case "deveditdeviceimagesmall"
							Dim filepath = ""
							Dim altfilepath As String = ""
							Dim modalprops As New clsPageBuilder.clsKeyValueCollection
							modalprops.Add("action", "setdeviceimagepathsmall")
							modalprops.Add("ref", collection("ref"))
							GetDeviceImagePaths(dv, filepath, altfilepath, False, False)
							BuildAndShowFileSelectionDialog(altfilepath, "textinputdialog", PAGE_NAME, modalprops, 64, 64, False, True)

						Case "deveditstatusgraphics"
							If dv Is Nothing Then Exit Select

							pageCommands.Add("newpage", "editstatusvalue?dvref=" & dv.HSRef.ToString)

						Case "devdelete"
							If dv Is Nothing Then Exit Select

							If dv.HSInterface <> "" Then
								Dim sb As New StringBuilder
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Delete device", "Ok", -1, -1, False))
								sb.Append("<input  name='action' value='dev_delete_confirmed' type='hidden'>")
								sb.Append("<input  name='ref' value='" & dvRef & "' type='hidden'>")
								sb.Append("You are about to delete a device owned by a plug-in,<br>the plug-in may have its own interface to delete its devices.<br>If you are sure that it is safe to manually delete this device,<br>click OK.")
								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Else
								hsiface.DeleteDevice(dv.HSRef)
								pageCommands.Add("newpage", PAGE_NAME)
							End If

						Case "devcancel"
							hsiface.DeleteDevice(dv.HSRef)
							pageCommands.Add("newpage", backto)

						Case "devdone", "devdoneadvanced", "devdonestatusgraphics"
							pageCommands.Add("newpage", backto)


						Case "but_new_category"
							Dim sb As New StringBuilder

							sb.Append(FormStart("newcategory", "controlform", "post"))
							sb.Append("<input name='action' value='newcategory' type='hidden'>")
							sb.Append("<input name='ref' value='" & collection("ref") & "' type='hidden'>")
							sb.Append(FormTextBox("Category:", "category", "", 40))
							sb.Append(clsJQuery.AddDialog("textinputdialog", "", 0, True, PAGE_NAME, "", "New Category", "Submit", -1, -1, False))
							sb.Append(FormEnd())

							divToUpdate.Add("textinputdialog", sb.ToString)
							pageCommands.Add("opendialog", "textinputdialog")

						Case "but_new_location2"
							Dim sb As New StringBuilder

							sb.Append(FormStart("newlocation2", "controlform", "post"))
							sb.Append("<input name='action' value='newlocation2' type='hidden'>")
							sb.Append("<input name='ref' value='" & collection("ref") & "' type='hidden'>")
							sb.Append(FormTextBox(gLocLabel2 & ":", "location2", "", 40))
							sb.Append(clsJQuery.AddDialog("textinputdialog", "", 0, True, PAGE_NAME, "", "Set Location", "Submit", -1, -1, False))
							sb.Append(FormEnd())

							divToUpdate.Add("textinputdialog", sb.ToString)
							pageCommands.Add("opendialog", "textinputdialog")

						Case "but_new_location"
							Dim sb As New StringBuilder

							sb.Append(FormStart("newlocation", "controlform", "post"))
							sb.Append("<input name='action' value='newlocation' type='hidden'>")
							sb.Append("<input name='ref' value='" & collection("ref") & "' type='hidden'>")
							sb.Append(FormTextBox(gLocLabel & ":", "location", "", 40))
							sb.Append(clsJQuery.AddDialog("textinputdialog", "", 0, True, PAGE_NAME, "", "Set Location", "Submit", -1, -1, False))
							sb.Append(FormEnd())

							divToUpdate.Add("textinputdialog", sb.ToString)
							pageCommands.Add("opendialog", "textinputdialog")

					End Select
					' transfer the device control type info

					Dim hc_drop_t As String = ""
					Dim uc_drop_t As String = ""

					' get the dropdown that contains the value
					Try
						hc_drop_t = collection("hc_drop")
						uc_drop_t = collection("uc_drop")
					Catch ex As Exception
						hc_drop_t = ""
						uc_drop_t = ""
					End Try

					If hc_drop_t Is Nothing Then hc_drop_t = ""
					If uc_drop_t Is Nothing Then uc_drop_t = ""

					If String.IsNullOrEmpty(hc_drop_t.Trim) Or String.IsNullOrEmpty(uc_drop_t.Trim) Then
						dv.HSCode = ""
					Else
						If Not IsNumeric(uc_drop_t.Trim) Then
						Else
							dv.HSCode = hc_drop_t.ToUpper & uc_drop_t.Trim
						End If
					End If

					Dim mvarAddress As String = dv.HSmvarAddress

					Dim mvarAddr_t As String = ""
					Try
						For Each mvarAddr_t In collection.AllKeys
							If mvarAddr_t Is Nothing Then Continue For
							If mvarAddr_t.Trim.ToLower = "dvaddress" Then
								mvarAddr_t = collection("dvaddress")
								If mvarAddr_t Is Nothing Then mvarAddr_t = ""
								dv.HSAddress = mvarAddr_t
							End If
						Next
					Catch ex As Exception
					End Try

					If postAction <> "devdelete" Then
						SaveDevice(dv)
					End If

			End Select

			If collection.Count > 0 Then
				For i = 0 To collection.Count - 1
					Try
						key = collection.GetKey(i)

						If Not key Is Nothing Then
							val = collection.Item(key).Trim
							If key.StartsWith("chkop") Then
								Dim devtoggled As String = key.Substring(6)
								devtoggled = devtoggled.Replace("_action", "")
								If (val = "checked") Then
									If Not checkedDevices.Contains(devtoggled) Then
										checkedDevices.Add(devtoggled)
										propertySet.Add("devactions", "removeattr=disabled")
									End If
								Else
									checkedDevices.Remove(devtoggled)
									If checkedDevices.Count = 0 Then
										propertySet.Add("devactions", "addattr=disabled=disabled")
										propertySet.Add("checkselect", "propclass=checked=false")
									End If
								End If
							End If
						End If
					Catch ex As Exception
					End Try
				Next
			End If

			If collection("checkall") IsNot Nothing Then
				' detect and handle check all value

				checkedDevices.Clear()
				If collection("checkall") = "checked" Then
					propertySet.Add("checkselect", "propclass=checked=true")
					propertySet.Add("devactions", "removeattr=disabled")

					' get the devices and polulate the list

					If vssd IsNot Nothing Then

						If vssd.VDDCount() > 0 Then
							For di As Integer = 0 To vssd.VDDCount - 1
								ds = vssd.VDDGetByIndex(di)
								If ds.ref >= 1 Then
									checkedDevices.Add(ds.ref.ToString)
								End If
							Next
						End If
					End If
				Else
					propertySet.Add("checkselect", "propclass=checked=false")
					propertySet.Add("devactions", "addattr=disabled=disabled")
				End If
			End If

			If postAction IsNot Nothing Then
				Select Case postAction
					Case "linked_device"
						Try
							Dim devinfo As String = collection("linked_device")
							Dim linkdev As DeviceClass = GetDeviceByRef(devinfo.Split("|"c)(0))
							linkdev.HSLinkedDevice = Convert.ToInt32(devinfo.Split("|"c)(1))
						Catch ex As Exception
						End Try
					Case "set_location"
						pageCommands.Add("newpage", collection("set_location"))
					Case "set_location2"
						pageCommands.Add("newpage", collection("set_location2"))
					Case "add_virtual_device"
						pageCommands.Add("newpage", "/deviceutility?edit=1")
						PostBusy = False
						Exit Try
					Case "wide_screen_on"
						gWideScreen = True
						pageCommands.Add("newpage", "/deviceutility")
					Case "wide_screen_off"
						gWideScreen = False
						pageCommands.Add("newpage", "/deviceutility")
					Case "show_all"
						pageCommands.Add("newpage", "/deviceutility?hidemarked=no")
					Case "hide_marked"
						pageCommands.Add("newpage", "/deviceutility?hidemarked=yes")
					Case "poll_devices"
						pageCommands.Add("newpage", "/deviceutility?polldevices=yes")
					Case "group_physical"
						groupPhysical = Not (groupPhysical)
						SaveConfigSetting("HomeSeer", "Settings", "groupPhysical", groupPhysical.ToString, False, "")
						pageCommands.Add("newpage", "/deviceutility")
					Case "devactions"
						Dim sb As New StringBuilder
						val = collection("devactions")
						Select Case val
							Case "CATEGORY"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))

								Dim multiselect As New clsJQuery.jqMultiSelect("categorydisplay", PAGE_NAME, False)
								multiselect.width = 200
								multiselect.label = "Select Category(s)"

								Dim categories As String() = gCategories.GetAllCategories()

								If categories IsNot Nothing Then
									For Each ct As String In categories
										If ct IsNot Nothing Then
											multiselect.AddItem(ct, ct, False)
										End If
									Next
								End If
								sb.Append(multiselect.Build)

								sb.Append("<input  name='action' value='PROCESS_CATEGORY' type='hidden'>")
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change Category", "Submit",, , True, True))
								sb.Append(FormEnd())

								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Case "ACCESS"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))

								Dim multiselect As New clsJQuery.jqMultiSelect("multiuseraccess", PAGE_NAME, False)
								multiselect.label = "Select User(s)"
								multiselect.AddItem("Any", "Any", False)
								For Each au As DictionaryEntry In UserList
									Dim u As Users = au.Value
									If Not (u.Rights And ePrivilege.Locked) = ePrivilege.Locked Then
										multiselect.AddItem(u.username, u.username, False)
									End If
								Next
								sb.Append(multiselect.Build)

								sb.Append("<input  name='action' value='PROCESS_ACCESS' type='hidden'>")
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change User Access", "Submit",, , True, True))
								sb.Append(FormEnd())

								divToUpdate.Add("dyndialog", sb.ToString)

								pageCommands.Add("opendialog", "dyndialog")
							Case "MOVE"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change " & gLocLabel & " for " & checkedDevices.Count.ToString & " device(s)", "Submit", , , True, True))
								sb.Append("<input  name='action' value='PROCESS_MOVE' type='hidden'>")

								sb.Append("Select an existing " & gLocLabel & " or enter a new " & gLocLabel & ":<br><br>")

								Dim dl As New clsJQuery.jqDropList("dl_location", PAGE_NAME, False)

								Dim Locations As New SortedList
								Dim Locations_Used As New SortedList
								Dim Locations_All As New SortedList
								SetLocationsList(Locations, Locations_Used, Locations_All, username, True)

								For Each kvp As DictionaryEntry In Locations
									Dim loc As String = kvp.Value
									If loc.ToLower <> "all" Then
										dl.AddItem(loc, kvp.Value, False)
									End If
								Next

								sb.Append(dl.Build)

								sb.Append(FormTextBox("", "txt_location", "", 40))

								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Case "MOVE2"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change " & gLocLabel2 & " for " & checkedDevices.Count.ToString & " device(s)", "Submit", , , True, True))
								sb.Append("<input  name='action' value='PROCESS_MOVE2' type='hidden'>")

								sb.Append("Select an existing " & gLocLabel2 & " or enter a new " & gLocLabel2 & ":<br><br>")

								Dim dl2 As New clsJQuery.jqDropList("dl_location2", PAGE_NAME, False)
								Dim Locations As New SortedList
								Dim Locations_Used As New SortedList
								Dim Locations_All As New SortedList
								SetLocationsList(Locations, Locations_Used, Locations_All, username, True)

								For Each kvp As DictionaryEntry In Locations_Used
									dl2.AddItem(kvp.Value, kvp.Value, False)
								Next

								sb.Append(dl2.Build)
								sb.Append(FormTextBox("", "txt_location2", "", 40))
								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Case "HIDE"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Hide selected device(s)", "Ok", , , False, True))
								sb.Append("<input  name='action' value='PROCESS_HIDE' type='hidden'>")
								sb.Append("Click Ok to mark all selected devices as hidden.")
								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Case "HIDE_MOBILE"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Hide selected device(s) from mobile", "Ok", , , False, True))
								sb.Append("<input  name='action' value='PROCESS_HIDE_MOBILE' type='hidden'>")
								sb.Append("Click Ok to hide all selected devices from mobile views.")
								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Case "UNHIDE"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "UnHide selected device(s)", "Ok", , , False, True))
								sb.Append("<input  name='action' value='PROCESS_UNHIDE' type='hidden'>")
								sb.Append("Click Ok to unmark all selected devices as hidden.")
								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Case "UNHIDE_MOBILE"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "UnHide selected device(s) from Mobile", "Ok", , , False, True))
								sb.Append("<input  name='action' value='PROCESS_UNHIDE_MOBILE' type='hidden'>")
								sb.Append("Click Ok to show all selected devices in mobile views.")
								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Case "COPY"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Copy " & checkedDevices.Count.ToString & " device(s)", "Submit", , , False, True))
								sb.Append("<input  name='action' value='PROCESS_COPY' type='hidden'>")

								sb.Append("Select an existing location to copy to or enter a new location:<br><br>")

								Dim dl As New clsJQuery.jqDropList("dl_location", PAGE_NAME, False)

								Dim Locations As New SortedList
								Dim Locations_Used As New SortedList
								Dim Locations_All As New SortedList
								SetLocationsList(Locations, Locations_Used, Locations_All, username, True)

								For Each kvp As DictionaryEntry In Locations
									Dim loc As String = kvp.Value
									If loc.ToLower <> "all" Then
										dl.AddItem(loc, kvp.Value, False)
									End If
								Next

								sb.Append(dl.Build())

								sb.Append(FormTextBox("", "txt_location", "", 40))

								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)

								pageCommands.Add("opendialog", "dyndialog")
							Case "DELETE"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Delete selected device(s)", "Ok",,, False, True))
								sb.Append("<input  name='action' value='PROCESS_DELETE' type='hidden'>")
								sb.Append("Click Ok to delete all selected devices.")
								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Case "DVREF"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "View event references", "Ok", , , False, True))
								sb.Append("<input  name='action' value='PROCESS_DVREF' type='hidden'>")
								sb.Append("Click Ok to view events that reference the selected devices.")
								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Case "ENABLEV"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Enable selected device(s) for voice control", "Ok", , , False, True))
								sb.Append("<input  name='action' value='PROCESS_ENABLEV' type='hidden'>")
								sb.Append("Click Ok to enable all selected devices as controllable by voice.")
								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")
							Case "DISABLEV"
								sb.Append(FormStart("devactionsdialog", "controlform", "post"))
								sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Disable selected device(s) for voice control", "Ok", , , False, True))
								sb.Append("<input  name='action' value='PROCESS_DISABLEV' type='hidden'>")
								sb.Append("Click Ok to disable all selected devices are being controllable by voice.")
								sb.Append(FormEnd())
								divToUpdate.Add("dyndialog", sb.ToString)
								pageCommands.Add("opendialog", "dyndialog")

						End Select
						PostBusy = False
						Exit Try

					Case Else
						If postAction.StartsWith("note_") Then
							' edit a note dialog

							Dim sb As New StringBuilder

							Dim ref_temp As Integer = CInt(postAction.Substring(5))
							dv = CType(DeviceListSync("K" & ref_temp), DeviceClass)

							If dv Is Nothing Then Exit Select

							sb.Append(FormStart("devicenote", "controlform", "post"))

							sb.Append("<input name='ref' value='" & ref_temp.ToString & "' type='hidden'>")
							sb.Append("<input name='action' value='editnote' type='hidden'>")

							sb.Append(FormTextArea("", "notetext", dv.HSUserNote, 8, 40, False))

							sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Edit Note", "Submit", , , False, False))
							sb.Append(FormEnd())

							divToUpdate.Add("dyndialog", sb.ToString)
							pageCommands.Add("opendialog", "dyndialog")
						End If

				End Select
			End If

			postBackProcStatusGraphics(state, Data)

			PostBusy = False

		Catch ex As Exception
			PostBusy = False
			WriteMon("Error", "In device utility postback: " & ex.Message)
		End Try

		Return MyBase.postBackProc(state, Data)

	End Function

End Class
End Namespace
