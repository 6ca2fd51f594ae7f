Imports HomeSeerAPI
Imports HomeSeer
Imports HomeSeer.PluginSdk
Imports Scheduler

Public Class FindDuplicateFullNames

    Public Sub Main(ByVal Parms As Object)
        Dim DeviceList As List(Of Integer)
        Dim HsDevice As Devices.AbstractHsDevice
        Dim di As New Dictionary(Of String, Integer())
        Dim FullName As String
        Dim tempFullname() As String
        Dim ValuesAr(2) As Integer
        Dim p As String
        ' Any report left from an earlier run is deleted so this run's lines are not appended to
        ' it.
        p = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) + "\HsDuplicateFullnamess.txt"
        If IO.File.Exists(p) = True Then
            IO.File.Delete(p)
        End If

        WriteErrorLog("            These are the duplicate Fullnames found", p)
        WriteErrorLog("  ", p)
        DeviceList = valbedex.GetAllRefs
        'Load the dictionary with the full name as the Key
        For Each devRef As Integer In DeviceList
            ' Non-device refs are tried as features, then as devices; only a ref that resolves
            ' neither way is reported as a failure.
            If valbedex.IsRefDevice(devRef) = True Then
                HsDevice = valbedex.GetDeviceByRef(devRef)
            Else
                HsDevice = valbedex.GetFeatureByRef(devRef)
                If IsNothing(HsDevice) Then
                    HsDevice = valbedex.GetDeviceByRef(devRef)
                End If
            End If

            If IsNothing(HsDevice) Then
                FullName = "********* Failed to get DevRef " & devRef.ToString
                Console.WriteLine(FullName)
                WriteErrorLog(FullName, p)
            Else
                ' The key joins the owning device's name and the feature's own name with "||": a
                ' device gives "name||", a feature "root||feature", and a ref the helper cannot
                ' find gives "||", so a device and a feature with the same text normally get
                ' different keys.
                tempFullname = GetFullnameByRefLocal(valbedex, devRef)
                FullName = tempFullname(0) & "||" & tempFullname(1)
                If di.ContainsKey(FullName) Then
                    ' Append a new value to an existing array
                    ValuesAr = di(FullName)
                    ' The array is grown by one with ReDim Preserve and stored again under the
                    ' same key, since ReDim Preserve produces a new array.
                    ReDim Preserve ValuesAr(ValuesAr.Count)
                    ValuesAr(ValuesAr.Count - 1) = devRef
                    di.Remove(FullName)
                    di.Add(FullName, ValuesAr)
                Else
                    ' Add a new key with an array
                    ReDim ValuesAr(0)
                    ValuesAr(0) = devRef
                    di.Add(FullName, ValuesAr)
                End If
            End If
        Next

        'Search dictionary for more than one device FullName
        Dim S, T As String
        For Each kvp As KeyValuePair(Of String, Integer()) In di
            ' Only keys with two or more refs are written; the ref list ends with a trailing
            ' comma.
            If kvp.Value.Count > 1 Then
                S = ""
                For Each a As Integer In kvp.Value
                    S = S & a.ToString & ","
                Next
                T = "***** Duplicate Refs for Fullname """ & kvp.Key & """         " & S
                Console.WriteLine(T)
                WriteErrorLog(T, p)
            End If
        Next

    End Sub

    Friend Sub WriteErrorLog(ByVal s As String, ByVal p As String)
        ' Set a variable to the Desktop path.
        Dim mydocpath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        ' Write the string to a file.
        IO.File.AppendAllText(p, s + Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Returns two strings: index 0 the owning device's name, index 1 the feature's own name; each
    ''' is Location2, Location and Name joined with spaces and trimmed, so "", "Den", "Lamp" gives
    ''' "Den Lamp", while an empty middle part leaves a double space inside.
    ''' </summary>
    Public Function GetFullnameByRefLocal(ByVal valbedex As HomeSeer.PluginSdk.IHsController, ByVal DevRef As Integer) As String()
        Dim tempFullname(1) As String
        Dim RootRef, RelationshipVal As Integer
        Dim Name, Location, Location2 As String
        Dim RefSet As HashSet(Of Integer)
        ' Features are also fetched here through GetDeviceByRef; if nothing comes back the error
        ' is logged and two empty strings are returned.
        Dim hsDev As Devices.AbstractHsDevice = valbedex.GetDeviceByRef(DevRef)
        If hsDev Is Nothing Then
            valbedex.WriteLog(HomeSeer.PluginSdk.Logging.ELogType.Error, "GetFullnameByRef: DevRef " & DevRef.ToString & " not found", "tenGlobalMethods")
            Return {"", ""}
        End If
        Name = hsDev.Name
        Location = hsDev.Location
        Location2 = hsDev.Location2
        ' For a device the whole name goes in index 0 and index 1 stays empty.
        If valbedex.IsRefDevice(hsDev.Ref) Then ' If it is Device then done
            tempFullname(0) = (Location2 & " " & Location & " " & Name).Trim
            tempFullname(1) = ""
            Return tempFullname
        End If
        'Must be a Feature or maybe a VF
        tempFullname(1) = (Location2 & " " & Location & " " & Name).Trim
        RelationshipVal = hsDev.Relationship
        ' Any relationship value other than 4 logs an error and leaves index 0 empty, so the key
        ' carries only the feature's own name.
        If Not RelationshipVal = 4 Then ' Not a Device, Not a Child (a Feature) must be a VF
            valbedex.WriteLog(HomeSeer.PluginSdk.Logging.ELogType.Error, "GetFullnameByRef: DevRef " & CStr(hsDev.Ref) & " is marked as Feature but is not a Child", "tenGlobalMethods")
            tempFullname(0) = ""
            Return tempFullname
        End If
        RefSet = hsDev.AssociatedDevices
        ' The owning device is used only when exactly one associated ref exists; zero or several
        ' are logged and also leave index 0 empty.
        If Not RefSet.Count = 1 Then ' Not a Device but is Child
            valbedex.WriteLog(HomeSeer.PluginSdk.Logging.ELogType.Error, "DevRef " & CStr(hsDev.Ref) & " is marked as Feature but it has " & RefSet.Count.ToString & " Associated Devices", "GetFullNameByRef")
            tempFullname(0) = ""
            Return tempFullname
        Else
            RootRef = RefSet.ElementAtOrDefault(0) ' Must be VF or a Feature with AssociatedDevices Set to Root
            ' The owner's name parts are read as properties of RootRef and combined the same way
            ' as above.
            Name = valbedex.GetPropertyByRef(RootRef, Devices.EProperty.Name).ToString
            Location = valbedex.GetPropertyByRef(RootRef, Devices.EProperty.Location).ToString
            Location2 = valbedex.GetPropertyByRef(RootRef, Devices.EProperty.Location2).ToString
            tempFullname(0) = (Location2 & " " & Location & " " & Name).Trim
            Return tempFullname
        End If
    End Function

End Class
