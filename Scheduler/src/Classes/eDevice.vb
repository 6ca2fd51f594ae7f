Imports Scheduler.Classes

Namespace Classes
  <Serializable()> _
  Public Enum HTML_Align As Integer
    ''' <summary>
    ''' All three alignment enums start at 1. An unset field holds 0, NOT_SET.
    ''' </summary>
    NOT_SET = 0
    RIGHT = 1
    LEFT
    CENTER
    JUSTIFY
    NotSet = NOT_SET
    None = NOT_SET
    ALIGN_LEFT = LEFT
    ALIGN_CENTER = CENTER
  End Enum

  <Serializable()> _
  Public Enum HTML_VertAlign As Integer
    NOT_SET = 0
    TOP = 1
    MIDDLE
    BOTTOM
    BASELINE
    NotSet = NOT_SET
  End Enum

  <Serializable()> _
   Public Enum HTML_TableAlign As Integer
    NOT_SET = 0
    RIGHT = 1
    LEFT
    INHERIT
    NotSet = NOT_SET
  End Enum

End Namespace
