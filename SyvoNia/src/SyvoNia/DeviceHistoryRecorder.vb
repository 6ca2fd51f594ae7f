Imports Scheduler.Classes

Namespace SyvoNia

    ''' <summary>
    ''' Records device status and value changes to the device history database.
    ''' 
    ''' RecordChange only decides whether a record should be made (per the device's history mode
    ''' and rate limiting), then enqueues the record and returns. All database I/O happens on a
    ''' dedicated background thread.
    '''
    ''' If the database does not accept a batch, the records stay queued and are tried again on
    ''' a later pass. The pending queue is bounded (see MAX_PENDING) so a database that keeps
    ''' refusing writes cannot consume unbounded memory.
    ''' </summary>
    Friend Class DeviceHistoryRecorder

        Private Const MAX_PENDING As Integer = 50000
        Private Const IDLE_WAIT_MS As Integer = 5000

        ' Pending history records awaiting write.
        Private ReadOnly mQueue As Generic.Queue(Of AlvoTra.HistoryRecord)
        Private ReadOnly mQueueLock As New Object
        ' Last-recorded timestamps per device used to rate limit history data.
        Private ReadOnly mLastValueRecorded As Concurrent.ConcurrentDictionary(Of Integer, Long)
        Private ReadOnly mLastStringRecorded As Concurrent.ConcurrentDictionary(Of Integer, Long)

        ' Event triggered to let the thread know there is something in the queue
        Private History_ARE As New System.Threading.AutoResetEvent(False)
        ' The history thread
        Private History_Thread As System.Threading.Thread = Nothing

        Private mShuttingDown As Boolean = False
        Private mDroppedWarned As Boolean = False

        Public Sub New()
            mQueue = New Generic.Queue(Of AlvoTra.HistoryRecord)
            mLastValueRecorded = New Concurrent.ConcurrentDictionary(Of Integer, Long)
            mLastStringRecorded = New Concurrent.ConcurrentDictionary(Of Integer, Long)
        End Sub

        ''' <summary>
        ''' True if history can be recorded for this device
        ''' </summary>
        Friend Shared Function Supports(dv As DeviceClass) As Boolean
            If dv Is Nothing Then Return False
            Return dv.Version < 4.0 OrElse dv.Relationship(Nothing) = HomeSeerAPI.Enums.eRelationship.Child
        End Function

        ''' <summary>
        ''' Called when a device is updated. Decides whether to record a history value and, if so,
        ''' queues the record for the background thread so the calling thread is not blocked.
        ''' </summary>
        Public Sub RecordChange(ByRef dv As DeviceClass, ByVal valueChanged As Boolean, ByVal stringChanged As Boolean, ByVal invalid As Boolean)
            Try
                If Not gEnableHistory Then Exit Sub
                If dv Is Nothing Then Exit Sub
                If mShuttingDown Then Exit Sub
                If Not DeviceHistoryRecorder.Supports(dv) Then Exit Sub

                Dim mode As Scheduler.Classes.eDeviceHistoryMode = dv.HistoryMode
                If mode = Scheduler.Classes.eDeviceHistoryMode.None Then Exit Sub

                Dim recordValue As Boolean = (mode = Scheduler.Classes.eDeviceHistoryMode.Graph OrElse mode = Scheduler.Classes.eDeviceHistoryMode.StatusAndGraph)
                Dim recordString As Boolean = (mode = Scheduler.Classes.eDeviceHistoryMode.Status OrElse mode = Scheduler.Classes.eDeviceHistoryMode.StatusAndGraph)

                ' A value change is recorded whenever the value changes or goes invalid. A string
                ' is recorded only when the string changes.
                recordValue = recordValue AndAlso (valueChanged OrElse invalid)
                recordString = recordString AndAlso stringChanged

                If Not recordValue AndAlso Not recordString Then Exit Sub

                Dim dvRef As Integer = dv.HSRef
                Dim nowTs As Long = AlvoTra.Database_Utils.TsFromDate(Now)
                Dim minIntervalMs As Integer = dv.HistoryMinIntervalMs
                If minIntervalMs < 0 Then minIntervalMs = gHistoryMinIntervalMs

                If minIntervalMs > 0 Then
                    Dim last As Long = 0
                    If recordValue AndAlso mLastValueRecorded.TryGetValue(dvRef, last) AndAlso (nowTs - last) < minIntervalMs Then recordValue = False
                    If recordString AndAlso mLastStringRecorded.TryGetValue(dvRef, last) AndAlso (nowTs - last) < minIntervalMs Then recordString = False
                    If Not recordValue AndAlso Not recordString Then Exit Sub
                End If

                If recordValue Then mLastValueRecorded(dvRef) = nowTs
                If recordString Then mLastStringRecorded(dvRef) = nowTs

                Dim data As New AlvoTra.HistoryRecord
                data.Ref = dvRef
                data.Ts = nowTs

                If recordValue Then
                    If invalid Then
                        data.Value = Nothing
                        data.Flags = data.Flags Or 1
                    Else
                        data.Value = dv.HSdevValue
                    End If
                End If
                If recordString Then data.Str = If(dv.HSdevString, "")

                ' Hand this record off to the recorder thread and return immediately so the thread
                ' calling RecordChange is not blocked or slowed down.
                Enqueue(data)

            Catch ex As Exception
                fDEBUG_STATUS_CHANGE("DeviceHistoryRecorder.RecordChange threw an exception: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Hands a record off to the background recorder thread
        ''' </summary>
        Private Sub Enqueue(ByRef HR As AlvoTra.HistoryRecord)
            SyncLock mQueueLock
                If mQueue.Count >= MAX_PENDING Then
                    mQueue.Dequeue() ' Drop the oldest pending record to make room
                    If Not mDroppedWarned Then
                        mDroppedWarned = True
                        WriteMon("Error", "The device history queue is full (" & MAX_PENDING.ToString() & " records) - the history database is not accepting writes and older records are being dropped.", "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
                    End If
                End If
                mQueue.Enqueue(HR)
            End SyncLock
            StartOrSignalWorker()
        End Sub

        ''' <summary>
        ''' Starts the history thread, if it is not already running, otherwise signals it to run
        ''' </summary>
        Private Sub StartOrSignalWorker()
            Try
                If History_ARE Is Nothing Then History_ARE = New System.Threading.AutoResetEvent(False)
                History_ARE.Set()

                SyncLock mQueueLock
                    Dim blnNeedNew As Boolean = False
                    If History_Thread Is Nothing Then
                        blnNeedNew = True
                    Else
                        If Not History_Thread.IsAlive Then blnNeedNew = True
                    End If

                    If blnNeedNew AndAlso Not mShuttingDown Then
                        History_Thread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf DataProc))
                        History_Thread.Name = "HistoryDataProc_" & GTS()
                        History_Thread.IsBackground = True
                        History_Thread.Start()
                    End If
                End SyncLock
            Catch ex As Exception
                fDEBUG_STATUS_CHANGE("Exception starting the device history thread: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The thread method that waits for records to be put into the queue. It will then
        ''' take these records and add them to the database
        ''' </summary>
        Private Sub DataProc()
            Dim errorLogged As Boolean = False
            Try
                While True
                    If mShuttingDown Then Exit While
                    If Scheduler.Global_Vars.gPauseSystem Then
                        ' System paused.
                        History_ARE.WaitOne(IDLE_WAIT_MS, False)
                    Else
                        Dim added As Boolean = FlushOnce(errorLogged)
                        ' If records were written there may be more on the queue, so go again
                        ' right away; otherwise back off and wait.
                        If Not (added AndAlso PendingCount() > 0) Then
                            History_ARE.WaitOne(IDLE_WAIT_MS, False)
                        End If
                    End If
                End While
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                WriteMon("Error", "The device history processing thread encountered an exception: " & ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub

        ''' <summary>
        ''' The number of records currently waiting to be written
        ''' </summary>
        Private Function PendingCount() As Integer
            SyncLock mQueueLock
                Return mQueue.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' Takes what is currently waiting in the queue and adds it to the database with a single
        ''' AddRecords call. If the database rejects the batch the records are put back at the
        ''' front of the queue (up to MAX_PENDING) and will be picked up again on a later pass.
        ''' Returns True if the queued records were accepted by the database.
        ''' </summary>
        Private Function FlushOnce(ByRef ErrorLogged As Boolean) As Boolean
            If HSDBHistory Is Nothing Then Return False

            Dim batch As List(Of AlvoTra.HistoryRecord) = Nothing
            SyncLock mQueueLock
                If mQueue.Count = 0 Then Return False
                batch = New List(Of AlvoTra.HistoryRecord)(mQueue)
                mQueue.Clear()
            End SyncLock

            If HSDBHistory.AddRecords(batch) Then
                ErrorLogged = False
                mDroppedWarned = False
                Return True
            End If

            If Not ErrorLogged Then
                WriteMon("Error", "Device history data failed to be added to the history database - see the log for possible reasons.", "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
                ErrorLogged = True
            End If

            SyncLock mQueueLock
                Dim items() As AlvoTra.HistoryRecord = mQueue.ToArray()
                mQueue.Clear()
                For Each rec As AlvoTra.HistoryRecord In batch
                    If mQueue.Count >= MAX_PENDING Then Exit For
                    mQueue.Enqueue(rec)
                Next
                For Each Item As AlvoTra.HistoryRecord In items
                    If mQueue.Count >= MAX_PENDING Then Exit For
                    mQueue.Enqueue(Item)
                Next
            End SyncLock
            Return False
        End Function

        Public Sub ForgetDevice(ByVal dvRef As Integer)
            Try
                Dim l As Long
                mLastValueRecorded.TryRemove(dvRef, l)
                mLastStringRecorded.TryRemove(dvRef, l)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Stops recording new data and flushes as much of the pending queue as the database allows.
        ''' Any records still queued at shutdown are discarded when the process exits.
        ''' </summary>
        Public Sub Shutdown()
            Try
                mShuttingDown = True
                Dim ErrorLogged As Boolean = False
                ' Try a few times to flush the pending queue
                For i As Integer = 0 To 2
                    If PendingCount() = 0 Then Exit For
                    If Not FlushOnce(ErrorLogged) Then Exit For
                Next
                If History_ARE IsNot Nothing Then History_ARE.Set()
            Catch ex As Exception
                fDEBUG_STATUS_CHANGE("Exception shutting down the device history recorder: " & ex.Message)
            End Try
        End Sub
    End Class
End Namespace
