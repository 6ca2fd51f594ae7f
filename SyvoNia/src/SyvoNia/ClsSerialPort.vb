' Wraps one serial COM port behind open, write, read and close calls. On Windows, Open gets a
' kernel32 handle to the COMn device, reads its current DCB and timeout settings, overwrites them
' from the public fields and writes them back. On Unix it opens the matching /dev/ttyS device as a
' FileStream and sets it up with stty. The whole-array Write, ReadData and Close pick their path
' by checking whether that FileStream is set. The configuration fields must be set before Open,
' because Open copies them into the port only once.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace SyvoNia

Friend Class ClsSerialPort
#Region "Serial COM WinAPI Functions"

    ''' <summary>
    ''' Sequential layout keeps the five 32-bit fields in Win32 COMMTIMEOUTS order, so the structure
    ''' can be passed ByRef to GetCommTimeouts and SetCommTimeouts.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure COMMTIMEOUTS
        Public ReadIntervalTimeout As Integer
        Public ReadTotalTimeoutMultiplier As Integer
        Public ReadTotalTimeoutConstant As Integer
        Public WriteTotalTimeoutMultiplier As Integer
        Public WriteTotalTimeoutConstant As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure DCB
        Public DCBlength As Integer ' size of structure
        Public BaudRate As Integer ' current baud rate
        ''' <summary>
        ''' Packs the DCB flag bits into one Integer; Open keeps whatever GetCommState returned
        ''' here.
        ''' </summary>
        Public fBitFields As Integer ' bit fields
        Public wReserved As Short ' not currenlty used
        Public XonLim As Short ' minimum XON threshold
        Public XoffLim As Short ' minimum XOFF threshold
        Public ByteSize As Byte ' rate byte size
        Public Parity As Byte ' parity scheme
        Public StopBits As Byte ' stop flag scheme bits
        Public XonChar As Byte ' transmit XON char
        Public XoffChar As Byte ' firs transmit XOFF char threshold
        Public ErrorChar As Byte ' error char
        Public EofChar As Byte ' end char (EOF)
        Public EvtChar As Byte ' receive evnt character
        Public wReserved1 As Short ' reserved, not used
    End Structure

    ''' <summary>
    ''' VBByRefStr passes the VB string by reference as the file name; Open passes a name with the
    ''' \\.\ device prefix, so COM10 and higher also resolve.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function CreateFile(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String, dwDesiredAccess As Integer, dwShareMode As Integer, lpSecurityAttributes As IntPtr, dwCreationDisposition As Integer, dwFlagsAndAttributes As Integer, hTemplateFile As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function GetCommState(nCid As IntPtr, ByRef lpDCB As DCB) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function SetCommState(nCid As IntPtr, ByRef lpDCB As DCB) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function GetCommTimeouts(hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function SetCommTimeouts(hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Boolean
    End Function

    ''' <summary>
    ''' A zero lpOverlapped makes WriteFile and ReadFile synchronous, so ReadFile blocks until the
    ''' COMMTIMEOUTS rules end it.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function WriteFile(hFile As IntPtr, lpBuffer As Byte(), nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function ReadFile(hFile As IntPtr, lpBuffer As Byte(), nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

#End Region

#Region "Serial COM Win API Constants"

    ''' <summary>
    ''' As an Integer literal this value is negative; combined with Or, GENERIC_READ and
    ''' GENERIC_WRITE give the read-write access mask.
    ''' </summary>
    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000
    Public Const OPEN_EXISTING As Integer = 3
    Public Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Public Const NOPARITY As Integer = 0
    Public Const ONESTOPBIT As Integer = 0
    ''' <summary>
    ''' -1 has the same 32 bits as the unsigned all-ones DWORD value.
    ''' </summary>
    Public Const MAXDWORD As Integer = -1

    <DllImport("kernel32.dll")>
    Private Shared Function EscapeCommFunction(
    hFile As Integer,
    ifunc As Integer
    ) As Boolean
    End Function

    ''' <summary>
    ''' Function codes for EscapeCommFunction; RtsEnable and DtrEnable pass four of them.
    ''' </summary>
    Private Enum Lines As Integer
        SetRts = 3
        ClearRts = 4
        SetDtr = 5
        ClearDtr = 6
        ResetDev = 7
        SetBreak = 8
        ClearBreak = 9
    End Enum

#End Region

    Public ReadBufferSize As Integer

    ''' <summary>
    ''' Win32 handle from CreateFile; it is set to zero again by Close.
    ''' </summary>
    Private hSerialPort As IntPtr
    ''' <summary>
    ''' Set only on Unix; when it is not Nothing, the FileStream path is chosen instead of the
    ''' handle.
    ''' </summary>
    Private dev As IO.FileStream
    Private Success As Boolean
    Private MyDCB As DCB
    Private MyCommTimeouts As COMMTIMEOUTS
    Private BytesWritten As Integer
    Private BytesRead As Integer
    Private RBytesWritten As Integer
    Private RBytesRead As Integer
    Private Buffer As Byte()
    ''' <summary>
    ''' Holds the result of the last ReadData call, resized to the number of bytes actually read.
    ''' </summary>
    Public RBuffer() As Byte = New Byte(0) {}
    Public PortName As String
    Private oEncoder As New System.Text.ASCIIEncoding
    ''' <summary>
    ''' Code page 1252 maps each character to a single byte, so Write(String) sends exactly one byte
    ''' per character.
    ''' </summary>
    Private oEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

    ''' <summary>
    ''' Stores the number in Port first, because Open builds the device name and PortName from that
    ''' field.
    ''' </summary>
    Public Sub OpenPort(ByVal portNumber As Integer)
        Me.Port = portNumber
        Me.Open()
    End Sub

    Public Sub Open()
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            ' No kernel32 here: COMn is the device file /dev/ttyS(n-1); stty sets the line raw, and
            ' "min 0 time 1" ends a read after 0.1 s without data, as the read timeout does above.
            dev = New IO.FileStream("/dev/ttyS" & (Me.Port - 1).ToString(), IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite, 1)
            ' WaitForExit makes the stty settings apply before Open returns. Of the configuration
            ' fields, only BaudRate is passed to stty.
            Process.Start("stty", "-F " & dev.Name & " " & Me.BaudRate.ToString() & " raw -echo min 0 time 1").WaitForExit()
            PortName = "COM" & Me.Port.ToString()
            IsOpen = True
            Return
        End If
        ' A share mode of Nothing (zero) opens the port exclusively. For example, Port 3 gives the
        ' name \\.\COM3, and OPEN_EXISTING needs that device to exist.
        hSerialPort = ClsSerialPort.CreateFile("\\.\COM" & Me.Port.ToString(), GENERIC_READ Or GENERIC_WRITE, Nothing, IntPtr.Zero, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, IntPtr.Zero)
        PortName = "COM" & Me.Port.ToString()

        ' CreateFile reports failure with the handle value -1. IsOpen stays False because the
        ' throw comes before it is set.
        If hSerialPort.ToInt32() = -1 Then
            Throw New CommException("Unable to obtain a handle to the COM port")
        End If

        ' Retrieve the current control settings
        Success = ClsSerialPort.GetCommState(hSerialPort, MyDCB)

        ' After the handle exists, each failure closes it before throwing, so a failed Open does
        ' not keep the port held.
        If Not Success Then
            ClsSerialPort.CloseHandle(hSerialPort)
            Throw New CommException("Unable to retrieve the current control settings")
        End If

        ' Reconfigure the serial port
        MyDCB.BaudRate = Me.BaudRate
        ' The Parity and StopBits enum values are the Win32 codes themselves (for example,
        ' Parity_Even 2 and TwoStopBits 2), so a plain byte cast is enough.
        MyDCB.ByteSize = Me.DataBits
        MyDCB.Parity = CByte(Me.Parity)
        MyDCB.StopBits = CByte(Me.StopBits)

        ' Every DCB field not set above keeps the value GetCommState returned, which is why the
        ' read must come before this write.
        Success = ClsSerialPort.SetCommState(hSerialPort, MyDCB)

        If Not Success Then
            ClsSerialPort.CloseHandle(hSerialPort)
            Throw New CommException("Unable to reconfigure COM port")
        End If

        ' Retrieve the current time-out settings.
        Success = ClsSerialPort.GetCommTimeouts(hSerialPort, MyCommTimeouts)

        If Not Success Then
            ClsSerialPort.CloseHandle(hSerialPort)
            Throw New CommException("Unable to retrieve current time-out settings")
        End If

        ' All five default to 0. With all-zero timeouts, a Windows ReadFile waits until the full
        ' requested count has arrived.
        MyCommTimeouts.ReadIntervalTimeout = Me.ReadIntervalTimeout
        MyCommTimeouts.ReadTotalTimeoutConstant = Me.ReadTotalTimeoutConstant
        MyCommTimeouts.ReadTotalTimeoutMultiplier = Me.ReadTotalTimeoutMultiplier
        MyCommTimeouts.WriteTotalTimeoutConstant = Me.WriteTotalTimeoutConstant
        MyCommTimeouts.WriteTotalTimeoutMultiplier = Me.WriteTotalTimeoutMultiplier

        Success = ClsSerialPort.SetCommTimeouts(hSerialPort, MyCommTimeouts)

        If Not Success Then
            ClsSerialPort.CloseHandle(hSerialPort)
            Throw New CommException("Unable to reconfigure the time-out settings")
        End If

        ' Set only after every Get/Set step has succeeded.
        IsOpen = True
    End Sub

    ''' <summary>
    ''' These values are cast directly into DCB.Parity by Open.
    ''' </summary>
    Public Enum DataParity As Integer
        Parity_None = 0
        Pariti_Odd = 1
        Parity_Even = 2
        Parity_Mark = 3
    End Enum

    Public Enum StopBitsValues As Integer
        OneStopBit = 0
        OneAndOneHalfStopBits = 1
        TwoStopBits = 2
    End Enum

    ''' <summary>
    ''' Read only by Open; a change made after Open takes effect only when the port is opened again.
    ''' </summary>
    Public Port As Integer = 1
    Public BaudRate As Integer = 9600
    Public DataBits As Byte = 8
    Public Parity As DataParity = DataParity.Parity_None
    Public StopBits As StopBitsValues = StopBitsValues.OneStopBit
    Public ReadIntervalTimeout As Integer = 0
    Public ReadTotalTimeoutConstant As Integer = 0
    Public ReadTotalTimeoutMultiplier As Integer = 0
    Public WriteTotalTimeoutConstant As Integer = 0
    Public WriteTotalTimeoutMultiplier As Integer = 0
    Public IsOpen As Boolean

    Public Property DiscardNull As Boolean
        Get
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Property Handshake As Integer
        Get
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Property Encoding As System.Text.Encoding
        Get
            Return Nothing
        End Get
        Set(ByVal value As System.Text.Encoding)
        End Set
    End Property

    Public Property ReceivedBytesThreshold As Integer
        Get
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Encodes with code page 1252, then uses the whole-array overload, so it follows the same Unix
    ''' or Windows branch.
    ''' </summary>
    Public Sub Write(ByRef data As String)
        Me.Buffer = oEnc.GetBytes(data)
        Me.Write(Buffer)
    End Sub

    ''' <summary>
    ''' Copies count bytes from offset into a new array and always writes it through the Windows
    ''' handle. For example, offset 2 and count 3 on a 10-byte array sends elements 2 to 4.
    ''' </summary>
    Public Sub Write(ByRef data() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim segment As Byte() = New Byte(count - 1) {}
        Array.Copy(data, offset, segment, 0, count)
        ' BytesWritten receives the number of bytes written, but only the returned flag decides
        ' whether this throws.
        Success = ClsSerialPort.WriteFile(hSerialPort, segment, count, Me.BytesWritten, IntPtr.Zero)
        If Not Success Then
            Throw New CommException("Unable to write to COM port")
        End If
    End Sub

    Public Sub Write(ByRef data() As Byte)
        ' Flush makes the bytes reach the device before Write returns.
        If dev IsNot Nothing Then dev.Write(data, 0, data.Length) : dev.Flush() : Return
        Success = ClsSerialPort.WriteFile(hSerialPort, data, data.Length, Me.BytesWritten, IntPtr.Zero)
        If Not Success Then
            Throw New CommException("Unable to write to COM port")
        End If
    End Sub

    ''' <summary>
    ''' Returns the number of bytes read. For example, if 16 are requested and 5 arrive, RBuffer is
    ''' trimmed to 5 and 5 is returned. If none arrive, RBuffer keeps all 16 zeroed slots, so
    ''' callers must rely on the return value.
    ''' </summary>
    Public Function ReadData(ByVal bytes_to_read As Integer) As Integer
        Try
            ReDim RBuffer(bytes_to_read - 1)
            If dev IsNot Nothing Then RBytesRead = dev.Read(RBuffer, 0, bytes_to_read) Else _
            Success = ClsSerialPort.ReadFile(hSerialPort, RBuffer, bytes_to_read, RBytesRead, IntPtr.Zero)
            ' The FileStream path signals errors by throwing, so Success is checked only after
            ' ReadFile.
            If dev Is Nothing AndAlso Not Success Then
                Throw New CommException("Unable to read from COM port")
            End If

            If RBytesRead > 0 Then
                ReDim Preserve RBuffer(RBytesRead - 1)
            End If
        Catch ex As Exception
            Throw
        End Try
        Return RBytesRead
    End Function

    ''' <summary>
    ''' Errors while closing are swallowed, so hSerialPort and IsOpen are reset even when the
    ''' release fails.
    ''' </summary>
    Public Sub Close()
        Try
            If dev IsNot Nothing Then dev.Close() Else _
            Success = ClsSerialPort.CloseHandle(hSerialPort)
        Catch e As Exception
        End Try
        hSerialPort = IntPtr.Zero
        IsOpen = False
    End Sub

    ''' <summary>
    ''' Sets or clears the RTS line at once through hSerialPort, so it has meaning only after Open
    ''' has taken the Windows path.
    ''' </summary>
    Public WriteOnly Property RtsEnable As Boolean
        Set(ByVal value As Boolean)
            If value = True Then
                EscapeCommFunction(hSerialPort.ToInt32(), Lines.SetRts)
            Else
                EscapeCommFunction(hSerialPort.ToInt32(), Lines.ClearRts)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Works like RtsEnable, but for the DTR line, using the SetDtr and ClearDtr codes.
    ''' </summary>
    Public WriteOnly Property DtrEnable As Boolean
        Set(ByVal value As Boolean)
            If value = True Then
                EscapeCommFunction(hSerialPort.ToInt32(), Lines.SetDtr)
            Else
                EscapeCommFunction(hSerialPort.ToInt32(), Lines.ClearDtr)
            End If
        End Set
    End Property
End Class
End Namespace
