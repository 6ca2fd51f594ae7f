Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SyvoNia.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Accumulated_values() As String
            Get
                Return ResourceManager.GetString("Accumulated_values", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Add_Device() As String
            Get
                Return ResourceManager.GetString("Add_Device", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property add_device2() As String
            Get
                Return ResourceManager.GetString("add_device2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Add_key1() As String
            Get
                Return ResourceManager.GetString("Add_key1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Add_key2() As String
            Get
                Return ResourceManager.GetString("Add_key2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property add_to_scene() As String
            Get
                Return ResourceManager.GetString("add_to_scene", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property add_user_code() As String
            Get
                Return ResourceManager.GetString("add_user_code", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property alarm_set1() As String
            Get
                Return ResourceManager.GetString("alarm_set1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property alarm_set2() As String
            Get
                Return ResourceManager.GetString("alarm_set2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property All_onoff() As String
            Get
                Return ResourceManager.GetString("All_onoff", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Always_sendON() As String
            Get
                Return ResourceManager.GetString("Always_sendON", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Application_status() As String
            Get
                Return ResourceManager.GetString("Application_status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property apply_config1() As String
            Get
                Return ResourceManager.GetString("apply_config1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property apply_config2() As String
            Get
                Return ResourceManager.GetString("apply_config2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Assoc_Devices() As String
            Get
                Return ResourceManager.GetString("Assoc_Devices", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property assoc_options() As String
            Get
                Return ResourceManager.GetString("assoc_options", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property attempt_discover() As String
            Get
                Return ResourceManager.GetString("attempt_discover", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property auto_report() As String
            Get
                Return ResourceManager.GetString("auto_report", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property auto_report2() As String
            Get
                Return ResourceManager.GetString("auto_report2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property auto_report3() As String
            Get
                Return ResourceManager.GetString("auto_report3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property awake_sensor() As String
            Get
                Return ResourceManager.GetString("awake_sensor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property awake4hours() As String
            Get
                Return ResourceManager.GetString("awake4hours", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property back_to_prop() As String
            Get
                Return ResourceManager.GetString("back_to_prop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Basic_set() As String
            Get
                Return ResourceManager.GetString("Basic_set", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property batt_note() As String
            Get
                Return ResourceManager.GetString("batt_note", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Best_interface() As String
            Get
                Return ResourceManager.GetString("Best_interface", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Best_use() As String
            Get
                Return ResourceManager.GetString("Best_use", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Bottom() As String
            Get
                Return ResourceManager.GetString("Bottom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property by() As String
            Get
                Return ResourceManager.GetString("by", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Cancel_Edit() As String
            Get
                Return ResourceManager.GetString("Cancel_Edit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property cant_sync() As String
            Get
                Return ResourceManager.GetString("cant_sync", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Cels_or_Far() As String
            Get
                Return ResourceManager.GetString("Cels_or_Far", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Change_auto() As String
            Get
                Return ResourceManager.GetString("Change_auto", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Change_aux() As String
            Get
                Return ResourceManager.GetString("Change_aux", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property change_code() As String
            Get
                Return ResourceManager.GetString("change_code", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Change_cool() As String
            Get
                Return ResourceManager.GetString("Change_cool", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Change_heat() As String
            Get
                Return ResourceManager.GetString("Change_heat", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Change_off() As String
            Get
                Return ResourceManager.GetString("Change_off", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Change_selected() As String
            Get
                Return ResourceManager.GetString("Change_selected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property check_box() As String
            Get
                Return ResourceManager.GetString("check_box", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property choose_code() As String
            Get
                Return ResourceManager.GetString("choose_code", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property climate_dev() As String
            Get
                Return ResourceManager.GetString("climate_dev", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Command() As String
            Get
                Return ResourceManager.GetString("Command", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property command_failed() As String
            Get
                Return ResourceManager.GetString("command_failed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property command1() As String
            Get
                Return ResourceManager.GetString("command1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property command2() As String
            Get
                Return ResourceManager.GetString("command2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property command3() As String
            Get
                Return ResourceManager.GetString("command3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property command4() As String
            Get
                Return ResourceManager.GetString("command4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CompanyNameLong() As String
            Get
                Return ResourceManager.GetString("CompanyNameLong", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CompanyNameLong1() As String
            Get
                Return ResourceManager.GetString("CompanyNameLong1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CompanyNameShort() As String
            Get
                Return ResourceManager.GetString("CompanyNameShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CompanyNameShort1() As String
            Get
                Return ResourceManager.GetString("CompanyNameShort1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property config_codes() As String
            Get
                Return ResourceManager.GetString("config_codes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property config_codes2() As String
            Get
                Return ResourceManager.GetString("config_codes2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Configure() As String
            Get
                Return ResourceManager.GetString("Configure", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Configure_codes() As String
            Get
                Return ResourceManager.GetString("Configure_codes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Configure_options() As String
            Get
                Return ResourceManager.GetString("Configure_options", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Confirm_DELETE() As String
            Get
                Return ResourceManager.GetString("Confirm_DELETE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Copy_selected() As String
            Get
                Return ResourceManager.GetString("Copy_selected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Current_keys() As String
            Get
                Return ResourceManager.GetString("Current_keys", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property current_sense() As String
            Get
                Return ResourceManager.GetString("current_sense", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Delay() As String
            Get
                Return ResourceManager.GetString("Delay", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property delay_minute() As String
            Get
                Return ResourceManager.GetString("delay_minute", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property delay2() As String
            Get
                Return ResourceManager.GetString("delay2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property delays() As String
            Get
                Return ResourceManager.GetString("delays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Delete_Dev() As String
            Get
                Return ResourceManager.GetString("Delete_Dev", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property delete_device() As String
            Get
                Return ResourceManager.GetString("delete_device", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property delete_key() As String
            Get
                Return ResourceManager.GetString("delete_key", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Delete_selected() As String
            Get
                Return ResourceManager.GetString("Delete_selected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Delete_Status() As String
            Get
                Return ResourceManager.GetString("Delete_Status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Dev_options() As String
            Get
                Return ResourceManager.GetString("Dev_options", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Dev_options2() As String
            Get
                Return ResourceManager.GetString("Dev_options2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Device() As String
            Get
                Return ResourceManager.GetString("Device", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property device_act() As String
            Get
                Return ResourceManager.GetString("device_act", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Device_List() As String
            Get
                Return ResourceManager.GetString("Device_List", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Device_not_found() As String
            Get
                Return ResourceManager.GetString("Device_not_found", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Device_Prop() As String
            Get
                Return ResourceManager.GetString("Device_Prop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Device_Replace() As String
            Get
                Return ResourceManager.GetString("Device_Replace", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Device_Values_Status() As String
            Get
                Return ResourceManager.GetString("Device_Values_Status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Device_Values_Status2() As String
            Get
                Return ResourceManager.GetString("Device_Values_Status2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Device_Values_Strings() As String
            Get
                Return ResourceManager.GetString("Device_Values_Strings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Dim1() As String
            Get
                Return ResourceManager.GetString("Dim1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Dimmable() As String
            Get
                Return ResourceManager.GetString("Dimmable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Direct_Dim() As String
            Get
                Return ResourceManager.GetString("Direct_Dim", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Display_Status() As String
            Get
                Return ResourceManager.GetString("Display_Status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property enable_sensor() As String
            Get
                Return ResourceManager.GetString("enable_sensor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property enable_sensor2() As String
            Get
                Return ResourceManager.GetString("enable_sensor2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Enter_Database_File() As String
            Get
                Return ResourceManager.GetString("Enter_Database_File", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Error_config() As String
            Get
                Return ResourceManager.GetString("Error_config", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property error_retrieve() As String
            Get
                Return ResourceManager.GetString("error_retrieve", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Export_selected() As String
            Get
                Return ResourceManager.GetString("Export_selected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property factory_set() As String
            Get
                Return ResourceManager.GetString("factory_set", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property factory_set2() As String
            Get
                Return ResourceManager.GetString("factory_set2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property factory_set3() As String
            Get
                Return ResourceManager.GetString("factory_set3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property failed1() As String
            Get
                Return ResourceManager.GetString("failed1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property failed2() As String
            Get
                Return ResourceManager.GetString("failed2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Fan_auto() As String
            Get
                Return ResourceManager.GetString("Fan_auto", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Fan_on() As String
            Get
                Return ResourceManager.GetString("Fan_on", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Find_interface() As String
            Get
                Return ResourceManager.GetString("Find_interface", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property finished() As String
            Get
                Return ResourceManager.GetString("finished", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property firmware_15() As String
            Get
                Return ResourceManager.GetString("firmware_15", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Function1() As String
            Get
                Return ResourceManager.GetString("Function1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Go_ahead() As String
            Get
                Return ResourceManager.GetString("Go_ahead", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Graphics_File() As String
            Get
                Return ResourceManager.GetString("Graphics_File", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Greeting() As String
            Get
                Return ResourceManager.GetString("Greeting", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property guest_access() As String
            Get
                Return ResourceManager.GetString("guest_access", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Guests_Not_Authorized1() As String
            Get
                Return ResourceManager.GetString("Guests_Not_Authorized1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Guests_Not_Authorized2() As String
            Get
                Return ResourceManager.GetString("Guests_Not_Authorized2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property hawking_last() As String
            Get
                Return ResourceManager.GetString("hawking_last", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Hide_Marked() As String
            Get
                Return ResourceManager.GetString("Hide_Marked", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Hide_selected() As String
            Get
                Return ResourceManager.GetString("Hide_selected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property homemanageables() As String
            Get
                Return ResourceManager.GetString("homemanageables", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HomeSeerVersion() As String
            Get
                Return ResourceManager.GetString("HomeSeerVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HomeSeerVersion1() As String
            Get
                Return ResourceManager.GetString("HomeSeerVersion1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HSM_control() As String
            Get
                Return ResourceManager.GetString("HSM_control", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property humid_OFF() As String
            Get
                Return ResourceManager.GetString("humid_OFF", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property humid_ON() As String
            Get
                Return ResourceManager.GetString("humid_ON", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property humid_report() As String
            Get
                Return ResourceManager.GetString("humid_report", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property humid_set() As String
            Get
                Return ResourceManager.GetString("humid_set", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property humid_wakeup() As String
            Get
                Return ResourceManager.GetString("humid_wakeup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Infrared_Keypad() As String
            Get
                Return ResourceManager.GetString("Infrared_Keypad", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property input_box() As String
            Get
                Return ResourceManager.GetString("input_box", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Interface1() As String
            Get
                Return ResourceManager.GetString("Interface1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property interval_set() As String
            Get
                Return ResourceManager.GetString("interval_set", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Invalid_COM() As String
            Get
                Return ResourceManager.GetString("Invalid_COM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Invalid_dev() As String
            Get
                Return ResourceManager.GetString("Invalid_dev", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Invalid_Dev2() As String
            Get
                Return ResourceManager.GetString("Invalid_Dev2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Invalid_Device() As String
            Get
                Return ResourceManager.GetString("Invalid_Device", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Is_Dimmable() As String
            Get
                Return ResourceManager.GetString("Is_Dimmable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property last_state() As String
            Get
                Return ResourceManager.GetString("last_state", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Led_Enable() As String
            Get
                Return ResourceManager.GetString("Led_Enable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LED_flick() As String
            Get
                Return ResourceManager.GetString("LED_flick", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LED_mode() As String
            Get
                Return ResourceManager.GetString("LED_mode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property less_equal() As String
            Get
                Return ResourceManager.GetString("less_equal", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Lightolier() As String
            Get
                Return ResourceManager.GetString("Lightolier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property load_scene() As String
            Get
                Return ResourceManager.GetString("load_scene", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LoadSense() As String
            Get
                Return ResourceManager.GetString("LoadSense", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property manage_scenes() As String
            Get
                Return ResourceManager.GetString("manage_scenes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property manage_Zscenes() As String
            Get
                Return ResourceManager.GetString("manage_Zscenes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Manual_config() As String
            Get
                Return ResourceManager.GetString("Manual_config", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Mark_hidden() As String
            Get
                Return ResourceManager.GetString("Mark_hidden", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Mark_unhidden() As String
            Get
                Return ResourceManager.GetString("Mark_unhidden", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property minutes() As String
            Get
                Return ResourceManager.GetString("minutes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Misc_IO() As String
            Get
                Return ResourceManager.GetString("Misc_IO", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Misc_Settings() As String
            Get
                Return ResourceManager.GetString("Misc_Settings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Mode() As String
            Get
                Return ResourceManager.GetString("Mode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Never_Set() As String
            Get
                Return ResourceManager.GetString("Never_Set", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ninenine_clear() As String
            Get
                Return ResourceManager.GetString("ninenine_clear", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property No_keys() As String
            Get
                Return ResourceManager.GetString("No_keys", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property No_response() As String
            Get
                Return ResourceManager.GetString("No_response", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property no_response2() As String
            Get
                Return ResourceManager.GetString("no_response2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Node_sync() As String
            Get
                Return ResourceManager.GetString("Node_sync", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property non_scene_cap() As String
            Get
                Return ResourceManager.GetString("non_scene_cap", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property none_pollable() As String
            Get
                Return ResourceManager.GetString("none_pollable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Note() As String
            Get
                Return ResourceManager.GetString("Note", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property note2() As String
            Get
                Return ResourceManager.GetString("note2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property number_codes() As String
            Get
                Return ResourceManager.GetString("number_codes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Off() As String
            Get
                Return ResourceManager.GetString("Off", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property off_delay() As String
            Get
                Return ResourceManager.GetString("off_delay", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property off_motion() As String
            Get
                Return ResourceManager.GetString("off_motion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property On1() As String
            Get
                Return ResourceManager.GetString("On1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Optimize_device() As String
            Get
                Return ResourceManager.GetString("Optimize_device", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Optimize_Node() As String
            Get
                Return ResourceManager.GetString("Optimize_Node", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Optimize_Status() As String
            Get
                Return ResourceManager.GetString("Optimize_Status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property own_risk() As String
            Get
                Return ResourceManager.GetString("own_risk", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property panic_mode() As String
            Get
                Return ResourceManager.GetString("panic_mode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Panic_mode2() As String
            Get
                Return ResourceManager.GetString("Panic_mode2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Parameter() As String
            Get
                Return ResourceManager.GetString("Parameter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property parameters1() As String
            Get
                Return ResourceManager.GetString("parameters1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property parameters2() As String
            Get
                Return ResourceManager.GetString("parameters2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property parent_not_found() As String
            Get
                Return ResourceManager.GetString("parent_not_found", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property parent_not_supp() As String
            Get
                Return ResourceManager.GetString("parent_not_supp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property percent_bright() As String
            Get
                Return ResourceManager.GetString("percent_bright", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property percent_humid() As String
            Get
                Return ResourceManager.GetString("percent_humid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property percent_humid2() As String
            Get
                Return ResourceManager.GetString("percent_humid2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property percent_humid3() As String
            Get
                Return ResourceManager.GetString("percent_humid3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pick_location() As String
            Get
                Return ResourceManager.GetString("pick_location", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pick1() As String
            Get
                Return ResourceManager.GetString("pick1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pick2() As String
            Get
                Return ResourceManager.GetString("pick2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Poll_Devices() As String
            Get
                Return ResourceManager.GetString("Poll_Devices", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Polling() As String
            Get
                Return ResourceManager.GetString("Polling", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProductLongHS() As String
            Get
                Return ResourceManager.GetString("ProductLongHS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProductLongHS1() As String
            Get
                Return ResourceManager.GetString("ProductLongHS1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProductLongHSPro() As String
            Get
                Return ResourceManager.GetString("ProductLongHSPro", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProductLongHSPro1() As String
            Get
                Return ResourceManager.GetString("ProductLongHSPro1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProductShort() As String
            Get
                Return ResourceManager.GetString("ProductShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProductShort1() As String
            Get
                Return ResourceManager.GetString("ProductShort1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Query_device() As String
            Get
                Return ResourceManager.GetString("Query_device", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Query_device2() As String
            Get
                Return ResourceManager.GetString("Query_device2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Querying_node() As String
            Get
                Return ResourceManager.GetString("Querying_node", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Queued_Commands() As String
            Get
                Return ResourceManager.GetString("Queued_Commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ramp_rate() As String
            Get
                Return ResourceManager.GetString("ramp_rate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ramps() As String
            Get
                Return ResourceManager.GetString("ramps", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ramps2() As String
            Get
                Return ResourceManager.GetString("ramps2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ramps3() As String
            Get
                Return ResourceManager.GetString("ramps3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property re_discover() As String
            Get
                Return ResourceManager.GetString("re_discover", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Refresh() As String
            Get
                Return ResourceManager.GetString("Refresh", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Removal_status() As String
            Get
                Return ResourceManager.GetString("Removal_status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Remove() As String
            Get
                Return ResourceManager.GetString("Remove", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Remove_add() As String
            Get
                Return ResourceManager.GetString("Remove_add", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property remove_user_code() As String
            Get
                Return ResourceManager.GetString("remove_user_code", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Remove1() As String
            Get
                Return ResourceManager.GetString("Remove1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Remove2() As String
            Get
                Return ResourceManager.GetString("Remove2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Remove3() As String
            Get
                Return ResourceManager.GetString("Remove3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Remove4() As String
            Get
                Return ResourceManager.GetString("Remove4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Remove5() As String
            Get
                Return ResourceManager.GetString("Remove5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Rescan() As String
            Get
                Return ResourceManager.GetString("Rescan", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Reset() As String
            Get
                Return ResourceManager.GetString("Reset", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property reset_sensor() As String
            Get
                Return ResourceManager.GetString("reset_sensor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Result_of_Config() As String
            Get
                Return ResourceManager.GetString("Result_of_Config", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property running() As String
            Get
                Return ResourceManager.GetString("running", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Save_Dev() As String
            Get
                Return ResourceManager.GetString("Save_Dev", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property save_scene() As String
            Get
                Return ResourceManager.GetString("save_scene", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property save_test() As String
            Get
                Return ResourceManager.GetString("save_test", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Scale() As String
            Get
                Return ResourceManager.GetString("Scale", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Scene_num1() As String
            Get
                Return ResourceManager.GetString("Scene_num1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Scene_num2() As String
            Get
                Return ResourceManager.GetString("Scene_num2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Scene_number() As String
            Get
                Return ResourceManager.GetString("Scene_number", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scene_tips1() As String
            Get
                Return ResourceManager.GetString("scene_tips1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scene_tips2() As String
            Get
                Return ResourceManager.GetString("scene_tips2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scene_tips3() As String
            Get
                Return ResourceManager.GetString("scene_tips3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scene_tips4() As String
            Get
                Return ResourceManager.GetString("scene_tips4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scene_tips5() As String
            Get
                Return ResourceManager.GetString("scene_tips5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scene_warning1() As String
            Get
                Return ResourceManager.GetString("scene_warning1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scene_warning2() As String
            Get
                Return ResourceManager.GetString("scene_warning2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sec_to_min() As String
            Get
                Return ResourceManager.GetString("sec_to_min", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Secondary_authorization() As String
            Get
                Return ResourceManager.GetString("Secondary_authorization", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property select_int() As String
            Get
                Return ResourceManager.GetString("select_int", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Send_frame() As String
            Get
                Return ResourceManager.GetString("Send_frame", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sensitivity() As String
            Get
                Return ResourceManager.GetString("Sensitivity", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_dial() As String
            Get
                Return ResourceManager.GetString("sensor_dial", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_humid() As String
            Get
                Return ResourceManager.GetString("sensor_humid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_LED() As String
            Get
                Return ResourceManager.GetString("sensor_LED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_off() As String
            Get
                Return ResourceManager.GetString("sensor_off", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_operate1() As String
            Get
                Return ResourceManager.GetString("sensor_operate1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_operate2() As String
            Get
                Return ResourceManager.GetString("sensor_operate2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_operate3() As String
            Get
                Return ResourceManager.GetString("sensor_operate3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_options() As String
            Get
                Return ResourceManager.GetString("sensor_options", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_options2() As String
            Get
                Return ResourceManager.GetString("sensor_options2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_options3() As String
            Get
                Return ResourceManager.GetString("sensor_options3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_sens() As String
            Get
                Return ResourceManager.GetString("sensor_sens", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sensor_Type() As String
            Get
                Return ResourceManager.GetString("Sensor_Type", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sensor_update() As String
            Get
                Return ResourceManager.GetString("sensor_update", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ServiceMode() As String
            Get
                Return ResourceManager.GetString("ServiceMode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ServiceMode1() As String
            Get
                Return ResourceManager.GetString("ServiceMode1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Set_associations() As String
            Get
                Return ResourceManager.GetString("Set_associations", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Set_cool() As String
            Get
                Return ResourceManager.GetString("Set_cool", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Set_heat() As String
            Get
                Return ResourceManager.GetString("Set_heat", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Set_response() As String
            Get
                Return ResourceManager.GetString("Set_response", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Set_setpoint() As String
            Get
                Return ResourceManager.GetString("Set_setpoint", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property set_switch() As String
            Get
                Return ResourceManager.GetString("set_switch", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property set_switch2() As String
            Get
                Return ResourceManager.GetString("set_switch2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Set1() As String
            Get
                Return ResourceManager.GetString("Set1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property setback() As String
            Get
                Return ResourceManager.GetString("setback", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Show_All() As String
            Get
                Return ResourceManager.GetString("Show_All", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property show_scenes() As String
            Get
                Return ResourceManager.GetString("show_scenes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Show_status_values() As String
            Get
                Return ResourceManager.GetString("Show_status_values", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property siren() As String
            Get
                Return ResourceManager.GetString("siren", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property siren_fail() As String
            Get
                Return ResourceManager.GetString("siren_fail", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sleep_State() As String
            Get
                Return ResourceManager.GetString("Sleep_State", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Smartlinc() As String
            Get
                Return ResourceManager.GetString("Smartlinc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property StartingNow() As String
            Get
                Return ResourceManager.GetString("StartingNow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property startup() As String
            Get
                Return ResourceManager.GetString("startup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Stat() As String
            Get
                Return ResourceManager.GetString("Stat", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Status_only() As String
            Get
                Return ResourceManager.GetString("Status_only", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Stringx() As String
            Get
                Return ResourceManager.GetString("Stringx", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Submit_Changes() As String
            Get
                Return ResourceManager.GetString("Submit_Changes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Submit_Changes2() As String
            Get
                Return ResourceManager.GetString("Submit_Changes2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Success() As String
            Get
                Return ResourceManager.GetString("Success", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Supports_max() As String
            Get
                Return ResourceManager.GetString("Supports_max", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Supports_Status() As String
            Get
                Return ResourceManager.GetString("Supports_Status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Switch_Rev() As String
            Get
                Return ResourceManager.GetString("Switch_Rev", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property take_place() As String
            Get
                Return ResourceManager.GetString("take_place", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property temp_report() As String
            Get
                Return ResourceManager.GetString("temp_report", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property temp_wakeup() As String
            Get
                Return ResourceManager.GetString("temp_wakeup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Thermostat_COM() As String
            Get
                Return ResourceManager.GetString("Thermostat_COM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property time_int() As String
            Get
                Return ResourceManager.GetString("time_int", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property time_out() As String
            Get
                Return ResourceManager.GetString("time_out", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property timer1() As String
            Get
                Return ResourceManager.GetString("timer1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property to_be_delete() As String
            Get
                Return ResourceManager.GetString("to_be_delete", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property to_change_the() As String
            Get
                Return ResourceManager.GetString("to_change_the", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tool1() As String
            Get
                Return ResourceManager.GetString("tool1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tool2() As String
            Get
                Return ResourceManager.GetString("tool2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tool3() As String
            Get
                Return ResourceManager.GetString("tool3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tool4() As String
            Get
                Return ResourceManager.GetString("tool4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property triggerOFF_value() As String
            Get
                Return ResourceManager.GetString("triggerOFF_value", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property triggerON_value() As String
            Get
                Return ResourceManager.GetString("triggerON_value", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Try_later() As String
            Get
                Return ResourceManager.GetString("Try_later", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property try_waking() As String
            Get
                Return ResourceManager.GetString("try_waking", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Turn_off() As String
            Get
                Return ResourceManager.GetString("Turn_off", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Turn_on() As String
            Get
                Return ResourceManager.GetString("Turn_on", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property twosec_press() As String
            Get
                Return ResourceManager.GetString("twosec_press", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnAuthorized() As String
            Get
                Return ResourceManager.GetString("UnAuthorized", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property unexpected() As String
            Get
                Return ResourceManager.GetString("unexpected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnHide_selected() As String
            Get
                Return ResourceManager.GetString("UnHide_selected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Unit_Default() As String
            Get
                Return ResourceManager.GetString("Unit_Default", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Unit_off() As String
            Get
                Return ResourceManager.GetString("Unit_off", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Unit_on() As String
            Get
                Return ResourceManager.GetString("Unit_on", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Unknown() As String
            Get
                Return ResourceManager.GetString("Unknown", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property user_code() As String
            Get
                Return ResourceManager.GetString("user_code", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property user_code_page() As String
            Get
                Return ResourceManager.GetString("user_code_page", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property user_code_page2() As String
            Get
                Return ResourceManager.GetString("user_code_page2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property user_code2() As String
            Get
                Return ResourceManager.GetString("user_code2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property User_Codes() As String
            Get
                Return ResourceManager.GetString("User_Codes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property V2_warning() As String
            Get
                Return ResourceManager.GetString("V2_warning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Value() As String
            Get
                Return ResourceManager.GetString("Value", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Value_Range() As String
            Get
                Return ResourceManager.GetString("Value_Range", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property value_rep() As String
            Get
                Return ResourceManager.GetString("value_rep", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property value_send() As String
            Get
                Return ResourceManager.GetString("value_send", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property value_wakeup() As String
            Get
                Return ResourceManager.GetString("value_wakeup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property valve_fail() As String
            Get
                Return ResourceManager.GetString("valve_fail", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property View_event() As String
            Get
                Return ResourceManager.GetString("View_event", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property wake_note() As String
            Get
                Return ResourceManager.GetString("wake_note", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Wake_up_int() As String
            Get
                Return ResourceManager.GetString("Wake_up_int", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Wakeup_minute() As String
            Get
                Return ResourceManager.GetString("Wakeup_minute", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property water_level1() As String
            Get
                Return ResourceManager.GetString("water_level1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property water_level2() As String
            Get
                Return ResourceManager.GetString("water_level2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property water_level3() As String
            Get
                Return ResourceManager.GetString("water_level3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property X10_extend() As String
            Get
                Return ResourceManager.GetString("X10_extend", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property X10_preset() As String
            Get
                Return ResourceManager.GetString("X10_preset", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property You_must_provide() As String
            Get
                Return ResourceManager.GetString("You_must_provide", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property zero_disable() As String
            Get
                Return ResourceManager.GetString("zero_disable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property zero_disable2() As String
            Get
                Return ResourceManager.GetString("zero_disable2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property zero_disable3() As String
            Get
                Return ResourceManager.GetString("zero_disable3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Zwave_node() As String
            Get
                Return ResourceManager.GetString("Zwave_node", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Zwave_resync() As String
            Get
                Return ResourceManager.GetString("Zwave_resync", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Zwave_sync() As String
            Get
                Return ResourceManager.GetString("Zwave_sync", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Zwave_use() As String
            Get
                Return ResourceManager.GetString("Zwave_use", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
