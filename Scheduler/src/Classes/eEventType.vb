' VALUE_CHANGE comparisons count from BECOMES 1 to SET_TO_ANY 10; weekdays count from SUNDAY 0 to
' SATURDAY 6.
Namespace Classes
  <Serializable()> _
  Public Enum VALUE_CHANGE As Integer
    BECOMES = 1
    TIME_AT_LEAST
    TIME_EQUAL
    EQUAL
    NOT_EQUAL
    GREATER
    LESS
    CHANGED
    SET_TO
    SET_TO_ANY
  End Enum

  <Serializable()> _
  Public Enum HSCAL_TYPE_DAY As Integer
    SUNDAY
    MONDAY
    TUESDAY
    WEDNESDAY
    THURSDAY
    FRIDAY
    SATURDAY
  End Enum
End Namespace
