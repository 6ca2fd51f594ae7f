Namespace SyvoNia
''' <summary>
''' The JSON a plug-in settings page or device config page posts (PluginPost): the button pressed,
''' the plug-in id, the device ref for a device config page and the changed Jui views.
''' </summary>
Public Class SettingsPostData
    Public Property buttonId As String = ""
    Public Property plugid As String = ""
    Public Property devRef As Integer
    Public Property changes As New List(Of Scheduler.Web_UI_Util.JuiViewChange)
End Class
End Namespace
