' Exposes per-device data through the IHSApplication interface: button scripts, the status string,
' the last-change time, the value, and value/status pairs. Most methods find their device by
' looking up "K" plus the reference number in Global_Lists.DeviceListSync, so ref 42 becomes key
' "K42". The ByName variants use Scheduler.Global_Utils.GetDeviceRefUsingName instead. A failed
' lookup is caught and treated as an absent device, so the caller gets a sentinel such as False,
' -1, 0, "" or Nothing. Button-script edits change the device's ButtonScripts hashtable, assign it
' back to the device, and then persist the device through DoDBConfigItem with SaveDevice, in that
' order.
Imports System.Security
Imports HomeSeerAPI
Imports Scheduler.Classes.clsEvent
Imports Scheduler.Classes.clsEventTrigger
Imports Scheduler.hspi

Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.ScsServices.Client
Imports System.Net.Sockets

Namespace Scheduler
Partial Public Class hsapplication
    Inherits ScsService
    Implements HomeSeer.PluginSdk.IHsController
    Implements IHSApplication

#Region "DeviceScriptButtons"
    ''' <summary>
    ''' Removes the button script keyed by the string form of Value and saves the device. Returns
    ''' True both when the entry was removed and when no such entry existed. Returns False only for
    ''' a bad reference, an unknown device, or an exception during the edit or save.
    ''' </summary>
    Public Function DeviceScriptButton_DeleteButton(ByVal dvRef As Integer, ByVal Value As Double) As Boolean Implements IHSApplication.DeviceScriptButton_DeleteButton

        ' References below 1 are rejected before any lookup, so 0 and negative numbers never reach
        ' the device list.
        If (dvRef < 1) Then Return False

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            ' An exception from Item is swallowed and handled like a missing key, falling through
            ' to the Nothing check below.
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If (dv Is Nothing) Then Return False

        Dim ButtonScripts As Hashtable = Nothing
        Dim sc As New Scheduler.Classes.DeviceButtonScript
        Try

            ButtonScripts = dv.ButtonScripts
            ' A device that never had buttons gets an empty table here, so the key test below can
            ' run without a null check.
            If (ButtonScripts Is Nothing) Then ButtonScripts = New Hashtable

            ' Keys are Value.ToString, so the Double must format to the same text used when the
            ' entry was stored; for example, 1.5 is looked up as "1.5". Finding nothing to delete
            ' counts as success and skips the save.
            If (Not ButtonScripts.ContainsKey(Value.ToString)) Then Return True

            ButtonScripts.Remove(Value.ToString)

            ' The table is assigned back before saving so that the device holds the table
            ' DoDBConfigItem persists.
            dv.ButtonScripts = ButtonScripts
            SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(Scheduler.Classes.DBDoWhat.SaveDevice, dv, dv.HSRef)

            Return True
        Catch ex As Exception
            ' Logged on the script debug channel with the device name; the caller only sees False.
            SyvoNia.Global_Utils.fDEBUG_SCRIPTS("Exception in DeviceScriptButton_Delete for " & DeviceName(dvRef) & ": " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Drops every button script for the device by giving it a fresh empty table and saving it.
    ''' Errors are logged and otherwise ignored, because the Sub has no result.
    ''' </summary>
    Public Sub DeviceScriptButton_DeleteAll(ByVal dvRef As Integer) Implements IHSApplication.DeviceScriptButton_DeleteAll

        If (dvRef < 1) Then Exit Sub

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If (dv Is Nothing) Then Exit Sub

        Dim ButtonScripts As Hashtable = Nothing
        Try

            ' A new table is assigned rather than the existing one being cleared, so any code
            ' still holding the old table keeps its entries.
            ButtonScripts = New Hashtable
            dv.ButtonScripts = ButtonScripts

            ' The device is saved even when it already had no buttons.
            SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(Scheduler.Classes.DBDoWhat.SaveDevice, dv, dv.HSRef)

            Exit Sub
        Catch ex As Exception
            SyvoNia.Global_Utils.fDEBUG_SCRIPTS("Exception in DeviceScriptButton_DeleteALL for " & DeviceName(dvRef) & ": " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the device's script buttons, each as a comma-separated string.
    ''' </summary>
    ''' <param name="dvRef">The reference number of the device</param>
    Public Function DeviceScriptButton_List(ByVal dvRef As Integer) As String() Implements IHSApplication.DeviceScriptButton_List

        If (dvRef < 1) Then Return Nothing

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        ' A bad reference, an unknown device or an exception gives Nothing. A known device with no
        ' button table gives an empty array below.
        If (dv Is Nothing) Then Return Nothing

        Dim ButtonScripts As Hashtable = Nothing
        Dim sc As Scheduler.Classes.DeviceButtonScript

        Dim Result As String = ""
        Dim ResultList As New List(Of String)
        Try

            ButtonScripts = dv.ButtonScripts
            If (ButtonScripts Is Nothing) Then Return ResultList.ToArray

            ' Entries come out in Hashtable enumeration order, not the order the buttons were
            ' added. Entries whose value is Nothing are left out of the result.
            For Each DE As DictionaryEntry In ButtonScripts
                If (DE.Value Is Nothing) Then Continue For

                sc = CType(DE.Value, Scheduler.Classes.DeviceButtonScript)

                Result = sc.Label

                Result &= "," & sc.Value.ToString

                Result &= "," & sc.ScriptFile
                Result &= "," & sc.ScriptFunc
                Result &= "," & sc.ScriptParam

                Result &= "," & sc.ButtonRow.ToString
                Result &= "," & sc.ButtonColumn.ToString
                Result &= "," & sc.ButtonColumnSpan.ToString

                ResultList.Add(Result)
            Next

            ' Result is overwritten at the start of each pass, so no text carries over from one
            ' button to the next.
            Return ResultList.ToArray

        Catch ex As Exception
            SyvoNia.Global_Utils.fDEBUG_SCRIPTS("Exception in DeviceScriptButton_List for " & DeviceName(dvRef) & ": " & ex.Message)
            Return Nothing
        End Try

    End Function

    Public Function DeviceScriptButton_Location(ByVal dvRef As Integer, ByVal Label As String, ByVal Row As UShort, ByVal Column As UShort, ByVal ColumnSpan As UShort) As Boolean Implements IHSApplication.DeviceScriptButton_Location

        Return False

    End Function
    ''' <summary>
    ''' Moves an existing button script to a new grid position (row, column and column span) and
    ''' saves the device. Returns False if the reference is invalid, the device or its table is
    ''' missing, no entry has this Value key, or an error occurs.
    ''' </summary>
    Public Function DeviceScriptButton_Locate(ByVal dvRef As Integer, ByVal Value As Double, ByVal Row As UShort, ByVal Column As UShort, ByVal ColumnSpan As UShort) As Boolean Implements IHSApplication.DeviceScriptButton_Locate

        If (dvRef < 1) Then Return False

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If (dv Is Nothing) Then Return False

        Dim ButtonScripts As Hashtable = Nothing
        Dim sc As Scheduler.Classes.DeviceButtonScript

        Try

            ButtonScripts = dv.ButtonScripts
            If (ButtonScripts Is Nothing) Then Return False

            ' Unlike the delete path, a missing entry counts as a failure here, and no empty table
            ' is created.
            If (Not ButtonScripts.ContainsKey(Value.ToString)) Then Return False
            sc = CType(ButtonScripts(Value.ToString), Scheduler.Classes.DeviceButtonScript)
            If (sc Is Nothing) Then Return False
            ' This changes the object already held in the table; the remove and add that follow
            ' put it back under the same key.
            sc.ButtonColumn = Column
            sc.ButtonColumnSpan = ColumnSpan
            sc.ButtonRow = Row

            ButtonScripts.Remove(Value.ToString)
            ButtonScripts.Add(Value.ToString, sc)

            dv.ButtonScripts = ButtonScripts
            ' The device is persisted only after the table has been assigned back, matching the
            ' delete path.
            SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(Scheduler.Classes.DBDoWhat.SaveDevice, dv, dv.HSRef)

            Return True
        Catch ex As Exception
            SyvoNia.Global_Utils.fDEBUG_SCRIPTS("Exception in DeviceScriptButton_Location for " & DeviceName(dvRef) & ": " & ex.Message)
            Return False
        End Try

    End Function
