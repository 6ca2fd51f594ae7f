' Exposes host operations through the IHSApplication and IHsController interfaces: finding a
' device's controls and running them, deleting events and devices, reading and writing variables,
' clearing INI sections and logs, and setting debug flags. Every control lookup goes through
' CAPIGetControl_Real, which finds the device in DeviceListSync under the key "K" plus its
' reference and asks CAPICode for its controls. The single-control lookups then filter that array,
' and running a control is handed to CAPICode after a debug log line. Device scans walk an
' enumerator from DV_Request, and deletions go through RemoveDeviceFromHomeSeer, or through
' DoDBConfigItem plus EventManager for events.
Imports System.IO.Ports
Imports System.Threading
Imports Scheduler
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Common
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.ScsServices.Client
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk
Imports SyvoNia
Imports SyvoNia.AlvoTra

Namespace Scheduler
Partial Public Class hsapplication
    Inherits ScsService
    Implements IHSApplication
    Implements IHsController

    ''' <summary>
    ''' When the device reference is unknown, the caller gets an empty array rather than Nothing,
    ''' because CAPIGetControl_Real always returns the ToArray of a list.
    ''' </summary>
    Public Function CAPIGetControlEx(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean) As CAPIControl() Implements IHSApplication.CAPIGetControlEx
        Return CAPIGetControl_Real(dvRef, SingleRangeEntry)
    End Function

    ''' <summary>
    ''' Returns the first control, in the order CAPICode lists them, whose trimmed label matches the
    ''' trimmed Label. Contains selects substring or whole-label matching, and ExactCase selects
    ''' whether letter case counts. For example, Label " on " with both flags False matches a
    ''' control labelled "On". Any failed precondition or no match gives Nothing.
    ''' </summary>
    Public Function CAPIGetSingleControl(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean, ByVal Label As String, Optional ByVal ExactCase As Boolean = False, Optional ByVal Contains As Boolean = False) As CAPIControl Implements IHSApplication.CAPIGetSingleControl
        If dvRef < 1 Then Return Nothing
        If Label Is Nothing Then Return Nothing
        ' A label made only of spaces is rejected here, so the loop never compares against an
        ' empty string.
        If String.IsNullOrEmpty(Label.Trim) Then Return Nothing
        Dim colControls() As CAPIControl = CAPIGetControl_Real(dvRef, SingleRangeEntry)
        If colControls Is Nothing Then Return Nothing
        If colControls.Length < 1 Then Return Nothing
        For Each tc As CAPIControl In colControls
            If Not tc Is Nothing Then
                If Contains Then
                    If ExactCase Then
                        ' With Contains and ExactCase both True, Label "Dim" matches "Dim 50%" but
                        ' not "dim 50%".
                        If tc.Label.Trim.Contains(Label.Trim) Then
                            Return tc
                        End If
                    Else
                        ' Both sides are lower-cased, so Label "DIM" matches a control labelled
                        ' "Dim 50%".
                        If tc.Label.Trim.ToLower.Contains(Label.Trim.ToLower) Then
                            Return tc
                        End If
                    End If
                Else 'Exact matching
                    If ExactCase Then
                        If tc.Label.Trim = Label.Trim Then
                            Return tc
                        End If
                    Else
                        If tc.Label.Trim.ToLower = Label.Trim.ToLower Then
                            Return tc
                        End If
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Always asks for controls with SingleRangeEntry True and returns the first one whose
    ''' ControlUse equals UseType. Nothing is returned for a reference below 1 or when no control
    ''' has that use.
    ''' </summary>
    Function CAPIGetSingleControlByUse(ByVal dvRef As Integer, ByVal UseType As ePairControlUse) As CAPIControl Implements IHSApplication.CAPIGetSingleControlByUse
        If dvRef < 1 Then Return Nothing
        Dim colControls() As CAPIControl = CAPIGetControl_Real(dvRef, True)
        If colControls Is Nothing Then Return Nothing
        If colControls.Length < 1 Then Return Nothing
        For Each tc As CAPIControl In colControls
            If Not tc Is Nothing Then
                If tc.ControlUse = UseType Then Return tc
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The log call is wrapped so that a failure while building the message, for example CC being
    ''' Nothing, never stops the control reaching CAPICode.
    ''' </summary>
    Function CAPIControlHandler(ByVal CC As CAPIControl) As CAPIControlResponse Implements IHSApplication.CAPIControlHandler
        Try
            fDEBUG_PI_CALLS("Calling CAPIControlHandler: Name: " & CC.Ref.ToString & " Label: " & CC.Label)
        Catch ex As Exception
        End Try
        Return CAPICode.CAPIControlHandler(CC)
    End Function

    ''' <summary>
    ''' Handles several controls at once by passing the whole array to the CAPICode handler in one
    ''' call. Unlike the single version, the log line carries no control details.
    ''' </summary>
    Function CAPIControslHandler(ByVal CC() As CAPIControl) As CAPIControlResponse Implements IHSApplication.CAPIControlsHandler
        Try
            fDEBUG_PI_CALLS("Calling CAPIControlsHandler")
        Catch ex As Exception
        End Try
        Return CAPICode.CAPIControlHandler(CC)
    End Function

    ''' <summary>
    ''' Shared lookup behind every CAPI query in this class. A device reference of 123 is looked up
    ''' under the key "K123". A missing device or any lookup exception produces an empty array, so
    ''' callers only have to test the length.
    ''' </summary>
    Friend Function CAPIGetControl_Real(ByVal dvRef As Integer, Optional ByVal SingleRangeEntry As Boolean = False) As CAPIControl()
        Dim dv As Classes.DeviceClass
        Dim TempArray As New Generic.List(Of CAPIControl)

        Try

            dv = CType(DeviceListSync(("K" & dvRef.ToString)), Classes.DeviceClass)

        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then Return TempArray.ToArray
        ' The empty list made above is replaced by the list CAPICode builds for the device;
        ' SingleRangeEntry is passed through unchanged.
        TempArray = CAPICode.CAPIGetAllControls(dv, SingleRangeEntry)

        Return TempArray.ToArray
    End Function

    ''' <summary>
    ''' Removes all conditional action groups from an event and saves the events to the database.
    ''' Returns False for a negative reference, a lookup exception or an unknown event. A reference
    ''' of 0 passes the range check and is looked up like any other.
    ''' </summary>
    Function ClearActions(ByVal evref As Integer) As Boolean
        Dim evt As Classes.EventClass = Nothing
        Dim HasErr As Boolean = False
        ClearActions = False
        If (evref < 0) Then
            HasErr = True
        Else
            Try
                evt = EventManager.GetEvent(evref)
            Catch ex As Exception
                HasErr = True
            End Try
        End If
        ' Both failure paths end here and leave the return value False, so nothing is cleared or
        ' saved.
        If ((evt Is Nothing) Or HasErr) Then
            Exit Function
        End If
        evt.ClearAllConditionalActionGroups()
        ' Saving after the change keeps the stored event in line with the cleared in-memory event.
        ' True is set only once this call has returned.
        DoDBConfigItem(Classes.DBDoWhat.SaveEvents, evt, 0)
        ClearActions = True
    End Function

    ''' <summary>
    ''' Under On Error Resume Next, a failure on one host, or an empty host collection, does not
    ''' raise to the caller. The host string is split into a name and an instance. Each valid remote
    ''' host with custom commands active has them turned off, its voice commands rebuilt and
    ''' listening restarted. Hosts already without custom commands are left alone.
    ''' </summary>
    Sub ClearAllVoiceCommands(Optional ByVal host As String = "") Implements IHSApplication.ClearAllVoiceCommands
        On Error Resume Next
        Dim HostName As String = ""
        Dim Instance As String = ""
        Dim rh As RemoteHost
        gSpeech.SplitHost(host, HostName, Instance)
        Dim rcolh As Collection = gSpeech.REMSpeech.GetRemoteHost(HostName, Instance)
        Dim rco As IEnumerator = rcolh.GetEnumerator
        While rco.MoveNext
            rh = CType(rco.Current, RemoteHost)
            If rh.valid = True Then
                If rh.vr.gCustomCommandsActive Then
                    rh.vr.gCustomCommandsActive = False
                    rh.vr.CreateVoiceCommands()
                    rh.client.StartListen()
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' FileName is taken relative to the Config folder under gExePath, and only the named section
    ''' is removed.
    ''' </summary>
    Sub ClearIniSection(ByVal section As String, ByVal FileName As String) Implements IHSApplication.ClearINISection, IHsController.ClearIniSection
        Dim IniPath As String
        Dim ini As CiniFile
        IniPath = gExePath & "\Config\" & FileName
        ini = New CiniFile
        ini.INIFile = IniPath
        ini.ClearSection(section)
    End Sub

    ''' <summary>
    ''' The local log is cleared only when gLogSystem exists. Any error from the second log is
    ''' ignored because of On Error Resume Next.
    ''' </summary>
    Sub ClearLog() Implements IHSApplication.ClearLog
        On Error Resume Next
        If Not (gLogSystem Is Nothing) Then
            gLogSystem.ClearLog()
        End If
        gPISC_Ref.ClearLog()
    End Sub

    ''' <summary>
    ''' The port number goes straight to the shared port manager without any range check here.
    ''' </summary>
    Sub CloseComPort(ByVal port As Integer) Implements IHSApplication.CloseComPort
        gclsComPorts.CloseComPort(port)
    End Sub

    ''' <summary>
    ''' This and the three members below are thin pass-throughs to their _Real counterparts;
    ''' behaviour for unknown or duplicate names is decided there.
    ''' </summary>
    Function CreateVar(ByVal Name As String) As String Implements IHSApplication.CreateVar
        Return CreateVar_Real(Name)
    End Function

    Sub DeleteVar(ByVal Name As String) Implements IHSApplication.DeleteVar
        DeleteVar_Real(Name)
    End Sub

    Function GetVar(ByVal Name As String) As Object Implements IHSApplication.GetVar
        Return GetVar_Real(Name)
    End Function

    Function SaveVar(ByVal Name As String, ByVal obj As Object) As String Implements IHSApplication.SaveVar
        Return SaveVar_Real(Name, obj)
    End Function

    ReadOnly Property DayLightSavings() As Boolean Implements IHSApplication.DayLightSavings
        Get
            On Error Resume Next
            DayLightSavings = gDaylightSavings
        End Get
    End Property

    ''' <summary>
    ''' The value is a set of bit flags. The setter writes a three-line STARTED banner to the log of
    ''' each category whose bit is set and builds a summary of category names in the order tested.
    ''' For example, DEBUG_SCRIPTS Or DEBUG_EVENTS gives the summary "Scripts Events ".
    ''' </summary>
    Property DebugMode() As Integer Implements IHSApplication.DebugMode
        Get
            DebugMode = gDebug
        End Get
        Set(ByVal Value As Integer)
            Dim sResult As String = ""
            ' Echoed to the console as well as to the monitor log written at the end.
            Console.WriteLine("Setting debug mode to " & Value.ToString)
            ' Each test needs every bit of the constant to be set, so a flag made of several bits
            ' only counts when all of them are present in Value.
            If (Value And DEBUG_SCRIPTS) = DEBUG_SCRIPTS Then
                sResult = sResult & "Scripts "
                WriteDebugLog("===============================", DEBUG_SCRIPTS, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_SCRIPTS, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_SCRIPTS, True, False, False, False, False)
            End If
            If (Value And DEBUG_EVENTS) = DEBUG_EVENTS Then
                sResult = sResult & "Events "
                WriteDebugLog("===============================", DEBUG_EVENTS, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_EVENTS, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_EVENTS, True, False, False, False, False)
            End If
            If (Value And DEBUG_CONDITIONS) = DEBUG_CONDITIONS Then
                sResult = sResult & "Conditions "
                WriteDebugLog("===============================", DEBUG_CONDITIONS, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_CONDITIONS, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_CONDITIONS, True, False, False, False, False)
            End If
            If (Value And DEBUG_STATUS_CHANGE) = DEBUG_STATUS_CHANGE Then
                sResult = sResult & "Status_Change "
                WriteDebugLog("===============================", DEBUG_STATUS_CHANGE, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_STATUS_CHANGE, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_STATUS_CHANGE, True, False, False, False, False)
            End If
            If (Value And DEBUG_TRACE) = DEBUG_TRACE Then
                sResult = sResult & "Procedure_Trace "
                WriteDebugLog("===============================", DEBUG_TRACE, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_TRACE, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_TRACE, True, False, False, False, False)
            End If
            If (Value And DEBUG_PI_CALLS) = DEBUG_PI_CALLS Then
                sResult = sResult & "Plug-In_Calls "
                WriteDebugLog("===============================", DEBUG_PI_CALLS, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_PI_CALLS, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_PI_CALLS, True, False, False, False, False)
            End If
            If (Value And DEBUG_DATABASE) = DEBUG_DATABASE Then
                sResult = sResult & "Database_Activity "
                WriteDebugLog("===============================", DEBUG_DATABASE, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_DATABASE, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_DATABASE, True, False, False, False, False)
            End If
            If (Value And DEBUG_SERVER) = DEBUG_SERVER Then
                sResult = sResult & "Server_Activity "
                WriteDebugLog("===============================", DEBUG_SERVER, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_SERVER, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_SERVER, True, False, False, False, False)
            End If
            If (Value And DEBUG_VR) = DEBUG_VR Then
                sResult = sResult & "Voice Recognition "
                WriteDebugLog("===============================", DEBUG_VR, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_VR, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_VR, True, False, False, False, False)
            End If
            If (Value And DEBUG_JSON) = DEBUG_JSON Then
                sResult = sResult & "JSON "
                WriteDebugLog("===============================", DEBUG_JSON, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_JSON, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_JSON, True, False, False, False, False)
            End If
            ' DEBUG_THREADPOOL is tested after DEBUG_JSON, so THREADPOOL appears later in the summary than its
            ' value would suggest.
            If (Value And DEBUG_THREADPOOL) = DEBUG_THREADPOOL Then
                sResult = sResult & "THREADPOOL "
                WriteDebugLog("===============================", DEBUG_THREADPOOL, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_THREADPOOL, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_THREADPOOL, True, False, False, False, False)
            End If
            If (Value And DEBUG_EMAIL) = DEBUG_EMAIL Then
                sResult = sResult & "EMAIL "
                WriteDebugLog("===============================", DEBUG_EMAIL, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_EMAIL, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_EMAIL, True, False, False, False, False)
            End If
            If (Value And DEBUG_CAMERA) = DEBUG_CAMERA Then
                sResult = sResult & "CAMERA "
                WriteDebugLog("===============================", DEBUG_CAMERA, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_CAMERA, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_CAMERA, True, False, False, False, False)
            End If
            If (Value And DEBUG_MYHS) = DEBUG_MYHS Then
                sResult = sResult & "MYHS "
                WriteDebugLog("===============================", DEBUG_MYHS, True, False, False, False, False)
                WriteDebugLog("=========== STARTED ===========", DEBUG_MYHS, True, False, False, False, False)
                WriteDebugLog("===============================", DEBUG_MYHS, True, False, False, False, False)
            End If
            ' gDebug is replaced outright, not merged, so any flag missing from Value is turned
            ' off. The banners above are written before this assignment.
            gDebug = Value
            ' An empty summary means no known flag was set, which includes a Value of 0.
            WriteMon("System", "Current debug events set: " & sResult, "", 0, "HomeSeer", 0, True, 0, 0)
        End Set
    End Property

    ''' <summary>
    ''' sPassword is used directly as the master password and passed with KeyModifier to
    ''' CryptoAPI.DecryptData, with an empty string as the last argument.
    ''' </summary>
    Function DecryptString(ByVal sToDecrypt As String, ByVal sPassword As String, Optional ByVal KeyModifier As String = "") As String Implements IHSApplication.DecryptString
        Dim MasterPassword As String
        MasterPassword = sPassword
        DecryptString = CryptoAPI.DecryptData(sToDecrypt, MasterPassword, KeyModifier, "")
    End Function

    ''' <summary>
    ''' A null or empty name returns at once. A name that matches no event, or whose lookup throws,
    ''' is ignored without a log entry. Otherwise the event's reference and the delay in seconds go
    ''' to Trigger.DelayTriggerLocal.
    ''' </summary>
    Sub DelayTrigger(ByVal secs As Integer, ByVal evname As String) Implements IHSApplication.DelayTrigger
        If StringIsNullOrEmpty(evname) Then Exit Sub
        Dim EVRef As Integer
        Dim evt As Classes.EventClass
        Try
            Try
                evt = EventManager.GetEvent(evname)
            Catch ex As Exception
                evt = Nothing
            End Try

            If (Not evt Is Nothing) Then
                EVRef = evt.evRef
                Trigger.DelayTriggerLocal(secs, EVRef)
            End If
        Catch ex As Exception
            ' Only failures after the lookup reach this handler, for example from
            ' DelayTriggerLocal.
            WriteMon("Error", "Exception in DelayTrigger: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the device is found and RemoveDeviceFromHomeSeer reports success. An
    ''' unknown reference, a False result or any exception all give False.
    ''' </summary>
    Function DeleteDevice(ByVal ref As Integer) As Boolean Implements IHSApplication.DeleteDevice
        Dim dv As Classes.DeviceClass = Nothing
        Try
            Try
                dv = CType(DeviceListSync(("K" & ref.ToString)), Classes.DeviceClass)
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv Is Nothing Then
                Return False
            End If
            Try
                If RemoveDeviceFromHomeSeer(dv) Then
                    Return True
                End If
                Return False
            Catch
                Return False
            End Try
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Errors are logged to the monitor rather than raised. In both branches the database delete
    ''' happens before the event leaves EventManager.
    ''' </summary>
    Sub DeleteEvent(ByVal evname As String) Implements IHSApplication.DeleteEvent
        Dim evt As Classes.EventClass = Nothing
        Dim Ref As Integer
        Try
            evt = EventManager.GetEvent(evname)
            If (evt Is Nothing) Then
                ' When the first lookup returns Nothing, the same name is looked up once more
                ' before giving up.
                evt = EventManager.GetEvent(evname)
                If Not (evt Is Nothing) Then
                    DoDBConfigItem(Classes.DBDoWhat.DeleteEvent, evt, evt.evRef)
                    Ref = evt.evRef
                    EventManager.RemoveEvent(evt.evRef)
                End If
            Else
                Ref = evt.evRef
                DoDBConfigItem(Classes.DBDoWhat.DeleteEvent, evt, evt.evRef)
                EventManager.RemoveEvent(evt.evRef)
            End If
        Catch ex As Exception
            WriteMon("Error", "DeleteEvent error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Passes Nothing as the event object, so the database delete works from the reference alone.
    ''' Any exception is swallowed and the caller gets no sign of failure.
    ''' </summary>
    Sub DeleteEventByRef(ByVal evRef As Integer) Implements IHsController.DeleteEventByRef, IHSApplication.DeleteEventByRef

        Try
            DoDBConfigItem(Classes.DBDoWhat.DeleteEvent, Nothing, evRef)
            EventManager.RemoveEvent(evRef)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes every device whose interface name and instance match the plug-in, comparing trimmed
    ''' and case-insensitive. Tried holds the reference of each device already attempted, so a
    ''' device that survives its removal is not picked again on the next rescan, which would
    ''' otherwise loop forever.
    ''' </summary>
    Sub DeleteIODevices(ByVal pluginName As String, ByVal pluginInstance As String) Implements IHSApplication.DeleteIODevices
        Dim dv As Classes.DeviceClass = Nothing
        Try
            ' An empty device list needs no scan.
            If DeviceListSync.Count = 0 Then Exit Sub
            Dim Tried As New Generic.List(Of Integer)
' Every match restarts the scan with a fresh enumeration instead of continuing the old one. The
' sub therefore returns only after a full pass finds no untried device for this plug-in and
' instance, or the list is empty. Each removal costs another walk over the list.
Rescan:
            Dim enumDevs As Classes.clsDeviceEnumeration = DV_Request(Classes.DeviceList_Request.Get_Enumerator, "")

            Do While enumDevs.Finished = False
                dv = enumDevs.GetNext
                If Not (dv Is Nothing) Then
                    Try
                        ' A pluginName of " MyPlugin " matches an HSInterface of "myplugin". Both
                        ' the name and the instance must match. An exception while reading one
                        ' device's fields skips only that device.
                        If ((dv.HSInterface.Trim.ToLower = pluginName.Trim.ToLower) And (dv.HSInterfaceInstance.Trim.ToLower = pluginInstance.Trim.ToLower)) And Not Tried.Contains(dv.HSRef) Then
                            Tried.Add(dv.HSRef)
                            Try
                                ' A failed removal is ignored. The device is already in Tried, so
                                ' the scan moves past it.
                                RemoveDeviceFromHomeSeer(dv)
                            Catch
                            End Try
                            ' Stops once the list is empty rather than starting another
                            ' enumeration.
                            If DeviceListSync.Count = 0 Then Exit Sub
                            GoTo Rescan
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Loop
        Catch ex As Exception
            ' Only errors outside the per-device handler, such as a failure in DV_Request, are
            ' logged here.
            WriteMon("Error", "DeleteIODevices error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ReadOnly Property DeviceCount() As Integer Implements IHSApplication.DeviceCount, IHsController.DeviceCount
        Get
            Try
                ' -1 tells the caller the count could not be read, which is different from an
                ' empty list's 0.
                Return DeviceListSync.Count
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the HSRef of the first device whose trimmed address matches the trimmed Address. A
    ''' null or blank Address, a missing enumerator or no match gives -1.
    ''' </summary>
    Function DeviceExistsAddress(ByVal Address As String, ByVal CaseSensitive As Boolean) As Integer Implements IHSApplication.DeviceExistsAddress
        If Address Is Nothing Then Return -1
        If String.IsNullOrEmpty(Address.Trim) Then Return -1
        Dim dv As Classes.DeviceClass = Nothing
        Dim enumDevs As Classes.clsDeviceEnumeration = Nothing
        enumDevs = DV_Request(Classes.DeviceList_Request.Get_Enumerator, "")
        If (enumDevs Is Nothing) Then
            Return -1
        End If
        Do While enumDevs.Finished = False
            dv = enumDevs.GetNext
            If Not (dv Is Nothing) Then
                ' When HSmvarAddress is Nothing, HSAddress is set to an empty string before the
                ' comparison below reads HSmvarAddress.
                If (dv.HSmvarAddress Is Nothing) Then dv.HSAddress = ""
                If CaseSensitive Then
                    ' In this branch case counts, so "A1 " matches a device address "A1" but not
                    ' "a1".
                    If (dv.HSmvarAddress.Trim = Address.Trim) Then
                        Return dv.HSRef
                    End If
                Else
                    ' Both sides are lower-cased, so "a1" and "A1" match.
                    If (dv.HSmvarAddress.Trim.ToLower = Address.Trim.ToLower) Then
                        Return dv.HSRef
                    End If
                End If
            End If
        Loop
        Return -1
    End Function

End Class
End Namespace
