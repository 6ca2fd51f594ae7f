Imports Scheduler.Classes
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace Classes

  ''' <summary>
  ''' Each action class implements this. Only members without JsonIgnore are saved with the action.
  ''' </summary>
  Public Interface EvAct_BASE

#Region "General action interface properties"
    ''' <summary>
    ''' Action number within an event
    ''' </summary>
    ''' <remarks>Used to uniquely identify the action table within the
    ''' collection of all action classes</remarks>
    Property evRef As Integer

    Property Action_Order As Integer

    <JsonIgnore()>
    ReadOnly Property Action_Type() As ACTION_TYPE

    Function MiscCheck(CheckMisc As evActMISC) As Boolean
    Sub Misc_Set(Misc As evActMISC)
    Sub Misc_Clear(Misc As evActMISC)
    ''' <summary>
    ''' Misc is UInteger while evActMISC is Integer. The highest defined flag, &amp;H800000, fits in
    ''' both.
    ''' </summary>
    Property Misc As UInteger

    ''' <summary>
    ''' Not saved, so after a JSON load it holds whatever the implementing class sets, not the state
    ''' it had before saving.
    ''' </summary>
    <JsonIgnore()>
    Property ActionAdvancedMode As Boolean

    <JsonIgnore()>
    ReadOnly Property ActionName() As String

    <JsonIgnore()>
    ReadOnly Property ActionConfigured() As Boolean

#End Region

    Function BuildUI(sUnique As String) As String
    Function ProcessPostUI(Data As String, ActionID As Integer) As String
    Function FormatUI() As String
    Function FormatUIBS() As String

    <JsonIgnore()>
    Property UIMessage As String

  End Interface
End Namespace
