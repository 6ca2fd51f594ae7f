' Helpers that turn a thermostat device reference, given as a string, into small pieces of web
' markup or text. Each one looks up the device and finds the child feature it needs through
' HST_Server. It then returns an image tag, a number rounded to one decimal, or control markup
' from BuildControls. Any exception makes the helper return an empty string, or "?" for the
' numeric helpers, so a page can still show something.
Imports System.Text.RegularExpressions
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX
	Partial Public NotInheritable Class functions

		''' <summary>
		''' Prefers the current fan status feature and falls back to the fan mode control. If the
		''' thermostat has neither, the result is an empty string rather than an image.
		''' </summary>
		Public Shared Function therm_fan_status_image(ByVal ref As String) As String
			Try
				Dim hscode As String = ""
				Dim lRef As Integer = Convert.ToInt32(ref)

				Dim dv As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(lRef)
				Dim mainDev As DeviceClass = HST_Server.GetThermChildDevice(dv, EFeatureType.ThermostatStatus, -1, EThermostatStatusFeatureSubType.CurrentFanStatus)

				If mainDev Is Nothing Then
					mainDev = HST_Server.GetThermChildDevice(dv, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.FanMode, -1)
					If mainDev Is Nothing Then
						Return ""
					End If
				End If

				Dim sts As HomeSeerAPI.CAPI.CAPIStatus
				sts = CAPICode.CAPIGetStatus(mainDev.HSRef)
				Dim img As String = sts.ImageFile
				' A feature with no status image still gets a transparent 24x24 placeholder, so
				' the layout and the tooltip with the status text remain.
				If img = "" Then
					img = "/images/HomeSeer/status/transparent.png"
				End If
				hscode = String.Format("<img src='{0}' width='24' height='24' data-toggle='tooltip' data-placement='top' title='{1}'>", img, sts.Status)
				Return hscode
			Catch ex As Exception
				Return ""
			End Try
		End Function

		Public Shared Function therm_current_temp(ByVal ref As String) As String
			Try
				' The value is converted to Double and rounded to one place, so 21.46 becomes
				' "21.5". A non-numeric ref or a failed lookup gives "?".
				Return Math.Round(CDbl(HST_Server.GetTemp(Scheduler.Global_Utils.GetDeviceByRef(CInt(ref)))), 1).ToString
			Catch ex As Exception
				Return "?"
			End Try
		End Function

		Public Shared Function therm_current_heat_set(ByVal ref As String) As String
			Try
				Return Math.Round(CDbl(HST_Server.GetHeatSet(Scheduler.Global_Utils.GetDeviceByRef(CInt(ref)))), 1).ToString
			Catch ex As Exception
				Return "?"
			End Try
		End Function

		Public Shared Function therm_current_cool_set(ByVal ref As String) As String
			Try
				Return Math.Round(CDbl(HST_Server.GetCoolSet(Scheduler.Global_Utils.GetDeviceByRef(CInt(ref)))), 1).ToString
			Catch ex As Exception
				Return "?"
			End Try
		End Function

		Public Shared Function therm_current_autochangeover_set(ByVal ref As String) As String
			Try
				Return Math.Round(CDbl(HST_Server.GetHeatAutoChangeOverSet(Scheduler.Global_Utils.GetDeviceByRef(CInt(ref)))), 1).ToString
			Catch ex As Exception
				Return "?"
			End Try
		End Function

		Public Shared Function therm_mode_controls(ByVal ref As String) As String
			Try
				Dim hscode As String
				Dim dv As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
				Dim mainDev As DeviceClass = HST_Server.GetThermChildDevice(dv, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.Mode, -1)
				If mainDev Is Nothing Then Return ""
				Dim Value As Double = mainDev.HSdevValue
				' Passes the mode feature's current value. The only other difference from
				' therm_fan_controls is the fourth argument, True here and False there.
				hscode = BuildControls(mainDev.HSRef.ToString, 0, True, True, Value, False)
				Return hscode
			Catch ex As Exception
				Return ""
			End Try
		End Function

		Public Shared Function therm_fan_controls(ByVal ref As String) As String
			Try
				Dim hscode As String
				Dim dv As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
				Dim mainDev As DeviceClass = HST_Server.GetThermChildDevice(dv, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.FanMode, -1)

				If mainDev Is Nothing Then Return ""
				Dim Value As Double = mainDev.HSdevValue
				hscode = BuildControls(mainDev.HSRef.ToString, 0, True, False, Value, False)
				Return hscode
			Catch ex As Exception
				Return ""
			End Try
		End Function

		Public Shared Function BuildChildControls(ByVal ref As String) As String
			Try
				' Unlike the thermostat helpers, this call uses the given ref directly, passes
				' -1.0 instead of a device value, and passes False as the third argument.
				Return BuildControls(ref, 0, False, True, -1.0, False)
			Catch ex As Exception
			End Try
			' Reached only when BuildControls throws.
			Return ""
		End Function

		Private Shared Function IsHexRGBColor(ByVal color As String) As Boolean
			If String.IsNullOrEmpty(color) Then
				Return False
			Else
				' Six hex digits with an optional leading "#". "#1A2b3C" and "1A2b3C" match, but
				' "#FFF" does not.
				Dim pattern As String = "^#?[0-9A-Fa-f]{6}$"
				Return Regex.IsMatch(color, pattern)
			End If
		End Function
	End Class
End Module
End Namespace
