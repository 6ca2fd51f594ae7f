Imports Scheduler.Classes

Namespace Classes
  <Serializable()> _
  Public Enum HTML_Align As Integer
    ''' <summary>
    ''' All three alignment enums start at 1. An unset field holds 0, which matches no member.
    ''' </summary>
    RIGHT = 1
    LEFT
    CENTER
    JUSTIFY
  End Enum

  <Serializable()> _
  Public Enum HTML_VertAlign As Integer
    TOP = 1
    MIDDLE
    BOTTOM
    BASELINE
  End Enum

  <Serializable()> _
   Public Enum HTML_TableAlign As Integer
    RIGHT = 1
    LEFT
    INHERIT
  End Enum

End Namespace
