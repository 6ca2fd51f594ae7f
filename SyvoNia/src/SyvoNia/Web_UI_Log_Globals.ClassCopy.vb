#If False Then ' second copy of Web_UI_Log_Globals: the callers use the module in Web_UI_Log_Globals.vb
Namespace SyvoNia
Partial Public Class Web_UI_Log_Globals
    ''' <summary>
    ''' These fields are Shared, so one filter and paging state persists across requests and is
    ''' common to every session viewing the page.
    ''' </summary>
    Public Shared Log_Date_Start As DateTime = Now
    Public Shared Log_Date_End As DateTime = DateTime.MaxValue
    ''' <summary>
    ''' A value of -1 means no hour or minute was chosen. The search post-back applies a time to a
    ''' date only when it is 0 or more.
    ''' </summary>
    Public Shared Log_Time_Start_HR As Integer = -1
    Public Shared Log_Time_Start_MN As Integer = -1
    Public Shared Log_Time_End_HR As Integer = -1
    Public Shared Log_Time_End_MN As Integer = -1
    Public Shared Log_Type As String = ""
    Public Shared Log_Entry_Text As String = ""
    Public Shared Log_Priority As Integer = -1
    Public Shared Log_ErrorCode As Integer = -1
    Public Shared Log_ErrorCode_ShowAll As Boolean = False
    Public Shared Log_From As String = ""
    Public Shared Log_Entry_Regex As Boolean = False
    Public Shared Log_Page_Filtered_Start_Index As Integer = 0 'first entry (most recent entry) of the page is at index 0
    Public Shared Log_Page_Filtered_Last_Index As Integer = 0
    ''' <summary>
    ''' Keys are page indexes (0, 1000, 2000 and so on) and values are the filtered start index used
    ''' for that page. BuildLogPanel adds a key only the first time that page is built, and the
    ''' previous-page post-back reads it back.
    ''' </summary>
    Public Shared Log_Page_Start_Col As New SortedList 'we store the first index (starting row) for each page in a collection
    Public Shared Log_Page_Index As Integer = 0  'index of the current page in our Log_Page_Start SortedList
    Public Shared Log_Page_Previous_Page_Start_Index As Integer = 0 'index of the first entry of the previous page. This should equal log_page_filtered_last_index of previous page
    Public Shared Log_Page_Previous_Index As Integer = 0 'Starting row of the previous page
    Public Shared Log_Show_NoPri As Boolean = False 'Don't filter mesages with no priority
    Public Shared Log_Auto_Update As Boolean = False

    Public Shared Log_Show_Stack As Boolean = False 'remember to show the stack trace or not
    Public Shared Log_Show_From As Boolean = False 'remember to show the from info or not
    Public Shared Log_Hide_FE As Boolean = False 'remember to hide FE entries or not

    Public Shared Log_Filter_SLider_Is_Open As Boolean = False

End Class
End Namespace
#End If
