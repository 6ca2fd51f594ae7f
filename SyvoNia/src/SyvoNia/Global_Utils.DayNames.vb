Namespace SyvoNia
Partial Module Global_Utils
    ' Day names Sunday first (index = Date.DayOfWeek) and the twelve month names, in the current culture.
    Public Function GetDayNameArray(ByVal LowerCase As Boolean, ByVal Abbreviated As Boolean) As String()
        Dim dtf As Globalization.DateTimeFormatInfo = Globalization.CultureInfo.CurrentCulture.DateTimeFormat
        Return NameArray(If(Abbreviated, dtf.AbbreviatedDayNames, dtf.DayNames), 7, LowerCase)
    End Function

    Public Function GetMonthNameArray(ByVal LowerCase As Boolean, ByVal Abbreviated As Boolean) As String()
        Dim dtf As Globalization.DateTimeFormatInfo = Globalization.CultureInfo.CurrentCulture.DateTimeFormat
        Return NameArray(If(Abbreviated, dtf.AbbreviatedMonthNames, dtf.MonthNames), 12, LowerCase)
    End Function

    Private Function NameArray(ByVal names() As String, ByVal count As Integer, ByVal LowerCase As Boolean) As String()
        Dim r(count - 1) As String
        For i As Integer = 0 To count - 1
            r(i) = If(LowerCase, names(i).ToLower, names(i))
        Next
        Return r
    End Function
End Module
End Namespace
