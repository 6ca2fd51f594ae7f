Option Explicit On
Imports Scheduler
Imports HomeSeer.PluginSdk
Public Class GetRootRef
    Public Sub Main(ByVal Parms As Object)
        Dim Params(0) As String

        ' A string comes from the web page; anything else is taken to be a string array passed by
        ' another script.
        If Parms.GetType().ToString() = "System.String" Then
            'if called from the web page pass a single parameter to this method
            'that will return a single parameter. if the single parameter passed
            'contains | characters it will be split into a string array on those
            'characters and the sub and now called in VB style 
            Params(0) = "" 'set max params to 1
            If Parms.ToString().Contains("|") Then
                'a string array can not be caste directly from a string and the array
                'can not be larger then the elements in the string
                Params = Parms.ToString().Split(Convert.ToChar("|"))
            Else
                'be sure of the parameter, assign the enyire string to array posisiton 0
                Params(0) = Parms.ToString()
            End If
        Else
            'if this method is called from inside another script the parameters will be set
            'as a string array
            Params = CType(Parms, String())
        End If

        ' Only the first parameter is used, and it must convert to a whole number.
        Dim thisDevice As Integer = CInt(Params(0))
        Dim theRoot As Integer = FindRoot(thisDevice)
        valbedex.WriteLog(Logging.ELogType.Info, theRoot.ToString & " is the root of " & thisDevice.ToString, "GetRootRef", "blue")
    End Sub

    Friend Function FindRoot(theRef As Integer) As Integer
        Dim theDevice As Devices.HsDevice = valbedex.GetDeviceByRef(theRef)
        ' A device whose ApiType is 512 is returned as its own root.
        If CInt(theDevice.TypeInfo.ApiType) = 512 Then Return theRef
        ' ElementAtOrDefault gives 0 when the device has no associated devices.
        Return theDevice.AssociatedDevices.ElementAtOrDefault(0)
    End Function
End Class
