Namespace SyvoNia
Partial Class clsLogging
	''' <summary>
	''' The database log entries that pass the log page filters, each formatted by FormatLogHTML;
	''' GetLogHTML_LastID is left holding the ID of the last entry output (0 when there is none).
	''' </summary>
	Public Function GetLogHTML(ByVal Reverse As Boolean, ByVal Unused As Boolean, ByVal FirstIDToFetch As Integer, ByVal LastIDToFetch As Integer, ByVal NoHSDefaults As Boolean, ByVal NumEntries As Integer) As String
		Dim st As New System.Text.StringBuilder
		Dim row As Integer = 0
		GetLogHTML_LastID = 0
		Dim entries() As LogEntry = GetDBLogDataMatch(FirstIDToFetch, LastIDToFetch, NumEntries, Reverse)
		If entries Is Nothing Then Return ""
		For Each le As LogEntry In entries
			st.Append(FormatLogHTML(le, row, NoHSDefaults))
			GetLogHTML_LastID = le.LogId
		Next
		Return st.ToString
	End Function
End Class
End Namespace
