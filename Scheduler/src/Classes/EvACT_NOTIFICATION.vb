Imports System.Text
Imports System.Web
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Action that creates a notification with a title, a message and a category number. It counts as
''' configured only once a title is set.
''' </summary>
<Serializable()>
Public Class EvACT_NOTIFICATION
    Implements EvAct_BASE
    Dim mvarevref As Integer
    Dim mvaraction_order As Integer
    Dim mvarTriggerGroupID As Short
#Region "Action Specific Attributes"
    'Action Specific attributes
    <JsonIgnore> Public ReadOnly Property NotificationCategoryList() As String()
        Get
            ' Read from the enum on every call and not written to JSON, so it always follows the
            ' current NotificationCategory names.
            Return [Enum].GetNames(GetType(ZenmeTo.NotificationManager.NotificationCategory))
        End Get
    End Property
    ''' <summary>
    ''' Public fields are saved under these names, so renaming one changes the stored form.
    ''' </summary>
    Public mvarNotificationCategory As Integer
    Public mvarNotificationTitle As String = ""
    Public mvarNotificationMessage As String = ""

    Private mvarMessage As String = ""
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean

#End Region

    ''' <summary>
    ''' Not written to JSON. The getter never returns Nothing.
    ''' </summary>
    <JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property

    'LEAVE THIS PROPERTY AS READ ONLY
    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Create Notification"
        End Get
    End Property
    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' True when any bit of CheckMisc is set: 5 And 4 = 4, so True.
        If (mvar_aMisc And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = (mvar_aMisc Or Misc)
    End Sub
    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        mvar_aMisc = (mvar_aMisc And Not Misc)
    End Sub
    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(value As UInt32)
            mvar_aMisc = value
        End Set
    End Property
    'Event Reference
    Public Property evRef As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(value As Integer)
            mvarevref = value
        End Set
    End Property
    ''' <summary>
    ''' A value of 0 is left out of the JSON, and a missing value loads as 0.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate), DefaultValue(0)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(value As Integer)
            mvaraction_order = value
        End Set
    End Property
    'LEAVE THIS PROPERTY AS READ ONLY
    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_NOTIFICATION
        End Get
    End Property

    'LEAVE ADVANCED SETTING ALONE, FUTURE USE
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Unlike the other actions, this reports False; assignments are discarded.
            Return False
        End Get
        Set(value As Boolean)
            'We don't use this setting in this action
        End Set
    End Property

    'Action Must be set for the defined action type
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim bRes As Boolean = False
            bRes = True
            ' VB's = treats Nothing as "", so a Nothing title also counts as not configured.
            ' Reading this property also updates the ACTION_CONFIGURED bit in Misc.
            If mvarNotificationTitle = "" Then bRes = False
            If bRes Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return bRes
        End Get
    End Property


    '''<summary>
    '''BUILD WEB UI
    '''</summary>
    '''<param name="sUnique">String</param>
    '''<remarks>STRING THAT CONTAINS THE WEB UI ELEMENTS FOR ADDING/UPDATING THIS ACTION CLASS OBJECT</remarks>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New StringBuilder()

        Return stb.ToString()
    End Function

    '''<summary>
    '''PROCESS WEB UI
    '''</summary>
    '''<param name="Data">String</param> 
    '''<param name="ActionID">Integer</param>
    '''<returns>[string] CONTAINING THE RESULTS OF THE UI PROCESSING START</returns>
    '''<remarks>STRING THAT CONTAINS THE RESULTS OF THE UI PROCESSING START</remarks> 
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        Return ""
    End Function

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Try
            ' The summary is three lines: the action name, then the title, then the message. A
            ' Nothing field concatenates as empty.
            Return " " & ActionName & "<br>" &
                   "Title: " & HttpUtility.HtmlEncode(mvarNotificationTitle) & "<br>" &
                   "Message: " & HttpUtility.HtmlEncode(mvarNotificationMessage)
        Catch ex As Exception
        End Try
        Return ""
    End Function

    '''<summary>
    '''FORMAT HTML THAT SHOULD BE DISPLAYED IN THE EVENT SUMMARY
    '''</summary>
    '''<remarks>STRING CONTAINING HTML TEXT THAT IS DISPLAYED IN THE EVENT SUMMARY</remarks>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New StringBuilder
        Return stb.ToString
    End Function


End Class
End Namespace
