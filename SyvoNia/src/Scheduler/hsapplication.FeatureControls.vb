' Implements the controller's feature and device calls on top of the shared device list. Each
' method looks a device up in Global_Lists.DeviceListSync under the key "K" followed by its ref,
' and treats a failed lookup the same as a missing entry. Update methods change the DeviceClass in
' memory and then persist it with Database_Utils.DoDBConfigItem(SaveDevice). Control methods
' resolve a CAPI control from the device's values and pass it to CAPIControlHandler.
' Status-control queries convert the device's VSPairs into StatusControl objects, and delete
' methods go through RemoveDeviceFromHomeSeer.
Imports System.Web
Imports HomeSeer.DLLCall
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging
Imports SyvoNia.AlvoTra
Imports SyvoNia.Internals
Imports HomeSeer.PluginSdk
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.Util.Devices
Imports HomeSeer.Jui.Types

Imports Scheduler
Imports Scheduler.Modules
Imports Scheduler.Util
Imports System.Collections.Concurrent

Namespace Scheduler
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements IHsController
    Implements IHSApplication

    ''' <summary>
    ''' Applies every entry in changes to one feature and returns it rebuilt by
    ''' Converters.ToModernFeature. A missing ref returns Nothing. A ref whose relationship is not
    ''' Child makes the method throw, and because that check sits outside any Try, the exception
    ''' reaches the caller. The changes are applied and saved as a single batch.
    ''' </summary>
    Public Function UpdateFeatureByRef(featRef As Integer, changes As Dictionary(Of EProperty, Object)) As HsFeature Implements IHsController.UpdateFeatureByRef
        Dim dv As DeviceClass = Nothing
        Dim statusChanged As Boolean
        Try
            dv = CType(Global_Lists.DeviceListSync("K" & featRef.ToString()), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then
            Return Nothing
        End If
        If dv.HSRelationshipRaw <> HomeSeerAPI.Enums.eRelationship.Child Then
            Throw New Exception(String.Format("Ref {0} is a device.  Please use UpdateDeviceByRef()", featRef))
        End If
        statusChanged = False
        For Each change As KeyValuePair(Of EProperty, Object) In changes
            dv.SetPropertyByType(change.Key, change.Value)
            ' Only property codes 39, 36 and 12 count as status changes. If any of them appears in
            ' changes, HSLast_Change is stamped once after the loop rather than once per entry.
            If change.Key = CType(39, EProperty) Or change.Key = CType(36, EProperty) Or change.Key = CType(12, EProperty) Then
                statusChanged = True
            End If
        Next
        If statusChanged Then
            dv.HSLast_Change = DateTime.Now
        End If
        ' The device is saved even when changes is empty, in which case nothing is altered and
        ' HSLast_Change is left as it was.
        Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)
        Return Converters.ToModernFeature(dv)
    End Function

    ''' <summary>
    ''' Sets one property on a device or feature and saves it, returning silently when the ref is
    ''' not found. Property code 41 set on a device is handled differently: it renumbers the
    ''' device's features instead of writing the value to the device itself.
    ''' </summary>
    Public Sub UpdatePropertyByRef(devOrFeatRef As Integer, prop As EProperty, value As Object) Implements IHsController.UpdatePropertyByRef
        Dim dv As DeviceClass = Nothing
        Try
            dv = CType(Global_Lists.DeviceListSync("K" & devOrFeatRef.ToString()), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then
            Return
        End If
        ' In this branch value must be an ICollection(Of Integer) of feature refs. It is checked
        ' against HSAssociatedDevices, and any mismatch reported by the comparison helper throws
        ' before any feature is touched.
        If prop = CType(41, EProperty) And Identification.IsDevice(dv) Then
            If Not TypeOf value Is ICollection(Of Integer) Then
                Throw New ArgumentException(String.Format("Invalid type for property {0}", CType(41, EProperty)))
            End If
            Dim feature As DeviceClass
            Dim featureRefs As List(Of Integer) = New List(Of Integer)(CType(value, ICollection(Of Integer)))
            If Not ZenmeTo.Util.Comparisons.IsEqual(CType(dv.HSAssociatedDevices, ICollection), CType(featureRefs, ICollection)) Then
                If Global_Vars2.PluginDebug Then
                    SyvoNia.Global_Utils.WriteMon(ELogType.Debug, "Plugin", "Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
                End If
                Throw New ArgumentException("Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
            End If
            ' Each listed feature receives its 1-based position in the list as property 41. For
            ' example, the list [12, 7, 30] gives feature 12 the value 1, feature 7 the value 2
            ' and feature 30 the value 3.
            For index As Integer = 1 To featureRefs.Count
                Try
                    feature = CType(Global_Lists.DeviceListSync("K" & featureRefs(index - 1).ToString()), DeviceClass)
                    feature?.SetPropertyByType(CType(41, EProperty), index)
                    Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, feature, feature.HSRef)
                Catch ex As Exception
                    If Global_Vars2.PluginDebug Then
                        SyvoNia.Global_Utils.WriteMon(ELogType.Debug, "Plugin", String.Format("Error while updating device {0} property {1} : No feature found with ref at index {2}", devOrFeatRef, prop, index))
                    End If
                End Try
            Next
        Else
            dv.SetPropertyByType(prop, value)
            ' This uses the same three status codes as UpdateFeatureByRef. The property-41 branch
            ' never updates HSLast_Change.
            If prop = CType(39, EProperty) Or prop = CType(36, EProperty) Or prop = CType(12, EProperty) Then
                dv.HSLast_Change = DateTime.Now
            End If
        End If
        ' This save runs on both branches. In the renumbering case the device's own record is
        ' stored again without any change to it.
        Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)
    End Sub

    ''' <summary>
    ''' Sets the numeric value of a device or feature and saves it. It returns False for refs below
    ''' 1 before any lookup is made, and also returns False when the ref is not found.
    ''' </summary>
    Public Function UpdateFeatureValueByRef(devRef As Integer, value As Double) As Boolean Implements IHsController.UpdateFeatureValueByRef
        SyvoNia.Global_Utils.fDEBUG_PI_CALLS("Calling SetDeviceValue: Ref: " & CStr(devRef) & " Value: " & value.ToString())
        If devRef < 1 Then
            Return False
        End If
        Dim dv As DeviceClass = Nothing
        Try
            dv = CType(Global_Lists.DeviceListSync("K" & devRef.ToString()), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then
            Return False
        End If
        SyvoNia.Global_Utils.SetDevValue(dv, value, True)
        Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)
        Return True
    End Function

    ''' <summary>
    ''' Stages value as the device's new string, sets ChangedValueORString, calls
    ''' CommitDeviceStatusNow and then saves the device. Any exception along this path is swallowed
    ''' by the outer Try and the method returns False, just as it does when the ref is not found.
    ''' </summary>
    Public Function UpdateFeatureValueStringByRef(devRef As Integer, value As String) As Boolean Implements IHsController.UpdateFeatureValueStringByRef
        SyvoNia.Global_Utils.fDEBUG_PI_CALLS("Calling SetDeviceString: Name: " & devRef.ToString() & " String: " & value)
        Dim dv As DeviceClass = Nothing
        Try
            Try
                dv = CType(Global_Lists.DeviceListSync("K" & devRef.ToString()), DeviceClass)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv IsNot Nothing Then
                dv.NewDevString = value
                dv.ChangedValueORString = True
                SyvoNia.Global_Utils.CommitDeviceStatusNow()
                Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends control to a device by picking the CAPI control that GetCCByValue matches to value. It
    ''' returns True only when CAPIControlHandler reports All_Success. A missing ref, a value with
    ''' no matching control, and an exception all log the cause and return False.
    ''' </summary>
    Public Function SendControlForFeatureByValue(devOrFeatRef As Integer, value As Double) As Boolean Implements IHsController.SendControlForFeatureByValue
        Dim dv As DeviceClass = Nothing
        Try
            dv = CType(Global_Lists.DeviceListSync(String.Format("K{0}", devOrFeatRef)), DeviceClass)
        Catch ex As Exception
            SyvoNia.Global_Utils.WriteMon(ELogType.Error, "Plugin", String.Format("SendControlForFeatureByValue failed - no device or feature with a ref of {0} - {1}", devOrFeatRef, ex.Message))
            Return False
        End Try
        If dv Is Nothing Then
            SyvoNia.Global_Utils.WriteMon(ELogType.Error, "Plugin", String.Format("SendControlForFeatureByValue failed - no device or feature with a ref of {0} - dv is Nothing", devOrFeatRef))
            Return False
        End If
        Try
            Dim cc As CAPI.CAPIControl = SyvoNia.Global_Utils.GetCCByValue(dv, value)
            If cc Is Nothing Then
                SyvoNia.Global_Utils.WriteMon(ELogType.Warning, "Plugin", String.Format("SendControlForFeatureByValue failed - {0} ({1}) has no control for value {2}: Is the value defined on the status graphics page for this feature?", DeviceName(devOrFeatRef), devOrFeatRef, value))
                Return False
            End If
            SyvoNia.Global_Utils.fDEBUG_PI_CALLS(String.Format("Calling CAPIControlHandler: Name: {0} Label: {1}", cc.Ref, cc.Label))
            Return SyvoNia.CAPICode.CAPIControlHandler(cc) = CAPI.CAPIControlResponse.All_Success
        Catch ex As Exception
            SyvoNia.Global_Utils.WriteMon(ELogType.Warning, "Plugin", String.Format("Error during SendControlForFeatureByValue - Exception during GetCCByValue or Base call for {0} : {1} - {2}", devOrFeatRef, value, ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like SendControlForFeatureByValue, except that controlString is written onto the
    ''' matched control before it is dispatched. controlValue therefore chooses which control runs,
    ''' and controlString travels with it to the handler.
    ''' </summary>
    Public Function SendControlForFeatureByString(devOrFeatRef As Integer, controlValue As Double, controlString As String) As Boolean Implements IHsController.SendControlForFeatureByString
        Dim dv As DeviceClass = Nothing
        Try
            dv = CType(Global_Lists.DeviceListSync(String.Format("K{0}", devOrFeatRef)), DeviceClass)
        Catch ex As Exception
            SyvoNia.Global_Utils.WriteMon(ELogType.Error, "Plugin", String.Format("SendControlForFeatureByString failed - no device or feature with a ref of {0} - {1}", devOrFeatRef, ex.Message))
            Return False
        End Try
        If dv Is Nothing Then
            SyvoNia.Global_Utils.WriteMon(ELogType.Error, "Plugin", String.Format("SendControlForFeatureByString failed - no device or feature with a ref of {0} - dv is Nothing", devOrFeatRef))
            Return False
        End If
        Try
            Dim cc As CAPI.CAPIControl = SyvoNia.Global_Utils.GetCCByValue(dv, controlValue)
            If cc Is Nothing Then
                SyvoNia.Global_Utils.WriteMon(ELogType.Warning, "Plugin", String.Format("SendControlForFeatureByString failed - {0} ({1}) has no control for value {2}: Is the value defined on the status graphics page for this feature?", DeviceName(devOrFeatRef), devOrFeatRef, controlValue))
                Return False
            End If
            cc.ControlString = controlString
            SyvoNia.Global_Utils.fDEBUG_PI_CALLS(String.Format("Calling CAPIControlHandler: Name: {0} Label: {1}", cc.Ref, cc.Label))
            Return SyvoNia.CAPICode.CAPIControlHandler(cc) = CAPI.CAPIControlResponse.All_Success
        Catch ex As Exception
            SyvoNia.Global_Utils.WriteMon(ELogType.Warning, "Plugin", String.Format("Error during SendControlForFeatureByString - Exception during GetCCByValue or Base call for {0} : {1} - {2}", devOrFeatRef, controlValue, ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a device by removing each feature in HSAssociatedDevices first and then the device
    ''' itself. Every exception, including the ArgumentException thrown when devRef is a feature,
    ''' ends up in the outermost Catch, so callers only ever see False.
    ''' </summary>
    Public Function IHsController_DeleteDevice(devRef As Integer) As Boolean Implements IHsController.DeleteDevice
        Try
            Dim dv As DeviceClass = Nothing
            Dim feature As DeviceClass
            Try
                dv = CType(Global_Lists.DeviceListSync("K" & devRef.ToString()), DeviceClass)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv Is Nothing Then
                Return False
            End If
            If Identification.IsFeature(dv) Then
                Throw New ArgumentException(String.Format("The devRef {0} is a feature and not a device. This can have unintended consequences. Please use IHsController.DeleteFeature()", devRef), "devRef")
            End If
            For Each childRef As Integer In dv.HSAssociatedDevices
                Dim featureRef As String = CStr(childRef)
                Try
                    feature = CType(Global_Lists.DeviceListSync("K" & featureRef.ToString()), DeviceClass)
                    SyvoNia.Global_Utils.RemoveDeviceFromHomeSeer(feature)
                Catch ex As Exception
                    ' The failure is wrapped with the ref of the feature that could not be
                    ' removed, but the outer Catch swallows it as well. Features removed before
                    ' the failure stay removed, while the device remains.
                    Throw New Exception(String.Format("Error while trying to delete the features on the target device {0}. Last feature tried : {1}", devRef, featureRef), ex)
                End Try
            Next
            Try
                If SyvoNia.Global_Utils.RemoveDeviceFromHomeSeer(dv) Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the entry found under featRef. The result follows RemoveDeviceFromHomeSeer, and a
    ''' missing ref or any exception gives False.
    ''' </summary>
    Public Function DeleteFeature(featRef As Integer) As Boolean Implements IHsController.DeleteFeature
        Try
            Dim dv As DeviceClass = Nothing
            Try
                dv = CType(Global_Lists.DeviceListSync("K" & featRef.ToString()), DeviceClass)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv Is Nothing Then
                Return False
            End If
            Try
                If SyvoNia.Global_Utils.RemoveDeviceFromHomeSeer(dv) Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the devices belonging to interfaceName through DeleteIODevices, passing an empty
    ''' second argument. It returns True when no exception occurs, and otherwise logs the message
    ''' and returns False.
    ''' </summary>
    Public Function DeleteDevicesByInterface(interfaceName As String) As Boolean Implements IHsController.DeleteDevicesByInterface
        Try
            DeleteIODevices(interfaceName, "")
            Return True
        Catch ex As Exception
            SyvoNia.Global_Utils.WriteMon("Error", String.Format("Error while deleting devices for interface {0} : {1}", interfaceName, ex.Message), "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the VSPair whose range GetPairByValue matches value and converts it to a
    ''' StatusControl. The null-conditional chain makes a missing device or a missing VSPairs give
    ''' Nothing rather than an exception.
    ''' </summary>
    Public Function GetStatusControlForValue(devRef As Integer, value As Double) As StatusControl Implements IHsController.GetStatusControlForValue
        Try
            Dim dv As DeviceClass = CType(Global_Lists.DeviceListSync("K" & devRef.ToString()), DeviceClass)
            Dim pair As VSVGPairs.VSPair = dv?.VSPairs?.GetPairByValue(value)
            Return If(pair Is Nothing, Nothing, ZenmeTo.Devices.Util.Controls.ToStatusControl(pair))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the control that carries label through CAPIGetSingleControl, then maps it back to
    ''' the device's VSPair. If no control has that label, cc is Nothing and the resulting exception
    ''' is turned into a Nothing return.
    ''' </summary>
    Public Function GetStatusControlForLabel(devRef As Integer, label As String) As StatusControl Implements IHsController.GetStatusControlForLabel
        Try
            Dim cc As CAPI.CAPIControl = CAPIGetSingleControl(devRef, True, label, False, False)
            Dim dv As DeviceClass = CType(Global_Lists.DeviceListSync("K" & devRef.ToString()), DeviceClass)
            ' A control without a range is matched by its single ControlValue. A ranged control is
            ' matched by RangeStart instead, so a control covering 1 to 99 is looked up through
            ' the pair that holds the value 1.
            If cc.Range Is Nothing Then
                Dim valuePair As VSVGPairs.VSPair = dv?.VSPairs?.GetPairByValue(cc.ControlValue)
                Return If(valuePair Is Nothing, Nothing, ZenmeTo.Devices.Util.Controls.ToStatusControl(valuePair))
            End If
            Dim rangePair As VSVGPairs.VSPair = dv?.VSPairs?.GetPairByValue(cc.Range.RangeStart)
            Return If(rangePair Is Nothing, Nothing, ZenmeTo.Devices.Util.Controls.ToStatusControl(rangePair))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the device's status controls in a StatusControlCollection so that GetControlsForRange
    ''' can filter them by min and max. Any exception raised here yields Nothing.
    ''' </summary>
    Public Function GetStatusControlsForRange(devRef As Integer, min As Double, max As Double) As List(Of StatusControl) Implements IHsController.GetStatusControlsForRange
        Try
            Dim dv As DeviceClass = CType(Global_Lists.DeviceListSync("K" & devRef.ToString()), DeviceClass)
            Dim collection As New StatusControlCollection()
            collection.AddRange(If(dv IsNot Nothing, Scheduler.Util.Devices.Controls.GetStatusControlCollection(dv), Nothing))
            Return collection.GetControlsForRange(min, max)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts the result of GetStatusControlsByRef. When that list is Nothing, count.Value throws,
    ''' and the Catch turns it into 0, so both a missing device and an empty list report 0.
    ''' </summary>
    Public Function GetStatusControlCountByRef(devRef As Integer) As Integer Implements IHsController.GetStatusControlCountByRef
        Try
            Dim count As Integer? = GetStatusControlsByRef(devRef)?.Count
            Return count.Value
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the status controls built from the device's VSPairs, or Nothing when the ref is
    ''' missing or the lookup throws.
    ''' </summary>
    Public Function GetStatusControlsByRef(devRef As Integer) As List(Of StatusControl) Implements IHsController.GetStatusControlsByRef
        Try
            Dim dv As DeviceClass = CType(Global_Lists.DeviceListSync("K" & devRef.ToString()), DeviceClass)
            Return If(dv IsNot Nothing, Scheduler.Util.Devices.Controls.GetStatusControlCollection(dv), Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the same collection as GetStatusControlsForRange but returns it whole, without
    ''' filtering. Any exception yields Nothing rather than an empty collection.
    ''' </summary>
    Public Function GetStatusControlCollectionByRef(devRef As Integer) As StatusControlCollection Implements IHsController.GetStatusControlCollectionByRef
        Try
            Dim dv As DeviceClass = CType(Global_Lists.DeviceListSync("K" & devRef.ToString()), DeviceClass)
            Dim collection As New StatusControlCollection()
            collection.AddRange(If(dv IsNot Nothing, Scheduler.Util.Devices.Controls.GetStatusControlCollection(dv), Nothing))
            Return collection
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
End Namespace
