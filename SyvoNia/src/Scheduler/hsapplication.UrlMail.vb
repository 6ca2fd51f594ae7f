' Implements part of the scripting surface of IHSApplication and IHsController by handing each
' call to shared global helpers: web retrieval, the user list, speech and listen state, POP mail
' accessors, outgoing email, script launching, device on/off checks and registration status. The
' two synchronous URL fetches start a helper object and then poll it every 10 ms while pumping the
' message loop, until the helper reports completion. Device checks look up DeviceListSync with the
' key "K" plus the reference number and read HSdevValue. The voice-command properties read and
' write fields on gLegacyVR, while per-host recognition records come from clsSpeech.colLastVR.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Newtonsoft.Json
Imports Scheduler
Imports HomeSeer.PluginSdk
Imports HomeSeerAPI
Imports SyvoNia

Namespace Scheduler
    Partial Public Class hsapplication
        Inherits HSCF.Communication.ScsServices.Service.ScsService
        Implements IHsController, IHSApplication

        Public Function GetPlugLinks() As String Implements IHSApplication.GetPlugLinks

            GetPlugLinks = Web_UI_Util.PlugLinks

        End Function

        Public Function GetScriptPath() As String Implements IHSApplication.GetScriptPath

            GetScriptPath = gLastScriptPath

        End Function

        ''' <summary>
        ''' Uses the current thread's name as the event source and returns it as " Source: name",
        ''' with a leading space, so it can be added straight to log text as GetUsers does. An
        ''' unnamed thread adds nothing when the result is concatenated.
        ''' </summary>
        Private Function GetSource() As String Implements IHSApplication.GetSource

            GetSource = ""
            ' returns name of event source, if any
            GetSource = Thread.CurrentThread.Name
            If GetSource <> "" Then GetSource = " Source: " & GetSource

        End Function

        ''' <summary>
        ''' Copies the arguments into a GetURLHelper, starts it, and then blocks the caller until
        ''' h.Done becomes True. DoEvents keeps window messages flowing during the wait, and the 10
        ''' ms sleep stops the loop from spinning at full speed.
        ''' </summary>
        Public Function GetURL(host_str As String, page As String, strip_tags As Boolean, port As Integer, Optional UTF8 As Boolean = False) As String Implements IHSApplication.GetURL

            Dim h As New GetURLHelper
            h.host_str = host_str
            h.page = page
            h.strip_tags = strip_tags
            h.port = port
            h.UTF8 = UTF8
            h.GetURL()
            Do
                SyvoNia.Global_Utils.Application.DoEvents()
                Thread.Sleep(10)
            Loop Until h.Done = True
            GetURL = h.rval
            h = Nothing

        End Function

        ''' <summary>
        ''' ElapsedTime is cleared first, so the early error return leaves it empty. A null or empty
        ''' Host gives an error string instead of an exception, and a Nothing WebPage is turned into
        ''' "" before it reaches the retrieval object.
        ''' </summary>
        Public Function GetURLEx(Host As String, WebPage As String, ByRef ElapsedTime As String,
                                 Optional Port As Integer = 80, Optional Strip_Tags As Boolean = False,
                                 Optional ByteArray As Boolean = False, Optional FileName As String = "") As Object _
            Implements IHSApplication.GetURLEx

            Dim wr As clsWebRetrieval

            ElapsedTime = ""

            If String.IsNullOrEmpty(Host) Then Return "Error, Host parameter is empty."

            If String.IsNullOrEmpty(WebPage) Then WebPage = ""

            wr = New clsWebRetrieval()
            wr.ByteArray = ByteArray
            wr.FileName = FileName
            wr.Host = Host
            wr.Port = Port
            wr.Strip_Tags = Strip_Tags
            wr.WebPage = WebPage

            wr.GetURL()

            ' Polls every 10 ms while pumping messages until wr.Finished is set. ElapsedTime and
            ' ReturnValue are read only after this point, so they come from the completed request.
            Do
                SyvoNia.Global_Utils.Application.DoEvents()
                Thread.Sleep(10)
            Loop While wr.Finished = False

            ElapsedTime = wr.ElapsedTime

            GetURLEx = wr.ReturnValue

        End Function

        Public Function GetURLIE(host As String, strip_tags As Boolean) As String Implements IHSApplication.GetURLIE
            Return GetURLIEReal(host, strip_tags)
        End Function

        Public Function GetURLImage(host_str As String, page As String, strip_tags As Boolean, port As Integer,
                                    Optional filename As String = "") As Object Implements IHSApplication.GetURLImage
            ' strip_tags is accepted but not forwarded. This overload passes True as the fourth
            ' argument, while GetURLImageEx passes False and also requires a non-empty filename.
            Return GetURLImageReal(host_str, page, port, True, filename)

        End Function

        Public Function GetURLImageEx(host_str As String, page As String, filename As String, Optional port As Integer = 80) _
            As String Implements IHSApplication.GetURLImageEx

            If String.IsNullOrEmpty(filename) Then
                Return "Error, you must provide a filename."
            End If
            Return GetURLImageReal(host_str, page, port, False, filename)

        End Function

        ''' <summary>
        ''' Returns "" with a warning logged when gUserListScriptAccess is off. Otherwise it builds
        ''' comma-separated "username|rights" pairs, adding a comma only once the string is
        ''' non-empty, so there is no leading or trailing comma. An empty UserList gives "".
        ''' </summary>
        Public Function GetUsers() As String Implements IHSApplication.GetUsers, IHsController.GetUsers

            Dim de As DictionaryEntry
            Dim u As Users

            GetUsers = ""
            If gUserListScriptAccess = False Then
                WriteMon("Warning", "Script or plugin is attempting to get user access list, access is disabled, call failed." & GetSource())
                Return ""
            End If

            For Each de In UserList
                u = de.Value
                If GetUsers <> "" Then GetUsers = GetUsers & ","
                GetUsers = GetUsers & u.username & "|" & u.Rights.ToString
            Next

        End Function

        Public Function GetVoiceName(Optional host As String = "") As String Implements IHSApplication.GetVoiceName

            GetVoiceName = gSpeech.GetVoiceName(host)

        End Function

        Public Function GetVolume(Optional host As String = "") As Integer Implements IHSApplication.GetVolume

            GetVolume = gSpeech.GetVolume(host)

        End Function

        ''' <summary>
        ''' Runs the named script with "hs_install" and the parameter as two quoted string
        ''' arguments. For example, scr_name "myscript.vb" and param "x" give the text
        ''' myscript.vb("hs_install","x"). A null or whitespace name returns an error string, and
        ''' any exception is logged and leaves the result as "".
        ''' </summary>
        Public Function InstallScript(scr_name As String, param As Object) As String Implements IHSApplication.InstallScript

            InstallScript = ""

            Try
                If scr_name Is Nothing Then Return "Error, invalid script name provided."

                If String.IsNullOrEmpty(scr_name.Trim) Then Return "Error, invalid script name provided."

                InstallScript = TriggerRunScript(scr_name & "(" & Chr(34) & "hs_install" & Chr(34) & "," & Chr(34) & param _
                                                 & Chr(34) & ")", True, 1, "", True, "", "", -1, "", Nothing, 0, True).ToString

            Catch ex As Exception
                WriteMon("Error", "In InstallScript: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

        End Function

        Public Function InterfaceVersion() As Integer Implements IHSApplication.InterfaceVersion

            InterfaceVersion = 4

        End Function

        Public Function IsLicensed() As Boolean Implements IHSApplication.IsLicensed, IHsController.IsLicensed

            ' Counts as licensed for both full_reg and jo_reg, whereas IsRegistered below accepts
            ' only full_reg, so IsRegistered being True implies IsLicensed is True.
            Select Case clsRegister.GetRegistrationStatus("valbedex", False, False, False, "")
                Case HomeSeerAPI.Enums.REGISTRATION_MODES.full_reg, HomeSeerAPI.Enums.REGISTRATION_MODES.jo_reg
                    IsLicensed = True
                Case Else
                    IsLicensed = False
            End Select

        End Function

        ''' <summary>
        ''' Only a value of exactly 0 counts as off. A reference below 1, a missing device or a
        ''' lookup exception also return True. This is not the inverse of IsON: for a value of 150,
        ''' or of -5, both IsOff and IsON return False.
        ''' </summary>
        Public Function IsOff(dvRef As Integer) As Boolean Implements IHSApplication.IsOff

            ' returns true if a devices value is 0 (off), for backward compatibility

            If dvRef < 1 Then Return True

            Dim dv As Classes.DeviceClass = Nothing

            Try
                dv = DeviceListSync("K" & dvRef.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv Is Nothing Then Return True

            If dv.HSdevValue = 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Defined as the negation of IsOnByName, so an empty name, an unknown device or a value
        ''' such as 150 all return True here, unlike IsOff, which returns False for 150.
        ''' </summary>
        Public Function IsOffByName(dev_name As String) As Boolean Implements IHSApplication.IsOffByName
            Return Not IsOnByName(dev_name)
        End Function

        Public Function IsON(dvRef As Integer) As Boolean Implements IHSApplication.IsON
            ' for backward compatibility
            If dvRef < 1 Then Return False

            Dim dv As Classes.DeviceClass = Nothing

            Try
                dv = DeviceListSync("K" & dvRef.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv Is Nothing Then Return False

            ' On means 1 through 100 or exactly 255. Any other non-zero value is neither on nor
            ' off by this test.
            If (dv.HSdevValue > 0) And ((dv.HSdevValue < 101) Or (dv.HSdevValue = 255)) Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Same on-range test as IsON but found by device name. Any exception during the lookup is
        ''' treated as not on.
        ''' </summary>
        Public Function IsOnByName(dev_name As String) As Boolean Implements IHSApplication.IsOnByName
            ' returns whether a device is "on" or not
            ' anything other than off 0 is on
            If StringIsNullOrEmpty(dev_name) Then Return False

            Dim dv As Classes.DeviceClass = Nothing

            Try
                dv = GetDeviceRefUsingName(dev_name)
                If dv Is Nothing Then Return False

                If (dv.HSdevValue > 0) And ((dv.HSdevValue < 101) Or (dv.HSdevValue = 255)) Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                Return False
            End Try

        End Function

        Public Function IsRegistered() As Boolean Implements IHSApplication.IsRegistered, IHsController.IsRegistered

            Select Case clsRegister.GetRegistrationStatus("valbedex", False, False, False, "")
                Case HomeSeerAPI.Enums.REGISTRATION_MODES.full_reg
                    Return True
                Case Else
                    Return False
            End Select

        End Function

        ''' <summary>
        ''' A null or whitespace-only name returns False without calling CheckScriptRunning.
        ''' </summary>
        Public Function IsScriptRunning(scr As String) As Boolean Implements IHSApplication.IsScriptRunning

            If scr Is Nothing Then Return False
            If String.IsNullOrEmpty(scr.Trim) Then Return False

            Return CheckScriptRunning(scr)

        End Function

        Public Function IsSpeakerBusy(Optional host As String = "") As Boolean Implements IHSApplication.IsSpeakerBusy

            IsSpeakerBusy = gSpeech.IsBusy(host)

        End Function

        ''' <summary>
        ''' Activates the window with the given title first, so the keystrokes go to it. An empty k
        ''' still performs that activation before exiting. SendWait waits until the keys are
        ''' processed and Send does not. Any failure, including a title that cannot be activated, is
        ''' logged.
        ''' </summary>
        Public Sub Keys(k As String, title As String, waitf As Boolean) Implements IHSApplication.Keys

            On Error GoTo err

            If title <> "" Then AppActivate(title)
            If k = "" Then Exit Sub
            If waitf = True Then
                System.Windows.Forms.SendKeys.SendWait(k)
            Else
                System.Windows.Forms.SendKeys.Send(k)
            End If

            Exit Sub
err:

            WriteMon("Error in Keys", Err.Description)

        End Sub

        Public ReadOnly Property LastCommandSelected As String Implements IHSApplication.LastCommandSelected
            Get
                On Error Resume Next
                LastCommandSelected = gLegacyVR.gLastCommandSelected
            End Get
        End Property

        Public Property LastVoiceCommand As String Implements IHSApplication.LastVoiceCommand
            Get
                LastVoiceCommand = gLegacyVR.gLastVoiceCommand
            End Get
            Set(Value As String)
                gLegacyVR.gLastVoiceCommand = Value
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes the same gLegacyVR field as LastVoiceCommand, so setting either
        ''' property changes what both return.
        ''' </summary>
        Public Property LastVoiceCommandPhone As String Implements IHSApplication.LastVoiceCommandPhone
            Get

                LastVoiceCommandPhone = gLegacyVR.gLastVoiceCommand
            End Get
            Set(Value As String)
                gLegacyVR.gLastVoiceCommand = Value
            End Set
        End Property

        Public Property LastVoiceCommandHost As String Implements IHSApplication.LastVoiceCommandHost
            Get
                Return gLegacyVR.gLastVoiceCommandHost
            End Get
            Set(value As String)
                gLegacyVR.gLastVoiceCommandHost = value
            End Set
        End Property

        Public Property LastVoiceCommandInstance As String Implements IHSApplication.LastVoiceCommandInstance
            Get
                Return gLegacyVR.gLastVoiceCommandInstance
            End Get
            Set(value As String)
                gLegacyVR.gLastVoiceCommandInstance = value
            End Set
        End Property

        Public Property LastVoiceCommandRaw As String Implements IHSApplication.LastVoiceCommandRaw
            Get
                Return gLegacyVR.gLastVoiceCommandOriginal
            End Get
            Set(value As String)
                gLegacyVR.gLastVoiceCommandOriginal = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the lookup key from trimmed, uppercased host and instance joined by a colon, so "
        ''' pc1 " and "a" become "PC1:A". A null argument or any exception during the lookup gives
        ''' Nothing.
        ''' </summary>
        Public Function GetLastVRInfo(host As String, instance As String) As clsLastVR
            Dim key As String
            Dim lvr As clsLastVR = Nothing

            If host Is Nothing Then Return Nothing
            If instance Is Nothing Then Return Nothing

            key = host.Trim.ToUpper & ":" & instance.Trim.ToUpper
            Try
                lvr = clsSpeech.colLastVR.Item(key)
            Catch ex As Exception
                Return Nothing
            End Try

            Return lvr

        End Function

        ''' <summary>
        ''' Returns Nothing rather than an empty array when the collection is absent or empty.
        ''' Otherwise it copies the entries in index order and skips any that are Nothing.
        ''' </summary>
        Public Function GetLastVRCollection() As clsLastVR() Implements IHSApplication.GetLastVRCollection

            If clsSpeech.colLastVR Is Nothing Then Return Nothing
            If clsSpeech.colLastVR.Count < 1 Then Return Nothing

            Dim lst As New List(Of clsLastVR)
            Dim lvr As clsLastVR = Nothing

            For i As Integer = 0 To clsSpeech.colLastVR.Count - 1

                lvr = clsSpeech.colLastVR.GetByIndex(i)
                If lvr IsNot Nothing Then lst.Add(lvr)

            Next

            Return lst.ToArray

        End Function

        ''' <summary>
        ''' Maps -1 to BelowNormal, 0 to Normal and 1 to AboveNormal. Any other value also runs at
        ''' BelowNormal. Because of On Error Resume Next, a failing LaunchApp leaves the result at
        ''' its default of 0.
        ''' </summary>
        Public Function Launch(Name As String, params As String, direc As String, LaunchPri As Integer) As Integer Implements IHSApplication.Launch

            On Error Resume Next
            Select Case LaunchPri
                Case -1
                    Launch = LaunchApp(Name, params, direc, ProcessPriorityClass.BelowNormal)
                Case 0
                    Launch = LaunchApp(Name, params, direc, ProcessPriorityClass.Normal)
                Case 1
                    Launch = LaunchApp(Name, params, direc, ProcessPriorityClass.AboveNormal)
                Case Else
                    Launch = LaunchApp(Name, params, direc, ProcessPriorityClass.BelowNormal)
            End Select

        End Function

        ''' <summary>
        ''' If reading the culture throws, the exception is swallowed and the function returns 0.
        ''' </summary>
        Public Function LCID() As Integer Implements IHSApplication.LCID

            Try
                LCID = Thread.CurrentThread.CurrentCulture.LCID
            Catch ex As Exception
            End Try

        End Function

        ''' <summary>
        ''' True sets speech listen mode 2 and False sets mode 1. Any error is ignored.
        ''' </summary>
        Public Sub ListenForCommands(action As Boolean, host As String) Implements IHSApplication.ListenForCommands

            On Error Resume Next
            If action Then
                gSpeech.SetListenMode(2, host)
            Else
                gSpeech.SetListenMode(1, host)
            End If

        End Sub

        ''' <summary>
        ''' Translates the speech object's modes into this interface's numbering: 0 becomes 1, 1
        ''' becomes 3 and 2 stays 2. Any other value falls out of the Select and returns 0.
        ''' </summary>
        Public Function ListenMode(host As String) As Integer Implements IHSApplication.ListenMode
            Select Case gSpeech.GetListenMode(host)
                Case 0
                    Return 1
                Case 1
                    Return 3
                Case 2
                    Return 2
            End Select
        End Function

        ''' <summary>
        ''' The mail accessors below pass the index straight to gPOPMail without checking it. Its
        ''' range and base are whatever gPOPMail uses.
        ''' </summary>
        Public Function MailDate(index As Integer) As String Implements IHSApplication.MailDate
            Return gPOPMail.GetMessageDate(index)
        End Function

        ''' <summary>
        ''' The Short index is widened to Integer, so only message indexes up to 32767 can be
        ''' deleted through this call.
        ''' </summary>
        Public Sub MailDelete(index As Short) Implements IHSApplication.MailDelete
            gPOPMail.MessageDelete(CInt(index))
        End Sub

        Public Function MailFrom(index As Integer) As String Implements IHSApplication.MailFrom
            Return gPOPMail.GetMessageFrom(index)
        End Function

        Public Function MailFromDisplay(index As Integer) As String Implements IHSApplication.MailFromDisplay
            Return gPOPMail.GetMessageFromDisplay(index)
        End Function

        Public Function MailMsgCount() As Integer Implements IHSApplication.MailMsgCount
            Return gPOPMail.GetMessageCount()
        End Function

        Public Function MailSubject(index As Integer) As String Implements IHSApplication.MailSubject
            Return gPOPMail.GetmessageSubject(index)
        End Function

        Public Function MailText(index As Integer) As String Implements IHSApplication.MailText
            Return gPOPMail.GetMessageText(index)
        End Function

        Public Function MailTo(index As Integer) As String Implements IHSApplication.MailTo
            Return gPOPMail.GetMessageTo(index)
        End Function

        Public Function MailToDisplay(index As Integer) As String Implements IHSApplication.MailToDisplay
            Return gPOPMail.GetMessageToDisplay(index)
        End Function

        Public Function MailTrigger() As Integer Implements IHSApplication.MailTrigger
            Return gMailTrigger
        End Function

        Public Sub SendEmail(mto As String, mfrom As String, mCC As String, mBCC As String, msubject As String, message As String,
                             attach As String) Implements IHSApplication.SendEmail
            ' aq takes its arguments in a different order from this method (to, from, subject,
            ' message, CC, BCC, attach), so the CC and BCC values are moved after the message
            ' here.
            gSendEmail.aq(mto, mfrom, msubject, message, mCC, mBCC, attach)
        End Sub

        ''' <summary>
        ''' An empty, Nothing or "*" host means the local media file, held in gMEDIAFilename. Any
        ''' other host is queried through the remote speech object.
        ''' </summary>
        Public Property MEDIAFilename(Optional Host As String = "") As String
            Get
                If Host Is Nothing Then Host = ""
                If Host <> "" And Host <> "*" Then
                    Return gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIAFILE, "", Host)
                Else
                    Return gMEDIAFilename
                End If
            End Get
            Set(Value As String)
                ' A Nothing value is ignored. Otherwise MEDIASPECIFIC is sent for every host,
                ' including the local one, but gMEDIAFilename is updated only when the host is
                ' empty, Nothing or "*".
                If Value IsNot Nothing Then
                    gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIASPECIFIC, Value, Host)
                    If Not (Host <> "" And Host <> "*") Then gMEDIAFilename = Value

                End If

            End Set
        End Property

    End Class
End Namespace
