' Adds extension methods that give enum display text, enum integer values, seconds per date
' interval, and fixed-size string pieces.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports HomeSeerAPI

Public Module Extensions
    ''' <summary>
    ''' Returns the DescriptionAttribute text, or else the constant's name with underscores as
    ''' spaces, so Not_Set gives "Not Set". If a lookup throws, for example on a combined flags
    ''' value that has no single field, the function returns Nothing.
    ''' </summary>
    <Extension>
    Public Function Description(EnumConstant As [Enum]) As String
        Try
            Dim fi = EnumConstant.GetType.GetField(EnumConstant.ToString)
            Dim attr() As DescriptionAttribute = DirectCast(fi.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
            If attr.Length > 0 Then
                Return attr(0).Description
            Else
                Return EnumConstant.ToString.Replace("_", " ")
            End If
        Catch

        End Try
    End Function
    ''' <summary>
    ''' Reads the constant's field value and converts it to Integer. If the field lookup throws, the
    ''' function returns 0.
    ''' </summary>
    <Extension>
    Public Function ToInt(EnumConstant As [Enum]) As Integer
        Try
            Dim fi = EnumConstant.GetType.GetField(EnumConstant.ToString)
            Return fi.GetValue(EnumConstant)
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Only Day, Hour, Minute and Second map to seconds. Any other interval, such as Week or Month,
    ''' returns 0.
    ''' </summary>
    <Extension>
    Public Function ToSeconds(EnumConstant As DateInterval) As Integer
        Try
            Dim fi As Integer
            Select Case EnumConstant
                Case DateInterval.Day
                    fi = 86400
                Case DateInterval.Hour
                    fi = 3600
                Case DateInterval.Minute
                    fi = 60
                Case DateInterval.Second
                    fi = 1
            End Select
            Return fi
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Length 10 with Blocksize 4 gives n = Ceiling(2.5) - 1 = 2, which produces pieces of 4, 4 and
    ''' 2 characters. An empty string gives n = -1 and an empty array. Blocksize must be positive.
    ''' </summary>
    <Extension>
    Public Function SizeSplit(ByVal aString As String, Blocksize As Integer) As String()

        Dim n As Integer = CInt(Math.Ceiling(aString.Length / Blocksize)) - 1
        Dim Result(0 To n) As String

        For idx As Integer = 0 To Result.Length - 1

            Result(idx) = aString.Substring(idx * Blocksize, Math.Min(Blocksize, aString.Length - idx * Blocksize))

        Next

        Return Result
    End Function
End Module
