Imports System
Imports System.IO
Imports Scheduler
Imports HomeSeerAPI
Imports System.Net
Imports System.Text
Imports System.Collections.Generic
Imports System.Threading
Imports System.Math

Class ToggleDeviceSample

    ''' <summary>
    ''' Parms is the device name. The label of the control with use 2 is compared with the status
    ''' text, ignoring case and outer spaces. If they match, the use-1 control is sent; otherwise
    ''' the use-2 control is sent, so each run flips between the two.
    ''' </summary>
    Public Sub Main(Parms As String)
        ' This is an example of a VB.NET script which toggles a device type on/off
        Dim sDeviceName As String = Parms.ToString

        ' Get a CAPIControl for Off Action
        Dim captrlAction As CAPI.CAPIControl = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(sDeviceName), 2)
        ' A device with no use-2 control is logged and left unchanged.
        If IsNothing(captrlAction) Then
            hs.WriteLog("ToggleDevice", "ControlUse not define for device: " & sDeviceName)
            Exit Sub
        End If

        ' Get the Action Label
        Dim sActionNeeded As String = captrlAction.Label
        ' What is the device status
        Dim sDeviceStatus As String = hs.CAPIGetStatus(hs.GetDeviceRefByName(sDeviceName)).Status

        Dim captrlDevHandler As CAPI.CAPIControl
        Dim ccResponseStatus As CAPI.CAPIControlResponse
        If sActionNeeded.ToUpper.Trim = sDeviceStatus.ToUpper.Trim Then
            ' We need to take the device to the OPPOSITE state
            ' Get a CAPIControl for ON (not OFF) use 
            captrlDevHandler = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(sDeviceName), 1)
            ccResponseStatus = hs.CAPIControlHandler(captrlDevHandler)
            If ccResponseStatus <> CAPI.CAPIControlResponse.All_Success Then
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " & ccResponseStatus.ToString)
            End If
        Else
            ' We need to take the device to the Action State
            ccResponseStatus = hs.CAPIControlHandler(captrlAction)
            If ccResponseStatus <> CAPI.CAPIControlResponse.All_Success Then
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " & ccResponseStatus.ToString)
            End If
        End If
    End Sub
End Class

Class ScriptWithEmbeddedClassDefinition
    Sub Main(Parmsparms As String)
        ' This is an example of a VB.NET script which embeds a class definition within the script
        Dim TestCls As TestClass = New TestClass("Hello World", hs)
        TestCls.Logit()
    End Sub

    Class TestClass
        Dim _LogMessage As String
        Dim _hs As IHSApplication

        ''' <summary>
        ''' hs is passed in and kept in _hs so that Logit can write to the log from the nested
        ''' class.
        ''' </summary>
        Sub New(ByVal LogMessage As String, ByVal hs As IHSApplication)
            _LogMessage = LogMessage
            _hs = hs
        End Sub

        Sub Logit()
            _hs.WriteLog("Logit", _LogMessage)
        End Sub
    End Class
End Class

Class NonHsParmsSample
    Sub Main(parms() As Object)
        ' This is an example of a VB.NET script which accepts a non-string input
        ' Parameter list type and also accepts an array.
        ' If you pass in an array of N objects, you must run the script with Trigger #3, type 8.
        ' In that dialog box, you will need to enter object 1, 2, ....N types.
        ' The constant numbers that apply to a dialog response are in APIParams.ConditionTypes
        ' Username/Password types (8 AND 9) are NOT allowed.
        '
        ' If you wish no parameter, run with type 6.
        '
        ' See the help file for the SyvoNia.RunScriptFunc entry for more info.
        If parms IsNot Nothing AndAlso parms.Length > 0 Then
            ' Each element is logged by its index. An element that is Nothing throws at ToString.
            For i As Integer = 0 To parms.Length - 1
                hs.WriteLog("SampleScript", "Parameter" & i.ToString & "=" & parms(i).ToString) ' Log the parameter e.g. Example Parameter
            Next
        Else
            hs.WriteLog("SampleScript", "No Parameters Found")
        End If
    End Sub
End Class

Public Class TwoMethods
    'This VB.NET script demonstrates the ability to call different methods
    'from the same class by passing the MethodName parameter.  This ensures
    'that the main Sub is called first (up to 8 methods can be called regardless
    'of what alias the script is called as.  In this script we will pass the
    ' device name that we will eventually toggle on/off.

    Public Sub ToggleFrontPorch(Parms As String)
        ' This method will toggle the device "Outside Front Porch" on/off.
        Call ToggleDevice("Outside Front Porch")
    End Sub

    Public Sub ToggleBackPorch(Parms As String)
        ' This method will toggle the device "Outside Side Porch" on/off.
        Call ToggleDevice("Outside Side Porch")
    End Sub

    ''' <summary>
    ''' Same toggle rule as ToggleDeviceSample.Main.
    ''' </summary>
    Private Sub ToggleDevice(Parms As String)
        ' This is an example of a VB.NET script which toggles a device type on/off
        Dim sDeviceName As String = Parms.ToString

        ' Get a CAPIControl for Off Action
        Dim captrlAction As CAPI.CAPIControl = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(sDeviceName), 2)
        If IsNothing(captrlAction) Then
            hs.WriteLog("ToggleDevice", "ControlUse not defined for device: " & sDeviceName)
            Exit Sub
        End If

        ' Get the Action Label
        Dim sActionNeeded As String = captrlAction.Label

        ' What is the device status
        Dim sDeviceStatus As String = hs.CAPIGetStatus(hs.GetDeviceRefByName(sDeviceName)).Status

        Dim captrlDevHandler As CAPI.CAPIControl
        Dim ccResponseStatus As CAPI.CAPIControlResponse
        If sActionNeeded.ToUpper.Trim = sDeviceStatus.ToUpper.Trim Then
            ' We need to take the device to the OPPOSITE state
            ' Get a CAPIControl for ON (not OFF) use 
            captrlDevHandler = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(sDeviceName), 1)
            ccResponseStatus = hs.CAPIControlHandler(captrlDevHandler)
            If ccResponseStatus <> CAPI.CAPIControlResponse.All_Success Then
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " & ccResponseStatus.ToString)
            End If
        Else
            ' We need to take the device to the Action State
            ccResponseStatus = hs.CAPIControlHandler(captrlAction)
            If ccResponseStatus <> CAPI.CAPIControlResponse.All_Success Then
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " & ccResponseStatus.ToString)
            End If
        End If
    End Sub
