' Keeps an in-memory table of product licenses, stores it as encrypted JSON in
' Config\licenses.bin, and talks to a registration server to register, upgrade or transfer
' licenses and to manage online accounts. Every lookup goes through GetLicense, which loads the
' table on first use through InitLicenses and RestoreLicenses, so callers do not need to
' initialise it. Replies from DoRegisterInternet and CreatePluginLicense go into SaveLicense or
' straight into the dictionary, and each change is followed by SaveLicenses, which rewrites the
' whole file. GetRegistrationStatus and DaysLeftOnTrial then read the stored registered flag,
' license ID and creation date to choose between registered, trial and unregistered. The shared
' state is the license dictionary plus the text fields LastErrorString and
' UserInfoRegistrationStatusText, which callers read after a call to learn the outcome.
Imports System.Reflection

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class clsRegister

#Region "Necessary for interface with HomeSeer API"

    ''' <summary>
    ''' Possible values for modes of HomeSeer
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum EXPIREMODE
        NONE = 1        ' ver 2 norm
        DEMO            ' ver 2 using a specified number of executions and/or days time as trial
        PERIODIC        ' ver 2 using a specified number of days
        SHAREWARE       ' ver 2 indefinte
        EXECUTIONCOUNT  ' ver 3 using a non-specific number of executions
    End Enum

    Private Enum USERNUMBER_OLD
        ALIAS_FILE_SUFFIX = 1
        LICENSE_TYPE = 2
        LICENSEID = 3
        BIT_FLAGS = 4
        SESSIONCODE = 5
    End Enum

    Private Enum USERNUMBER
        NOT_USED = 1
        REGISTERED_COMPUTER_ID = 2
        LICENSEID = 3
        BIT_FLAGS = 4
        SESSIONCODE = 5
    End Enum


    Private Enum USERSTRING
        AUTHOR = 2
        PASSWORD = 7
    End Enum

    Friend Enum license_type_values
        LIC_TYPE_PLUGIN_OR_HS = 0
        LIC_TYPE_SCRIPT = 1
    End Enum

    ''' <summary>
    ''' Used by HomeSeer to determine it's status
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum OperationStatusValue
        OPER_OK = 1
        OPER_FAIL
        OPER_BAD_LIC_FILE
        OPER_WRONG_LIC_FILE
    End Enum


