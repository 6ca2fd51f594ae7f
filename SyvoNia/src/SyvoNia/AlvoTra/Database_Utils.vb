' Helpers for storing and loading data in SQLite. Values going into SQL text are escaped with
' DBText, DBTextQ and DBDateQ, and dates are converted to and from Unix millisecond timestamps.
' Values coming out of a SQLiteDataReader are copied into typed variables by the ReadDB overloads,
' which put in defaults for NULL columns and log read failures. DeviceSettingChanged raises a
' device change event, and DoDBConfigItem queues work on HSDB.
Imports System.IO
Imports System.Text
Imports HomeSeer.PluginSdk.Logging
Imports System.Data.SQLite
Imports HomeSeer.PluginSdk.Systems

Namespace SyvoNia.AlvoTra
Module Database_Utils

    ''' <summary>
    ''' Second-resolution text format with a fixed width, so values that share it sort as text in
    ''' time order; DFMTMS adds milliseconds.
    ''' </summary>
    Friend Const DFMT As String = "yyyy-MM-dd HH:mm:ss"
    Friend Const DFMTMS As String = "yyyy-MM-dd HH:mm:ss.fff"
    ''' <summary>
    ''' The leading % makes this a custom format that yields seven fractional-second digits
    ''' (ten-millionths).
    ''' </summary>
    Friend Const FFMT As String = "%fffffff"

    ''' <summary>
    ''' Invariant culture, so numbers and dates are formatted the same on every machine locale.
    ''' </summary>
    Public P As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    ''' <summary>
    ''' Reference point for the millisecond timestamps; it is UTC, so each conversion passes through
    ''' UTC.
    ''' </summary>
    Private ReadOnly UnixEpoch As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    
    ''' <summary>
    ''' Date.MinValue and Date.MaxValue map to the sentinels 0 and Int64.MaxValue without
    ''' arithmetic; any other date becomes milliseconds since the epoch.
    ''' </summary>
    Friend Function TsFromDate(ByVal d As Date) As Int64
        If d = Date.MinValue Then
            Return 0
        ElseIf d = Date.MaxValue Then
            Return Int64.MaxValue
        End If
        Try
            ' Local or Unspecified dates are treated as local and shifted to UTC first. For
            ' example, 00:00:01 UTC on the epoch day gives 1000. Fractional milliseconds are
            ' rounded by Convert.ToInt64, and any exception gives 0.
            Return Convert.ToInt64((d.ToUniversalTime() - UnixEpoch).TotalMilliseconds)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    
    Friend Function DateFromTs(ByVal ts As Long) As Date
        ' Zero and negative values both come back as Date.MinValue, so dates before 1970 are not
        ' restored.
        If ts <= 0 Then
            Return Date.MinValue
        End If
        Try
            ' The result has Kind Local. Because AddMilliseconds throws past the DateTime range,
            ' the Int64.MaxValue sentinel from TsFromDate comes back as Date.MinValue through the
            ' Catch.
            Return UnixEpoch.AddMilliseconds(ts).ToLocalTime()
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    ' This function must be used on ALL strings that are inserted into the database!!!
    Public Function DBText(ByRef sIn As String) As String
        ' Nothing and empty both give "". Otherwise each single quote is doubled, e.g. O'Neil
        ' becomes O''Neil. No surrounding quotes are added, so the caller must put the value
        ' inside a quoted literal.
        If sIn Is Nothing Then
            DBText = ""
        ElseIf StringIsNullOrEmpty(sIn) Then
            DBText = ""
        Else
            DBText = Replace(sIn, "'", "''") ' doubles up these single quotes (note that " is a string delimiter and will not have to be parsed (converted to double quotes))
        End If
    End Function
    ''' <summary>
    ''' Same escaping as DBText, plus the surrounding quotes. Nothing or empty gives '', an empty
    ''' SQL string rather than NULL.
    ''' </summary>
    Public Function DBTextQ(ByRef sIn As String) As String
        If sIn Is Nothing Then
            Return "''"
        ElseIf StringIsNullOrEmpty(sIn) Then
            DBTextQ = "''"
        Else
            DBTextQ = "'" & Replace(sIn, "'", "''") & "'" ' doubles up these single quotes (note that " is a string delimiter and will not have to be parsed (converted to double quotes))
        End If
    End Function
    ''' <summary>
    ''' Formats with DFMT and the invariant culture, with no time zone change; milliseconds are
    ''' dropped, so a time 250 ms past a second is written at that second.
    ''' </summary>
    Public Function DBDateQ(ByRef dteIn As Date) As String
        Return "'" & dteIn.ToString(DFMT, Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>
    ''' True only for DBNull; a Nothing reference returns False.
    ''' </summary>
    Public Function CheckNull(ByRef CheckItem As Object) As Boolean ' special function to check for DBNULL class
        If TypeOf CheckItem Is System.DBNull Then
            CheckNull = True
        Else
            CheckNull = False
        End If
    End Function
    ''' <summary>
    ''' Copies clsitem into the ByRef dbitem only when they differ. Any itype containing STRING, in
    ''' any case, takes the string branch; everything else is compared late-bound.
    ''' </summary>
    Public Sub DBItemCheck(ByRef dbitem As Object, ByRef clsitem As Object, ByVal itype As String)

        If InStr(itype.ToUpper, "STRING") > 0 Then ' strings
            ' DBNull is compared as "", so a DBNull field and an empty class value count as equal
            ' and dbitem stays DBNull.
            If CStr(IIf(TypeOf dbitem Is System.DBNull, "", dbitem)) <> clsitem Then
                ' A Nothing dbitem paired with an empty clsitem is left as Nothing.
                If (dbitem Is Nothing) And (clsitem = "") Then Exit Sub
                dbitem = clsitem
            End If
        Else
            ' In the non-string branch, DBNull is replaced without comparing, since comparing
            ' DBNull with <> would not give a usable result.
            If TypeOf dbitem Is System.DBNull Then
                dbitem = clsitem
                Exit Sub
            End If
            If dbitem <> clsitem Then
                dbitem = clsitem
            End If
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' dv and What must both be present, and What must not be only whitespace. What is a
    ''' comma-separated list of property names.
    ''' </summary>
    Friend Sub DeviceSettingChanged(ByRef dv As Scheduler.Classes.DeviceClass, ByVal What As String)
        Try
            If dv Is Nothing Then Exit Sub
            If What Is Nothing Then
                Exit Sub
            ElseIf String.IsNullOrEmpty(What) OrElse String.IsNullOrEmpty(What.Trim()) Then
                Exit Sub
            End If

            ' Entries are not trimmed, so " Name" with a space matches no case below; matching is
            ' case-insensitive through ToLower.
            Dim arrStrings() As String = Split(What, ",")
            If arrStrings Is Nothing Then Exit Sub
            If arrStrings.Count < 1 Then Exit Sub

            Dim bDeviceRequiresAChange As Boolean = False
            ' The scan stops at the first entry in the group that sets bDeviceRequiresAChange;
            ' entries that match no case are skipped silently.
            For Each sProp As String In arrStrings
                If StringIsNullOrEmpty(sProp) Then Continue For

                Select Case sProp.ToLower
                    Case "Support_UShort".ToLower
                        bDeviceRequiresAChange = True
                    Case "Support_Byte".ToLower
                        bDeviceRequiresAChange = True
                    Case "InterfaceInstance".ToLower
                    Case "Buttons".ToLower
                    Case "Can_Dim".ToLower
                        bDeviceRequiresAChange = True
                    Case "Dev_Type_String".ToLower
                    Case "DeviceType"
                        bDeviceRequiresAChange = True
                    Case "Interface".ToLower
                        bDeviceRequiresAChange = True
                    Case "IOMisc".ToLower
                    Case "IOType".ToLower
                    Case "Location".ToLower
                    Case "Location2".ToLower
                    Case "Misc".ToLower
                        bDeviceRequiresAChange = True
                    Case "Name".ToLower
                    Case "Ref".ToLower
                    Case "Relationship".ToLower
                        bDeviceRequiresAChange = True
                    Case "Status_Support".ToLower
                        bDeviceRequiresAChange = True
                    Case "Technology".ToLower
                        bDeviceRequiresAChange = True
                    Case "VSPairs".ToLower
                        bDeviceRequiresAChange = True
                    Case "VGPairs".ToLower
                        bDeviceRequiresAChange = True
                End Select
                If bDeviceRequiresAChange = True Then Exit For
            Next
            ' The event is raised for every non-empty What, carrying the whole original list and
            ' the device's HSRef, whatever the loop found.
            SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Change, What)

        Catch ex As Exception
            ' Errors are logged and swallowed, so callers never see an exception from here.
            fDEBUG_STATUS_CHANGE("DeviceSettingChanged threw an exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Queues DoWhat on HSDB when it exists. It returns True even when nothing was queued, so the
    ''' result does not confirm the work.
    ''' </summary>
    Friend Function DoDBConfigItem(ByVal DoWhat As Scheduler.Classes.DBDoWhat, Optional ByVal SaveThis As Object = Nothing, Optional ByVal ref As Integer = 0) As Boolean
        If Not HSDB Is Nothing Then HSDB.QueueTask(DoWhat)
        Return True
    End Function

#Region " Read DB helper fuctions "
    ''' <summary>
    ''' Each ReadDB overload is chosen by Obj's type and fills it from column i. NULL gives that
    ''' type's default. When SQLreader is Nothing or the read throws, Obj keeps its prior value; a
    ''' throw is also logged with the column name.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As String, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = ""
            Else
                Obj = SQLreader.GetString(i)
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' GetInt32 throws if the column holds text that cannot be read as an integer; that case lands
    ''' in the Catch and Obj keeps its prior value.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Int32, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetInt32(i)
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' NULL becomes Date.MinValue, the same sentinel that TsFromDate maps to 0.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Date, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Date.MinValue
            Else
                Obj = SQLreader.GetDateTime(i)
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' GetInt16 is used here; a value that fails to read ends in the Catch and leaves Obj
    ''' unchanged.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Int16, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetInt16(i)
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' NULL reads as False, so an absent flag cannot be told apart from a stored false.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Boolean, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = False
            Else
                Obj = SQLreader.GetBoolean(i)
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' NULL reads as 0, so a missing reading cannot be told apart from a stored zero.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Double, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetDouble(i)
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Uses GetFloat, the reader's name for single precision.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Single, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetFloat(i)
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' GetByte is used here; a value that fails to read ends in the Catch and leaves Obj unchanged.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Byte, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetByte(i)
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the current item into an Decimal data type and handles nulls
    ''' </summary>
    ''' <param name="Obj">Decimal to write results to</param>
    ''' <param name="SQLreader">Database reader to read data from</param>
    ''' <param name="i">Current column index</param>
    Friend Sub ReadDB(ByRef Obj As Decimal, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        ' NULL reads as 0, the same as every numeric overload here.
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetDecimal(i)
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub
    ''' <summary>
    ''' NULL reads as 0, which DateFromTs also turns into Date.MinValue when this holds a timestamp.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Int64, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetInt64(i)
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' NULL gives Nothing, not an empty array, so callers must check for Nothing before using
    ''' Length.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj() As Byte, ByRef SQLreader As SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Nothing
            Else
                Dim b As Array
                b = GetBytesUtil(SQLreader, i)
                Obj = b
            End If
        Catch ex As Exception
            ' log error
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole blob in 2048-byte chunks until GetBytes returns 0. For a 5000-byte value the
    ''' reads return 2048, 2048, 904 and then 0, at offsets 0, 2048, 4096 and 5000, and the stream
    ''' ends with 5000 bytes.
    ''' </summary>
    Friend Function GetBytesUtil(reader As SQLiteDataReader, i As Integer) As Byte()
        Const ChunkSize = 2048
        Dim chunk = New Byte(ChunkSize - 1) {}
        Dim bytesRead As Long
        Dim fieldOffset As Long = 0

        Using stream = New MemoryStream()
            bytesRead = reader.GetBytes(i, fieldOffset, chunk, 0, chunk.Length)
            Do While bytesRead > 0
                ' Copying only bytesRead bytes into an exact-size array keeps the stale tail of
                ' chunk from the previous read out of the stream on a short last read.
                Dim actual As Byte() = New Byte(CInt(bytesRead - 1)) {}
                Buffer.BlockCopy(chunk, 0, actual, 0, Convert.ToInt32(bytesRead))
                stream.Write(actual, 0, actual.Length)
                fieldOffset += bytesRead
                bytesRead = reader.GetBytes(i, fieldOffset, chunk, 0, chunk.Length)
            Loop
            ' ToArray returns a new array, so the result stays valid after the Using block
            ' disposes the stream.
            Return stream.ToArray()
        End Using
    End Function

#End Region


End Module
End Namespace