End Class


Class GetCallerId
    Sub Main(ByVal Parms As Object)
        Dim PBXParms() As String
        PBXParms = Parms.ToString.Split(Convert.ToChar("|"))
        ' Only the part before the first "|" is used as the number. Without a "|", the whole
        ' string is used.
        hs.WriteLog("CallerId Test", "P=" & PBXParms(0).ToString & "  N=" & GetFromOpenCNAM(PBXParms(0)))
    End Sub

    Public Function GetFromOpenCNAM(PhoneNumber As String) As String
        ' Only exactly 10 characters are sent to the web. Other lengths return an empty name
        ' without a request.
        If PhoneNumber.Length <> 10 Then
            hs.WriteLog("GetFromOpenCNAM", "Supplied parameter not 10 digits exactly: " & PhoneNumber)
            Return ""
        End If
        ' The lookup is tried first without credentials and only repeated with them when that
        ' returns an empty string. A miss therefore costs two requests, each up to the one-second
        ' timeout.
        Dim szName As String = SendOpenCNAM(PhoneNumber, False)
        If szName = "" Then
            szName = SendOpenCNAM(PhoneNumber, True)
        End If
        Return szName
    End Function
    Public Function SendOpenCNAM(sPhoneNumber As String, UseAuthentication As Boolean) As String
        Dim strContent As String = ""
        Dim req As HttpWebRequest
        Dim res As HttpWebResponse
        Dim iWebResponse As Integer
        Dim sWebCall As String
        Const accountSID As String = "YOUR_OPENCNAM_ACCOUNT_SID"
        Const authToken As String = "YOUR_OPENCNAM_AUTH_TOKEN"
        Dim v3 As String = " https://api.opencnam.com/v2/phone/"
        Dim sAuthentication As String = "?" & "account_sid=" & accountSID & "&" & "auth_token=" & authToken
        sWebCall = v3 & sPhoneNumber
        If UseAuthentication Then sWebCall = sWebCall & sAuthentication

        '====================================================================================
        'We will send a request for OnNetCount: OpenCNAM      http://www.opencnam.com
        '====================================================================================
        Try
            req = WebRequest.Create(sWebCall)
            req.ContentType = "text/html"
            req.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.2; WOW64; Trident/6.0)"
            req.Method = "GET"
            ' With a one-second limit, a slow caller-ID service gives an empty name instead of
            ' holding up the ring handling.
            req.Timeout = 1000  'Shouldn't take that long.  If OnNet do not respond quickly, let call proceed
            req.AllowAutoRedirect = True
            res = req.GetResponse() 'Send Request and wait for response
            iWebResponse = res.StatusCode
            'To interpret the responses look at: https://www.opencnam.com/docs#response-codes
            If iWebResponse = HttpStatusCode.OK Then
                strContent = New StreamReader(res.GetResponseStream()).ReadToEnd()
            Else
                res.Close()
                Return ""
            End If
            res.Close()
            '====================================================================================
            'If the web call fails, consider the call screened and proceed to Voicemail
            '====================================================================================
        Catch ex As WebException
            ' The HTTP status is taken from the text of the exception message, e.g. "(404)". A 404
            ' means no listing for the number and is not logged.
            If ex.Message.Contains("(404)") Then
                Return "" 'Pass No Name
            ElseIf ex.Message.Contains("(401)") Then
                ' The logged URL leaves out the query string, so the account values never reach
                ' the log.
                hs.WriteLog("SendOpenCNAM", "Authorization Failed, URL: " & v3 & sPhoneNumber)
                Return "" 'Pass No Name
            ElseIf ex.Message.Contains("(400)") Then
                hs.WriteLog("SendOpenCNAM", "Invalid Phone Number, URL: " & v3 & sPhoneNumber)
                Return "" 'Pass No Name
            ElseIf ex.Message.Contains("(403)") Then
                hs.WriteLog("SendOpenCNAM", "Exceeded Request Limit, URL: " & v3 & sPhoneNumber)
                Return "" 'Pass No Name
            ElseIf ex.Message.Contains("(402)") Then
                hs.WriteLog("SendOpenCNAM", "Account is Deliquent, URL: " & v3 & sPhoneNumber)
                Return "" 'Pass No Name
            Else ' Some Other error
                hs.WriteLog("SendOpenCNAM", "HTTP Request Failed: " + ex.ToString)
                Return ""
            End If
        End Try
        ' Every failure path returns an empty string, which callers treat as no name.
        Return strContent
    End Function

