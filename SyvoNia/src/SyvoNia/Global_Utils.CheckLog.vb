Namespace SyvoNia
Partial Module Global_Utils
    ' True when a log entry's type marks it as an error / a warning ("Error", "ERROR", "Warning", "Warn" ...).
    Public Function CheckLogError(ByVal LogType As String) As Boolean
        If LogType Is Nothing Then Return False
        Return LogType.IndexOf("error", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Public Function CheckLogWarning(ByVal LogType As String) As Boolean
        If LogType Is Nothing Then Return False
        Return LogType.IndexOf("warn", StringComparison.OrdinalIgnoreCase) >= 0
    End Function
End Module
End Namespace
