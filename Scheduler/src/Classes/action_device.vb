' Enumerates device actions; values start at 1 and count up, so ACTION_DEVICE_SET_VALUE is 11 and
' no member is 0.
Namespace Classes
  <Serializable()> _
  Public Enum action_device As Integer
    ACTION_DEVICE_ON = 1
    ACTION_DEVICE_OFF
    ACTION_DEVICE_DIM_TO_OFF
    ACTION_DEVICE_DIM
    ACTION_DEVICE_BRIGHTEN
    ACTION_DEVICE_ABSOLUTE_LEVEL
    ACTION_DEVICE_ALL_LIGHTS_ON
    ACTION_DEVICE_ALL_LIGHTS_OFF
    ACTION_DEVICE_ALL_UNITS_OFF
    ACTION_DEVICE_SET_DISPLAY_STRING
    ACTION_DEVICE_SET_VALUE
  End Enum

End Namespace