End Class

Public Class PbxRecordReceived
    ''' <summary>
    ''' Set by GetFromLocalDb and overwritten with "From Web" in Main. A record that is neither CID
    ''' nor IN keeps whatever value the field already held.
    ''' </summary>
    Dim PhoneNumberType As String
    Dim DatabaseFile As String = "d:\files\maillist\MailList.db3"
    Dim LogDatabaseFile As String = "d:\files\Lantavan D Web Sites\PhoneCalls.db3"
    Sub Main(Parms As Object)
        ' This is an example of a VB.NET script which Detects a caller ID and plays the recorded name
        ' when the phone rings.

        Dim PbxDeviceName As String = "tenHsPanPbx01"   ' Enter appropriate device name here
        '  Get PBX Device from Homeseer
        Dim DeviceRef As Integer = hs.GetDeviceRef(PbxDeviceName)
        If DeviceRef < 1 Then
            hs.WriteLog("PbxRecordReceived", "Device " & PbxDeviceName & " Not Found")
            Exit Sub
        End If
        ' Get string from PBX device
        Dim sPbxString As String = hs.DeviceString(DeviceRef).Trim
        ' Anything under 5 characters is rejected before it is split.
        If sPbxString.Length < 5 Then
            hs.WriteLog("PbxRecordReceived", "Invalid PBX Record: " & sPbxString)
            Exit Sub
        End If
        ' YES.  PBX Record Received.
        Dim PbxFields() As String = sPbxString.Split(Convert.ToChar(","))
        ' Exactly five comma-separated fields are required. Field 0 is the record kind, field 1
        ' the number and field 4 the duration.
        If PbxFields.Length <> 5 Then '  Number,Name,Time,Duration
            hs.WriteLog("PbxRecordReceived", "Invalid PBX Record: " & sPbxString)
            Exit Sub
        End If
        ' Now for the actual script
        Dim szCallerName As String = ""
        Dim sCallRecord As String
        If PbxFields(0).Trim.ToUpper = "CID" Or PbxFields(0).Trim.ToUpper = "IN" Then
            ' This is an Incoming Call Record
            sCallRecord = PbxFields(1).Trim
            ' Reformat to include area code
            If sCallRecord.Length = 7 Then
                ' A 7-digit local number gets a fixed area code, e.g. "5551234" becomes
                ' "3145551234". It is then 10 long, so the next check leaves it alone.
                sCallRecord = "314" & sCallRecord
            End If
            If sCallRecord.Length = 11 Then
                ' An 11-digit number drops its first character, e.g. "13145551234" becomes
                ' "3145551234".
                sCallRecord = sCallRecord.Substring(1, 10)
            End If
            szCallerName = GetFromLocalDb(sCallRecord)
            ' A name shorter than 3 characters counts as not found, so the web is asked. The type
            ' becomes "From Web" even when the web also returns nothing.
            If szCallerName.Length < 3 Then ' Name not contained in internal database
                ' Next see if we can get the name from OpenCNAM
                szCallerName = GetFromOpenCNAM(sCallRecord)
                PhoneNumberType = "From Web"
            Else
            End If
        End If

        ' A CID record arrives while the phone rings: speech, tablet and a log row typed "Call".
        ' An IN record arrives after hang-up: a log row with the looked-up type and a missed-call
        ' push that quotes field 4 as seconds.
        Select Case PbxFields(0).Trim.ToUpper
            Case "CID" ' Actual Incoming Call Waiting
                ' Play Ring Tone Once
                hs.SpeakEx(38, "House Phone is Ringing")
                If szCallerName.Length > 1 Then _
                hs.RunScriptFunc("SendToTablet.vb", "Main", "SpeakCall From " & szCallerName, True, True)
                ' Send Tablet Message
                hs.RunScriptFunc("SendToTablet.vb", "Main", "PbxRecord" & FormatPhoneNumber(PbxFields(1)) & "  " & szCallerName, True, True)
                ' Add to Log File
                AddToLogDatabase(FormatPhoneNumber(PbxFields(1)), szCallerName, "Call")
            Case "IN"  ' Processed After Caller Hangs Up
                ' We no longer  Record caller name, just log it
                ' Add to Log File
                AddToLogDatabase(FormatPhoneNumber(PbxFields(1)), szCallerName, PhoneNumberType)
                ' Send Missed Call Messages
                hs.RunScriptFunc("PushIt.vb", "Main", "Alex|Home Phone Call|" & FormatPhoneNumber(PbxFields(1)) & "  " & szCallerName _
                                 & "  " & PbxFields(4) & " seconds.  #6*100", True, True)
        End Select
    End Sub

    Private Sub AddToLogDatabase(pPhoneNumber As String, pCallerName As String, pCallerType As String)
        '  Just Add every call to the Database
        '  Add everything to Called DB
        ' Open a connection 
        Dim sql As New StringBuilder
        Dim cnn As SQLite.SQLiteConnection
        Dim command As SQLite.SQLiteCommand
        cnn = New SQLite.SQLiteConnection()
        cnn.ConnectionString = "data source=""" & LogDatabaseFile & """"
        Try
            cnn.Open()
            command = New SQLite.SQLiteCommand("PRAGMA legacy_file_format = OFF", cnn)
            command.ExecuteNonQuery()
            command.Dispose()
            ' Create Index If Needed (by Time)
            sql.Clear()
            ' The table and index are created on every call if missing, so an empty or new file works
            ' on first use.
            sql = sql.Append("CREATE TABLE IF NOT EXISTS PhoneLog (")
            sql = sql.Append("DateTime Text,Number Text,Name Text,Type Text)")
            command = New SQLite.SQLiteCommand(sql.ToString, cnn)
            command.ExecuteNonQuery()
            command.Dispose()
            sql.Clear()
            ' DateTime is 14-digit yyyyMMddHHmmss text, so sorting on the string gives time order.
            sql = sql.Append("CREATE INDEX IF NOT EXISTS NumberIndex ON PhoneLog (DateTime DESC)")
            command = New SQLite.SQLiteCommand(sql.ToString, cnn)
            command.ExecuteNonQuery()
            command.Dispose()
            sql.Clear()
            sql = sql.Append("INSERT INTO PhoneLog (DateTime,Number,Name,Type) VALUES (")
            ' Only the timestamp is written into the SQL text. Number, name and type are bound as
            ' parameters, so quotes in a caller name cannot break the statement.
            sql = sql.Append("'" & Format(Now(), "yyyyMMddHHmmss") & "'")
            sql = sql.Append(",@Number")
            sql = sql.Append(",@Name")
            sql = sql.Append(",@Type)")
            command = New SQLite.SQLiteCommand(sql.ToString, cnn)
            command.Parameters.AddWithValue("@Number", pPhoneNumber)
            command.Parameters.AddWithValue("@Name", pCallerName)
            command.Parameters.AddWithValue("@Type", pCallerType)
            command.ExecuteNonQuery()
        Finally
            If command IsNot Nothing Then command.Dispose()
            cnn.Close()
        End Try

    End Sub
    Public Function GetFromLocalDb(pPhoneNumber As String) As String
        Dim sPhoneNumber As String = pPhoneNumber
        '****************************************************************************************
        'Else if call is not a spam call and it's not screened out, we need to check our database
        '****************************************************************************************
        Dim command As SQLite.SQLiteCommand
        Dim connection As New SQLite.SQLiteConnection
        connection.ConnectionString = "data source=""" & DatabaseFile & """"
        connection.Open()
        Dim reader As SQLite.SQLiteDataReader
        Dim sql As String
        Dim sCallerId As String
        Try
            ' First Scan the phone numbers table from the database
            sql = "SELECT * FROM PhoneNumbers WHERE Number=@Number"
            command = New SQLite.SQLiteCommand(sql, connection)
            Dim lNumber As Long
            ' An all-digit number is bound as Long so it matches a numeric Number column. Anything
            ' else is compared as text.
            If Long.TryParse(sPhoneNumber, lNumber) Then
                command.Parameters.AddWithValue("@Number", lNumber)
            Else
                command.Parameters.AddWithValue("@Number", sPhoneNumber)
            End If
            reader = command.ExecuteReader()
            ' Next compare the phone number with the number in the database
            If reader.Read Then
                sCallerId = reader("Name").ToString
                PhoneNumberType = reader("Type").ToString
                sql = sql
            Else
                sCallerId = ""
                ' A miss leaves the name empty, so Main always goes on to the web lookup.
                PhoneNumberType = "   "
                sql = sql
            End If
        Finally
            If reader IsNot Nothing Then reader.Close()
            If command IsNot Nothing Then command.Dispose()
            connection.Close()
        End Try
        hs.WriteLog("PbxRecordRcvd", "Result from DB: " & sCallerId)
        Return sCallerId
    End Function
    Public Function GetFromOpenCNAM(PhoneNumber As String) As String
        If PhoneNumber.Length <> 10 Then
            hs.WriteLog("GetFromOpenCNAM", "Supplied parameter not 10 digits exactly: " & PhoneNumber)
            Return ""
        End If
        ' This version sends credentials on the first and only request.
        Return SendOpenCNAM(PhoneNumber)
    End Function
    Public Function SendOpenCNAM(sPhoneNumber As String) As String
        Dim strContent As String = ""
        Dim req As HttpWebRequest
        Dim res As HttpWebResponse
        Dim iWebResponse As Integer
        Dim sWebCall As String
        Const accountSID As String = "YOUR_OPENCNAM_ACCOUNT_SID"
        Const authToken As String = "YOUR_OPENCNAM_AUTH_TOKEN"
        Dim v3 As String = " https://api.opencnam.com/v3/phone/"
        Dim sAuthentication As String = "?" & "account_sid=" & accountSID & "&" & "auth_token=" & authToken
        sWebCall = v3 & sPhoneNumber
        sWebCall = sWebCall & sAuthentication

        '====================================================================================
        'We will send a request for OnNetCount: OpenCNAM      http://www.opencnam.com
        '====================================================================================
        Try
            req = WebRequest.Create(sWebCall)
            req.ContentType = "text/html"
            req.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.2; WOW64; Trident/6.0)"
            req.Method = "GET"
            req.Timeout = 1000  'Shouldn't take that long.  If OnNet do not respond quickly, let call proceed
            req.AllowAutoRedirect = True
            res = req.GetResponse() 'Send Request and wait for response
            iWebResponse = res.StatusCode
            'To interpret the responses look at: https://www.opencnam.com/docs#response-codes
            If iWebResponse = HttpStatusCode.OK Then
                strContent = New StreamReader(res.GetResponseStream()).ReadToEnd()
                hs.WriteLog("SendOpenCNAM", "Web Returned: " & strContent)
            Else
                res.Close()
                Return ""
            End If
            res.Close()
            '====================================================================================
            'If the web call fails, consider the call screened and proceed to Voicemail
            '====================================================================================
        Catch ex As WebException
            If ex.Message.Contains("(404)") Then
                Return "" 'Pass No Name
            ElseIf ex.Message.Contains("(401)") Then
                hs.WriteLog("SendOpenCNAM", "Authorization Failed, URL: " & v3 & sPhoneNumber)
                Return "" 'Pass No Name
            ElseIf ex.Message.Contains("(400)") Then
                hs.WriteLog("SendOpenCNAM", "Invalid Phone Number, URL: " & v3 & sPhoneNumber)
                Return "" 'Pass No Name
            ElseIf ex.Message.Contains("(403)") Then
                hs.WriteLog("SendOpenCNAM", "Exceeded Request Limit, URL: " & v3 & sPhoneNumber)
                Return "" 'Pass No Name
            ElseIf ex.Message.Contains("(402)") Then
                hs.WriteLog("SendOpenCNAM", "Account is Deliquent, URL: " & v3 & sPhoneNumber)
                Return "" 'Pass No Name
            Else ' Some Other error
                hs.WriteLog("SendOpenCNAM", "HTTP Request Failed: " + ex.ToString)
                Return ""
            End If
        End Try
        Return strContent
    End Function
    Private Function FormatPhoneNumber(PhoneString As String) As String
        Dim Phone As String
        Dim LeadingDigit As String
        ' PhoneString must hold at least one character, since Substring(0, 1) throws on an empty
        ' string. A leading 0 or 1 is split off and shown as a prefix, e.g. "13145551234" gives
        ' "1.314.555.1234".
        If PhoneString.Substring(0, 1) = "0" Or PhoneString.Substring(0, 1) = "1" Then
            Phone = PhoneString.Substring(1)
            LeadingDigit = PhoneString.Substring(0, 1) & "."
        Else
            Phone = PhoneString
            LeadingDigit = ""
        End If

        ' The cut ends just before the asterisk.
        Dim iAsterick As Integer = Phone.IndexOf("*")
        If iAsterick >= 0 Then
            Phone = Phone.Substring(0, iAsterick)
        End If
        ' Digits are grouped by length, e.g. 10 "3145551234" gives "314.555.1234" and 7 "5551234"
        ' gives "555.1234". With 8 or 9 digits only the first seven are kept, and with more than
        ' 10 only the first ten, each followed by a space.
        Select Case Phone.Length
            Case 10
                FormatPhoneNumber = LeadingDigit & Phone.Substring(0, 3) & "." _
                    & Phone.Substring(3, 3) _
                    & "." & Phone.Substring(6, 4)
            Case 7
                FormatPhoneNumber = LeadingDigit & Phone.Substring(0, 3) & "." _
                    & Phone.Substring(3, 4)
            Case 8, 9
                FormatPhoneNumber = LeadingDigit & Phone.Substring(0, 3) & "." _
                    & Phone.Substring(3, 4) & " "
            Case Is > 10
                FormatPhoneNumber = LeadingDigit & Phone.Substring(0, 3) & "." _
                    & Phone.Substring(3, 3) _
                    & "." & Phone.Substring(6, 4) & " "
            ' Fewer than 5 digits gives two spaces and drops any leading digit. Lengths 5 and 6
            ' fall to Case Else, which puts the leading digit after the number.
            Case Is < 5
                FormatPhoneNumber = "  "
            Case Else
                FormatPhoneNumber = Phone & LeadingDigit
        End Select
    End Function
End Class

Class SendToTablet
    Sub Main(Parms As Object)
        '  Simple Script to Send Things to Tablet
        ' Parameter Line is Fixed Text for Tablet
        Dim sVerifyString As String = "https://autoremotejoaomgcd.appspot.com/sendmessage?" _
                                              & "key=YOUR_AUTOREMOTE_KEY" _
                                              & "&message="
        Dim sPushText As String = Parms.ToString
        hs.WriteLog("SendToTablet", sPushText)
        ' The text is escaped and appended after message=.
        Dim sRc As String = SendPush(sVerifyString & Uri.EscapeDataString(sPushText))
        ' Any reply other than exactly "OK" is logged along with the message.
        If sRc <> "OK" Then
            hs.WriteLog("SendToTablet", "Bad RC from SendPush: " & sRc)
            hs.WriteLog("SendToTablet", "Message: " & sPushText)
        End If
    End Sub

    ''' <summary>
    ''' Returns "OK" when a 200 body contains "OK", otherwise the body itself. A non-200 reply
    ''' returns "Grab Error", and an exception returns an empty string after logging.
    ''' </summary>
    Public Function SendPush(ByVal sURL As String) As String
        ' Notify Family of Event
        Dim strContent As String = ""
        Try
            Dim req As HttpWebRequest = WebRequest.Create(sURL)
            req.ContentType = "text/html"
            req.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.2; WOW64; Trident/6.0)"
            req.Method = "GET"
            req.Timeout = 10000  'Shouldn't take that long.  If OnNet do not respond quickly, let call proceed
            req.AllowAutoRedirect = True

            Dim res As HttpWebResponse = req.GetResponse
            If res.StatusCode = HttpStatusCode.OK Then
                strContent = New StreamReader(res.GetResponseStream).ReadToEnd()
                If strContent.Contains("OK") Then
                    strContent = "OK"
                End If
            Else 'We shouldn't get here
                res.Close()
                Return "Grab Error"
            End If
            res.Close()
        Catch ex As Exception
            hs.WriteLog("SendToTablet", "HTTP Request Failed: " + ex.ToString)
        End Try
        Return strContent
    End Function
End Class

Class NowNightTime
' Script to Perform Necessary Functions/Actions to Get House ready for Night Time
    Sub Main(Optional Parms As String = "")
        ' Leave parms in case we want to send something and then use a parameter
        Dim bIsXmasSeason As Boolean = hs.DeviceValueEx(hs.GetDeviceRefByName("Virtual Virtual IsXmas")) > 0
        Dim bIsHallowsEve As Boolean = hs.DeviceValueEx(hs.GetDeviceRefByName("Virtual Virtual IsHalloween")) > 0
        Dim bHouseIsOccupied As Boolean = hs.DeviceValueByName("Virtual Virtual HouseOccupied") > 0
        Dim bIsOvernightGuests As Boolean = hs.IsOnByName("Virtual Virtual Guests")

        Dim captrlLower As CAPI.CAPIControlResponse
        Dim Lwr As Integer = tenGlobalMethods.ten.GetFeatureRefByFullname(hs, "Outside Lower Deck East")

        ' NightTime Link is activated before any other light is adjusted.
        ControlDevice("NightTime Link", "Activate")

        ' Adjust Indoor Lights
        If Not bHouseIsOccupied Then
            ControlDevice("Kitchen Counter Puck Lights", "ON")
        Else
            If bIsXmasSeason Then hs.TriggerEvent("XmasIndoorON")
        End If
        If bIsOvernightGuests Then
            ControlDevice("J and J Bath Night Light", "On")
        End If
        ' Adjust Outdoor  Lights Nightlight Lights
        captrlLower = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Outside Lower Deck Link"), True, "Activate"))
        ' NightLights Determined
        If bIsOvernightGuests Then
            valbedex.SendControlForFeatureByValue(35, 0.0)
        End If
        If bIsXmasSeason Then
            ' Triggers are used to get around Phantom EIB light glitch
            ControlDevice("AllOutdoorXmasLightsLink", "Activate")
            hs.WaitSecs(2)
            ' Porch OFF is sent two seconds after the Christmas link, so it is the last command
            ' the porch gets in this branch.
            ControlDevice("Outside Front Porch", "OFF")
        End If
        ' This runs after the Christmas block, so when both flags are set the porch is switched
        ' off and the Halloween porch is switched on last.
        If bIsHallowsEve Then
            ControlDevice("Outside Front Porch", "OFF")
            ControlDevice("Halloween Front Porch", "ON")
        End If
    End Sub

    ''' <summary>
    ''' The control is looked up by its label, e.g. "ON" or "Activate". A missing device or label is
    ''' logged and nothing is sent.
    ''' </summary>
    Private Sub ControlDevice(DeviceName As String, DeviceAction As String)
        ' Control an HS device using a label value ("On", "Off", etc.)
        Dim cCapi As CAPI.CAPIControl
        Dim ccResponseStatus As CAPI.CAPIControlResponse
        Dim DeviceRef As Integer = hs.GetDeviceRefByName(DeviceName)
        ' Only a negative reference stops here.
        If DeviceRef < 0 Then
            hs.WriteLog("ControlDevice", "Error, Could Not Get Device Reference for:  " & DeviceName)
            Exit Sub
        End If
        cCapi = hs.CAPIGetSingleControl(DeviceRef, True, DeviceAction)
        If IsNothing(cCapi) Then
            hs.WriteLog("ControlDevice", "Error, Could Not Find Action: " & DeviceAction &
                        "     for Device: " & DeviceName)
            Exit Sub
        End If
        ccResponseStatus = hs.CAPIControlHandler(cCapi)
    End Sub
End Class
