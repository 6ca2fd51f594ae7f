' Builds GMT timestamp strings in the "ddd, dd-MMM-yyyy HH:mm:ss GMT" pattern and reports the
' local zone's UTC offset and daylight-saving state. GetGMTTime calls the Win32
' GetTimeZoneInformation routine, with the two private structures mirroring its native layout, and
' shifts local time by the biases it returns plus one day. GetGMTTime2 builds the same pattern
' from the runtime's own UTC conversion, without the extra day. CurrentTimeZone and CurrentDST
' read System.TimeZone directly, and no routine here shares state with another.
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports Microsoft.VisualBasic.FileIO
Imports HomeSeerAPI.ABPanels
Imports Scheduler
Imports Scheduler.Classes
Imports System.Runtime.InteropServices

Namespace SyvoNia

Module GMT_Time
    ''' <summary>
    ''' Each field is a two-byte array marshalled by value, so together they fill the eight 16-bit
    ''' words of the native SYSTEMTIME layout.
    ''' </summary>
    Private Structure SYSTEMTIME
        <VBFixedArray(1), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public wYear() As Byte
        <VBFixedArray(1), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public wMonth() As Byte
        <VBFixedArray(1), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public wDayOfWeek() As Byte
        <VBFixedArray(1), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public wDay() As Byte
        <VBFixedArray(1), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public wHour() As Byte
        <VBFixedArray(1), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public wMinute() As Byte
        <VBFixedArray(1), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public wSecond() As Byte
        <VBFixedArray(1), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public wMilliseconds() As Byte
        ''' <summary>
        ''' ReDim with an upper bound of 1 gives each array indexes 0 and 1, matching the SizeConst
        ''' of 2 in the marshalling attribute.
        ''' </summary>
        Public Sub Initialize()
            ReDim wYear(1)
            ReDim wMonth(1)
            ReDim wDayOfWeek(1)
            ReDim wDay(1)
            ReDim wHour(1)
            ReDim wMinute(1)
            ReDim wSecond(1)
            ReDim wMilliseconds(1)
        End Sub
    End Structure

    ''' <summary>
    ''' Field order must match the native structure: a 32-bit bias, then a 64-byte name buffer (32
    ''' UTF-16 characters), a SYSTEMTIME and a 32-bit bias, repeated for daylight time.
    ''' </summary>
    Private Structure TIME_ZONE_INFORMATION
        Public bias As Integer
        <VBFixedArray(63), MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Public StandardName() As Byte
        Public StandardDate As SYSTEMTIME
        Public StandardBias As Integer
        <VBFixedArray(63), MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Public DaylightName() As Byte
        Public DaylightDate As SYSTEMTIME
        Public DaylightBias As Integer
        Public Sub Initialize()
            ReDim StandardName(63)
            StandardDate.Initialize()
            ReDim DaylightName(63)
            DaylightDate.Initialize()
        End Sub
    End Structure

    Private Const TIME_ZONE_ID_UNKNOWN As Short = 0
    Private Const TIME_ZONE_ID_STANDARD As Short = 1
    ''' <summary>
    ''' As an Integer, &amp;HFFFFFFFF evaluates to -1.
    ''' </summary>
    Private Const TIME_ZONE_ID_INVALID As Integer = &HFFFFFFFF
    Private Const TIME_ZONE_ID_DAYLIGHT As Short = 2

    ''' <summary>
    ''' The structure is passed ByRef so the native call fills it in. The Integer result is compared
    ''' against the TIME_ZONE_ID constants above.
    ''' </summary>
    Private Declare Function GetTimeZoneInformation Lib "kernel32" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer

    Public Function GetGMTTime(ByRef add_day As Boolean) As String
        Dim s As String
        Dim ltime As DateTime
        Dim tzi As New TIME_ZONE_INFORMATION
        Dim i As Integer
        Dim rc As Integer
        rc = GetTimeZoneInformation(tzi)

        If rc = TIME_ZONE_ID_DAYLIGHT Then
            s = System.Text.Encoding.Unicode.GetString(tzi.DaylightName, 0, tzi.DaylightName.Length)
        Else
            s = System.Text.Encoding.Unicode.GetString(tzi.StandardName, 0, tzi.StandardName.Length)
        End If
        ' InStr is 1-based, so keeping i - 1 characters drops the first NUL and everything after
        ' it. A NUL at position 5 keeps 4 characters.
        i = InStr(s, Chr(0))
        If i > 0 Then
            s = Microsoft.VisualBasic.Left(s, i - 1)
        End If

        ltime = System.DateTime.Now
        ltime = ltime.AddDays(1) ' eh can't sync accurate using GMT all sites seem to do it this way maybe something in the HTTP header?

        ' One day past local time, shifted by bias plus the standard or daylight bias in effect. With
        ' bias 300 and daylight bias -60, local 10:00 becomes 14:00 the next day.
        Dim endtime As DateTime = ltime.AddMinutes(tzi.bias + If(rc = TIME_ZONE_ID_DAYLIGHT, tzi.DaylightBias, tzi.StandardBias))
        ' The day and month abbreviations come from the current culture, because ToString is given
        ' no culture.
        GetGMTTime = endtime.ToString("ddd, dd-MMM-yyyy HH:mm:ss ") + "GMT"
    End Function

    Public Function GetGMTTime2() As String
        Dim ltime As DateTime = System.DateTime.Now.ToUniversalTime
        GetGMTTime2 = ltime.ToString("ddd, dd-MMM-yyyy HH:mm:ss ") + "GMT"
    End Function

    ''' <summary>
    ''' Returns the offset in whole minutes, so a zone five hours behind UTC gives -300.
    ''' TotalMinutes is a Double, and assigning it to the Integer result rounds it.
    ''' </summary>
    Function CurrentTimeZone() As Integer
        Dim zone As System.TimeZone = System.TimeZone.CurrentTimeZone
        Dim offset As New TimeSpan
        offset = zone.GetUtcOffset(System.DateTime.Now)
        CurrentTimeZone = offset.TotalMinutes
    End Function

    ''' <summary>
    ''' Returns 1 while the current local time falls in daylight saving, otherwise 0.
    ''' </summary>
    Function CurrentDST() As Integer

        If TimeZone.CurrentTimeZone.IsDaylightSavingTime(Date.Now) Then
            Return 1
        End If

        Return 0

    End Function

End Module

End Namespace
