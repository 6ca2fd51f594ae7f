' Exposes the host's IHsController and IHSApplication surface by forwarding each call to shared
' state and helpers, mostly the global gHSPI object. Trigger calls convert between the legacy
' strTrigActInfo structure and the modern TrigActInfo type through PluginLegacyTypeUtil, so gHSPI
' only ever sees and returns the legacy form. Plugin calls check their string arguments first,
' then look up a plugin holder or legacy plugin, log any failure with WriteMon and rethrow it
' wrapped in an AggregateException. Location names and lists are ordered by the shared
' bLocationFirst flag. Category calls return empty or Nothing results when gCategories has not
' been set.
Imports System.Collections.Generic
Imports System.Linq
Imports HomeSeer.Jui.Types
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Events
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports ZenmeTo
Imports SyvoNia
Imports Scheduler
Imports System.Web
Imports System.Collections.Concurrent
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Logging.exts
Imports Scheduler.Classes
Imports Scriban
Imports HomeSeer.ExternalAPI.GoogleChat
Imports HomeSeer.ExternalAPI.Mail
Imports HomeSeer.ExternalAPI.Responses
Imports HomeSeer.PluginSdk.CodeDom
Imports CodeDomEvent = HomeSeer.PluginSdk.CodeDom.Event
Imports [Event] = HomeSeer.PluginSdk.Events.Event
Imports Scheduler.Classes.DeviceClasses
Imports HomeSeer.PluginSdk.VoiceCommands
Imports HomeSeer.PluginSdk.Events.EventFacadeResponses
Imports HomeSeer.Web.API
Imports HomeSeer.ExternalAPI
Imports Scheduler.Racp
Imports HomeSeerAPI.clsJQuery
Imports Wrappers
Imports HomeSeer.Web
Imports HomeSeer.Jui.Views
Imports HomeSeer.Main
Imports HomeSeer.Web.Internal
Imports HomeSeer.Web.LogParse
Imports HomeSeer.Web.LogParse.objects
Imports Scheduler.Web
Imports HomeSeer.ExternalAPI.Email
Imports Microsoft.Win32
Imports HomeSeer.Web.Internal.MediaServer
Imports HomeSeer.Jui
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports HomeSeer.PlugInManager

Namespace Scheduler
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements IHsController
    Implements HomeSeerAPI.IHSApplication


