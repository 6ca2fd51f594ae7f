' Defines the data shapes and codes exchanged with a license and account server. clsHSJSON is an
' envelope whose header carries action and result fields and whose info, typed Object, holds one
' of the nested payload classes such as clsLicenses or cls_myHS_Account. eHSJSON_Action numbers
' the requests, eHSJSON_Response lists reply codes with user-facing text in Description
' attributes, and eHSJSON_Result lists outcome codes. The module holds only types, with no logic
' or shared state, and the System.ComponentModel import supplies DescriptionAttribute.
Imports System.ComponentModel

Public Module mdlComm

    Public Class clsHSJSON
        ''' <summary>
        ''' header starts as a new clsHeader, so it is not Nothing on a fresh instance, while info
        ''' has no default and stays Nothing until set.
        ''' </summary>
        Property header As clsHeader = New clsHeader
        Property info As Object

        Public Class clsHeader
            Property source As String
            Property version As Decimal
            Property action_code As Integer
            Property action As String
            ''' <summary>
            ''' result_code is a String while eHSJSON_Result is numeric, so matching the two needs a
            ''' conversion.
            ''' </summary>
            Property result_code As String
            Property result As String
        End Class

        Public Class clsLicenses
            ''' <summary>
            ''' The list starts empty rather than Nothing, so callers can add to it at once;
            ''' clsServices does the same for both of its lists.
            ''' </summary>
            Property licenses As List(Of clsHSJSON.clsLicense) = New List(Of clsHSJSON.clsLicense)
        End Class

        ''' <summary>
        ''' Carries the same licenses list as clsLicenses plus a list of service names.
        ''' </summary>
        Public Class clsServices
            Property licenses As List(Of clsHSJSON.clsLicense) = New List(Of clsHSJSON.clsLicense)
            Property services As List(Of String) = New List(Of String)
        End Class

        Public Class clsLicense
            Property ID As String
            Property password As String
            Property productID As String
            Property version As String
            Property license_type_code As Integer
            Property license_type As String
        End Class

        Public Class cls_myHS_Account
            Property username As String
            Property password As String
        End Class

        Public Class cls_myHS_Account_Create
            Property ID As String
            Property password As String
            Property [email] As String
            Property account_password As String
        End Class

        Public Class cls_myHS_Account_ReplacePrimary
            Property username As String
            Property password As String
            Property license As String
            Property lic_password As String
        End Class

        ''' <summary>
        ''' Has the same four properties as cls_myHS_Account_ReplacePrimary, so only the type tells
        ''' the two requests apart.
        ''' </summary>
        Public Class cls_myHS_Account_AddSystem
            Property username As String
            Property password As String
            Property license As String
            Property lic_password As String
        End Class

        Public Class clsResponse
            Property type_code As String
            ' See eHSJSON_Response
            Property type_desc As String
            ''' <summary>
            ''' type_code above is a String, so comparing it with an eHSJSON_Response value needs a
            ''' conversion.
            ''' </summary>
            Property Product_Name As String
            Property Product_Type As String
            Property productID As String
            Property Sku As String
            Property HS_Type As Integer = 0
            ''' <summary>
            ''' response_info is typed Object, so a caller must cast it, for instance to
            ''' clsSubscription, before reading fields.
            ''' </summary>
            Property response_info As Object

            Public Class clsSubscription
                Property HasSubscription As Boolean
                Property AtSystemLimit As Boolean
                Property PrimaryLicense As String
            End Class
        End Class

    End Class

    Public Class clsLicenseData
        Property License As clsHSJSON.clsLicense
        Property AlgData1 As String
        Property UnlocksLeft As Integer
        Property Status As String
        Property HSID As String
        Property IPAddress As String
    End Class

    ''' <summary>
    ''' Members after the first take consecutive values 2 to 9 from their position. register and
    ''' createmyhsuser are aliases equal to 1 and 5, and gethsioplugindata is fixed at 10. Because
    ''' aliases share values, ToString on 1 or 5 may return either name.
    ''' </summary>
    Public Enum eHSJSON_Action
        HomeSeer_Registration = 1
        HomeSeer_Upgrade
        Token_Request
        Token_Transfer
        myHS_Create_Account
        myHS_Get_Subscription_Info
        myHS_Add_System_To_Subscription
        myHS_Replace_Primary_System
        myHS_CheckLogin
        register = HomeSeer_Registration
        createmyhsuser = myHS_Create_Account
        gethsioplugindata = 10
    End Enum

    Public Enum eHSJSON_License_Type
        Original = 0
        ''' <summary>
        ''' Takes the value 1 implicitly.
        ''' </summary>
        [New]
    End Enum

    ''' <summary>
    ''' Responses from the license server.
    ''' </summary>
    Public Enum eHSJSON_Response
        ''' <summary>
        ''' Members are numbered by position from 0 to 32, so No_License is 0, OK is 2 and
        ''' myHS_UserPass_Not_Found is 32. Inserting or reordering a member shifts every later code.
        ''' The text for a code can be read from its DescriptionAttribute by reflection.
        ''' </summary>
        <Description("A license is required.")>
        No_License
        <Description("An upgrade and qualifying license are required.")>
        No_Licenses
        <Description("Product has been registered.")>
        OK
        <Description("Upgrade has been registered.")>
        OK_Upgrade
        <Description("This license is not valid.")>
        Invalid
        <Description("License does not match product.")>
        No_LicenseMatch
        <Description("Version does not match product.")>
        No_VersionMatch
        <Description("No unlocks left for this product.")>
        No_Unlocks
        <Description("This license/password combination is not valid.")>
        InvalidLP
        <Description("Services request completed.")>
        OK_Services
        <Description("Transfer request completed.")>
        OK_Transfer
        <Description("This upgrade requires a qualifying HomeSeer license.")>
        Needs_HomeSeerQualifier
        <Description("This upgrade requires a qualifying VALBEDEX license.")>
        Needs_HS4Qualifier
        <Description("This license must be registered.")>
        No_Registration
        <Description("This license cannot be used for upgrading.")>
        No_Upgrade
        <Description("This license cannot be used for this upgrade.")>
        Wrong_Upgrade
        <Description("A myHS account was created. An email has been sent to the address provided. Please follow the instructions in the email to complete the verification process.")>
        myHS_Account_Created
        <Description("Please enter a valid HomeSeer License/Password combination.")>
        myHS_Bad_PasswordCombo
        <Description("That username is taken.")>
        myHS_Username_Taken
        <Description("That license is already registered to another account.")>
        myHS_License_Already_Registered
        <Description("GUID generation failed.")>
        myHS_GUID_Gen_Failure
        <Description("Email address failed format verification.")>
        myHS_Email_Address_Failure
        <Description("Failed to create user. Please retry or contact Customer Support.")>
        my_Create_User_Failure
        <Description("Account password must have at least one upper case letter, one number, and one special character.")>
        myHS_Password_Validation_Failure
        <Description("You are not authorized for these features.")>
        myHS_No_Authorization
        <Description("Your old License/Password combination was not found.")>
        myHS_No_LicPass_Old
        <Description("Your new License/Password combination was not found.")>
        myHS_No_LicPass_New
        <Description("Your primary license has been changed.")>
        myHS_Primary_License_Changed
        <Description("A subscription is required to use the additional features.")>
        myHS_No_Subscription
        <Description("Maximum licenses allowed has been reached.")>
        myHS_Max_Lic_Allowed
        <Description("That License/Password combination was not found.")>
        myHS_LicPass_Not_Found
        <Description("The system has been added to the subscription.")>
        myHS_System_Added
        <Description("That Username/Password combination was not found.")>
        myHS_UserPass_Not_Found

        ''' <summary>
        ''' General and BadPassword are fixed at 100 and 300, outside the positional range. General
        ''' has no Description, so a lookup of its text finds no attribute.
        ''' </summary>
        General = 100

        ''' <summary>This license/password combination is incorrect.</summary>
        <Description("This license/password combination is incorrect.")>
        BadPassword = 300
    End Enum
    '''''''''''''''''''''''''''''''''''''
    '   myHomeSeer json stuff
    '''''''''''''''''''''''''''''''''''''
    Public Enum eHSJSON_Result
        ''' <summary>
        ''' Numbered by position from 0, so Successful is 0 and lic_already_ref is 4.
        ''' </summary>
        Successful
        Unsuccessful
        no_hs3_lic
        no_valbedex_lic
        lic_already_ref
    End Enum

End Module
