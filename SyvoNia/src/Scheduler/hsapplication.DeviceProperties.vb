Imports Scheduler.Classes
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports HSCF.Communication.ScsServices.Service
Imports SyvoNia
Imports SyvoNia.AlvoTra

Namespace Scheduler
Partial Public Class hsapplication
	Inherits ScsService
	Implements IHsController, IHSApplication


#Region "public functions"

	''' <summary>
	''' Checks to see if a device exists based on the device address field. VALBEDEX
	''' </summary>
	''' <param name="Address">Device Address to look for</param>
	''' <returns>-1 if nothing is found, else the device ref</returns>
	Public Function DeviceExistsAddressFull(ByVal Address As String, ByVal CaseSensitive As Boolean) As Integer Implements IHSApplication.DeviceExistsAddressFull
		' A null address, or one that is empty after trimming, returns -1 without walking the
		' device list.
		If Address Is Nothing Then Return -1
		If String.IsNullOrEmpty(Address.Trim()) Then Return -1
		Dim dv As DeviceClass = Nothing
		Dim List As clsDeviceEnumeration = Nothing
		' The first device in enumeration order whose trimmed address matches is returned, so
		' later devices with the same address are never reported.
		List = DV_Request(DeviceList_Request.Get_Enumerator, "")
		If (List Is Nothing) Then Return -1
		Do Until List.Finished
			dv = List.GetNext
			' Null entries in the enumeration are skipped, not treated as the end of the list.
			If Not dv Is Nothing Then
				If dv.HSmvarAddress Is Nothing Then dv.HSAddress = ""
				If dv.HSCode Is Nothing Then dv.HSCode = ""
				If CaseSensitive Then
					If dv.HSAddress.Trim() <> Address.Trim() Then
						Continue Do
					Else
						Return dv.HSRef
					End If
				Else
					' Both sides are trimmed and lower-cased with the current culture before
					' comparing.
					If dv.HSAddress.Trim().ToLower = Address.Trim().ToLower() Then
						Return dv.HSRef
					End If
				End If
			End If
		Loop
		Return -1
	End Function

	''' <summary>
	''' Checks to see if a device exists based on the device code. HS2 and HS3
	''' </summary>
	''' <param name="Code">Device Code to look for</param>
	''' <returns>-1 if nothing is found, else the device ref</returns>
	Public Function DeviceExistsCode(ByVal Code As String) As Integer Implements IHSApplication.DeviceExistsCode
		' A null code, or one that is empty after trimming, returns -1 before any parsing or
		' enumeration.
		If Code Is Nothing Then Return -1
		If String.IsNullOrEmpty(Code.Trim()) Then Return -1
		Dim dv As DeviceClass = Nothing
		Dim List As clsDeviceEnumeration = Nothing
		Dim Alpha As String
		Dim Numeric As String
		Dim strAlpha As String
		Dim strNum As Integer
		Try
			' The trimmed code is known to be non-empty here, so the first character is always
			' available.
			Alpha = Code.Trim().Substring(0, 1).ToLower
		Catch ex As Exception
			Alpha = ""
		End Try
		Try
			' For a one-character code, Substring(1) is empty, so the conversion throws and
			' Numeric becomes 0. For example, "A" gives 0, while "A12" and "A 12" both give 12.
			Numeric = Convert.ToInt32(Code.Trim().Substring(1).Trim())
		Catch ex As Exception
			Numeric = 0
		End Try
		List = DV_Request(DeviceList_Request.Get_Enumerator, "")
		If (List Is Nothing) Then Return -1
		Do Until List.Finished
			dv = List.GetNext
			If Not dv Is Nothing Then
				If dv.HSCode Is Nothing Then dv.HSCode = ""
				' An exact match is tried first, with both sides trimmed and lower-cased.
				' Otherwise the letter and number are compared separately, so the query "A12" also
				' matches a device code "a012" (letter "a", number 12).
				If dv.HSCode.Trim().ToLower = Code.Trim().ToLower() Then
					Return dv.HSRef
				Else
					Try
						strAlpha = dv.HSCode.Trim()
						If strAlpha.Length > 0 Then
							strAlpha = strAlpha.Substring(0, 1).ToLower
						Else
							strAlpha = ""
						End If
					Catch ex As Exception
						strAlpha = ""
					End Try
					' This is reset for every device so that a number parsed from an earlier
					' device never carries over to one whose code has no valid number.
					strNum = 0
					Try
						' IsNumeric can accept text such as "1.5" that Convert.ToInt32 then
						' rejects. The surrounding Try turns that into 0, so such a device code
						' only ever matches exactly.
						If dv.HSCode.Trim() <> "" AndAlso IsNumeric(dv.HSCode.Trim().Substring(1).Trim()) Then
							strNum = Convert.ToInt32(dv.HSCode.Trim().Substring(1).Trim())
						End If
					Catch ex As Exception
						strNum = 0
					End Try
					' The loose match runs only when the query has a letter and a number above
					' zero. Queries like "A" or "A0" therefore match only by exact text.
					If Not String.IsNullOrEmpty(Alpha.Trim()) Then
						If Numeric > 0 Then
							If Alpha = strAlpha Then
								If Numeric = strNum Then
									Return dv.HSRef
								End If
							End If
						End If
					End If
				End If
			End If
		Loop
		Return -1
	End Function

	''' <summary>
	''' Checks to see if a device exists based on the device ref. HS2 and HS3
	''' </summary>
	''' <param name="dvRef">Device ref to look for</param>
	''' <returns>True if the device exists</returns>
	Public Function DeviceExistsRef(ByVal dvRef As Integer) As Boolean Implements IHsController.DoesRefExist, IHSApplication.DeviceExistsRef
		' Refs below 1 are rejected without a lookup.
		If dvRef < 1 Then Return False
		Dim dv As DeviceClass = Nothing
		Try
			' Devices are looked up by "K" followed by the ref, so ref 42 is looked up as "K42". A
			' lookup that throws counts as not found.
			dv = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If (dv Is Nothing) Then Return False
		Return True
	End Function

	''' <summary>
	''' The last time the device was modifed HS3
	''' </summary>
	''' <param name="Code">The device code to look for.</param>
	''' <returns>The date the device was last modified</returns>
	Public Function DeviceLastChange(ByVal Code As String) As Date Implements IHSApplication.DeviceLastChange
		' The code is resolved with DeviceExistsCode, so the same loose letter-and-number matching
		' applies here. Not found gives -1, which fails the > 0 test.
		Dim dvRef As Integer = DeviceExistsCode(Code)
		If dvRef > 0 Then
			Dim dv As DeviceClass = Nothing
			Try
				dv = DeviceListSync("K" & dvRef.ToString)
			Catch ex As Exception
				dv = Nothing
			End Try
			If (Not dv Is Nothing) Then Return dv.HSLast_Change
		End If
		' Date.MinValue is returned when no device matches or the lookup fails.
		Return Date.MinValue
	End Function

	''' <summary>
	''' The last time the device was modifed HS2 and HS3
	''' </summary>
	''' <param name="dvRef">Device ref to look for</param>
	''' <returns>The date the device was last modified</returns>
	Public Function DeviceLastChangeRef(ByVal dvRef As Integer) As Date Implements IHSApplication.DeviceLastChangeRef
		' A zero or negative ref returns Date.MinValue without a lookup.
		If dvRef <= 0 Then Return Date.MinValue
		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If (Not dv Is Nothing) Then Return dv.HSLast_Change
		Return Date.MinValue
	End Function

	''' <summary>
	''' Gets the device name by ref. HS2 and HS3
	''' </summary>
	''' <returns>The device name</returns>
	''' <remarks>HS2 HS3. Plug-in Interface Function.</remarks>
	Public Function DeviceName(ByVal dvRef As Integer) As String Implements IHSApplication.DeviceName
		' The name lookup is delegated entirely to Global_Utils.DeviceName.
		Return Global_Utils.DeviceName(dvRef)
	End Function

	''' <summary>
	''' Sets most device properties, based on the VB value passed. HS2 and HS3
	''' </summary>
	''' <param name="dvRef">The device ref.</param>
	''' <param name="Prop">The Homeseer device property to set.</param>
	''' <param name="Value">The value to be set.</param>
	''' <remarks>HS3 Routine.</remarks>
	Public Sub DeviceProperty_Int(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value As Integer) Implements IHSApplication.DeviceProperty_Int
		If dvRef < 1 Then Exit Sub
		' IsDefined rejects integers cast to eDeviceProperty that match no declared member, before
		' any device lookup.
		If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub

		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		' Every DeviceProperty routine silently does nothing for a bad ref or a missing device.
		If dv Is Nothing Then Exit Sub

		Select Case Prop
			Case Enums.eDeviceProperty.AdditionalDisplayData
			Case Enums.eDeviceProperty.Address
			Case Enums.eDeviceProperty.Ref
				dv.HSRef = Value
			Case Enums.eDeviceProperty.Relationship
				dv.HSRelationship = Value
			Case Enums.eDeviceProperty.AssociatedDevices_Add
				dv.HSAssociatedDevice_Add(Value)
			Case Enums.eDeviceProperty.AssociatedDevices_ClearAll
				dv.HSAssociatedDevice_ClearAll()
			Case Enums.eDeviceProperty.AssociatedDevices_Remove
				dv.HSAssociatedDevice_Remove(Value)
			Case Enums.eDeviceProperty.LinkedDevice
				dv.HSLinkedDevice = Value
			Case Else
				' Properties not listed here are ignored without any message.
				Exit Sub
		End Select

	End Sub

	''' <summary>
	''' Sets device properties of type string, based on the VB value passed. HS2 and HS3 
	''' </summary>
	''' <param name="dvRef">The device ref.</param>
	''' <param name="Prop">The Homeseer device property to set.</param>
	''' <param name="Value">The value to be set.</param>
	''' <remarks>HS3 Routine.</remarks>
	Public Sub DeviceProperty_String(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value As String) Implements IHSApplication.DeviceProperty_String
		If dvRef < 1 Then Exit Sub
		If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync("K" & CStr(dvRef))
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then Exit Sub
		Select Case Prop
			Case Enums.eDeviceProperty.Address
				dv.HSAddress = Value
			Case Enums.eDeviceProperty.Attention_Location
				dv.HSAttention = Value
			Case Enums.eDeviceProperty.Code
				dv.HSCode = Value
			Case Enums.eDeviceProperty.InterfaceName
				dv.HSInterface = Value
			Case Enums.eDeviceProperty.Buttons
				dv.HSButtons = Value
			Case Enums.eDeviceProperty.RealDeviceType_AsString
				dv.HSDevice_Type_String = Value
			Case Enums.eDeviceProperty.Image
				dv.HSImage = Value
			Case Enums.eDeviceProperty.Image_Large
				dv.HSImageLarge = Value
			Case Enums.eDeviceProperty.Interface
				dv.HSInterface = Value
			Case Enums.eDeviceProperty.Interface_Instance
				dv.HSInterfaceInstance = Value
			Case Enums.eDeviceProperty.Last_Change
			Case Enums.eDeviceProperty.Location
				dv.HSLocation = Value
			Case Enums.eDeviceProperty.Location2
				dv.HSLocation2 = Value
			Case Enums.eDeviceProperty.Name
				dv.HSName = Value
			Case Enums.eDeviceProperty.Old_Values
				dv.HSOLD_values = Value
			Case Enums.eDeviceProperty.Relationship
			Case Enums.eDeviceProperty.Scale_Text
				dv.HSScaleText = Value
			Case Enums.eDeviceProperty.ScriptFile
				dv.HSScriptName = Value
			Case Enums.eDeviceProperty.ScriptFunction
				dv.HSScriptFunc = Value
			Case Enums.eDeviceProperty.Status
			Case Enums.eDeviceProperty.User_Note
				dv.HSUserNote = Value
			Case Enums.eDeviceProperty.User_Access
				dv.HSUserAccess = Value
			Case Enums.eDeviceProperty.UserData1
			Case Enums.eDeviceProperty.VoiceCommand
				dv.HSVoiceCommand = Value
			Case Else
				' Only the string setter logs unknown properties. The other DeviceProperty
				' routines ignore them silently.
				WriteMon("Warning", "In DeviceProperty_String property """ & Prop.ToString & """ not found.")
		End Select

	End Sub

	''' <summary>
	''' Sets device properties of type string array, based on the VB value passed.  HS3 and HS2
	''' </summary>
	''' <param name="dvRef">The device ref.</param>
	''' <param name="Prop">The Homeseer device property to set.</param>
	''' <param name="Value">The array to be set.</param>
	''' <remarks>HS3 Routine.</remarks>
	Public Sub DeviceProperty_StrArray(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value() As String) Implements IHSApplication.DeviceProperty_StrArray
		If dvRef < 1 Then Exit Sub
		If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then Exit Sub
		' The array is assigned as passed.
		Select Case Prop
			Case Enums.eDeviceProperty.AdditionalDisplayData
				dv.HSAdditionalDisplayData = Value
			Case Enums.eDeviceProperty.StringSelected
				dv.HSStringSelected = Value
			Case Else
				Exit Sub
		End Select

	End Sub

	''' <summary>
	''' Sets device properties of type boolean, based on the VB value passed. HS3 and HS2
	''' </summary>
	''' <param name="dvRef">The device ref.</param>
	''' <param name="Prop">The Homeseer device property to set.</param>
	''' <param name="Value">The value to be set.</param>
	''' <remarks>HS3 Routine.</remarks>
	Public Sub DeviceProperty_Boolean(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value As Boolean) Implements IHSApplication.DeviceProperty_Boolean
		If dvRef < 1 Then Exit Sub
		If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then Exit Sub
		Select Case Prop
			Case Enums.eDeviceProperty.CanDim
				dv.HSCan_Dim = Value
			Case Enums.eDeviceProperty.StatusGraphics
				dv.HSStatus_Support = Value
			Case Else
				Exit Sub
		End Select

	End Sub

	''' <summary>
	''' Sets a device property of type DeviceTypeInfo_m.DeviceTypeInfo, based on the VB value passed. HS2 and HS3
	''' </summary>
	''' <param name="dvRef">The ref of the device to update</param>
	''' <param name="Prop">The property to set</param>
	''' <param name="Value">The value to set the property to</param>
	''' <remarks>HS3 Routine.</remarks>
	Public Sub DeviceProperty_DevType(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value As DeviceTypeInfo_m.DeviceTypeInfo) Implements IHSApplication.DeviceProperty_DevType
		If dvRef < 1 Then Exit Sub
		If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then Exit Sub
		' Only Device_Type is handled. Any other property leaves the device unchanged.
		Select Case Prop
			Case Enums.eDeviceProperty.Device_Type
				dv.HSDeviceType = Value
		End Select

	End Sub

	''' <summary>
	''' Sets a device property of type Date, based on the VB value passed. HS2 and HS3
	''' </summary>
	''' <param name="dvRef">The ref of the device to update</param>
	''' <param name="Prop">The property to set</param>
	''' <param name="Value">The value to set the property to</param>
	''' <remarks>HS3 Routine.</remarks>
	Public Sub DeviceProperty_Date(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value As Date) Implements IHSApplication.DeviceProperty_Date
		If dvRef < 1 Then Exit Sub
		If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then Exit Sub
		' Only Last_Change is handled, so callers can set the change time directly.
		Select Case Prop
			Case Enums.eDeviceProperty.Last_Change
				dv.HSLast_Change = Value
		End Select

	End Sub

	''' <summary>
	''' Sets a device property of type Enums.dvMISC, based on the VB value passed. HS2 and HS3
	''' </summary>
	''' <param name="dvRef">The ref of the device to update</param>
	''' <param name="Prop">The property to set</param>
	''' <param name="Value">The value to set the property to</param>
	''' <remarks>HS3 Routine.</remarks>
	Public Sub DeviceProperty_dvMISC(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value As Enums.dvMISC) Implements IHSApplication.DeviceProperty_dvMISC
		If dvRef < 1 Then Exit Sub
		If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then Exit Sub
		' Misc_Clear and Misc_Set pass the same dvMISC value to clear or set. Other properties are
		' ignored.
		Select Case Prop
			Case Enums.eDeviceProperty.Misc_Clear
				dv.dvMISC_Clear(Value)
			Case Enums.eDeviceProperty.Misc_Set
				dv.dvMISC_Set(Value)
			Case Else
				Exit Sub
		End Select

	End Sub

	''' <summary>
	''' Sets a device property of type PlugExtraData.clsPlugExtraData, based on the VB value passed. HS2 and HS3
	''' </summary>
	''' <param name="dvRef">The ref of the device to update</param>
	''' <param name="Prop">The property to set</param>
	''' <param name="Value">The value to set the property to</param>
	''' <remarks>HS3 Routine.</remarks>
	Public Sub DeviceProperty_PlugData(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value As PlugExtraData.clsPlugExtraData) Implements IHSApplication.DeviceProperty_PlugData
		If dvRef < 1 Then Exit Sub
		If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then Exit Sub
		' Only PlugExtraData is handled. Any other property leaves the device unchanged.
		Select Case Prop
			Case Enums.eDeviceProperty.PlugExtraData
				dv.HSPlugExtraData = Value
		End Select

	End Sub


	''' <summary>
	'''  HS2 Routine. Does nothing in HS3
	''' </summary>
	''' <returns>Always returns False</returns>
	''' <remarks>HS2 Routine. Does nothing in HS3</remarks>
	Public Function DeviceScriptButton_Add(ByVal dvRef As Integer, ByVal Label As String, ByVal ScriptFile As String, ByVal ScriptFunc As String, ScriptParm As String, ByVal Row As UShort, ByVal Column As UShort, ByVal ColumnSpan As UShort) As Boolean Implements IHSApplication.DeviceScriptButton_Add
		' This always returns False without touching any device.
		Return False
	End Function

	''' <summary>
	'''  HS3 Routine. Adds a device script button
	''' </summary>
	''' <param name="dvRef">The ref of the device to update</param>
	''' <param name="Label">The text to display on the interface for this particular button</param>
	''' <param name="Value">The value of the button, stored as a double.</param>
	''' <param name="ScriptFile">The file that contains the script function to be performed.</param>
	''' <param name="ScriptFunc">The name of the script function to be performed. This should not include any optional parameters
	''' they will be in the ScriptParm parameter.</param>
	''' <param name="ScriptParm">The optional parameters to be used by the script function.</param>
	''' <param name="Row">The button row for the device controls page.</param>
	''' <param name="Column">The button column for the device controls page.</param>
	''' <param name="ColumnSpan">The button column span for the device controls page.</param>
	''' <returns>True if successful</returns>
	''' <remarks>HS3 Routine.</remarks>
	Public Function DeviceScriptButton_AddButton(ByVal dvRef As Integer, ByVal Label As String, ByVal Value As Double, ByVal ScriptFile As String, ByVal ScriptFunc As String, ByVal ScriptParm As String, ByVal Row As UShort, ByVal Column As UShort, ByVal ColumnSpan As UShort) As Boolean Implements IHSApplication.DeviceScriptButton_AddButton
		If dvRef < 1 Then Return False
		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		' Checks run in this order: a bad ref or missing device, an empty label, then an empty
		' script file. Each returns False before anything is changed.
		If dv Is Nothing Then Return False
		If Label Is Nothing Then Return False
		If String.IsNullOrEmpty(Label.Trim()) Then Return False
		If ScriptFile Is Nothing Then Return False
		If String.IsNullOrEmpty(ScriptFile.Trim()) Then Return False

		' A missing function or parameter becomes an empty string, so only the label and the
		' script file are required.
		If ScriptFunc Is Nothing Then ScriptFunc = ""
		If ScriptParm Is Nothing Then ScriptParm = ""

		Dim hs As Hashtable = Nothing
		Dim bs As DeviceButtonScript = New DeviceButtonScript
		Try
			'get any current button scripts
			hs = dv.ButtonScripts
			' If the device has no button table yet, a new one is created.
			If hs Is Nothing Then hs = New Hashtable
			For Each existing As Object In hs.Values
				Dim ebs As DeviceButtonScript = TryCast(existing, DeviceButtonScript)
				If ebs IsNot Nothing AndAlso ebs.Label IsNot Nothing AndAlso ebs.Label.ToLower = Label.ToLower Then Return False
			Next

			bs.ButtonColumn = Column
			bs.ButtonColumnSpan = ColumnSpan
			bs.ButtonRow = Row
			bs.Label = Label
			bs.Value = Value
			bs.ScriptFile = ScriptFile
			bs.ScriptFunc = ScriptFunc
			bs.ScriptParam = ScriptParm

			' The table is keyed by the button value's text, for example 1.0 becomes "1". Adding a
			' second button with the same value makes Hashtable.Add throw, which the Catch turns
			' into False.
			hs.Add(Value.ToString, bs)
			dv.ButtonScripts = hs
			' The table is assigned back to the device before the configuration write, so the
			' stored record includes the new button.
			DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)
			Return True
		Catch ex As Exception
			' Any failure inside the Try is logged with the device name and reported as False
			' rather than raised to the caller.
			fDEBUG_SCRIPTS("Exception in DeviceScriptButton_Add for " & DeviceName(dvRef) & ": " & ex.Message)
			Return False
		End Try

	End Function

	''' <summary>
	''' HS2 Routine. Does nothing in HS3
	''' </summary>
	''' <returns>Does nothing in HS3. Always returns False</returns>
	''' <remarks>HS2 Routine. Does nothing in HS3</remarks>
	Public Function DeviceScriptButton_Delete(ByVal dvRef As Integer, ByVal Label As String) As Boolean Implements IHSApplication.DeviceScriptButton_Delete
		' This always returns False without touching any device.
		Return False
	End Function

#End Region


End Class
End Namespace
