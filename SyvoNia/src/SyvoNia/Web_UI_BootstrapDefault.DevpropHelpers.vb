Imports System.Collections.Specialized

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    ''' <summary>
    ''' Sets the dvMISC bit when the posted check box "misc_&lt;bit&gt;" is on, clears it otherwise.
    ''' </summary>
    Private Shared Sub SetClearDvMisc(ByVal device As Scheduler.Classes.DeviceClass, ByVal bit As Integer, ByVal parts As NameValueCollection)
        Dim v As String = parts("misc_" & bit.ToString)
        If v IsNot Nothing AndAlso (v.ToLower = "on" OrElse v.ToLower = "true" OrElse v.ToLower = "checked") Then
            device.dvMISC_Set(CType(bit, HomeSeerAPI.Enums.dvMISC))
        Else
            device.dvMISC_Clear(CType(bit, HomeSeerAPI.Enums.dvMISC))
        End If
    End Sub

    ''' <summary>
    ''' The posted whole number, or current when the field is missing or not a number.
    ''' </summary>
    Private Shared Function ParseHistoryOverride(ByVal posted As String, ByVal current As Integer) As Integer
        Dim n As Integer
        If Integer.TryParse(posted, n) Then Return n
        Return current
    End Function
End Class
End Namespace
