' Manages up to 101 serial ports, indexed 0 to 100, through a shared table of per-port state
' objects. OpenComPort fills a slot and opens its serial object. A background poll thread reads
' each open port and queues the received chunks. A second background thread drains that queue and
' either buffers the text or passes it to a callback script. Writes go the other way: callers
' enqueue bytes on the port's write queue and block until the poll thread has sent them.
' GetComPortData takes whatever text has been buffered.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Text

Namespace SyvoNia
Public Class clsComPorts

	''' <summary>
	''' Slot for one port: valid means a ScrCom was created for the slot and is kept for reuse, and
	''' com_open means the serial object is currently open.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)> _
						Private Structure comitems
		Dim sc As clsComPorts.ScrCom
		Dim com_open As Boolean
		Dim valid As Boolean
	End Structure

	Const MAX_COM_PORTS As Integer = 100

	Private ComCheckThread As Thread
	Private ScrComHandlerThread As Thread


	Private Shared ScrComHandlerQ As Queue
	''' <summary>
	''' A VB array bound of 100 gives indexes 0 to 100, which is why the range checks below reject
	''' only port &gt; MAX_COM_PORTS.
	''' </summary>
	Private Shared ScrComObjects(MAX_COM_PORTS) As comitems
	Private Shared ScrComHandlerQ_real As New Queue
	''' <summary>
	''' Set by com_read after each enqueue to wake the handler thread. An AutoResetEvent stays
	''' signalled until a wait consumes it, so a Set that lands between the Count check and WaitOne
	''' is not lost.
	''' </summary>
	Private Shared SCR_AREV As New AutoResetEvent(False)

	''' <summary>
	''' The queue, table and event are Shared, so every instance creates its own pair of threads
	''' that all work on the same port table.
	''' </summary>
	Public Sub New()
		ScrComHandlerQ = Queue.Synchronized(ScrComHandlerQ_real)
		ComCheckThread = New Thread(AddressOf ComCheckThreadProc)
		ComCheckThread.Name = "(System)_" + ThreadDate() + "_COM Port Monitor Starter"
		ComCheckThread.IsBackground = True
		ComCheckThread.Start()
		ScrComHandlerThread = New Thread(AddressOf ScrComHandlerThreadProc)
		ScrComHandlerThread.Name = "(System)_" + ThreadDate() + "_COM Port Data Handler"
		ScrComHandlerThread.IsBackground = True
		ScrComHandlerThread.Start()
	End Sub

	''' <summary>
	''' Drains every queued chunk in arrival order and then blocks on SCR_AREV instead of spinning.
	''' An exception in one chunk is logged and does not stop the thread.
	''' </summary>
	Private Sub ScrComHandlerThreadProc()
		While (True)
			If ScrComHandlerQ.Count > 0 Then
				Do
					Dim d1 As rcv_data
					d1 = CType(ScrComHandlerQ.Dequeue, rcv_data)
					If (Not d1 Is Nothing) Then
						Try
							ScrComHandler(d1.port, d1.databuffer)
						Catch ex As Exception
							WriteMon("Warning", "In COM port receive handler: " + ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
						End Try
					End If
				Loop While ScrComHandlerQ.Count > 0
			Else
				SCR_AREV.WaitOne()
			End If
		End While
	End Sub

	Private Sub ScrComHandler(port As Integer, databuffer As Byte())
		Dim buffer As String = ""
		Dim term_buf As String = ""
		Dim sc As ScrCom
		If ScrComObjects(port).com_open = False Then Exit Sub
		sc = ScrComObjects(port).sc
		If (sc Is Nothing) Then Exit Sub
		Try
			' Mode 1 is terminator mode. Any other value appends each chunk to the buffer and, if
			' a script is set, also passes that raw chunk to the script.
			If sc.mode = 1 Then
				SyncLock (sc)
					sc.buffer.Append(System.Text.Encoding.Default.GetString(databuffer, 0, databuffer.Length))
					buffer = sc.buffer.ToString
				End SyncLock
				' Counts k terminators by cutting after each match. For the buffer "A" & vbCrLf &
				' "B" & vbCrLf & "C", k is 2 and "C" is the remainder put back in the buffer to
				' wait for its terminator.
				If sc.term <> "" And InStr(1, buffer, sc.term) <> 0 Then
					'the terminator was found, so pass everything up to and including terminator
					'to the callback function in the script
					term_buf = buffer
					Dim j As Integer
					Dim k As Integer = 0
					Dim lcv As Integer
					Do
						j = InStr(1, term_buf, sc.term)
						If j = 0 Then Exit Do
						term_buf = Mid(term_buf, j + Len(sc.term))
						k += 1
					Loop
					SyncLock (sc)
						sc.buffer.Length = 0
						sc.buffer.Append(term_buf)
					End SyncLock
					' For each of the k terminated pieces, MidString is called on the snapshot
					' taken before the buffer was reset. Every non-empty result goes to the script
					' as cb_script("cb_func","data").
					For lcv = 1 To k
						term_buf = MidString(buffer, lcv, sc.term)
						If term_buf <> "" Then
							If sc.cb_script <> "" Then
								Scheduler.Trigger.TriggerRunScript(sc.cb_script + "(""" + sc.cb_func + """,""" + QuoteScriptArg(term_buf) + """)", True, 1, "", True, "", "", -1, "", Nothing, 0, True)
							End If
						End If
					Next
				End If
			Else
				'cycle mode, buffer all data
				If sc.cb_script <> "" Then
					SyncLock (sc)
						sc.buffer.Append(System.Text.Encoding.Default.GetString(databuffer, 0, databuffer.Length))
					End SyncLock
					Scheduler.Trigger.TriggerRunScript(sc.cb_script + "(""" + sc.cb_func + """,""" + QuoteScriptArg(System.Text.Encoding.Default.GetString(databuffer, 0, databuffer.Length)) + """)", True, 1, "", True, "", "", -1, "", Nothing, 0, True)
				Else
					SyncLock (sc)
						sc.buffer.Append(System.Text.Encoding.Default.GetString(databuffer, 0, databuffer.Length))
					End SyncLock
				End If
			End If
			Return
		Catch ex As Exception
			WriteMon("Warning", "In COM port read handler procedure: " + ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
		End Try
	End Sub

	''' <summary>
	''' Polls every open port. cr counts ports with pending writes plus the bytes read. While no
	''' port has been seen open, the loop sleeps 2 s. When ports are open but nothing moved, it
	''' sleeps 10 ms. Otherwise it loops again at once so busy ports are drained quickly.
	''' </summary>
	Private Sub ComCheckThreadProc()
		Dim i As Integer
		Dim cr As Integer
		Dim com_was_open As Boolean
		While (True)
			Try
				cr = 0
				For i = 0 To MAX_COM_PORTS
					If (ScrComObjects(i).com_open = True) Then
						' A failure on one port is swallowed so the other ports keep being polled.
						Try
							If Not ScrComObjects(i).sc Is Nothing Then
								If (ScrComObjects(i).sc.writeq.Count > 0) Then cr += 1
								cr += ScrComObjects(i).sc.com_read()
							End If
							com_was_open = True
						Catch ex As Exception

						End Try
					End If
				Next
				If (com_was_open = False) Then
					Thread.Sleep(2000)
				Else
					If (cr = 0) Then
						Application.DoEvents()
						Thread.Sleep(10)
					End If
				End If

			Catch ex As Exception
				WriteMon("Error", "In ComCheckThreadProc: " + ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			End Try
		End While
	End Sub

	''' <summary>
	''' Per-port state. writeq is fed by SendToComPort on the caller's thread and drained by
	''' com_write on the poll thread, which is why it is a synchronized wrapper.
	''' </summary>
	Private Class ScrCom
		Public port As Integer
		Public buffer As System.Text.StringBuilder
		Public read_thread As Thread
		Public writeq_real As New Queue
		Public writeq As Queue = Queue.Synchronized(writeq_real)
		Public rsobj As ClsSerialPort
		Public read_started As Boolean
		Public port_name As String
		Public config As String
		Public mode As Integer
		Public cb_script As String
		Public cb_func As String
		Public term As String
		Private ReadBusy As Boolean
		Public port_closing As Boolean

		''' <summary>
		''' Reads up to 1024 bytes and copies them out of RBuffer into a new array, so the queued
		''' chunk does not share storage with the serial object. Each poll also sends at most one
		''' queued write.
		''' </summary>
		Public Function com_read() As Integer
			Dim rc As Integer
			Dim d1 As rcv_data
			' port_closing is set by CloseComPort, so a closed port returns 0 and queues nothing.
			If port_closing = True Then Return 0
			Try
				rc = Me.rsobj.ReadData(1024)
				If rc > 0 And Me.port_closing = False Then
					Dim s1 As Byte() = rsobj.RBuffer
					d1 = New rcv_data
					ReDim d1.databuffer(s1.Length - 1)
					Array.Copy(s1, d1.databuffer, s1.Length)
					d1.port = rsobj.Port
					ScrComHandlerQ.Enqueue(d1)
					SCR_AREV.Set()
				End If
			Catch ex As Exception
				WriteMon("Error", "In COM Port read thread: " + ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			End Try
			Try
				com_write()
			Catch ex As Exception
				WriteMon("Error", "In COM Port read thread, writing to COM port: " + ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			End Try
			Return rc
		End Function

		''' <summary>
		''' The buffer is dequeued before the write, so a failed write is logged and that data is
		''' dropped.
		''' </summary>
		Public Sub com_write()
			If Me.writeq.Count > 0 Then
				Dim d1 As Byte()
				d1 = CType(Me.writeq.Dequeue, Byte())
				Try
					Me.rsobj.Write(d1)
				Catch ex As Exception
					WriteMon("Error", "Writing data to COM port " + Convert.ToString(Me.port) + " :" + ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
				End Try
			End If
		End Sub

		Public Sub New()
		End Sub
	End Class

	''' <summary>
	''' Always returns Nothing. Errors, such as a slot whose serial object was never created, are
	''' ignored.
	''' </summary>
	Public Function SetComPortRTSDTR(port As Integer, rtsval As Boolean, dtrval As Boolean) As Object
		If port > MAX_COM_PORTS Then Return Nothing
		Try
			If Not ScrComObjects(port).sc Is Nothing Then
				ScrComObjects(port).sc.rsobj.RtsEnable = rtsval
				ScrComObjects(port).sc.rsobj.DtrEnable = dtrval
			End If
		Catch ex As Exception
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Returns the buffered text length in characters. If the slot has no ScrCom, the exception is
	''' swallowed and the function falls through to its default result of 0.
	''' </summary>
	Public Function GetComPortCount(port As Integer) As Integer
		If port > MAX_COM_PORTS Then Return 0
		Try
			Return ScrComObjects(port).sc.buffer.Length
		Catch ex As Exception
		End Try
	End Function


	''' <summary>
	''' Takes and clears the buffer under the same lock ScrComHandler uses. Returns Nothing when the
	''' buffer is empty, but "" when the port is out of range or has no state, so callers can tell
	''' the two cases apart.
	''' </summary>
	Public Function GetComPortData(port As Integer) As Object
		Dim data As String = ""
		If port > MAX_COM_PORTS Then Return ""
		Dim sc As ScrCom = ScrComObjects(port).sc
		If sc Is Nothing Then Return ""
		SyncLock (sc)
			If sc.buffer.Length > 0 Then ' there is data in the buffer
				data = sc.buffer.ToString
				sc.buffer.Length = 0
			Else
				Return Nothing
			End If
		End SyncLock
		Return data
	End Function


	''' <summary>
	''' Blocks until the whole write queue is empty, including data queued by other callers. It
	''' pumps messages every 10 ms for at most 2000 rounds, about 20 s. On timeout the data stays
	''' queued and is still sent later.
	''' </summary>
	Public Sub SendToComPort(port As Integer, str1 As String)
		If port > MAX_COM_PORTS Then Exit Sub
		If ScrComObjects(port).com_open = False Then
			WriteMon("Warning", "Attempt to send to COM port " + Convert.ToString(port) + ", port is not open", "", 0, "HomeSeer", 0, True, 0, 0)
			Exit Sub
		End If
		Dim sc As ScrCom = ScrComObjects(port).sc
		Dim timeout As Integer
		If Not sc Is Nothing Then

			Try
				If Len(str1) > 0 Then
					Dim buffer() As Byte = StringToBytesLocal(str1)
					sc.writeq.Enqueue(buffer)
					Do
						Application.DoEvents()
						Thread.Sleep(10)
						timeout += 1
						If (timeout >= 2000) Then
							WriteMon("Warning", "Timeout waiting for COM Port write to finish", "", 0, "HomeSeer", 0, True, 0, 0)
							Exit Do
						End If
					Loop While sc.writeq.Count > 0
				Else
					WriteMon("Warning", "No data to send to COM port " + Convert.ToString(port), "", 0, "HomeSeer", 0, True, 0, 0)
				End If
			Catch ex As Exception
				WriteMon("Error", "In SendToComPort: " + ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			End Try
		End If
	End Sub

	Public Sub SendToComPortBytes(port As Integer, Data As Byte())
		If port > MAX_COM_PORTS Then Exit Sub
		If ScrComObjects(port).com_open = False Then
			WriteMon("Warning", "Attempt to send to COM port " + Convert.ToString(port) + ", port is not open", "", 0, "HomeSeer", 0, True, 0, 0)
			Exit Sub
		End If
		Dim sc As ScrCom = ScrComObjects(port).sc
		Dim timeout As Integer
		If Not sc Is Nothing Then

			Try
				If Not Data Is Nothing AndAlso Data.Length > 0 Then
					' The array itself is queued, so the caller should not change it until the
					' write is done.
					sc.writeq.Enqueue(Data)
					Do
						Application.DoEvents()
						Thread.Sleep(10)
						timeout += 1
						If (timeout >= 2000) Then
							WriteMon("Warning", "Timeout waiting for COM Port write to finish", "", 0, "HomeSeer", 0, True, 0, 0)
							Exit Do
						End If
					Loop While sc.writeq.Count > 0
				Else
					WriteMon("Warning", "No data to send to COM port " + Convert.ToString(port), "", 0, "HomeSeer", 0, True, 0, 0)
				End If
			Catch ex As Exception
				WriteMon("Error", "In SendToComPort: " + ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			End Try
		End If
	End Sub

	''' <summary>
	''' The ScrCom and its valid flag are kept, so a later OpenComPort reuses the same state object.
	''' </summary>
	Public Sub CloseComPort(port As Integer)
		If port > MAX_COM_PORTS Then Exit Sub
		With ScrComObjects(port)
			If .sc Is Nothing Then Exit Sub
			If .com_open = False Then Exit Sub
			.sc.rsobj.Close()
			.sc.port_closing = True
			.com_open = False
		End With
	End Sub

	''' <summary>
	''' Returns "" on success or an error text otherwise. Config "9600,n,8,1" sets baud 9600, no
	''' parity, 8 data bits and 1 stop bit. Val("1.5") gives 1.5, matching that stop-bit case. An
	''' unknown parity or stop value leaves the serial object's setting unchanged. A config with
	''' fewer than four fields throws, is caught below, and leaves the port closed.
	''' </summary>
	Public Function OpenComPort(port As Integer, Config As String, mode As Integer, cb_script As String, cb_func As String, Optional term As String = vbCrLf) As String
		Dim parts() As String
		If port > MAX_COM_PORTS Then Return "Invalid port number given, max number is " + MAX_COM_PORTS.ToString
		If ScrComObjects(port).com_open = True Then
			WriteMon("Error", "In OpenComPort, port already in use", "", 0, "HomeSeer", 0, True, 0, 0)
			Return ("Error: Port in use")
		End If
		Dim ScrCom As ScrCom

		Try
			If ScrComObjects(port).valid = False Then
				ScrCom = New ScrCom
				ScrComObjects(port).sc = ScrCom
				ScrComObjects(port).valid = True
			Else
				ScrCom = ScrComObjects(port).sc
			End If
			ScrCom.port = port
			ScrCom.config = Config
			ScrCom.mode = mode
			ScrCom.cb_script = cb_script
			ScrCom.cb_func = cb_func
			ScrCom.term = term
			' A new serial object and a new buffer are made on every open, so text buffered in an
			' earlier session is discarded.
			ScrCom.rsobj = New ClsSerialPort
			ScrCom.rsobj.Port = port
			ScrCom.buffer = New StringBuilder
			ScrCom.rsobj.PortName = "COM" + Convert.ToString(port)
			ScrCom.port_name = "COM" + Convert.ToString(port)
			'config is in format 9600,n,8,1
			parts = ScrCom.config.Split(New Char() {","c})
			ScrCom.rsobj.BaudRate = CInt(Val(parts(0)))
			Select Case parts(1).ToLower
				Case "n"
					ScrCom.rsobj.Parity = ClsSerialPort.DataParity.Parity_None
				Case "m"
					ScrCom.rsobj.Parity = ClsSerialPort.DataParity.Parity_Mark
				Case "o"
					ScrCom.rsobj.Parity = ClsSerialPort.DataParity.Pariti_Odd
				Case "e"
					ScrCom.rsobj.Parity = ClsSerialPort.DataParity.Parity_Even
			End Select
			ScrCom.rsobj.DataBits = CByte(Val(parts(2)))
			Select Case Val(parts(3))
				Case 1
					ScrCom.rsobj.StopBits = ClsSerialPort.StopBitsValues.OneStopBit
				Case 1.5
					ScrCom.rsobj.StopBits = ClsSerialPort.StopBitsValues.OneAndOneHalfStopBits
				Case 2
					ScrCom.rsobj.StopBits = ClsSerialPort.StopBitsValues.TwoStopBits
			End Select
			ScrCom.rsobj.ReadIntervalTimeout = -1
			ScrCom.rsobj.ReadTotalTimeoutConstant = 10
			ScrCom.rsobj.ReadTotalTimeoutMultiplier = -1
			ScrCom.buffer.Length = 0
			Try
				ScrCom.rsobj.Open()
			Catch ex As Exception
				WriteMon("Error", "In OpenComPort, error opening port: " + ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
				' Clearing the slot and setting valid to False makes the next open build a fresh
				' ScrCom.
				ScrCom.rsobj = Nothing
				ScrCom = Nothing
				ScrComObjects(port).sc = Nothing
				ScrComObjects(port).valid = False
				Return "Error: " + ex.Message
			End Try

			' com_open is set only after Open succeeds, so the poll thread never reads a port that
			' failed to open.
			ScrComObjects(port).com_open = True
			ScrCom.port_closing = False
		Catch ex As Exception
			WriteMon("Error", "OpenComPort: " + ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			Return "OpenComPort Error, " + ex.Message
		End Try
		Return ""
	End Function

	''' <summary>
	''' Doubles quote marks so the data can sit inside the quoted script argument. For example, say
	''' "hi" becomes say ""hi"".
	''' </summary>
	Private Shared Function QuoteScriptArg(value As String) As String
		If value Is Nothing Then Return ""
		Return value.Replace("""", """""")
	End Function

	''' <summary>
	''' Makes one byte per character from its Asc code. A character whose code falls outside 0 to
	''' 255 makes CByte throw, which SendToComPort catches and logs.
	''' </summary>
	Private Function StringToBytesLocal(inString As String) As Byte()
		If String.IsNullOrEmpty(inString) Then Return Nothing

		Dim thisString As Byte() = Nothing
		ReDim thisString(Len(inString) - 1)
		For i As Integer = 0 To Len(inString) - 1
			thisString(i) = CByte(Asc(Mid(inString, i + 1, 1)))
		Next
		Return thisString
	End Function

	''' <summary>
	''' One received chunk, tagged with the port index so the handler can find the matching slot.
	''' </summary>
	Private Class rcv_data
		Public databuffer() As Byte
		Public port As Integer
	End Class

End Class
End Namespace
