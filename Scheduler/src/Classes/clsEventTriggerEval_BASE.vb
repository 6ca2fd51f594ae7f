Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace Classes
  ''' <summary>
  ''' Base interface that must be implemented in each event trigger class
  ''' </summary>
  Public Interface clsEventTriggerEval_BASE

    ''' <summary>
    ''' Returns the event type
    ''' </summary>
    ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE

    ''' <summary>
    ''' The time value saved with the event triggering this class
    ''' </summary>
    Property TimeVal() As Date

    ''' <summary>
    ''' The machine on which we should check this condition
    ''' </summary>
    ''' <remarks>This value is filled in by scheduler prior to calling
    ''' EventTriggered</remarks>
    Property Host() As String

    ''' <summary>
    ''' Voice_CMD and Phone_Line are plain settable values. Until something assigns them they hold
    ''' Nothing and 0.
    ''' </summary>
    Property Voice_CMD() As String

    Property Phone_Line() As Integer

  End Interface

End Namespace
