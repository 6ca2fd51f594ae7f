Imports System.Web
Imports Scheduler

Namespace SyvoNia
Partial Class Web_Server
    Public Enum run_status_values
        RUN_STATUS_RUNNING = 1
        RUN_STATUS_START_ERROR = 2
        RUN_STATUS_NOT_STARTED = 3
    End Enum

    ''' <summary>
    ''' Tracks failed logins for one address. A non-blank address starts with status OK. A null or
    ''' blank address leaves the status Unknown and records no IP.
    ''' </summary>
    Class IPAddressTrack
        Public Enum IPAT_Status
            OK = 1            ' OK to proceed to log in and establish a session
            Block = 2         ' No logging in, no sessions, no nothing - drop socket connection
            Unknown = 0       ' unknow status - just starting
        End Enum

        Public Enum BType
            Temporary = 1     ' temporary block until restart, even if blocked with permanent
            Permanent = 2           ' stays across restarts
            Not_Set = 0           ' not used at this point
        End Enum

        ''' <summary>
        ''' Hit and Block raise Blocked, and Reset raises UnBlocked. Handlers receive this instance
        ''' and save its state.
        ''' </summary>
        Event Blocked(ByRef Sender As IPAddressTrack)
        Event UnBlocked(ByRef Sender As IPAddressTrack)
        Dim IP As String = ""
        Dim Stat As IPAT_Status = IPAT_Status.Unknown
        Dim Initialized As Boolean = False

        Public IPBlock_Type As BType   ' no blocking if not blocked, then will be timer or permanent at time of blocking
        Public Block_Time As Stopwatch
        Private HitCol As List(Of DateTime)

        Public Sub New(ByVal Address As String)
            If Not Address Is Nothing Then
                If Not Address.Trim = "" Then
                    IP = Address
                    Initialized = True
                    Stat = IPAT_Status.OK ' we've not logged a failure or been blocked if class is just being initialized
                End If
            End If
        End Sub

        Public ReadOnly Property Status As IPAT_Status
            Get
                Return Stat
            End Get
        End Property

        Public ReadOnly Property IPAddress As String
            Get
                Return IP
            End Get
        End Property


        Public Sub Hit() ' call when a bad login/password occurs
            ' failed login / password HIT this can block the address forwever (until next boot)
            ' if the device type is permanent
            If Stat = IPAT_Status.Block Then Exit Sub

            ' Hit never blocks a Permanent address; only Block changes its status.
            If IPBlock_Type = BType.Permanent Then Exit Sub

            ' Not_Set becomes Temporary on the first recorded failure.
            If IPBlock_Type = BType.Not_Set Then IPBlock_Type = BType.Temporary ' if it was set to permanent we won't touch it

            ' Temp block types only past this point

            ' Establish instance collection of Date/Times
            If HitCol Is Nothing Then
                HitCol = New List(Of DateTime)

                If (gDebug And DebugType.DEBUG_IPBlock) = DebugType.DEBUG_IPBlock Then
                    fDEBUG_SERVER("IPBlocking: HIT created a new time collection for address: " & IP)
                End If
            End If

            ' Establish current date/time and save it in a list
            Dim HitTime As DateTime = DateTime.Now
            ' Times are kept in arrival order, oldest first, so RemoveAt(0) below drops the
            ' oldest. The window check first runs on hit number IPBlock_Failures + 2, after
            ' trimming to IPBlock_Failures + 1 entries.
            HitCol.Add(HitTime)

            ' Check count vs max and reduce as needed
            If HitCol.Count > IPBlock_Failures + 1 Then
                If (gDebug And DebugType.DEBUG_IPBlock) = DebugType.DEBUG_IPBlock Then
                    fDEBUG_SERVER("IPBlocking: HIT has " & HitCol.Count.ToString & " entries - removing until it is down to " & (IPBlock_Failures + 1).ToString & " for address: " & IP)
                End If

                While (HitCol.Count <> IPBlock_Failures + 1)
                    HitCol.RemoveAt(0)
                End While

                ' Once we are at the max, run the time comparisons
                ' Get the first time
                Dim T1 As DateTime
                Dim T2 As DateTime

                ' If ip fail hit counts is 3 then we will have 4 hits in the HitCol collection list at this point
                For T = 0 To HitCol.Count - 2
                    ' Grab the next entry time
                    T1 = HitCol.Item(T)
                    T2 = HitCol.Item(T + 1)

                    ' Blocks only when every gap between neighbouring kept hits is within the
                    ' interval; a gap exactly equal to it still counts. Example: with
                    ' IPBlock_Failures 3 and 10 s, hits at 0, 4, 9 and 15 s block, while 0, 4, 20
                    ' and 25 s do not. Leaving through the GoTo keeps the trimmed list, so the
                    ' oldest hit drops off on the next failure.
                    If (T2.Subtract(T1) > New TimeSpan(0, 0, 0, IPBlock_Fail_IntervalSeconds)) Then
                        ' Even if the hit is down to the max count, 
                        ' we don't block, so bail out - this entry just drops off the count
                        GoTo UnLockHit
                    End If
                Next

                If (gDebug And DebugType.DEBUG_IPBlock) = DebugType.DEBUG_IPBlock Then
                    fDEBUG_SERVER("IPBlocking: HIT has " & (HitCol.Count - 2).ToString & " entries less than " & IPBlock_Fail_IntervalSeconds.ToString & " apart (failure interval) for address: " & IP & " Hit times are: ")
                End If
                ' log all <= IP_Fail_Interval hit times
                For t = 0 To HitCol.Count - 2

                    ' Grab the next entry time
                    T1 = HitCol.Item(t)
                    T2 = HitCol.Item(t + 1)
                    If (gDebug And DebugType.DEBUG_IPBlock) = DebugType.DEBUG_IPBlock Then
                        fDEBUG_SERVER("IPBlocking: HIT times: " & T1.ToLongTimeString & "/" & T2.ToLongTimeString & " which is an interval of " & T2.Subtract(T1).ToString & " for address: " & IP)
                    End If
                Next

                ' IF WE made it to here we've got a situation that should be blocked
                If (gDebug And DebugType.DEBUG_IPBlock) = DebugType.DEBUG_IPBlock Then
                    fDEBUG_SERVER("IPBlocking: HIT is BLOCKING " & IP)
                End If
                ' From here on, Hit returns at its first check until Reset is called.
                Stat = IPAT_Status.Block ' sets the global status to block and drops out of the handle IP procedure

                ' fire an event that caused the instance to save ini entries to prevent reprocessing
                RaiseEvent Blocked(Me)
                ' nothing else needed
            End If

