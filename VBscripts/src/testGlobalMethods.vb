' Exercises the helpers on tenGlobalMethods.ten against fixed refs and category names, with one
' public method per scenario. Each helper returns a string, and an empty string counts as success.
' Any non-empty result is passed to wl as a failure. Tests that change devices and then read them
' back pause with hs.WaitSecs between steps, and the save and restore tests depend on the order of
' their calls.
Imports Scheduler
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

Public Class testGlobalMethods

    ''' <summary>
    ''' Fixture refs and category names; each name is passed alone or grouped in a String() array.
    ''' </summary>
    Friend Const refOfficeCeiling As Integer = 174
    Friend Const refOfficeDesk As Integer = 69
    Friend Const refHallwayLight As Integer = 172
    Friend Const refFoyer As Integer = 168
    Friend Const catOffice As String = "Office"
    Friend Const catLights As String = "Lights"
    Friend Const catHallway As String = "Hallway"

    ''' <summary>
    ''' Shared across tests and overwritten before each check, so a logged failure always refers to
    ''' the call just before it.
    ''' </summary>
    Friend rc As String

    ''' <summary>
    ''' Runs On, Off, On with no pauses, so the device should end on.
    ''' </summary>
    Public Sub testDeviceOnOff(ByVal Parms As Object)
        rc = tenGlobalMethods.ten.DeviceOn(valbedex, refOfficeCeiling)
        If rc <> "" Then Call wl("DeviceOn for Ref " & refOfficeCeiling.ToString & " RC=" & rc)
        rc = tenGlobalMethods.ten.DeviceOff(valbedex, refOfficeCeiling)
        If rc <> "" Then Call wl("DeviceOff for Ref " & refOfficeCeiling.ToString & " RC=" & rc)
        rc = tenGlobalMethods.ten.DeviceOn(valbedex, refOfficeCeiling)
        If rc <> "" Then Call wl("DeviceOn for Ref " & refOfficeCeiling.ToString & " RC=" & rc)
    End Sub

    ''' <summary>
    ''' Same sequence, but each helper receives an array of two categories instead of a single ref.
    ''' </summary>
    Public Sub testDevicesOnOff(ByVal Parms As Object)
        rc = tenGlobalMethods.ten.DeviceOn(valbedex, {catOffice, catHallway})
        If rc <> "" Then Call wl("DeviceOn for multiple Categories failed, RC=" & rc)
        rc = tenGlobalMethods.ten.DeviceOff(valbedex, {catOffice, catHallway})
        If rc <> "" Then Call wl("DeviceOff for multiple Categories failed, RC=" & rc)
        rc = tenGlobalMethods.ten.DeviceOn(valbedex, {catOffice, catHallway})
        If rc <> "" Then Call wl("DeviceOn for multiple Categories failed, RC=" & rc)
    End Sub

    ''' <summary>
    ''' Two toggles one second apart; only helper failures are logged, not the final state.
    ''' </summary>
    Public Sub testToggleDeviceOnOff(ByVal Parms As Object)
        rc = tenGlobalMethods.ten.ToggleDeviceOnOff(valbedex, refOfficeCeiling)
        If rc <> "" Then Call wl("ToggleDeviceOnOff failed, RC=" & rc)
        hs.WaitSecs(1)
        rc = tenGlobalMethods.ten.ToggleDeviceOnOff(valbedex, refOfficeCeiling)
        If rc <> "" Then Call wl("ToggleDeviceOnOff failed, RC=" & rc)
    End Sub

    ''' <summary>
    ''' Called twice with the same values, 100 and 0, one second apart.
    ''' </summary>
    Public Sub testToggleDevice(ByVal Parms As Object)
        rc = tenGlobalMethods.ten.ToggleDevice(valbedex, refOfficeCeiling, 100, 0)
        If rc <> "" Then Call wl("ToggleDevice failed, RC=" & rc)
        hs.WaitSecs(1)
        rc = tenGlobalMethods.ten.ToggleDevice(valbedex, refOfficeCeiling, 100, 0)
        If rc <> "" Then Call wl("ToggleDevice failed, RC=" & rc)
    End Sub

    ''' <summary>
    ''' The checks are inverted: a failure is logged if IsOff is True after DeviceOn or False after
    ''' DeviceOff.
    ''' </summary>
    Public Sub testIsOff(ByVal Parms As Object)
        Call wl("Starting testIsOff")
        rc = tenGlobalMethods.ten.DeviceOn(valbedex, refOfficeCeiling)
        If rc <> "" Then Call wl("DeviceOn for Ref " & refOfficeCeiling.ToString & " RC=" & rc)
        hs.WaitSecs(1)
        If tenGlobalMethods.ten.IsOff(valbedex, refOfficeCeiling) = True Then Call wl("IsOff failed for Ref " & refOfficeCeiling.ToString)
        rc = tenGlobalMethods.ten.DeviceOff(valbedex, refOfficeCeiling)
        If rc <> "" Then Call wl("DeviceOff for Ref " & refOfficeCeiling.ToString & " RC=" & rc)
        hs.WaitSecs(1)
        If tenGlobalMethods.ten.IsOff(valbedex, refOfficeCeiling) = False Then Call wl("IsOff failed for Ref " & refOfficeCeiling.ToString)
        Call wl("Completed testIsOff")
    End Sub

    ''' <summary>
    ''' The second check expects False, which holds only if refOfficeCeiling is in Office or
    ''' Hallway.
    ''' </summary>
    Public Sub testAreAllOff(ByVal Parms As Object)
        Call wl("Starting testAreAllOff")
        rc = tenGlobalMethods.ten.DeviceOff(valbedex, {catOffice, catHallway})
        If rc <> "" Then Call wl("DeviceOff for multiple Categories failed, RC=" & rc)
        hs.WaitSecs(5)
        If tenGlobalMethods.ten.AreAllOff(valbedex, {catOffice, catHallway}) <> True Then Call wl("First AreAllOff failed")
        rc = tenGlobalMethods.ten.DeviceOn(valbedex, refOfficeCeiling)
        If rc <> "" Then Call wl("DeviceOn for Ref " & refOfficeCeiling.ToString & " RC=" & rc)
        hs.WaitSecs(1)
        If tenGlobalMethods.ten.AreAllOff(valbedex, {catOffice, catHallway}) = True Then Call wl("Second AreAllOff failed")
        Call wl("Completed testAreAllOff")
    End Sub

    ''' <summary>
    ''' Round trip: the root and child names are mapped back to a ref, and the test passes if that
    ''' ref equals the original. A Nothing result skips the lookup.
    ''' </summary>
    Public Sub testFullnameFunctions(ByVal Parms As Object)
        Call wl("Ref = " & refOfficeCeiling.ToString)
        Dim rootChild() As String = tenGlobalMethods.ten.GetFullnameByRef(valbedex, refOfficeCeiling)
        If IsNothing(rootChild) Then
            Call wl("GetFullnameByRef failed")
        Else
            Call wl("Found Root = " & rootChild(0))
            Call wl("Found Child = " & rootChild(1))
            Dim Ref2 As Integer = tenGlobalMethods.ten.GetFeatureRefByFullname(hs, rootChild(0), rootChild(1))
            Call wl("Found Ref = " & Ref2.ToString)

            If Ref2 = refOfficeCeiling Then
                Call wl("Success")
            Else
                Call wl("Failure")
            End If
        End If

    End Sub

    ''' <summary>
    ''' For each category of refOfficeCeiling, checks that listing that category returns the ref,
    ''' testing the two lookups against each other.
    ''' </summary>
    Public Sub testCategories(ByVal Parms As Object)
        Dim Cats As List(Of String) = tenGlobalMethods.ten.GetCategoriesByRef(valbedex, refOfficeCeiling)
        Call wl("Categories for Ref " & refOfficeCeiling.ToString & ":")
        For Each Cat In Cats
            Call wl("  " & Cat)
        Next

        Dim Refs As List(Of Integer)
        Dim foundRef As Boolean
        For Each Cat In Cats
            Refs = tenGlobalMethods.ten.GetRefsByCategoryName(valbedex, Cat)
            foundRef = False
            Call wl("Category " & Cat)
            For Each r In Refs
                Call wl("     Found Ref " & r.ToString)
                If r = refOfficeCeiling Then foundRef = True
            Next
            If foundRef = False Then Call wl("Did not find Ref " & refOfficeCeiling.ToString & " in category " & Cat)
        Next

    End Sub

    ''' <summary>
    ''' Logs the Office and Lights lists, then what GetRefsInBothLists and GetRefsInEitherList
    ''' return for that pair.
    ''' </summary>
    Public Sub testLists(ByVal Parms As Object)
        Dim r1 As List(Of Integer) = tenGlobalMethods.ten.GetRefsByCategoryName(valbedex, catOffice)
        Call wl("Refs in Category Office")
        For Each i In r1
            Call wl("   " & i.ToString)
        Next
        Dim r2 As List(Of Integer) = tenGlobalMethods.ten.GetRefsByCategoryName(valbedex, catLights)
        Call wl("Refs in Category Lights")
        For Each i In r2
            Call wl("   " & i.ToString)
        Next
        Dim both As List(Of Integer) = tenGlobalMethods.ten.GetRefsInBothLists(r1, r2)
        Call wl("Refs in Both Lists")
        For Each i In both
            Call wl("   " & i.ToString)
        Next
        Dim either As List(Of Integer) = tenGlobalMethods.ten.GetRefsInEitherList(r1, r2)
        Call wl("Refs in Either List ")
        For Each i In either
            Call wl("   " & i.ToString)
        Next
    End Sub

    ''' <summary>
    ''' The snapshot is taken three seconds after Office is turned off. Turning the ceiling on
    ''' afterwards should be undone by restoring under the same key.
    ''' </summary>
    Public Sub testSaveRestore(ByVal Parms As Object)
        rc = tenGlobalMethods.ten.DeviceOff(valbedex, catOffice)
        If rc <> "" Then Call wl("DeviceOff for Category Office, RC=" & rc)
        hs.WaitSecs(3)
        rc = tenGlobalMethods.ten.SaveDeviceStates(valbedex, "GlobalMethodsTest", catOffice)
        If rc <> "" Then Call wl("SaveDeviceStates Failed, RC=" & rc)
        rc = tenGlobalMethods.ten.DeviceOn(valbedex, refOfficeCeiling)
        If rc <> "" Then Call wl("DeviceOn for REf " & refOfficeCeiling & ", RC=" & rc)
        rc = tenGlobalMethods.ten.RestoreDeviceStates(valbedex, "GlobalMethodsTest")
        If rc <> "" Then Call wl("RestoreDeviceStates Failed")
    End Sub

    ''' <summary>
    ''' Runs On, Save, Off and Restore under key "xyz" without checking any result.
    ''' </summary>
    Public Sub testIfDistinctRefs(ByVal Parms As Object)
        tenGlobalMethods.ten.DeviceOn(valbedex, {catOffice, catHallway, catLights})
        tenGlobalMethods.ten.SaveDeviceStates(valbedex, "xyz", {catOffice, catHallway, catLights})
        tenGlobalMethods.ten.DeviceOff(valbedex, {catOffice, catHallway, catLights})
        tenGlobalMethods.ten.RestoreDeviceStates(valbedex, "xyz")
    End Sub

    ''' <summary>
    ''' Alternates between the plain form and the form with True, issuing Off with True twice in a
    ''' row.
    ''' </summary>
    Public Sub testCheckFirst(ByVal parms As Object)
        wl("ON")
        tenGlobalMethods.ten.DeviceOn(valbedex, catOffice)
        hs.WaitSecs(2)
        wl("ON true")
        tenGlobalMethods.ten.DeviceOn(valbedex, catOffice, True)
        hs.WaitSecs(2)
        wl("OFF true")
        tenGlobalMethods.ten.DeviceOff(valbedex, catOffice, True)
        hs.WaitSecs(2)
        wl("OFF true")
        tenGlobalMethods.ten.DeviceOff(valbedex, catOffice, True)
        hs.WaitSecs(2)
        wl("OFF")
        tenGlobalMethods.ten.DeviceOff(valbedex, catOffice)
    End Sub

    ''' <summary>
    ''' A local rc shadows the field, and no result is checked. The key is saved, restored twice,
    ''' saved again and then removed.
    ''' </summary>
    Public Sub testRemoveDeviceStates(ByVal parms As Object)
        Dim rc As String
        rc = tenGlobalMethods.ten.SaveDeviceStates(valbedex, "OfficeStates", catOffice)
        rc = tenGlobalMethods.ten.RestoreDeviceStates(valbedex, "OfficeStates")
        rc = tenGlobalMethods.ten.RestoreDeviceStates(valbedex, "OfficeStates", True)
        rc = tenGlobalMethods.ten.SaveDeviceStates(valbedex, "OfficeStates", catOffice)
        rc = tenGlobalMethods.ten.RemoveDeviceStates(valbedex, "OfficeStates")
    End Sub

    ''' <summary>
    ''' Writes DeviceDim's result for Office with 55 to the console.
    ''' </summary>
    Public Sub testDeviceDim(ByVal p As Object)
        Dim ss As String
        ss = tenGlobalMethods.ten.DeviceDim(valbedex, catOffice, 55)
        Console.WriteLine(ss)

    End Sub

    ''' <summary>
    ''' Every message is logged at Info level, failures included.
    ''' </summary>
    Friend Sub wl(ByVal s As String)
        valbedex.WriteLog(Logging.ELogType.Info, s, "tenGlobalMethods Test")
    End Sub

End Class
