Namespace Classes
  <Serializable()> _
  Public Enum action_thermostat_value As Integer
    'Order and values for these enumerations must match the order and values set in editABC.xml
    ACTION_THERM_SETMODE_OFF
    ''' <summary>
    ''' Counting from 0, SETMODE_HEAT is 1 and LOWER_COOL_SETPOINT is 11. Inserting a member shifts
    ''' every later value and breaks the editABC.xml match.
    ''' </summary>
    ACTION_THERM_SETMODE_HEAT
    ACTION_THERM_SETMODE_COOL
    ACTION_THERM_SETMODE_AUTO
    ACTION_THERM_SETPOINT_HEAT
    ACTION_THERM_SETPOINT_COOL
    ACTION_THERM_SETFAN_ON
    ACTION_THERM_SETFAN_AUTO
    ACTION_THERM_RAISE_HEAT_SETPOINT
    ACTION_THERM_LOWER_HEAT_SETPOINT
    ACTION_THERM_RAISE_COOL_SETPOINT
    ACTION_THERM_LOWER_COOL_SETPOINT
    'Make sure these are all in rage 0..99, else modify the code
  End Enum

End Namespace