UnLockHit:

        End Sub

        ''' <summary>
        ''' Blocks whatever IPBlock_Type is and leaves the hit history untouched.
        ''' </summary>
        Public Sub Block() ' call to block an IP (the IP send a UDP command to block)
            Stat = IPAT_Status.Block                      ' sets the global status to block and drops out of the handle IP procedure
            RaiseEvent Blocked(Me) ' fire event to save ini data
        End Sub

        ''' <summary>
        ''' Only the status changes. Recorded hit times and IPBlock_Type stay, so the next Hit still
        ''' compares against earlier failures.
        ''' </summary>
        Public Sub Reset() ' call to clear the IP and reset it (IP send UDP command to unblock)
            Stat = IPAT_Status.OK
            RaiseEvent UnBlocked(Me) ' fire event to save ini data
        End Sub

    End Class

    Private Class StateObject1
        Public workSocket As System.Net.Sockets.Socket
        Public Buffer(1024) As Byte
        Public Shared BufferSize As Integer = 1024
    End Class

    ''' <summary>
    ''' Both overrides only forward to the base page builder.
    ''' </summary>
    Public Class confPageBuilder
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder
        Public Sub New(pagename As String)
            MyBase.New(pagename)
        End Sub


        Public Overrides Function postBackProc(ByRef state As StateObject, Data As String) As String
            Return MyBase.postBackProc(state, Data)
        End Function

        Public Overrides Function GetPage(ByRef state As StateObject, queryString As String) As String
            Return MyBase.GetPage(state, queryString)
        End Function
    End Class

    Private Class RDC
        Public dvRef As Integer = 0
        Public key As String = ""
    End Class


End Class
End Namespace