#End Region

#Region "DeviceString"
    ''' <summary>
    ''' Returns the device's status string, or "" when the lookup finds no device.
    ''' </summary>
    Public Function DeviceString(dvRef As Integer) As String Implements IHSApplication.DeviceString

        Dim dev As Scheduler.Classes.DeviceClass = Nothing
        Try
            dev = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dev = Nothing
        End Try

        If dev Is Nothing Then Return ""

        ' A null string is replaced with "" on the device itself, so later reads also see an empty
        ' string.
        If dev.HSdevString Is Nothing Then
            dev.HSdevString = ""
        End If

        Return dev.HSdevString

    End Function

    ''' <summary>
    ''' Same as DeviceString, but finds the device by name; any exception during the search also
    ''' yields "".
    ''' </summary>
    Public Function DeviceStringByName(Name As String) As String Implements IHSApplication.DeviceStringByName

        Dim dev As Scheduler.Classes.DeviceClass = Nothing
        Try
            ' GetDeviceRefUsingName returns the device object itself, not a reference number.
            dev = Scheduler.Global_Utils.GetDeviceRefUsingName(Name)
            If dev Is Nothing Then Return ""

            If dev.HSdevString Is Nothing Then
                dev.HSdevString = ""
            End If

            Return dev.HSdevString

        Catch ex As Exception
            Return ""
        End Try

    End Function
#End Region

#Region "DeviceTime"
    ''' <summary>
    ''' Returns whatever GetDeviceTimeSinceChange computes for the device against the current time.
    ''' Returns 0 when the device is unknown or that call throws, so 0 also stands for failure.
    ''' </summary>
    Public Function DeviceTime(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceTime

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            Try
                dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)

            Catch ex As Exception
                dv = Nothing

            End Try
            If dv Is Nothing Then Return 0

            ' Now is read at call time, so repeated calls give different results as time passes.
            Return SyvoNia.Global_Utils.GetDeviceTimeSinceChange(dv, Now)
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' returns the last change date/time of a device given its reference number
    ''' </summary>
    ''' <param name="dvRef">The reference number of the device</param>
    Public Function DeviceDateTime(ByVal dvRef As Integer) As Date Implements IHSApplication.DeviceDateTime


        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            Try
                dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)

            Catch ex As Exception
                dv = Nothing

            End Try
            ' For a Date, Nothing is the default value (midnight on 1 January of year 1), which
            ' callers receive instead of an exception.
            If dv Is Nothing Then Return Nothing

            Return dv.HSLast_Change
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Name-based counterpart of DeviceTime, with the same 0 result for an unknown device or an
    ''' error.
    ''' </summary>
    Public Function DeviceTimeByName(ByVal dev_name As String) As Integer Implements IHSApplication.DeviceTimeByName
        Dim dv As Scheduler.Classes.DeviceClass = Nothing

        Try
            dv = Scheduler.Global_Utils.GetDeviceRefUsingName(dev_name)
            If dv Is Nothing Then Return 0

            Return SyvoNia.Global_Utils.GetDeviceTimeSinceChange(dv, Now)
        Catch ex As Exception
            Return 0
        End Try

    End Function
#End Region

#Region "DeviceValue"
    ''' <summary>
    ''' Returns the device value as an Integer, or -1 for a reference below 1 or an unknown device.
    ''' A device whose own value is -1 cannot be told apart from those cases.
    ''' </summary>
    Public Function DeviceValue(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceValue
        If dvRef < 1 Then
            Return -1
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then
            Return -1
        Else
            ' CInt rounds a fractional value to the nearest integer, with halves going to even:
            ' 2.5 gives 2 and 3.5 gives 4. A value outside the Integer range raises
            ' OverflowException, which this method does not catch.
            Return CInt(dv.HSdevValue)
        End If
    End Function

    ''' <summary>
    ''' Double form of DeviceValue. The raw value passes through SetDecPlacesForDouble together with
    ''' the device reference, so the result follows that helper's handling for this device.
    ''' </summary>
    Public Function DeviceValueEx(ByVal dvRef As Integer) As Double Implements IHSApplication.DeviceValueEx

        If dvRef < 1 Then
            Return -1
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return -1
        Else
            ' The reference supplied by the caller is passed on here, rather than the device's
            ' HSRef as in the name-based variant.
            Return SyvoNia.Global_Utils.SetDecPlacesForDouble(dvRef, dv.HSdevValue)
        End If

    End Function

    ''' <summary>
    ''' Name-based counterpart of DeviceValue; returns -1 when no device matches the name.
    ''' </summary>
    Public Function DeviceValueByName(ByVal devname As String) As Integer Implements IHSApplication.DeviceValueByName

        Dim dv As Scheduler.Classes.DeviceClass = Nothing

        Try

            dv = Scheduler.Global_Utils.GetDeviceRefUsingName(devname)

            If dv Is Nothing Then Return -1

            Return CInt(dv.HSdevValue)

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Name-based counterpart of DeviceValueEx. Because no reference was supplied, the device's own
    ''' HSRef is handed to SetDecPlacesForDouble.
    ''' </summary>
    Public Function DeviceValueByNameEx(ByVal devname As String) As Double Implements IHSApplication.DeviceValueByNameEx

        Dim dv As Scheduler.Classes.DeviceClass = Nothing

        Try

            dv = Scheduler.Global_Utils.GetDeviceRefUsingName(devname)

            If dv Is Nothing Then Return -1

            Return SyvoNia.Global_Utils.SetDecPlacesForDouble(dv.HSRef, dv.HSdevValue)

        Catch ex As Exception

        End Try

    End Function
