' Declares the small data types shared by the functions class of Global_UtilsVALBEDEX: a name,
' value and selected-flag record, a day-selection enum, two private records pairing an action or
' trigger type and its sub-number with a plug-in name, instance and text, and enums for search
' result kinds and sort modes.
Imports System.Threading
Imports Scheduler.Classes

Namespace SyvoNia
Partial Friend Module Global_UtilsVALBEDEX
    Partial Public NotInheritable Class functions

        Public Structure NameValue
            Public Name As String
            Public Value As String
            Public Selected As Boolean
        End Structure

        ''' <summary>
        ''' Values 1 to 7 are single days starting with Monday, while 8 to 10 name groups of days,
        ''' so any value above 7 covers more than one day.
        ''' </summary>
        Public Enum days
            mon = 1
            tue = 2
            wed = 3
            thur = 4
            fri = 5
            sat = 6
            sun = 7
            weekdays = 8
            alldays = 9
            weekends = 10
        End Enum

        Private Structure structANUI
            Public Action As ACTION_TYPE
            Public Action_Sub As Integer
            Public PlugIn As String
            Public PlugInInst As String
            Public Text As String
        End Structure

        Private Structure structTNUI
            Public PlugIn As String
            Public PlugInInst As String
            Public Text As String
            Public Trigger As TRIGGER_TYPE
            Public Plug_Trigger As Integer
            Public SubTrigger As Integer
        End Structure

#If False Then ' second copy of thread_parms: the callers use the one in Global_UtilsVALBEDEX.EventsCache.vb
        Private Structure thread_parms
            Public evref As Integer

        End Structure
#End If
        Public Enum search_result_sub_type As Integer
            event_reference_trigger = 1
            event_reference_action
        End Enum
        ''' <summary>
        ''' Members after the first count up by one, so device_ref is 12.
        ''' </summary>
        Public Enum search_result_type As Integer
            device_name = 1
            device_location
            device_location2
            device_category
            event_group
            events
            setup
            counter
            timer
            event_group_global_conditions
            event_group_global_actions
            device_ref
        End Enum

        ''' <summary>
        ''' Each sort key takes two adjacent values, even for ascending and odd for descending, so 6
        ''' and 7 both sort on last change.
        ''' </summary>
        Public Enum sort_mode As Integer
            sort_on_device_asc = 0
            sort_on_device_dec = 1
            sort_on_location2_asc = 2
            sort_on_location2_dec = 3
            sort_on_location_asc = 4
            sort_on_location_dec = 5
            sort_on_last_change_asc = 6
            sort_on_last_change_dec = 7
        End Enum

    End Class
End Module
End Namespace
