''' <summary>
''' One web/system user as kept in UserList and users.cfg. Rights holds the USER_* bits of
''' Global_Vars2 (guest 1, admin 2, local 4, normal 8); page_access holds the ePAGE_ACCESS bits a
''' normal user is allowed (127 = all pages).
''' </summary>
Public Class Users
    Public username As String = ""
    Public password As String = ""
    Public Rights As Integer
    Public page_access As Integer
    Public id As Integer

    Public Enum eRights As Integer
        isGuest = USER_GUEST
        isAdmin = USER_ADMIN
        useLocalHSPlugin = USER_LOCAL
        isNormal = USER_NORMAL
    End Enum

    ''' <summary>
    ''' The rights a user is given in setup. A speaker client may connect as a local or an admin
    ''' user.
    ''' </summary>
    Public Enum eUserRights As Integer
        none = 0
        guest = USER_GUEST
        admin = USER_ADMIN
        normal = USER_NORMAL
        guest_local = USER_GUEST Or USER_LOCAL
        admin_local = USER_ADMIN Or USER_LOCAL
        normal_local = USER_NORMAL Or USER_LOCAL
        SpeakerConnect = USER_LOCAL
        AdminConnect = USER_ADMIN
    End Enum

    ''' <summary>
    ''' Page bits in the order of the setup check boxes: events, counters/timers, log, cameras,
    ''' device control, plug-ins, dashboards.
    ''' </summary>
    Public Enum ePAGE_ACCESS As Integer
        Event_Access = 1
        Events = Event_Access
        Counters_Access = 2
        Log_Access = 4
        PAGE_ACCESS_EVENTLOG = Log_Access
        Camera_Access = 8
        Device_Control = 16
        CONTROL = Device_Control
        Plugin_Management = 32
        Dashboard_Access = 64
        VIEW_EVENTS = Event_Access
        VIEW_COUNTERSTIMERS = Counters_Access
        VIEW_LOG = Log_Access
    End Enum

    Public Enum ePageAccess As Integer
        events_page = ePAGE_ACCESS.Event_Access
        counters_timers_page = ePAGE_ACCESS.Counters_Access
        event_log_page = ePAGE_ACCESS.Log_Access
    End Enum
End Class
