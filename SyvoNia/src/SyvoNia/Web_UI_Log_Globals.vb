Namespace SyvoNia
''' <summary>
''' Module fields exist once per process, so these filter settings are shared by every log page
''' request.
''' </summary>
Friend Module Web_UI_Log_Globals
	''' <summary>
	''' MinValue and MaxValue leave the date filter open by default.
	''' </summary>
	Friend Log_Date_Start As DateTime = DateTime.MinValue
	Friend Log_Date_End As DateTime = DateTime.MaxValue
	Friend Log_Time_Start_HR As Int32
	Friend Log_Time_End_HR As Int32
	Friend Log_Time_Start_MN As Int32
	Friend Log_Time_End_MN As Int32

	Friend Log_Priority As Int32
	Friend Log_ErrorCode As Int32
	Friend Log_Show_NoPri As Boolean = True
	Friend Log_Page_Filtered_Start_Index As Int32
	Friend Log_Page_Filtered_Last_Index As Int32
	Friend Log_Page_Previous_Page_Start_Index As Int32
	''' <summary>
	''' This is the number of log entries on each page.
	''' </summary>
	Friend Const LOG_PAGE_SIZE As Integer = 1000
	Friend Log_Page_Start_Col As New SortedList ' strings of logs starting with their home index ID
	Friend GetLogHTML_LastID As Int32  ' Last log ID in the current data set

	Friend Log_Type As String = ""
	Friend Log_ErrorCode_ShowAll As Boolean = False
	Friend Log_From As String = ""
	Friend Log_Entry_Text As String = ""
	Friend Log_Entry_Regex As Boolean = False
	Friend Log_Page_Index As Int32
	Friend Log_Hide_FE As Boolean = True	' default to hide file edit logs

	Friend Log_Show_From As Boolean = False
	Friend Log_Auto_Update As Boolean = True
	Friend Log_Filter_SLider_Is_Open As Boolean = False

End Module
End Namespace