#Region "triggers"
    ''' <summary>
    ''' Builds the result from the key/value pairs that gHSPI.GetTriggersWithCondition yields for
    ''' the plugin name, keeping their order; each key is a legacy trigger and each value is the
    ''' Boolean condition flag.
    ''' </summary>
    Public Function GetTriggers(PIName As String) As TrigActInfo() Implements IHsController.GetTriggersByInterface
        Dim trigsActs As New List(Of TrigActInfo)

        For Each trig1 In gHSPI.GetTriggersWithCondition(PIName)
            ' The flag is assigned after conversion so that it lands on the converted object,
            ' whatever ToModernType put in IsCondition.
            Dim Trig As TrigActInfo = PluginLegacyTypeUtil.ToModernType(trig1.Key)
            Trig.IsCondition = trig1.Value
            trigsActs.Add(Trig)
        Next

        Return trigsActs.ToArray()
    End Function
    ''' <summary>
    ''' Converts the modern trigger back to the legacy structure before handing it to gHSPI, the
    ''' reverse of the conversion the query methods use.
    ''' </summary>
    Public Sub TriggerFire(Plug_Name As String, TrigInfo As TrigActInfo) Implements IHsController.TriggerFire
        gHSPI.TriggerFire(Plug_Name, PluginLegacyTypeUtil.ToLegacyType(TrigInfo))
    End Sub
    ''' <summary>
    ''' Asks gHSPI for legacy matches of the trigger and sub-trigger ids and returns them converted
    ''' to TrigActInfo.
    ''' </summary>
    Public Function TriggerMatches(pluginName As String, trigId As Integer, subTrigId As Integer) As TrigActInfo() Implements IHsController.TriggerMatches
        Dim strTrigActInfo As IPlugInAPI.strTrigActInfo() = gHSPI.TriggerMatches(pluginName, trigId, subTrigId)
        Dim trigs As New List(Of TrigActInfo)

        ' A Nothing or empty result from gHSPI becomes an empty array, never Nothing, so callers
        ' can loop over the result without a null check.
        If strTrigActInfo Is Nothing OrElse strTrigActInfo.Count() = 0 Then
            Return trigs.ToArray
        End If

        For Each trig In strTrigActInfo
            trigs.Add(PluginLegacyTypeUtil.ToModernType(trig))
        Next
        Return trigs.ToArray
    End Function
    ''' <summary>
    ''' Implements GetTriggersByType with the same gHSPI call as the three-argument overload,
    ''' passing -1 as the sub-trigger id, and converts the results the same way.
    ''' </summary>
    Public Function TriggerMatches(pluginName As String, trigId As Integer) As TrigActInfo() Implements IHsController.GetTriggersByType
        Dim strTrigActInfo As IPlugInAPI.strTrigActInfo() = gHSPI.TriggerMatches(pluginName, trigId, -1)
        Dim trigs As New List(Of TrigActInfo)

        If strTrigActInfo Is Nothing OrElse strTrigActInfo.Count() = 0 Then
            Return trigs.ToArray
        End If

        For Each trig In strTrigActInfo
            trigs.Add(PluginLegacyTypeUtil.ToModernType(trig))
        Next
        Return trigs.ToArray

    End Function
    ''' <summary>
    ''' The IHsController signature carries only the generic type and plugin id, so an empty string
    ''' is passed as the last gHSPI argument; the unregister and raise calls below do the same.
    ''' </summary>
    Public Sub RegisterGenericEventCB(GenericType As String, pluginId As String) Implements IHsController.RegisterGenericEventCB
        gHSPI.RegisterGenericEventCB(GenericType, pluginId, "")
    End Sub
    Public Sub UnRegisterGenericEventCB(GenericType As String, pluginId As String) Implements IHsController.UnRegisterGenericEventCB
        gHSPI.UnRegisterGenericEventCB(GenericType, pluginId, "")
    End Sub
    Public Sub RaiseGenericEventCB(GenericType As String, Parms As Object(), pluginId As String) Implements IHsController.RaiseGenericEventCB
        gHSPI.RaiseGenericEventCB(GenericType, Parms, pluginId, "")
    End Sub
    ''' <summary>
    ''' Uses gHSPI's by-ID registration, because the caller identifies itself by plugin id rather
    ''' than by name.
    ''' </summary>
    Public Sub RegisterEventCB(evType As HomeSeer.PluginSdk.Constants.HSEvent, pluginId As String) Implements IHsController.RegisterEventCB
        gHSPI.RegisterEventCBByID(evType, pluginId)
    End Sub
#End Region

    ''' <summary>
    ''' The log type reaches WriteLogDetail as its enum member name, with the color, a literal 0 and
    ''' the plugin name after the message.
    ''' </summary>
    Public Sub WriteLog(logType As ELogType, message As String, pluginName As String, Optional color As String = "") Implements IHsController.WriteLog
        WriteLogDetail(logType.ToString(), message, color, 0, pluginName)
    End Sub
    ''' <summary>
    ''' Both speak entry points forward all four arguments unchanged; the only difference is SpeakEx
    ''' versus SpeakProxy.
    ''' </summary>
    Public Sub IHsController_Speak(speechDevice As Integer, spokenText As String, wait As Boolean, Optional host As String = "") Implements IHsController.Speak
        SpeakEx(speechDevice, spokenText, wait, host)
    End Sub

    Public Sub IHsController_SpeakProxy(speechDevice As Integer, spokenText As String, wait As Boolean, Optional host As String = "") Implements IHsController.SpeakProxy
        SpeakProxy(speechDevice, spokenText, wait, host)
    End Sub

    ''' <summary>
    ''' FixPath runs only on a non-Nothing file name; Nothing reaches SpeakToFilelocal as is.
    ''' </summary>
    Public Function SpeakToFileV2(Text As String, Voice As String, FileName As String) As Boolean Implements IHsController.SpeakToFile
        If Not FileName Is Nothing Then FileName = FixPath(FileName)
        Return SpeakToFilelocal(Text, Voice, FileName)
    End Function
    ''' <summary>
    ''' The helper's result is returned through the function name, the same style the other
    ''' forwarding wrappers below use.
    ''' </summary>
    Private Function HsController_IsSpeakerBusy(ByVal host As String) As Boolean Implements IHsController.IsSpeakerBusy
        HsController_IsSpeakerBusy = IsSpeakerBusy(host)
    End Function

    Public Function GetSpeakerInstanceList() As String Implements IHsController.GetSpeakerInstanceList
        GetSpeakerInstanceList = GetInstanceList()
    End Function
    ''' <summary>
    ''' As with the generic callbacks, an empty string fills the last gHSPI argument for both
    ''' register and unregister.
    ''' </summary>
    Public Sub RegisterProxySpeakPlug(pluginId As String) Implements IHsController.RegisterProxySpeakPlug
        gHSPI.RegisterProxySpeakPlug(pluginId, "")
    End Sub
    Public Sub UnRegisterProxySpeakPlug(pluginId As String) Implements IHsController.UnRegisterProxySpeakPlug
        gHSPI.UnRegisterProxySpeakPlug(pluginId, "")
    End Sub
    ''' <summary>
    ''' The executable path goes through the same FixPath normalisation that SpeakToFileV2 applies
    ''' to file names.
    ''' </summary>
    Private Function HsController_GetAppPath() As String Implements IHsController.GetAppPath
        HsController_GetAppPath = FixPath(gExePath)
    End Function
    ''' <summary>
    ''' Image save and delete both return the helper's Boolean result unchanged.
    ''' </summary>
    Public Function SaveImageFile(imageBytes As Byte(), destinationFile As String, overwriteExistingFile As Boolean) As Boolean Implements IHsController.SaveImageFile
        Return WriteHTMLImageFile(imageBytes, destinationFile, overwriteExistingFile)
    End Function
    Public Function IHsController_DeleteImageFile(targetFile As String) As Boolean Implements IHsController.DeleteImageFile
        Return DeleteImageFile(targetFile)
    End Function

    ''' <summary>
    ''' bLocationFirst decides which label counts as first; GetLocation1Name and GetLocation2Name
    ''' below return the raw labels whatever the flag says.
    ''' </summary>
    Public Function IsLocation1First() As Boolean Implements IHsController.IsLocation1First
        Return bLocationFirst
    End Function
    Public Function GetLocation1Name() As String Implements IHsController.GetLocation1Name
        Return gLocLabel
    End Function
    Public Function GetLocation2Name() As String Implements IHsController.GetLocation2Name
        Return gLocLabel2
    End Function
    ''' <summary>
    ''' Example: with bLocationFirst True the first name is gLocLabel and the second is gLocLabel2;
    ''' with False the two swap, and GetSecondLocationName mirrors this.
    ''' </summary>
    Public Function GetFirstLocationName() As String Implements IHsController.GetFirstLocationName
        GetFirstLocationName = If(bLocationFirst, gLocLabel, gLocLabel2)
    End Function
    Public Function GetSecondLocationName() As String Implements IHsController.GetSecondLocationName
        GetSecondLocationName = If(bLocationFirst, gLocLabel2, gLocLabel)
    End Function
    ''' <summary>
    ''' Builds three new SortedLists on every call, filled by SetLocationsList with "Any" and False;
    ''' L3 is filled but not returned here.
    ''' </summary>
    Public Function GetFirstLocationList() As List(Of String) Implements IHsController.GetFirstLocationList
        Dim L, L2, L3 As New SortedList
        SyvoNia.Global_Utils.SetLocationsList(L, L2, L3, "Any", False)
        ' L is chosen when bLocationFirst is True, the same case in which GetFirstLocationName
        ' picks gLocLabel, so L pairs with location 1 and L2 with location 2.
        If bLocationFirst Then
            ' GetValueList yields the values in the SortedList's key order, and Cast(Of String)
            ' throws if any value is not a String.
            Return New List(Of String)(L.GetValueList().Cast(Of String)())
        Else
            Return New List(Of String)(L2.GetValueList().Cast(Of String)())
        End If
    End Function
    ''' <summary>
    ''' Mirror of GetFirstLocationList: the flag picks the opposite list, so the two methods never
    ''' return the same list.
    ''' </summary>
    Public Function GetSecondLocationList() As List(Of String) Implements IHsController.GetSecondLocationList
        Dim L, L2, L3 As New SortedList
        SyvoNia.Global_Utils.SetLocationsList(L, L2, L3, "Any", False)
        If bLocationFirst Then
            Return New List(Of String)(L2.GetValueList().Cast(Of String)())
        Else
            Return New List(Of String)(L.GetValueList().Cast(Of String)())
        End If
    End Function

#Region "Plugin Management"
    ''' <summary>
    ''' A Nothing, empty or whitespace-only id raises ArgumentNullException, and an unknown id
    ''' raises KeyNotFoundException; neither is wrapped or logged.
    ''' </summary>
    Public Function GetPluginVersionById(plugId As String) As String Implements IHsController.GetPluginVersionById
        If String.IsNullOrWhiteSpace(plugId) Then
            Throw New ArgumentNullException(NameOf(plugId))
        End If

        Dim plugInfo As clsPlugInfo = gHSPI.GetCLSPlugin(plugId)

        If plugInfo Is Nothing Then
            Throw New KeyNotFoundException($"A plugin with the ID {plugId} was not found in the list of installed plugins")
        End If

        Return plugInfo.PlugVersion
    End Function
    ''' <summary>
    ''' Same rules as GetPluginVersionById, but the lookup is by plugin name through
    ''' GetCLSPluginByName.
    ''' </summary>
    Public Function GetPluginVersionByName(plugName As String) As String Implements IHsController.GetPluginVersionByName
        If String.IsNullOrWhiteSpace(plugName) Then
            Throw New ArgumentNullException(NameOf(plugName))
        End If

        Dim plugInfo As clsPlugInfo = gHSPI.GetCLSPluginByName(plugName)

        If plugInfo Is Nothing Then
            Throw New KeyNotFoundException($"A plugin with the name {plugName} was not found in the list of installed plugins")
        End If

        Return plugInfo.PlugVersion
    End Function
    ''' <summary>
    ''' Argument checks sit outside the Try, so ArgumentNullException reaches the caller directly.
    ''' Inside the Try, a missing plugin's KeyNotFoundException is caught like any other failure,
    ''' logged, and rethrown as an AggregateException with the original as inner exception.
    ''' </summary>
    Public Function IHsController_PluginFunction(plugId As String, procName As String, params As Object()) As Object Implements IHsController.PluginFunction
        If String.IsNullOrWhiteSpace(plugId) Then
            Throw New ArgumentNullException(NameOf(plugId))
        End If

        If String.IsNullOrWhiteSpace(procName) Then
            Throw New ArgumentNullException(NameOf(procName))
        End If

        Try
            Dim plugin As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(plugId)

            If plugin Is Nothing Then
                Throw New KeyNotFoundException($"A plugin with the ID of {plugId} is not present on this HomeSeer system.")
            End If

            Return plugin?.PluginFunction(procName, params)
        Catch ex As Exception
            ' The parameter count falls back to 0 when params is Nothing, e.g. procName "Foo" with
            ' no array logs "Error while executing PluginFunction Foo with 0 parameters - …".
            WriteMon(ELogType.Error, plugId, $"Error while executing PluginFunction {procName} with {If(params?.Length, 0)} parameters - {ex.Message}")
            Throw New AggregateException($"Error while executing PluginFunction {procName} with {If(params?.Length, 0)} parameters - {ex.Message}", ex)
        End Try
    End Function
    ''' <summary>
    ''' Reaches the plugin by name and instance through the class's four-argument PluginFunction
    ''' instead of a plugin holder lookup; failures are logged and wrapped the same way.
    ''' </summary>
    Public Function LegacyPluginFunction(plugName As String, plugInstance As String, procName As String, params As Object()) As Object Implements IHsController.LegacyPluginFunction
        If String.IsNullOrWhiteSpace(plugName) Then
            Throw New ArgumentNullException(NameOf(plugName))
        End If

        If String.IsNullOrWhiteSpace(procName) Then
            Throw New ArgumentNullException(NameOf(procName))
        End If

        Try
            Return PluginFunction(plugName, plugInstance, procName, params)
        Catch ex As Exception
            WriteMon(ELogType.Error, plugName, $"Error while executing PluginFunction {procName} with {params.Length} parameters - {ex.Message}")
            Throw New AggregateException($"Error while executing PluginFunction {procName} with {params.Length} parameters - {ex.Message}", ex)
        End Try
    End Function
    ''' <summary>
    ''' Performs no argument checks, unlike the ID-based calls; Nothing fills PluginPropertyGet's
    ''' fourth argument, and any exception is logged under the plugin name and wrapped.
    ''' </summary>
    Public Function LegacyPluginPropertyGet(plugName As String, plugInstance As String, propName As String) As Object Implements IHsController.LegacyPluginPropertyGet
        Try
            Return PluginPropertyGet(plugName, plugInstance, propName, Nothing)
        Catch ex As Exception
            WriteMon(ELogType.Error, plugName, $"LegacyPluginPropertyGet: Error while getting property with the name {propName} from the plugin with name {plugName} : {ex.Message}")
            Throw New AggregateException($"LegacyPluginPropertyGet: Error while getting property with the name {propName} from the plugin with name {plugName} : {ex.Message}", ex)
        End Try
    End Function
    ''' <summary>
    ''' Same checks and error path as IHsController_PluginFunction, but reads a property from the
    ''' plugin holder, passing Nothing as its second argument.
    ''' </summary>
    Public Function PluginPropertyGet(plugId As String, propName As String) As Object Implements IHsController.PluginPropertyGet
        If String.IsNullOrWhiteSpace(plugId) Then
            Throw New ArgumentNullException(NameOf(plugId))
        End If

        If String.IsNullOrWhiteSpace(propName) Then
            Throw New ArgumentNullException(NameOf(propName))
        End If

        Try
            Dim plugin As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(plugId)

            If plugin Is Nothing Then
                Throw New KeyNotFoundException($"A plugin with the ID of {plugId} is not present on this HomeSeer system.")
            End If

            Return plugin?.PluginPropertyGet(propName, Nothing)
        Catch ex As Exception
            WriteMon(ELogType.Error, plugId, $"PluginPropertyGet: Error while getting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}")
            Throw New AggregateException($"PluginPropertyGet: Error while getting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}", ex)
        End Try
    End Function
    ''' <summary>
    ''' Same lookup and error handling as PluginPropertyGet; it returns nothing, so success shows
    ''' only as the absence of an exception.
    ''' </summary>
    Public Sub PluginPropertySet(plugId As String, propName As String, propValue As Object) Implements IHsController.PluginPropertySet
        If String.IsNullOrWhiteSpace(plugId) Then
            Throw New ArgumentNullException(NameOf(plugId))
        End If

        If String.IsNullOrWhiteSpace(propName) Then
            Throw New ArgumentNullException(NameOf(propName))
        End If

        Try
            Dim plugin As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(plugId)

            If plugin Is Nothing Then
                Throw New KeyNotFoundException($"A plugin with the ID of {plugId} is not present on this HomeSeer system.")
            End If

            plugin?.PluginPropertySet(propName, propValue)
        Catch ex As Exception
            WriteMon(ELogType.Error, plugId, $"PluginPropertySet: Error while setting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}")
            Throw New AggregateException($"PluginPropertySet: Error while setting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Forwards to the class's GetPluginsList and returns its array unchanged.
    ''' </summary>
    Public Function IHsController_GetPluginsList() As String() Implements IHsController.GetPluginsList
        IHsController_GetPluginsList = GetPluginsList()
    End Function
#End Region

    ''' <summary>
    ''' Forwards the input string to ReplaceVariables and returns whatever it produces.
    ''' </summary>
    Public Function IHsController_ReplaceVariables(strIn As String) As String Implements IHsController.ReplaceVariables
        IHsController_ReplaceVariables = ReplaceVariables(strIn)
    End Function
    Public Function HsController_GetIpAddress() As String Implements IHsController.GetIpAddress
        HsController_GetIpAddress = GetIPAddress()
    End Function
    ''' <summary>
    ''' The media wrappers that follow pass file name, host, level and wait flags unchanged to the
    ''' class's own media helpers.
    ''' </summary>
    Private Sub HsController_PlayWavFile(FileName As String, Host As String, Wait As Boolean) Implements IHsController.PlayWavFile
        PlayWavFile(FileName, Host, Wait)
    End Sub
    Private Sub HsController_SetVolume(level As Integer, Host As String) Implements IHsController.SetVolume
        SetVolume(level, Host)
    End Sub
    Public Function IsMediaPlaying(host As String) As Boolean Implements IHsController.IsMediaPlaying
        Return MEDIAIsPlaying(host)
    End Function
    Private Function HsController_GetVolume(Host As String) As Integer Implements IHsController.GetVolume
        HsController_GetVolume = GetVolume(Host)
    End Function
    ''' <summary>
    ''' The shutdown, restart, Windows shutdown, reboot and logoff wrappers take no arguments and
    ''' call the matching helper directly.
    ''' </summary>
    Private Sub HsController_ShutDown() Implements IHsController.ShutDown
        ShutDown()
    End Sub
    Private Sub HsController_RestartSystem() Implements IHsController.RestartSystem
        RestartSystem()
    End Sub
    Private Sub HsController_WindowsShutdownSystem() Implements IHsController.WindowsShutdownSystem
        WindowsShutdownSystem()
    End Sub
    Private Sub HsController_WindowsRebootSystem() Implements IHsController.WindowsRebootSystem
        WindowsRebootSystem()
    End Sub
    Private Sub HsController_WindowsLogoffSystem() Implements IHsController.WindowsLogoffSystem
        WindowsLogoffSystem()
    End Sub
    ''' <summary>
    ''' The script wrappers return the helper's result unchanged, so the Wait and SingleInstance
    ''' semantics are entirely those of RunScript and RunScriptFunc.
    ''' </summary>
    Private Function HsController_RunScript(scr As String, Wait As Boolean, SingleInstance As Boolean) As Object Implements IHsController.RunScript
        Return RunScript(scr, Wait, SingleInstance)
    End Function
    Private Function HsController_RunScriptFunc(scr As String, func As String, param As Object, Wait As Boolean, SingleInstance As Boolean) As Object Implements IHsController.RunScriptFunc
        Return RunScriptFunc(scr, func, param, Wait, SingleInstance)
    End Function
    Private Function HsController_IsScriptRunning(scr As String) As Boolean Implements IHsController.IsScriptRunning
        Return IsScriptRunning(scr)
    End Function

    ''' <summary>
    ''' Returns an empty string when gCategories is Nothing; otherwise returns whatever
    ''' AddCategoryByName returns for the name and image.
    ''' </summary>
    Public Function CreateCategory(name As String, image As String) As String Implements IHsController.CreateCategory
        If gCategories Is Nothing Then Return ""
        Return gCategories.AddCategoryByName(name, image)
    End Function
    ''' <summary>
    ''' A new empty dictionary is returned when gCategories is Nothing, so callers never receive
    ''' Nothing.
    ''' </summary>
    Public Function GetAllCategories() As Dictionary(Of String, String) Implements IHsController.GetAllCategories
        If gCategories Is Nothing Then Return New Dictionary(Of String, String)
        Return gCategories.GetAllCategoriesByID()
    End Function
    Public Function GetCategoryNameById(id As String) As String Implements IHsController.GetCategoryNameById
        ' The null-conditional chain returns Nothing both when gCategories is Nothing and when
        ' GetCategoryByGUID finds no category for the id.
        Return gCategories?.GetCategoryByGUID(id)?.Name
    End Function
End Class
End Namespace
