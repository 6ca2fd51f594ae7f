' The application object's own COM-visible interface (scripts reach hsapplication through it); hsapplication implements it.
Imports HomeSeerAPI

Namespace Scheduler
Public Interface _hsapplication
    Function DeviceVSP_Get(ByVal dvRef As Integer, ByVal Value As Double, ByVal VSPType As ePairStatusControl) As VSVGPairs.VSPair
    Function DeviceVSP_GetStatus(ByVal dvRef As Integer, ByVal Value As Double, ByVal VSPType As ePairStatusControl) As String
    Function DeviceVSP_GetAllStatus(ByVal dvRef As Integer) As VSVGPairs.VSPair()
    Function DeviceVSP_PairsProtected(ByVal dvRef As Integer) As Boolean
    Function DeviceVGP_AddPair(ByVal dvRef As Integer, ByVal Pair As VSVGPairs.VGPair) As Boolean
    Function DeviceVGP_Count(ByVal dvRef As Integer) As Integer
    Sub DeviceVGP_ClearAll(ByVal dvRef As Integer, ByVal TrueConfirm As Boolean)
    Function DeviceVGP_Clear(ByVal dvRef As Integer, ByVal Value As Double) As Boolean
    Function DeviceVGP_Get(ByVal dvRef As Integer, ByVal Value As Double) As VSVGPairs.VGPair
    Function DeviceVGP_GetGraphic(ByVal dvRef As Integer, ByVal Value As Double) As String
    Function DeviceVGP_PairsProtected(ByVal dvRef As Integer) As Boolean
    Sub DisableEvent(ByVal evname As String)
    Sub DisableEventByRef(ByVal evref As Integer)
    Sub EnableEvent(ByVal evname As String)
    Sub EnableEventByRef(ByVal evref As Integer)
    Function EncryptString(ByVal sToEncrypt As String, ByVal sPassword As String) As String
    Function EncryptStringEx(ByVal sToEncrypt As String, ByVal sPassword As String, ByVal KeyModifier As String) As String
    ReadOnly Property EventCount() As Integer
    Function EventEnabled(ByVal evRef As Integer) As Boolean
    Function EventExists(ByVal event_name As String) As Boolean
    Function EventExistsByRef(ByVal evRef As Integer) As Boolean
    Function EventName(ByVal evRef As Integer) As String
    Function EventNoLog(ByVal evRef As Integer) As Boolean
    Function EventSetTimeTrigger(ByVal evRef As Integer, ByVal DT As Date) As Boolean
    Function MEDIAIsPlaying(Optional ByVal Host As String = "") As Boolean
    Sub MEDIAMute(ByVal Mode As Boolean, Optional ByVal Host As String = "")
    Sub MEDIAPause(Optional ByVal Host As String = "")
    Sub MEDIAPlay(Optional ByVal FileName As String = "", Optional ByVal Host As String = "")
    Sub MEDIAStop(Optional ByVal Host As String = "")
    Sub MEDIAUnPause(Optional ByVal Host As String = "")
    Sub MuteAudio(Optional ByVal Host As String = "")
    Property MuteSpeech() As Boolean
    Function NewDevice(ByVal Name As String) As Integer
    Function NewDeviceRef(ByVal Name As String) As Integer
    Sub DeleteAfterTrigger_Set(ByVal evRef As Integer)
    Sub DeleteAfterTrigger_Clear(ByVal evRef As Integer)
    Sub GetPreviousEventRan(ByRef sEvent As String, ByRef dtEvent As Date)
    Property NoLog() As Boolean
    Function OpenComPort(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String) As String
    Function OpenComPortTerm(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String, term As String) As String
    Sub PauseAudio(Optional ByVal Host As String = "")
    Function ping(ByVal host As String, Optional ByVal timeout As Integer = 0) As Integer
    Sub PlayWavFile(ByVal FileName As String, Optional ByVal Host As String = "", Optional ByVal Wait As Boolean = False)
    Sub PlayWavFileVol(ByVal FileName As String, ByVal vol_left As Integer, ByVal vol_right As Integer, Optional ByVal Host As String = "", Optional ByVal Wait As Boolean = False)
    Function GetPluginsList() As String()
    Function PluginFunction(ByVal plugname As String, ByVal pluginstance As String, ByVal [func] As String, ByVal parms() As Object) As Object
    Function PluginPropertyGet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal parms() As Object) As Object
    Sub PluginPropertySet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal value As Object)
    Sub PowerFailRecover()
    Function LogGet() As String
    Function RecurseFiles(ByVal SourceDir As String) As String
    Function RecurseFilesEx(ByVal SourceDir As String) As String()
    Function URLAction(ByVal url As String, ByVal action As String, ByVal data As String, ByVal headers As String) As String
    Function ValidateScriptLicense(ByVal LicenseID As String, ByVal ProductID As String) As Integer
    Function ValidateScriptLicenseDisplay(ByVal LicenseID As String, ByVal ProductID As String, ByVal bDisplay As Boolean) As Integer
    Function Version() As String
    Sub WaitEvents()
    Sub WaitSecs(ByVal secs As Double)
    Function WEBCheckUserRights(ByVal rights As Integer) As Boolean
    Function WEBLoggedInUser() As String
    Property WEBStatsPageViews() As Integer
    Function WEBValidateUser(ByVal username As String, ByVal password As String) As Boolean
    Sub WindowsLockSystem()
    Sub WindowsLogoffSystem()
    Sub WindowsShutdownSystem()
    Sub WindowsRebootSystem()
    Sub WriteLog(ByVal mtype As String, ByVal message As String)
    Sub WriteLogEx(ByVal mtype As String, ByVal message As String, ByVal Color As String)
    Sub WriteLogDetail(ByVal mType As String, ByVal Message As String, ByVal Color As String, ByVal Priority As Integer, ByVal mFrom As String, Optional ByVal ErrorCode As Integer = 0)
    ReadOnly Property SolarNoon() As Date
    ReadOnly Property TimeZoneName() As String
    ReadOnly Property Sunrise() As String
    ReadOnly Property SunriseDt() As Date
    ReadOnly Property Sunset() As String
    ReadOnly Property SunsetDt() As Date
    Function LocalTimeZone() As Integer
    Function DaysLeftInYear() As Integer
    Function DaysLeftInMonth() As Integer
    Function WeeksLeftInYear() As Integer
    Function WeeksLeftInYearEx(ByVal WeekMode As Integer) As Integer
    Function WeekNumber(ByVal inDate As Date) As Integer
    Function WeekNumberEx(ByVal inDate As Date, ByVal WeekMode As Integer) As Integer
    Function DaysInMonth(ByVal inDate As Date) As Integer
    Function EvenOddDay(ByVal inDate As Date) As HomeSeerAPI.CD_DAY_EvenOdd
    Function EvenOddMonth(ByVal indate As Date) As HomeSeerAPI.CD_DAY_EvenOdd
    Function IsSpecialDay(ByVal inDate As Date, ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date) As Boolean
    Function GetSpecialDay(ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date, ByVal GetNext As Boolean) As Date
    Function IsWeekend(ByVal inDate As Date) As Boolean
    Function IsWeekday(ByVal inDate As Date) As Boolean
    Function GetLastWeekday(ByVal ForMonth As Date) As Date
    Function WeekEndDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
    Function WeekDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
    Sub AddActionRunScript(ByVal ref As Integer, ByVal script As String, ByVal method As String, ByVal parms As String)
    Function PluginLicenseMode(ByVal IfaceName As String) As HomeSeerAPI.Enums.REGISTRATION_MODES
    Function TimerValue(ByVal TimerName As String) As System.TimeSpan
    Sub TimerReset(ByVal TimerName As String)
    Function CounterValue(ByVal CounterName As String) As Double
    Function GetDeviceWithFeaturesByRef(devRef As Integer) As HomeSeer.PluginSdk.Devices.HsDevice
    Function GetAllRefs() As List(Of Integer)
    Function GetAllDeviceRefs() As List(Of Integer)
    Function GetAllDevices(withFeatures As Boolean) As List(Of HomeSeer.PluginSdk.Devices.HsDevice)
    Function GetAllFeatureRefs() As List(Of Integer)
    Function GetRefsByInterface(interfaceName As String, Optional deviceOnly As Boolean = False) As List(Of Integer)
    Function GetPropertyByInterface(interfaceName As String, devProp As HomeSeer.PluginSdk.Devices.EProperty, Optional deviceOnly As Boolean = False) As Dictionary(Of Integer, Object)
    Function GetNameByRef(devRef As Integer) As String
    Function IsFeatureValueValid(devRef As Integer) As Boolean
    Function GetPropertyByRef(devOrFeatRef As Integer, prop As HomeSeer.PluginSdk.Devices.EProperty) As Object
    Function IsFlagOnRef(devOrFeatRef As Integer, miscFlag As HomeSeer.PluginSdk.Devices.EMiscFlag) As Boolean
    Function IsRefDevice(devRef As Integer) As Boolean
    Function GetFeatureByRef(featRef As Integer) As HomeSeer.PluginSdk.Devices.HsFeature
    Function GetFeatureByCode(featCode As String) As HomeSeer.PluginSdk.Devices.HsFeature
    Function GetFeatureByAddress(featAddress As String) As HomeSeer.PluginSdk.Devices.HsFeature
    Function UpdateDeviceByRef(devRef As Integer, changes As Dictionary(Of HomeSeer.PluginSdk.Devices.EProperty, Object)) As HomeSeer.PluginSdk.Devices.HsDevice
    Function GetCategoryImageById(id As String) As String
    Function GetRefsByCategoryId(id As String) As List(Of Integer)
    Sub SetImageForCategoryById(id As String, image As String)
    Sub SetNameForCategoryById(id As String, name As String)
    Sub SetRefsForCategoryById(id As String, devRefs As List(Of Integer))
    Function AddRefToCategory(id As String, devRef As Integer) As List(Of Integer)
    Function AddRefsToCategory(id As String, devRefs As List(Of Integer)) As List(Of Integer)
    Function RemoveRefFromCategory(id As String, devRef As Integer) As List(Of Integer)
    Function RemoveRefsFromCategory(id As String, devRefs As List(Of Integer)) As List(Of Integer)
    Sub DeleteCategoryById(id As String)
    ReadOnly Property APIVersion() As Double
    Function GetHSEdition() As Enums.editions
    Function Connect(PluginName As String, InstanceName As String) As Boolean
    Sub SetPageContentType(pageName As String, contentType As String)
    Function RegisterPage(pageName As String, PluginName As String, pluginInstance As String) As String
    Function GetLog_Date(StartDate As Date, EndDate As Date) As HomeSeerAPI.LogEntry()
    Function GetLog_Date_Text(StartDate As Date, EndDate As Date, mType As String, mEntry As String, mEntry_RegEx As Boolean) As HomeSeerAPI.LogEntry()
    Function GetLog_Date_Priority(StartDate As Date, EndDate As Date, Priority_Start As Integer, Priority_End As Integer, Show_No_Priority As Boolean) As HomeSeerAPI.LogEntry()
    Function GetLog_Date_ErrorCode(StartDate As Date, EndDate As Date, ErrorCode As Integer) As HomeSeerAPI.LogEntry()
    Function GetLog_FullFilter(StartDate As Date, EndDate As Date, mType As String, mEntry As String, mEntry_RegEx As Boolean, Priority_Start As Integer, Priority_End As Integer, Show_No_Priority As Boolean, ErrorCode As Integer, ShowAllErrorCode As Boolean) As HomeSeerAPI.LogEntry()
    Function IsApplicationRunning(ApplicationName As String) As Boolean
    Function IsSpeakerConnected(Optional host As String = "", Optional instance As String = "") As Boolean
    Function GenCookieString(Name As String, Value As String, Optional expire As String = "", Optional path As String = "/") As String
    Function ReplaceVariables(StrIn As String) As String
    Function AddDeviceActionToEvent(evRef As Integer, CC As CAPI.CAPIControl) As String
    Sub AddVoiceCommand(cmd As String, Optional host As String = "")
    Function AppStarting(Optional wait As Boolean = False) As Boolean
    Function BackupDB() As String
    Function CAPIGetStatus(dvRef As Integer) As CAPI.ICAPIStatus
    Function CAPIGetControl(dvRef As Integer) As CAPI.CAPIControl()
End Interface
End Namespace
