Imports System.Text
Imports System.Web
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Action that ends the current event. It has no settings, so it always reports itself as
''' configured, and its UI build and post handling return empty strings.
''' </summary>
<Serializable()>
Public Class EvACT_END_EVENT
    Implements EvAct_BASE
    Dim mvarevref As Integer
    Dim mvaraction_order As Integer

#Region "Action Specific Attributes"
    'Action Specific attributes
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
            Return "End This Event"
        End Get
    End Property
    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' True when any bit of CheckMisc is set in mvar_aMisc: 6 And 2 = 2, which is non-zero, so
        ' True.
        If (mvar_aMisc And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Sets only the given bits: 1 Or 4 = 5.
        mvar_aMisc = (mvar_aMisc Or Misc)
    End Sub
    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' Clears only the given bits: 7 And Not 2 = 5.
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
            Return ACTION_TYPE.ACTION_END_EVENT
        End Get
    End Property

    'Action Must be set for the defined action type
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            'This function should show a fully configured event, by default, it is true
            Misc_Set(evActMISC.ACTION_CONFIGURED)
            ' The Misc_Set call above runs on every read, so reading this property also sets the
            ' ACTION_CONFIGURED bit.
            Return True
        End Get
    End Property

    'LEAVE ADVANCED SETTING ALONE, FUTURE USE
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always True; assignments are discarded.
            Return True
        End Get
        Set(value As Boolean)
            'We don't use this setting in this action
        End Set
    End Property
    '''<summary>
    '''BUILD WEB UI
    '''</summary>
    '''<param name="sUnique">String</param>
    '''<remarks>STRING THAT CONTAINS THE WEB UI ELEMENTS FOR ADDING/UPDATING THIS ACTION CLASS OBJECT</remarks>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New StringBuilder()

        'Return HTML to display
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
        'Not really necessary to have an action for this
        Return ""
    End Function

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function

    '''<summary>
    '''FORMAT HTML THAT SHOULD BE DISPLAYED IN THE EVENT SUMMARY
    '''</summary>
    '''<returns>STRING "End This Event"</returns>
    '''<remarks>STRING CONTAINING HTML TEXT THAT IS DISPLAYED IN THE EVENT SUMMARY</remarks>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New StringBuilder
        Try
            ' Fixed summary text, the same as ActionName.
            stb.Append("End This Event")
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message)
            stb.Append("Exception in (Action Name)/Format UI: " & ex.Message)
        End Try
        'Return results
        Return stb.ToString
    End Function


End Class
End Namespace
