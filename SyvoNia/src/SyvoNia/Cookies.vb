' Reads cookie name/value pairs out of the raw header lines held in the public state field, which
' must be set before any lookup or count. The default Item property passes its index, as a string,
' to GetCookie, and count walks the same headers with the same parsing. Both catch their own
' errors and log them with the remote address, so callers see Nothing or a partial count rather
' than an exception.
Imports Scheduler
Imports System.Web
Imports HomeSeerAPI
Imports System.Net

Namespace SyvoNia
<System.Runtime.InteropServices.ComVisible(True)>
Public Class Cookies
    Public state As StateObject

    ''' <summary>
    ''' Picks any header line that contains "cookie" in any case and takes the text after its first
    ''' colon. It splits that text on ";" and then splits each piece at its first "=". The first
    ''' pair whose trimmed name exactly matches the trimmed find_name, case-sensitively, is
    ''' returned. For example, "Cookie: a=1; t=x=y" with find_name "t" returns "x=y".
    ''' </summary>
    Private Function GetCookie(ByVal find_name As String) As Object
        Try
            For Each st As String In state.hdrs
                If InStr(1, UCase(st), "COOKIE") = 0 Then Continue For
                Dim s As Integer
                s = InStr(1, st, ":")
                If (s <> 0) Then
                    Dim cs As String = Mid(st, s + 1)
                    Dim sc As String() = Split(cs, ";")
                    If Not sc Is Nothing Then
                        Dim i As Integer
                        For i = 0 To UBound(sc)
                            ' Skips empty pieces from a trailing or doubled ";", and also skips
                            ' pieces without "=".
                            If sc(i) = "" Then Continue For
                            cs = sc(i)
                            s = InStr(1, cs, "=")
                            If (s <> 0) Then
                                Dim cn As String
                                Dim cv As String
                                cn = Mid(cs, 1, s - 1)
                                cv = Mid(cs, s + 1)
                                cn = cn.Trim
                                cv = cv.Trim
                                If (find_name.Trim = cn) Then Return cv
                            End If
                        Next
                    End If

                End If
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Error getting cookie " & find_name & " at " & state.remoteip & ", " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        ' Reached when nothing matches or an error was logged.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives Nothing both for a missing cookie and when the index can't be turned into a string.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Object) As Object
        Get
            Try
                Return GetCookie(CStr(index))
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Counts every piece containing "=", including duplicate names and pieces from several cookie
    ''' headers. For "Cookie: a=1; b; c=2" it returns 2.
    ''' </summary>
    Public Function count() As Short
        Dim st As String
        Dim s, i As Integer
        Dim cs As String
        Dim sc() As String

        count = 0
        Try
            For Each st In state.hdrs
                If InStr(1, UCase(st), "COOKIE") = 0 Then Continue For
                s = InStr(1, st, ":")
                If (s <> 0) Then
                    cs = Mid(st, s + 1)
                    sc = Split(cs, ";")
                    For i = 0 To UBound(sc)
                        If sc(i) = "" Then Continue For
                        cs = sc(i)
                        s = InStr(1, cs, "=")
                        If (s <> 0) Then
                            count = count + 1
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Error counting cookies for " & state.UserName & " at " & state.remoteip & ", " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Function
End Class
End Namespace