#End Region

    ''' <summary>
    ''' Key of the main product license in allLicenses. Lookups lowercase the name, and this value
    ''' is already lowercase, so it matches the stored key directly.
    ''' </summary>
    Public Const HS_LIC_FILE = "valbedex"

    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    <Serializable()>
    Public Class license
        Public licenseName As String = ""
        Public dateCreated As Date = Now
        ''' <summary>
        ''' Stored as an integer; callers assign strings such as "00000" or a server ID, which VB
        ''' converts, so leading zeros are lost and non-numeric text throws.
        ''' </summary>
        Public licenseID As Integer
        Public licensePassword As String = ""
        Public registered As Boolean
        Public edition As editions = editions.HS4STANDARD
        Public productName As String = ""
        Public isUserInfoRegistered As Boolean

        Public plugid As String = ""
    End Class

    Shared LicFileLocObj As New Object
    ''' <summary>
    ''' Holds a user-facing message from the last registration call. DoRegisterInternet clears it at
    ''' the start, and it is then set by SaveLicense and by most outcomes of DoRegisterInternet.
    ''' </summary>
    Public Shared LastErrorString As String = ""

    ''' <summary>
    ''' Trial length used by both GetRegistrationStatus and DaysLeftOnTrial; the 60-day backdating
    ''' used elsewhere is longer than this, so a backdated record counts as expired.
    ''' </summary>
    Private Shared defautlTrialLengthDays As Integer = 30

    ''' <summary>
    ''' Table of all licenses keyed by lowercase license name. It stays Nothing until GetLicense
    ''' first calls InitLicenses, and RestoreLicenses replaces it wholesale.
    ''' </summary>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Private Shared allLicenses As Dictionary(Of String, license)


    <Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Private Shared seven_day_or_thirty_day_trial_just_started As Boolean

    ''' <summary> Writes licences to disk to Config/licenses.bin/ </summary>
    <Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Private Shared Sub SaveLicenses()
        ' Serializes the whole table, encrypts it with a key built from the concatenated s1 to s9
        ' parts, and overwrites the file each time; RestoreLicenses must use the same key to read
        ' it back.
        Try
            Dim json As String = ""
            SerializeObject(allLicenses, json)
            Dim EncData As String = CryptoAPI.EncryptData(json, s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")
            IO.File.WriteAllText(FixPath(gExePath & "\Config\licenses.bin"), EncData)
        Catch ex As Exception
            Try
                ' If the file cannot be written, the main license is backdated 60 days so that,
                ' with a 30-day trial, its trial reads as over in memory; any error from that step
                ' is swallowed too.
                GetLicense(HS_LIC_FILE).dateCreated = Date.Now.AddDays(-60) 'trial ended
            Catch
            End Try
        End Try
    End Sub

    ''' <summary> Reads licences from disk </summary>
    <Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Public Shared Sub RestoreLicenses()
        Dim cannotreadlicenses = False
        ' The table is replaced with an empty dictionary before reading, so any read, decrypt or
        ' parse failure discards the old in-memory entries, and the fallback below rebuilds the
        ' table.
        Try
            allLicenses = New Dictionary(Of String, license)
            Dim EncData As String = IO.File.ReadAllText(FixPath(gExePath & "\Config\licenses.bin"))
            Dim json As String = CryptoAPI.DecryptData(EncData, s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")
            DeSerializeObject(json, allLicenses)
        Catch ex As Exception
            cannotreadlicenses = True
        End Try
        If allLicenses Is Nothing Then
            cannotreadlicenses = True
        Else
            ' When the main entry is missing, a throwaway record is made here. Its licenseID is 0,
            ' so it takes the reset branch below, but it is not itself added to the table.
            Dim hslic = GetLicense(HS_LIC_FILE)
            If hslic Is Nothing Then hslic = New license
            ' IDs 55555 and 0 are both treated as placeholders: the record is reset to ID 0,
            ' Standard edition and a creation date 60 days back, then saved. GetRegistrationStatus
            ' reports ID 0 on the main license as unregistered, so this forces registration.
            If hslic.licenseID.ToString = "55555" Or hslic.licenseID = "0" Then
                hslic.dateCreated = Now.Subtract(New TimeSpan(60, 0, 0, 0, 0))
                hslic.licenseID = 0
                hslic.productName = "VALBEDEX STD"
                hslic.edition = editions.HS4STANDARD
                SaveLicenses()
            ElseIf hslic.licenseID.ToString = "0" Then
                'no problem
            End If
        End If
        ' Fallback when the file could not be read: the table is rebuilt with one unregistered
        ' main license, ID "00000" (stored as 0), dated 60 days back, and written out so the next
        ' start finds a readable file.
        If cannotreadlicenses = True Then
            allLicenses = New Dictionary(Of String, license)
            Dim l As New license
            l.licenseID = "00000"
            l.licenseName = HS_LIC_FILE
            l.productName = "VALBEDEX STD"
            l.edition = editions.HS4STANDARD
            l.licensePassword = ""
            l.registered = False
            l.dateCreated = Now.Subtract(New TimeSpan(60, 0, 0, 0, 0))
            ' Add can only fail on a duplicate key, which cannot happen in the fresh dictionary;
            ' the empty Catch just lets the save run.
            Try : allLicenses.Add(HS_LIC_FILE, l) : Catch : End Try
            SaveLicenses()
        End If
    End Sub

    ''' <summary> Initializes the Register System </summary>
    Public Shared Sub InitLicenses()

        ' Reads the server host that DoRegisterInternet puts into its URL from config, falling
        ' back to the built-in host. Any other value is logged so the override is visible.
        Global_Vars.regserver = GetConfigSetting("HomeSeer", "Settings", "regserver", "account.vendor.example")
        If regserver <> "account.vendor.example" Then
            WriteMon(CStr(3), "License registration server override is set to " & regserver, "", 0, "HomeSeer", 0, True)
        End If

        ' Loading runs after the server setting is read. This is also the path GetLicense takes
        ' when the table is still Nothing.
        RestoreLicenses()

    End Sub

    Enum lic_types
        ''' <summary>
        ''' These values match the Product_Type strings "28" and "29" that DoRegisterInternet reads
        ''' from the server reply.
        ''' </summary>
        NORMAL = 28
        TRIAL = 29
    End Enum

    <Serializable()>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Enum editions
        ''' <summary>
        ''' Several names are aliases with the same value, so a Select Case on HS4STANDARD also
        ''' matches Standard, ESTANDARD and PROFESSIONAL_STD, and HS4PRO matches EPROFESSIONAL.
        ''' EMEDIACENTER (11) is the only named value that GetRegistrationStatus treats as an
        ''' unsupported edition.
        ''' </summary>
        HS4STANDARD = 8
        HS4PRO = 9
        HS4ZEES2_PIHUB = 10 'No longer in use, sold as VALBEDEX Standard
        Standard = HS4STANDARD
        ESTANDARD = HS4STANDARD
        EPROFESSIONAL = HS4PRO
        PROFESSIONAL_STD = HS4STANDARD
        EXPRESSPLUS_STD = HS4ZEES2_PIHUB
        EMEDIACENTER = 11
    End Enum

    ''' <summary> Sends User Information to the registration server </summary>
    ''' <param name="licFile">Name of the licence, "valbedex" in this case (see Const HS_LIC_FILE) </param>
    ''' <param name="scompanyname">User's company name </param>
    ''' <param name="sfirstname">User's first name </param>
    ''' <param name="slastname">User's last name </param>
    ''' <param name="saddress">Address line 1 </param>
    ''' <param name="saddress2">Address line 2 </param>
    ''' <param name="saddress3">Address line 3 </param>
    ''' <param name="semail">User's email address </param>
    ''' <param name="sstate">User's state </param>
    ''' <param name="scity">User's city </param>
    ''' <param name="szip">User's zip code </param>
    ''' <param name="scountry">User's country </param>
    ''' <param name="stelephone">User's phone number </param>
    ''' <param name="snotify">Notification preference </param>
    ''' <param name="kpw">License key password </param>
    ''' <param name="klic">License key number </param>
    ''' <remarks></remarks>
    Public Shared Sub RegisterUserInfo(licFile As String, scompanyname As String, sfirstname As String, slastname As String,
                                       saddress As String, saddress2 As String, saddress3 As String, semail As String,
                                       sstate As String, scity As String, szip As String, scountry As String, stelephone As String,
                                       snotify As String, kpw As String, klic As String)

        ' Posts the user's contact data as form fields to the registration endpoint. The outcome
        ' is reported only through UserInfoRegistrationStatusText; nothing is returned.
        Dim lic As license
        Dim RegServer As String = ""
        Dim sArguments As String = ""
        Dim swstatus As String = ""
        UserInfoRegistrationStatusText = ""
        RegServer = "https://register.vendor.example/reg/postuserregdatahs3.asp"
        Try
            Dim lHTTPReq As New hswebrequest
            sArguments = "LicenseID=" & klic & "&CompanyName=" & scompanyname & "&FirstName=" & sfirstname & "&LastName=" & slastname & "&MailAddr1=" & saddress & "&MailAddr2=" & saddress2 & "&MailAddr3=" & saddress3 & "&City=" & scity & "&State=" & sstate & "&Country=" & scountry & "&Voice=" & stelephone & "&EMail=" & semail & "&Zip=" & szip & "&Notify=" & snotify
            ' The raw server text becomes the status text, except the "CertificateError" marker
            ' from hswebrequest, which is replaced with a readable message.
            swstatus = lHTTPReq.URLAction(RegServer, "POST", sArguments, "", True)
            If swstatus = "CertificateError" Then swstatus = "Unable to connect with registration server, certificate error"
            UserInfoRegistrationStatusText = swstatus
            ' The flag is set whenever the POST returned without throwing, whatever the server
            ' text says. It is set only in memory: no SaveLicenses call follows, so it reaches
            ' disk only with the next save.
            lic = GetLicense(licFile)
            If lic IsNot Nothing Then lic.isUserInfoRegistered = True
        Catch ex As Exception
            UserInfoRegistrationStatusText = "Unable to contact registration server: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Returns "" when no license of that name exists, so callers cannot tell a missing license
    ''' from an empty password.
    ''' </summary>
    Shared ReadOnly Property GetRegPassword(licName As String) As String
        Get
            Dim lic = GetLicense(licName)
            If lic Is Nothing Then Return ""
            Return lic.licensePassword
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 for a missing license. Placeholder records also carry 0, so CreatePluginLicense
    ''' and other callers treat 0 as "no usable ID".
    ''' </summary>
    Shared ReadOnly Property GetLicenseID(licName As String) As Integer
        Get
            Dim lic = GetLicense(licName)
            If lic Is Nothing Then Return 0
            Return lic.licenseID
        End Get
    End Property

    <Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Public Shared Function CreatePluginLicense(plugname As String) As String
        Dim co As New hswebrequest
        Dim response As String = ""
        ' Without a real ID on the main license the server cannot tie the plug-in to it, so the
        ' function returns "" without contacting the server.
        Dim myID As Integer = GetLicenseID(HS_LIC_FILE)
        If myID = 0 Then
            Return ""
        End If

        Dim args = "LICENSEID=" & myID.ToString & "&HS3ID=" & plugname
        response = co.URLAction("https://register.vendor.example/reg/getcode-plugin.asp", "POST", args, "", True)

        If response Is Nothing Then
            Return "Error obtaining a license, contact technical support, no return from server."
        End If

        ' "" is returned both for an empty reply and for success below, so "" only means "no error
        ' text", not that a license was created.
        If response = "" Then
            Return ""
        End If

        ' The expected success reply is "Licensed|<id>"; for example "Licensed|1234" gives res(1)
        ' = "1234", which is stored as licenseID 1234. A bare "Licensed" makes res(1) throw, and
        ' the Catch then returns the raw reply as the error text.
        Dim res() As String = response.Split("|"c)
        Try
            If res(0) = "Licensed" Then
                Dim licId As String
                Dim regPass As String
                Dim productName As String
                licId = res(1)
                ' The plug-in record reuses the main license's password rather than one from the
                ' server.
                regPass = GetRegPassword(HS_LIC_FILE)
                productName = plugname

                Dim L As New license
                L.licenseID = licId
                L.licenseName = plugname
                L.productName = productName
                L.licensePassword = regPass
                L.registered = True
                ' Remove then Add replaces any existing record for the plug-in under its lowercase
                ' name; Remove on a missing key simply returns False.
                Try
                    allLicenses.Remove(plugname.ToLower)
                Catch
                End Try
                Try
                    allLicenses.Add(plugname.ToLower, L)
                Catch ex As Exception
                End Try
                SaveLicenses()

                Return ""
            Else
                Return response
            End If
        Catch ex As Exception
            Return response
        End Try
    End Function

    ''' <summary>
    ''' success and SuccessAndNeedsUserInfo share the value 1, and fail_generic and WrongUserPass
    ''' share 4, so callers comparing against either alias get the same result.
    ''' </summary>
    Public Enum ProcessRegResponse
        success = 1
        fail_hs3_lic_needed = 2
        fail_valbedex_lic_needed = 3
        fail_generic = 4
        WrongUserPass = fail_generic
        SuccessAndNeedsUserInfo = success
        Upgraded = 5
        UpgradedLF = 6
    End Enum

    ''' <summary>
    ''' Sends one JSON request for the given action to the JSON_Comm path on regserver and maps the
    ''' reply to a ProcessRegResponse, leaving a message in LastErrorString. Arguments that do not
    ''' apply to the action are ignored. The reply is dispatched on the action code the server
    ''' echoes in its header, not on actioncode.
    ''' </summary>
    Public Shared Function DoRegisterInternet(actioncode As eHSJSON_Action, licName As String, klic As String, kpw As String, plugver As String, _
           upgradelic As String, upgradepass As String, tokenupoldlicid As String, tokenupoldpass As String, plugid As String, AccessLevel As Integer, ByRef IsHomeTroller As Boolean,
           myhsuser As String,
           myhspass As String, ByRef response_object As Object) As ProcessRegResponse

        Dim j As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim reqInfo As New clsHSJSON
        Dim respInfo As New clsHSJSON
        Dim response As String = ""
        Dim json_request As String = ""

        Dim lthisLicense As clsHSJSON.clsLicense
        Dim jsonObj As Newtonsoft.Json.Linq.JObject

        Dim url As String = "https://" & regserver & "/JSON_Comm"

        Dim lIcenseArray As New clsHSJSON.clsLicenses
        Dim ServiceArray As New clsHSJSON.clsServices
        LastErrorString = ""
        Try

            Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(url)
            reqInfo.header.source = "HomeSeer"
            reqInfo.header.version = 4
            ' action_code carries the numeric action and action carries its Description text; the
            ' server echoes the code back, and that code drives the reply Select below.
            reqInfo.header.action_code = actioncode
            reqInfo.header.action = actioncode.Description

            Select Case actioncode

                ' Account actions put credentials into info. myhsuser is the e-mail for account
                ' creation and the username elsewhere, while klic and kpw identify the system
                ' license.
                Case eHSJSON_Action.myHS_CheckLogin
                    Dim MyhsObj As New clsHSJSON.cls_myHS_Account
                    MyhsObj.password = myhspass
                    MyhsObj.username = myhsuser
                    reqInfo.info = MyhsObj

                Case eHSJSON_Action.myHS_Create_Account
                    Dim myHSsystemObj As New clsHSJSON.cls_myHS_Account_Create
                    myHSsystemObj.account_password = myhspass
                    myHSsystemObj.email = myhsuser
                    myHSsystemObj.ID = klic
                    myHSsystemObj.password = kpw
                    reqInfo.info = myHSsystemObj

                Case eHSJSON_Action.myHS_Replace_Primary_System
                    Dim myHSsystemObj As New clsHSJSON.cls_myHS_Account_ReplacePrimary
                    myHSsystemObj.username = myhsuser
                    myHSsystemObj.password = myhspass
                    myHSsystemObj.license = klic
                    myHSsystemObj.lic_password = kpw
                    reqInfo.info = myHSsystemObj

                Case eHSJSON_Action.myHS_Add_System_To_Subscription
                    Dim myHSsystemObj As New clsHSJSON.cls_myHS_Account_AddSystem
                    myHSsystemObj.username = myhsuser
                    myHSsystemObj.password = myhspass
                    myHSsystemObj.license = klic
                    myHSsystemObj.lic_password = kpw
                    reqInfo.info = myHSsystemObj

                Case eHSJSON_Action.myHS_Get_Subscription_Info
                    Dim mySoundObj As New clsHSJSON.cls_myHS_Account
                    mySoundObj.username = myhsuser
                    mySoundObj.password = myhspass
                    reqInfo.info = mySoundObj

                ' Registration sends one license entry of type New, including the product ID
                ' (licName) and the plug-in version.
                Case eHSJSON_Action.HomeSeer_Registration
                    lthisLicense = New clsHSJSON.clsLicense
                    lthisLicense.ID = klic
                    lthisLicense.password = kpw
                    lthisLicense.license_type_code = eHSJSON_License_Type.New
                    lthisLicense.license_type = eHSJSON_License_Type.New.Description
                    lthisLicense.productid = licName
                    lthisLicense.version = plugver
                    lIcenseArray.licenses.Add(lthisLicense)
                    reqInfo.info = lIcenseArray


                ' Upgrade sends two entries: the new license and, as type Original, the license
                ' being upgraded from, both under the same product ID.
                Case eHSJSON_Action.HomeSeer_Upgrade
                    lthisLicense = New clsHSJSON.clsLicense
                    lthisLicense.ID = klic
                    lthisLicense.password = kpw
                    lthisLicense.license_type_code = eHSJSON_License_Type.New
                    lthisLicense.license_type = eHSJSON_License_Type.New.Description
                    lthisLicense.productid = licName
                    lIcenseArray.licenses.Add(lthisLicense)
                    '
                    lthisLicense = New clsHSJSON.clsLicense
                    lthisLicense.ID = upgradelic
                    lthisLicense.password = upgradepass
                    lthisLicense.license_type_code = eHSJSON_License_Type.Original
                    lthisLicense.license_type = eHSJSON_License_Type.Original.Description
                    lthisLicense.productid = licName
                    lIcenseArray.licenses.Add(lthisLicense)
                    '
                    reqInfo.info = lIcenseArray

                ' Token requests pair the new license with the old token license; the second entry
                ' carries no product ID.
                Case eHSJSON_Action.Token_Request
                    lthisLicense = New clsHSJSON.clsLicense
                    lthisLicense.ID = klic
                    lthisLicense.password = kpw
                    lthisLicense.license_type_code = eHSJSON_License_Type.New
                    lthisLicense.license_type = eHSJSON_License_Type.New.Description
                    lthisLicense.productid = licName
                    lIcenseArray.licenses.Add(lthisLicense)
                    '
                    lthisLicense = New clsHSJSON.clsLicense
                    lthisLicense.ID = tokenupoldlicid
                    lthisLicense.password = tokenupoldpass
                    lthisLicense.license_type_code = eHSJSON_License_Type.Original
                    lthisLicense.license_type = eHSJSON_License_Type.Original.Description
                    lIcenseArray.licenses.Add(lthisLicense)
                    '
                    reqInfo.info = lIcenseArray

                Case eHSJSON_Action.Token_Transfer
                    lthisLicense = New clsHSJSON.clsLicense
                    lthisLicense.ID = klic
                    lthisLicense.password = kpw
                    lthisLicense.license_type_code = eHSJSON_License_Type.New
                    lthisLicense.license_type = eHSJSON_License_Type.New.Description
                    lthisLicense.productid = licName
                    lIcenseArray.licenses.Add(lthisLicense)
                    '
                    lthisLicense = New clsHSJSON.clsLicense
                    lthisLicense.ID = tokenupoldlicid
                    lthisLicense.password = tokenupoldpass
                    lthisLicense.license_type_code = eHSJSON_License_Type.Original
                    lthisLicense.license_type = eHSJSON_License_Type.Original.Description
                    lIcenseArray.licenses.Add(lthisLicense)
                    ' Token transfer sends the same two entries, but copies them into a services
                    ' container instead of the licenses container.
                    For Each lthisLicense In lIcenseArray.licenses
                        ServiceArray.licenses.Add(lthisLicense)
                    Next
                    reqInfo.info = ServiceArray

            End Select

            'serialize the object
            json_request = j.Serialize(reqInfo)
            ' The body is UTF-8 JSON. ContentLength is set from the byte count before the request
            ' stream is opened, and with buffering off the bytes go straight to the connection.
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(json_request)
            Dim requestStream As IO.Stream = Nothing
            request.ContentLength = bytes.Length
            request.AllowWriteStreamBuffering = False
            request.SendChunked = True
            request.Method = "POST"
            request.ContentType = "application/json"
            ' Integer.MaxValue milliseconds is about 24.8 days, so in practice the call waits
            ' until the server answers or the connection fails.
            request.Timeout = Integer.MaxValue
            'write the lic data to request stream
            requestStream = request.GetRequestStream()
            requestStream.Write(bytes, 0, bytes.Length)
            If requestStream IsNot Nothing Then
                requestStream.Close()
            End If

            Try
                ' Any failure reading or parsing the reply ends here with fail_generic and a
                ' communication message. This includes an HTTP error status, which GetResponse
                ' raises as an exception.
                Dim resp As System.Net.WebResponse = request.GetResponse
                Dim responseStream As IO.Stream = resp.GetResponseStream
                Dim routput As New IO.StreamReader(responseStream)
                response = routput.ReadToEnd
                routput.Dispose()
                resp.Dispose()
                'parse the response code to see if it was validated.
                jsonObj = Newtonsoft.Json.Linq.JObject.Parse(response)
                ' Only the header is decoded here; each branch below decodes the info object
                ' itself, as a clsResponse or as a subscription.
                respInfo.header = j.Deserialize(Of clsHSJSON.clsHeader)(jsonObj("header").ToString())
            Catch ex As Exception
                LastErrorString = "Communication error with server"
                Return ProcessRegResponse.fail_generic
            End Try
            Console.WriteLine("DoREgister Response")
            Dim ThisResponse As clsHSJSON.clsResponse
            Select Case respInfo.header.action_code

                Case eHSJSON_Action.HomeSeer_Registration

                    ' A result_code of "0" means the server accepted the request. Any other value
                    ' leads to the error branch, which reads type_code and type_desc from info.
                    If respInfo.header.result_code = CStr(0) Then
                        Dim pret As ProcessRegResponse = ProcessRegResponse.success
                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())

                        ' HS_Type 1 sets both the global gIsHomeTroller and the ByRef
                        ' IsHomeTroller, so the caller sees the result even though the return
                        ' value does not carry it.
                        If ThisResponse.HS_Type = 1 Then
                            gIsHomeTroller = True
                            IsHomeTroller = True
                        Else
                            gIsHomeTroller = False
                            IsHomeTroller = False
                        End If

                        ' The check applies only to plug-in licenses at hs4plugin access level.
                        ' The Sku must contain "VALBEDEX", in any letter case.
                        If plugid <> "" And AccessLevel = eLicenseAccessLevel.hs4plugin Then 'were checking for an VALBEDEX plug-in license
                            If ThisResponse.Sku.ToUpper.Contains("VALBEDEX") = False Then
                                pret = ProcessRegResponse.fail_generic
                                LastErrorString = "Registration was not successful. License is not valid for this VALBEDEX PlugIn."

                            End If
                        End If

                        ' Product_Type "28" gives NORMAL and "29" gives TRIAL. Any other value
                        ' leaves lt at 0, which is neither, so SaveLicense then leaves the
                        ' registered flag and creation date as they were.
                        If pret <> ProcessRegResponse.fail_generic Then
                            Dim lt As lic_types
                            If ThisResponse.Product_Type = "28" Then
                                lt = lic_types.NORMAL
                            ElseIf ThisResponse.Product_Type = "29" Then
                                lt = lic_types.TRIAL
                            End If

                            ' SaveLicense stores the ID and password and can reject an unknown
                            ' product name for the main license. That turns a server success into
                            ' fail_generic, with SaveLicense's own message.
                            If SaveLicense(licName, lt, ThisResponse.productid, klic, kpw, plugid) = False Then
                                pret = ProcessRegResponse.fail_generic
                            End If

                        End If

                        Return pret

                    Else

                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())
                        ' The two missing-license codes get their own return values so callers can
                        ' tell the user which license to obtain first.
                        Select Case ThisResponse.type_code
                            Case eHSJSON_Result.no_hs3_lic
                                LastErrorString = "Registration was not successful. An HS3 license is needed."
                                Return ProcessRegResponse.fail_hs3_lic_needed
                            Case eHSJSON_Result.no_valbedex_lic
                                LastErrorString = "Registration was not successful. An VALBEDEX license is needed."
                                Return ProcessRegResponse.fail_valbedex_lic_needed
                            Case Else
                                LastErrorString = "Registration was not successful. " & ThisResponse.type_desc
                                Return ProcessRegResponse.fail_generic
                        End Select

                    End If


                ' Codes 2 and 3 are matched as plain numbers. On success, code 2 stores the
                ' license the same way as a registration, while code 3 stores nothing.
                Case 2 'getservices
                    If respInfo.header.result_code = CStr(0) Then
                        Dim pret As ProcessRegResponse = ProcessRegResponse.success
                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())
                        Dim lt As lic_types

                        If ThisResponse.Product_Type = "28" Then
                            lt = lic_types.NORMAL
                        ElseIf ThisResponse.Product_Type = "29" Then
                            lt = lic_types.TRIAL
                        End If

                        If SaveLicense(licName, lt, ThisResponse.productid, klic, kpw, plugid) = False Then
                            pret = ProcessRegResponse.fail_generic
                        Else
                            ' This is set on success, so here LastErrorString carries the
                            ' next-step prompt rather than an error.
                            LastErrorString = "Services - Provide a license to get services to transfer to New license"
                        End If

                        Return pret

                    Else
                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())
                        LastErrorString = "Registration was not successful. " & ThisResponse.type_desc
                        Return ProcessRegResponse.fail_generic
                    End If
                Case 3 'services
                    If respInfo.header.result_code = CStr(0) Then
                        Dim pret As ProcessRegResponse = ProcessRegResponse.success
                        LastErrorString = "Select to transfer services to new license"
                        Return pret
                    Else
                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())
                        LastErrorString = "Services request was not successful. " & ThisResponse.type_desc
                        Return ProcessRegResponse.fail_generic
                    End If
                ' A successful transfer stores nothing locally; only the message changes. The
                ' account actions below behave the same way.
                Case eHSJSON_Action.Token_Transfer
                    If respInfo.header.result_code = 0 Then
                        Dim pret As ProcessRegResponse = ProcessRegResponse.success
                        LastErrorString = "Product registration is complete. Click Restart to register another product."
                        Return pret
                    Else
                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())
                        LastErrorString = "Transfer request was not successful. " & ThisResponse.type_desc
                        Return ProcessRegResponse.fail_generic
                    End If

                ' On success, the subscription details under info.response_info are handed back
                ' through response_object, which is left untouched if they decode to Nothing.
                Case eHSJSON_Action.myHS_Get_Subscription_Info
                    If respInfo.header.result_code = 0 Then
                        Dim pret As ProcessRegResponse = ProcessRegResponse.success
                        LastErrorString = ""
                        Dim thisResponse_subitem As clsHSJSON.clsResponse.clsSubscription = j.Deserialize(Of clsHSJSON.clsResponse.clsSubscription)(jsonObj("info")("response_info").ToString())
                        If thisResponse_subitem IsNot Nothing Then
                            response_object = thisResponse_subitem
                        End If

                        Return pret
                    Else

                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())
                        LastErrorString = ThisResponse.type_desc
                        Return ProcessRegResponse.fail_generic
                    End If

                Case eHSJSON_Action.myHS_Add_System_To_Subscription
                    If respInfo.header.result_code = 0 Then
                        Dim pret As ProcessRegResponse = ProcessRegResponse.success
                        LastErrorString = "System was added successfully"
                        Return pret
                    Else
                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())
                        LastErrorString = ThisResponse.type_desc
                        Return ProcessRegResponse.fail_generic
                    End If

                Case eHSJSON_Action.myHS_Replace_Primary_System
                    If respInfo.header.result_code = 0 Then
                        Dim pret As ProcessRegResponse = ProcessRegResponse.success
                        LastErrorString = "Primary system replaced successfully"
                        Return pret
                    Else
                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())
                        LastErrorString = ThisResponse.type_desc
                        Return ProcessRegResponse.fail_generic
                    End If

                Case eHSJSON_Action.myHS_CheckLogin
                    If respInfo.header.result_code = 0 Then
                        Dim pret As ProcessRegResponse = ProcessRegResponse.success
                        LastErrorString = ""
                        Return pret
                    Else
                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())
                        LastErrorString = ThisResponse.type_desc
                        Return ProcessRegResponse.fail_generic
                    End If

                Case eHSJSON_Action.myHS_Create_Account
                    If respInfo.header.result_code = 0 Then
                        Dim pret As ProcessRegResponse = ProcessRegResponse.success
                        LastErrorString = "Your MyHS account is ready for activation. You will receive an activation email that you need to acknowledge in order to complete the account creation."
                        Return pret
                    Else
                        ThisResponse = j.Deserialize(Of clsHSJSON.clsResponse)(jsonObj("info").ToString())
                        ' lic_already_ref gets a specific message naming the license ID; other
                        ' failures pass the server's type_desc through.
                        If ThisResponse.type_code = eHSJSON_Result.lic_already_ref Then
                            LastErrorString = "Your MyHS account could not be created because this system license " & klic & " is already linked to another account. Contact support if you believe this is an error."
                        Else
                            LastErrorString = ThisResponse.type_desc
                        End If
                        Return ProcessRegResponse.fail_generic
                    End If

            End Select

        Catch ex As Exception
            ' Any unexpected error while building, sending or decoding lands here. If the echoed
            ' action code matches no Case, the Try ends without a Return and the function yields
            ' 0, which is no ProcessRegResponse member.
            LastErrorString = "Unknown registration error, contact support: " & ex.Message
            Console.WriteLine("Error in DoRegisterInternet: " & ex.Message)
            Return ProcessRegResponse.fail_generic
        End Try


    End Function
    ''' <summary>
    ''' Accepts a server certificate only when the TLS policy check reported no errors at all; a
    ''' name mismatch or chain problem returns False.
    ''' </summary>
    Private Shared Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        'Only applies to HTTPS response
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Writes a server-confirmed license into the table and saves it, returning False with
    ''' LastErrorString set on rejection or error. Existing records are updated in place; new ones
    ''' are added under the lowercase name.
    ''' </summary>
    Private Shared Function SaveLicense(licname As String, lic_type As lic_types, product_name As String, klic As String, kpw As String, plugid As String) As Boolean
        Try
            Dim lLicense As license
            lLicense = GetLicense(licname)
            If lLicense IsNot Nothing Then
                ' Only the main license has its edition derived from the product name: the PRO
                ' name maps to HS4PRO, the STD and PI HUB names map to HS4STANDARD, and any other
                ' name rejects the whole save before anything is changed.
                If lLicense.licenseName = HS_LIC_FILE Then
                    If product_name = "VALBEDEX PRO" Then
                        lLicense.edition = editions.HS4PRO
                    ElseIf product_name = "VALBEDEX STD" Or product_name = "VALBEDEX PI HUB" Then
                        lLicense.edition = editions.HS4STANDARD
                    Else
                        LastErrorString = "Invalid License ID/Password combination. Contact technical support if you need assistance."
                        Return False
                    End If
                End If
                ' NORMAL marks the license registered. TRIAL clears the flag and restarts the
                ' trial clock at Now, giving a fresh 30-day window. Any other type keeps both as
                ' they were.
                If lic_type = lic_types.NORMAL Then
                    lLicense.registered = True
                ElseIf lic_type = lic_types.TRIAL Then
                    lLicense.registered = False
                    lLicense.dateCreated = Now
                End If
                lLicense.plugid = plugid
                ' CInt throws on a non-numeric klic, and the outer Catch reports that as an
                ' unknown error. The edition, registered and plugid fields of an existing record
                ' have already changed by then.
                lLicense.licenseID = CInt(klic)
                lLicense.licensePassword = kpw
                lLicense.productName = product_name
                SaveLicenses()
            Else
                ' A new record skips the product-name check and keeps the default HS4STANDARD
                ' edition; for NORMAL, dateCreated stays at its construction time.
                lLicense = New license
                lLicense.plugid = plugid
                lLicense.licenseID = CInt(klic)
                lLicense.licenseName = licname
                lLicense.productName = product_name
                lLicense.licensePassword = kpw
                If lic_type = lic_types.NORMAL Then
                    lLicense.registered = True
                ElseIf lic_type = lic_types.TRIAL Then
                    lLicense.registered = False
                    lLicense.dateCreated = Now
                End If
                Try : allLicenses.Add(licname.ToLower, lLicense) : Catch : End Try
                SaveLicenses()
            End If
        Catch ex As Exception
            LastErrorString = "Unknown error: " & ex.Message
            Return False
        End Try
        Return True
    End Function

    <Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Friend Shared Sub SaveLicenseID(licName As String, klic As String, kpw As String)
        Dim x = GetLicense(licName)
        If x Is Nothing Then x = New license
        x.licenseName = licName
        x.licenseID = CInt(klic)
        x.licensePassword = kpw
    End Sub

    ''' <summary>
    ''' Turns a hex string into bytes two characters at a time; for example "0A1F" has 4 characters,
    ''' so a 2-byte array receives 10 and 31. An odd length makes the last Substring throw.
    ''' </summary>
    Private Shared Function StringToByteArray(hex As String) As Byte()
        Dim NumberChars As Integer = hex.Length
        Dim bytes As Byte() = New Byte(NumberChars \ 2 - 1) {}
        Dim i As Integer = 0
        Do While NumberChars - 1 >= i
            bytes(i \ 2) = Convert.ToByte(hex.Substring(i, 2), 16)
            i = i + 2
        Loop
        Return bytes
    End Function

    ''' <summary>
    ''' False for unknown licenses; otherwise returns the flag that RegisterUserInfo sets after a
    ''' POST that did not throw.
    ''' </summary>
    Friend Shared ReadOnly Property IsUserInfoRegistered(licName As String) As Boolean
        Get
            Dim x = GetLicense(licName)
            If x Is Nothing Then Return False
            Return x.isUserInfoRegistered
        End Get
    End Property

    Public Shared UserInfoRegistrationStatusText As String = ""

    ''' <summary>
    ''' The licFile argument is ignored, since all licenses share one status text, and the setter
    ''' clears that text whatever value is assigned.
    ''' </summary>
    Friend Shared Property UserInfoRegistrationStatus(licFile As String) As String
        Get
            Try
                Return UserInfoRegistrationStatusText
            Catch
                Return "Unknown error"
            End Try
        End Get
        Set(ByVal value As String)
            Try
                UserInfoRegistrationStatusText = ""
            Catch
            End Try
        End Set
    End Property

    ''' <summary>
    ''' True as soon as any record exists for the name. GetRegistrationStatus can create such
    ''' records, so the first status check can itself make this True.
    ''' </summary>
    Friend Shared ReadOnly Property HasTrialStarted(licName As String) As Boolean
        Get
            If GetLicense(licName) Is Nothing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Single lookup point: it loads the table on first use and lowercases the name, so lookups
    ''' ignore case. Returns Nothing for a missing name and also when loading or lookup throws, for
    ''' example for a Nothing name.
    ''' </summary>
    <Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Private Shared Function GetLicense(licenseName As String) As license
        Try
            If allLicenses Is Nothing Then
                InitLicenses()
            End If
            If allLicenses.ContainsKey(licenseName.ToLower) Then
                Return allLicenses(licenseName.ToLower)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Shared Function GetHSEdition() As editions
        ' Falls back to HS4STANDARD when no main license exists, which matches the default edition
        ' of new records.
        Dim lic = GetLicense(HS_LIC_FILE)
        If lic Is Nothing Then Return editions.HS4STANDARD
        Return lic.edition
    End Function

    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Shared Function GetHSEditionString() As String
        ' Aliases collapse here, so any edition other than the Pro and the Standard or PI HUB
        ' values, such as EMEDIACENTER, yields "".
        Select Case GetHSEdition()
            Case editions.HS4PRO
                Return "VALBEDEX Pro"
            Case editions.HS4STANDARD, editions.HS4ZEES2_PIHUB
                Return "VALBEDEX Standard"
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Decides the REGISTRATION_MODES for a license, keyed by plugid when one is given and by
    ''' licName otherwise. A missing record is created and saved in most paths, so this getter can
    ''' write the license file.
    ''' </summary>
    Public Shared ReadOnly Property GetRegistrationStatus(licName As String, Optional ConvertToTrial As Boolean = False,
                           Optional SkipConfigCheck As Boolean = False, Optional HSOwned As Boolean = False, Optional plugid As String = "") As HomeSeerAPI.Enums.REGISTRATION_MODES
        Get
            Dim lic As license, ret As HomeSeerAPI.Enums.REGISTRATION_MODES
            ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_UNREGISTERED

            Dim LicID = plugid
            If LicID = "" Then LicID = licName

            lic = GetLicense(LicID)
            ' Missing main license: a placeholder backdated 60 days is stored and the result is
            ' REG_UNREGISTERED, so the main product never gets a trial without a server
            ' registration.
            If lic Is Nothing Then
                lic = New license
                If licName = HS_LIC_FILE Then
                    lic.edition = editions.HS4STANDARD
                    lic.dateCreated = Now.Subtract(New TimeSpan(60, 0, 0, 0, 0))
                    ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_UNREGISTERED
                ElseIf SkipConfigCheck = False Then
                    If PluginUtil.pluginSetting.PluginSetToLoad(licName.ToLower, "") = False And licName <> HS_LIC_FILE Then
                        If HSOwned = True And GetHSEdition() = editions.HS4PRO Then
                            ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_READ_FROM_PLUGIN
                        Else
                            ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_TRIAL
                        End If
                        Return ret
                    End If
                    If HSOwned = True And GetHSEdition() = editions.HS4PRO Then
                        ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_READ_FROM_PLUGIN
                        Return ret
                    End If
                    ' Otherwise the trial starts now and the record is stored. With
                    ' SkipConfigCheck set, the record is stored with its construction time as the
                    ' start date, but the result stays REG_UNREGISTERED for this call.
                    lic.dateCreated = Now
                    ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_TRIAL
                End If
                lic.licenseName = LicID
                lic.plugid = plugid
                Try
                    allLicenses.Add(LicID.ToLower, lic)
                Catch ex As Exception
                End Try
                SaveLicenses()
            Else

                ' Any stored main edition outside HS4STANDARD, HS4PRO and HS4ZEES2_PIHUB, for
                ' example EMEDIACENTER (11), makes every existing license report unregistered.
                If GetHSEdition() <> editions.HS4STANDARD And GetHSEdition() <> editions.HS4PRO And GetHSEdition() <> editions.HS4ZEES2_PIHUB Then
                    Return HomeSeerAPI.Enums.REGISTRATION_MODES.REG_UNREGISTERED
                End If

                ' With a plugid, the record must also be bound to that same plugid to count as
                ' registered; a registered record bound to another plug-in falls through to the
                ' trial logic.
                If plugid = "" = False Then
                    If lic.registered And lic.plugid = plugid Then
                        Return HomeSeerAPI.Enums.REGISTRATION_MODES.REG_REGISTERED
                    End If
                Else
                    If lic.registered Then Return HomeSeerAPI.Enums.REGISTRATION_MODES.REG_REGISTERED
                End If

                If HSOwned = True And GetHSEdition() = editions.HS4PRO Then
                    ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_READ_FROM_PLUGIN
                Else
                    ' The main license with ID 0 is always unregistered. An unregistered one with
                    ' an ID gets a trial window, and a registered one that reaches here because of
                    ' a plugid mismatch keeps the REG_UNREGISTERED default.
                    If licName = HS_LIC_FILE Then
                        If lic.licenseID = 0 Then
                            ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_UNREGISTERED
                        ElseIf lic.registered = False Then
                            If lic.dateCreated.AddDays(defautlTrialLengthDays) < Now Then
                                ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_UNREGISTERED
                            Else
                                ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_TRIAL
                            End If
                        End If
                    Else
                        ' Trial window example: a record created 10 days ago ends 20 days ahead,
                        ' so REG_TRIAL; one created 60 days ago ended 30 days in the past, so
                        ' REG_UNREGISTERED.
                        If lic.dateCreated.AddDays(defautlTrialLengthDays) < Now Then
                            ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_UNREGISTERED
                        Else
                            ret = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_TRIAL
                        End If
                    End If
                End If

            End If

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Counts whole days since dateCreated, truncated: a record created 12.5 days ago gives 30 - 12
    ''' = 18. A missing record reports the full 30, and one backdated 60 days reports -30, since
    ''' nothing clamps at zero.
    ''' </summary>
    Public Shared ReadOnly Property DaysLeftOnTrial(licName As String) As Integer
        Get
            Dim lic = GetLicense(licName)
            If lic Is Nothing Then Return defautlTrialLengthDays
            Dim StopDate = Now - lic.dateCreated
            Return CInt(defautlTrialLengthDays - StopDate.Days)
        End Get
    End Property


    ''' <summary>
    ''' True while at least one whole day remains. With 18 days left it is True, and once 30 whole
    ''' days have passed it is False, in step with GetRegistrationStatus ending the trial.
    ''' </summary>
    Friend Shared ReadOnly Property IsDemo(licName As String) As Boolean
        Get
            If DaysLeftOnTrial(licName) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter is empty, so it returns the enum's default 0, LIC_TYPE_PLUGIN_OR_HS, for every
    ''' name.
    ''' </summary>
    Friend Shared ReadOnly Property LicenseType(licFile As String) As license_type_values
        Get
        End Get
    End Property

End Class
