' Defines a scheduler action that records from a camera, chosen by its MAC address, for a set
' number of seconds. Only the MAC and the duration are stored with the action. The camera's
' display name and the list of recordable cameras are looked up on demand through HST_Server's
' camera access. The action always reports itself configured, and its one-line summary comes from
' FormatUIBS, while BuildUI and FormatUI return empty strings. The EvAct_BASE members for
' ordering, event reference and Misc flags behave as in the other action classes.
Imports System.Text
Imports System.Web
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Classes
<Serializable()>
Public Class EvACT_RECORD_VIDEO
    Implements EvAct_BASE
    Dim mvarevref As Integer
    Dim mvaraction_order As Integer
    Dim mvarTriggerGroupID As Short
#Region "Action Specific Attributes"
    'Action Specific attributes
    Private mvarMessage As String = ""
    ''' <summary>
    ''' Recording length in seconds; the constructor sets 10, and no range check is applied here.
    ''' </summary>
    Private _RecordDurationSeconds As Integer
    Property RecordDurationSeconds() As Integer
        Get
            Return _RecordDurationSeconds
        End Get
        Set(ByVal value As Integer)
            _RecordDurationSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' MAC address of the camera, used as the key for the name lookup below.
    ''' </summary>
    Private _CameraMac As String

    Property CameraMac() As String
        Get
            Return _CameraMac
        End Get
        Set(ByVal value As String)
            _CameraMac = value
        End Set
    End Property
    Public ReadOnly Property CameraName() As String
        Get
            ' The ?. operator short-circuits the whole chain to Nothing when HST_Server is
            ' Nothing, and CStr keeps it Nothing, which FormatUIBS then treats as an empty name.
            Return CStr(HST_Server?.FoscamAccess.CameraName(CameraMac))
        End Get
    End Property
    ReadOnly Property CameraList() As List(Of HSPI_HSTOUCH.camlistitem)
        Get
            ' Fetched from the server on every read and never stored; it yields Nothing when
            ' HST_Server is Nothing.
            Return CType(HST_Server?.FoscamAccess.CamLisForRecording, List(Of HSPI_HSTOUCH.camlistitem))
        End Get
    End Property
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean

#End Region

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

    Public Sub New()
        ' Newtonsoft JSON calls this parameterless constructor, so an action whose JSON lacks the
        ' duration keeps the 10-second default.
        RecordDurationSeconds = 10
    End Sub

    'LEAVE THIS PROPERTY AS READ ONLY
    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Record From a Camera"
        End Get
    End Property
    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' Any overlap between the stored flags and the mask counts as True, e.g. flags 6 with mask
        ' 2.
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
    ''' IgnoreAndPopulate leaves the property out of JSON when it is 0 and sets it to 0 when the
    ''' JSON lacks it.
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
            Return ACTION_TYPE.ACTION_RECORD_VIDEO
        End Get
    End Property

    'LEAVE ADVANCED SETTING ALONE, FUTURE USE
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always reports advanced mode, and the setter discards its input.
            Return True
        End Get
        Set(value As Boolean)
            'We don't use this setting in this action
        End Set
    End Property

    'Action Must be set for the defined action type
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            'This function should show a fully configured event, by default, it is true
            Dim bRes As Boolean = True
            ' bRes is fixed at True, so only this branch runs: each read sets ACTION_CONFIGURED in
            ' Misc and returns True.
            If bRes Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
                Return bRes
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
                Return bRes
            End If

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
        ' Empty or Nothing post data returns an empty result without parsing.
        If Global_Utils.StringIsNullOrEmpty(Data) Then
            Return ""
        End If
        Dim parts As Collections.Specialized.NameValueCollection
        Dim stb As New StringBuilder
        Dim sKey As String, sVal As String
        Dim ctrlinfo As eventsPageBuilder.EventWebControlInfo
        Try
            parts = HttpUtility.ParseQueryString(Data)
            If parts IsNot Nothing Then
                If parts.Count > 0 Then
                    Dim ndx As Integer
                    For ndx = 0 To parts.Count - 1
                        sKey = parts.GetKey(ndx)
                        sVal = (parts(sKey)).Trim
                        If Not Global_Utils.StringIsNullOrEmpty(sKey) Then
                            If sKey.Trim <> "id" Then
                                ' The key is decoded into control info so that only fields tagged
                                ' with this action's ID are considered.
                                ctrlinfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                                If ctrlinfo.Decoded Then
                                    If ctrlinfo.TriggerORActionID = ActionID Then
                                        ' Keys for this action are dispatched by control name; the
                                        ' only case listed has no body, so no field of this object
                                        ' changes and the result is empty unless an exception was
                                        ' caught.
                                        Select Case ctrlinfo.Name_or_ID
                                            'CASE STATEMENT FOR FIELD IDENTIFIED BY NAME_OR_ID
                                            Case "TBD"

                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' The exception is logged to the monitor and also returned as the result text.
            Global_Utils.WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message)
            stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
        End Try
        'Return informational string (errors, warnings, etc)
        Return stb.ToString
    End Function

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Try
            Dim sName As String = CameraName
            ' VB string equality treats Nothing as "", so a missing server or unknown MAC shows
            ' the placeholder; e.g. a camera named "Porch" with the default duration gives "
            ' Record from camera Porch for 10 seconds".
            If sName = "" Then sName = "#####"
            Return " " & "Record from camera " & sName & " for " & RecordDurationSeconds.ToString & " seconds"
        Catch
        End Try
        ' Reached only when building the text throws; the exception is swallowed and an empty
        ' summary is returned.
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

#Region "Option Properties"

#End Region

End Class
End Namespace