#End Region

#Region "DeviceVSP"
    ''' <summary>
    ''' Changes an existing value/status pair to NewType by delegating to the device's VSPairs, and
    ''' returns that collection's result. Returns False for a reference below 1 or an unknown
    ''' device.
    ''' </summary>
    Public Function DeviceVSP_ChangePair(ByVal dvRef As Integer, ByVal Existing As HomeSeerAPI.VSVGPairs.VSPair, ByVal NewType As ePairStatusControl) As Boolean Implements IHSApplication.DeviceVSP_ChangePair

        If dvRef < 1 Then
            Return False
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return False
        Else
            Return dv.VSPairs.ChangePairStatusControl(Existing, NewType)
        End If

    End Function

    ''' <summary>
    ''' Adds Pair through VSPairs.SetValue and returns its result. Returns False for a reference
    ''' below 1 or an unknown device.
    ''' </summary>
    Public Function DeviceVSP_AddPair(ByVal dvRef As Integer, ByVal Pair As HomeSeerAPI.VSVGPairs.VSPair) As Boolean Implements IHSApplication.DeviceVSP_AddPair

        If dvRef < 1 Then
            Return False
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return False
        Else
            Return dv.VSPairs.SetValue(Pair)
        End If

    End Function
    ''' <summary>
    ''' The count methods return -1 for a bad reference or an unknown device, so a real count of 0
    ''' stays distinct from failure.
    ''' </summary>
    Public Function DeviceVSP_CountStatus(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceVSP_CountStatus

        If dvRef < 1 Then
            Return -1
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return -1
        Else
            Return dv.VSPairs.CountStatus
        End If

    End Function
    ''' <summary>
    ''' Returns the number pairs assigned as a control
    ''' </summary>
    ''' <param name="dvRef">The reference number of the device</param>
    ''' <returns>Returns the number of pairs assigned to control</returns>
    Public Function DeviceVSP_CountControl(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceVSP_CountControl

        If dvRef < 1 Then
            Return -1
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return -1
        Else
            Return dv.VSPairs.CountControl
        End If

    End Function
    ''' <summary>
    ''' Total number of pairs, as reported by VSPairs.Count, using the same -1 convention as the
    ''' other counts.
    ''' </summary>
    Public Function DeviceVSP_CountAll(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceVSP_CountAll

        If dvRef < 1 Then
            Return -1
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return -1
        Else
            Return dv.VSPairs.Count
        End If

    End Function
    ''' <summary>
    ''' Clears every pair on the device, but only when TrueConfirm is True. With False, an invalid
    ''' reference or an unknown device, it returns without doing anything.
    ''' </summary>
    Public Sub DeviceVSP_ClearAll(ByVal dvRef As Integer, ByVal TrueConfirm As Boolean) Implements IHSApplication.DeviceVSP_ClearAll

        If dvRef < 1 Then Exit Sub
        If Not TrueConfirm Then Exit Sub

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then Exit Sub

        ' Only the lookup is wrapped in Try, so an exception from ClearAll reaches the caller.
        dv.VSPairs.ClearAll()
        Exit Sub

    End Sub
    ''' <summary>
    ''' Removes pairs for Value through VSPairs.ClearValue and returns its result. Returns False for
    ''' a bad reference or an unknown device.
    ''' </summary>
    Public Function DeviceVSP_ClearAny(ByVal dvRef As Integer, ByVal Value As Double) As Boolean Implements IHSApplication.DeviceVSP_ClearAny

        If dvRef < 1 Then
            Return False
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return False
        Else
            Return dv.VSPairs.ClearValue(Value)
        End If

    End Function
    ''' <summary>
    ''' Delegates to VSPairs.ClearBothOnlyValue for Value and returns its result, with False for a
    ''' bad reference or an unknown device.
    ''' </summary>
    Public Function DeviceVSP_ClearBoth(ByVal dvRef As Integer, ByVal Value As Double) As Boolean Implements IHSApplication.DeviceVSP_ClearBoth

        If dvRef < 1 Then
            Return False
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return False
        Else
            Return dv.VSPairs.ClearBothOnlyValue(Value)
        End If

    End Function
    ''' <summary>
    ''' Delegates to VSPairs.ClearControlOnlyValue for Value and returns its result, with False for
    ''' a bad reference or an unknown device.
    ''' </summary>
    Public Function DeviceVSP_ClearControl(ByVal dvRef As Integer, ByVal Value As Double) As Boolean Implements IHSApplication.DeviceVSP_ClearControl

        If dvRef < 1 Then
            Return False
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return False
        Else
            Return dv.VSPairs.ClearControlOnlyValue(Value)
        End If

    End Function
    ''' <summary>
    ''' Delegates to VSPairs.ClearStatusOnlyValue for Value and returns its result, with False for a
    ''' bad reference or an unknown device.
    ''' </summary>
    Public Function DeviceVSP_ClearStatus(ByVal dvRef As Integer, ByVal Value As Double) As Boolean Implements IHSApplication.DeviceVSP_ClearStatus

        If dvRef < 1 Then
            Return False
        End If

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Try
            dv = Scheduler.Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return False
        Else
            Return dv.VSPairs.ClearStatusOnlyValue(Value)
        End If
    End Function

#End Region

End Class
End Namespace
