' Builds one summary line from the status strings of devices 8490 through 8494 and writes it as
' the string of device 8519. Each non-empty string is read as leading text followed by a
' parenthesised part. If the string contains "00:00", only the text is kept; otherwise the five
' characters after "(" are put in front of it. The pieces are joined in device order with no
' separator added.
Option Explicit On
Imports Scheduler
Public Class MyCalendarEventScripts_III
    Public Sub Main(ByVal parm As Object)
        Dim s As String
        Dim i As Integer
        Dim t As String
        Dim u As String


        s = ""
        t = hs.DeviceString(8490)
        If Len(t) > 0 Then
            ' i is the number of characters before "(", so Left(t, i) gives the leading text.
            i = InStr(1, t, "(") - 1
            If InStr(t, "00:00") = 0 Then
                ' For "Dentist (09:30)", i is 8, u is "09:30", and the piece appended is "09:30
                ' Dentist ".
                u = Mid(t, i + 2, 5)
                s = s & u & " " & Left(t, i)
            Else
                s = s & Left(t, i)
            End If

        End If
        t = hs.DeviceString(8491)
        If Len(t) > 0 Then
            i = InStr(1, t, "(") - 1
            If InStr(t, "00:00") = 0 Then
                u = Mid(t, i + 2, 5)
                s = s & u & " " & Left(t, i)
            Else
                s = s & Left(t, i)
            End If

        End If
        t = hs.DeviceString(8492)
        If Len(t) > 0 Then
            i = InStr(1, t, "(") - 1
            If InStr(t, "00:00") = 0 Then
                u = Mid(t, i + 2, 5)
                s = s & u & " " & Left(t, i)
            Else
                s = s & Left(t, i)
            End If

        End If
        t = hs.DeviceString(8493)
        If Len(t) > 0 Then
            i = InStr(1, t, "(") - 1
            If InStr(t, "00:00") = 0 Then
                u = Mid(t, i + 2, 5)
                s = s & u & " " & Left(t, i)
            Else
                s = s & Left(t, i)
            End If

        End If
        t = hs.DeviceString(8494)
        If Len(t) > 0 Then
            i = InStr(1, t, "(") - 1
            If InStr(t, "00:00") = 0 Then
                u = Mid(t, i + 2, 5)
                s = s & u & " " & Left(t, i)
            Else
                s = s & Left(t, i)
            End If

        End If

        hs.SetDeviceString(8519, s, True)

    End Sub

End Class
