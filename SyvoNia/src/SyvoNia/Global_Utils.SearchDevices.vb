Imports Scheduler

Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>Searches a device's text (name, locations, address, code, string, note, script) for text, as
    ''' SearchEvents does for events. Keys are location2_location_name_ref; each value a SearchResult with dv set.</summary>
    Public Function SearchDevices(ByVal LookFor As String, ByVal CaseSensitive As Boolean, ByVal RegExpression As Boolean, ByVal d As Classes.DeviceClass) As SortedList
        Dim SearchResults As New SortedList
        If d Is Nothing OrElse LookFor Is Nothing OrElse LookFor.Trim = "" Then Return SearchResults
        Try
            Dim sr As New SearchResult
            If SearchUtil(LookFor, d.Name(Nothing), CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "Name, ")
            If SearchUtil(LookFor, d.Location(Nothing), CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "Location, ")
            If SearchUtil(LookFor, d.Location2(Nothing), CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "Location2, ")
            If SearchUtil(LookFor, d.Address(Nothing), CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "Address, ")
            If SearchUtil(LookFor, d.Code(Nothing), CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "Code, ")
            If SearchUtil(LookFor, d.devString(Nothing), CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "String, ")
            If SearchUtil(LookFor, d.UserNote(Nothing), CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "Note, ")
            If SearchUtil(LookFor, d.ScriptName(Nothing), CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "Script, ")
            If sr.WhereFrom.EndsWith(", ") Then sr.WhereFrom = sr.WhereFrom.Substring(0, sr.WhereFrom.Length - 2)
            If sr.WhereFrom.Trim = "" Then Return SearchResults
            sr.dv = d
            SearchResults.Add(d.Location2(Nothing) & "_" & d.Location(Nothing) & "_" & d.Name(Nothing) & "_" & d.Ref(Nothing).ToString, sr)
        Catch ex As Exception
            WriteMon("Error", "Exception processing devices in SearchDevices: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Return SearchResults
    End Function

End Module
End Namespace
