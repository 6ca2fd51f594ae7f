' Holds three standalone helpers: a read-only record of one event run, an ArrayList whose
' mutations lock, and a time-zone structure. EventItem takes every value in its constructor and
' exposes them only through read-only properties, apart from the public msg, force_retrigger and
' event_name fields. ArrayListSync locks its own SyncRoot around each overridden change.
' TIME_ZONE_INFORMATION needs Initialize called before its name arrays can be used.
Namespace Classes
    Public Class EventItem

        'Entire class depreciated
        Public msg As String = ""
        Private mvarevref As Integer
        Private mvart_time As DateTime
        Private mvarhost As String = ""
        Private mvarvoice_command As String
        Private mvarPhone_Line As Integer
        Public force_retrigger As Boolean
        Public event_name As String = ""

        ''' <summary>
        ''' Null host and voice command become empty strings, so those two properties never return
        ''' Nothing; the reference, time and phone line are stored exactly as passed.
        ''' </summary>
        Public Sub New(ByVal Ref As Integer, ByVal EvTime As DateTime, ByVal FromHost As String, ByVal VoiceCMD As String, ByVal PhoneLine As Integer)
            mvarevref = Ref
            mvart_time = EvTime
            mvarhost = FromHost
            If mvarhost Is Nothing Then mvarhost = ""
            mvarvoice_command = VoiceCMD
            If mvarvoice_command Is Nothing Then mvarvoice_command = ""
            mvarPhone_Line = PhoneLine

        End Sub


        Public ReadOnly Property evref() As Integer
            Get
                Return mvarevref
            End Get
        End Property

        Public ReadOnly Property t_time() As DateTime
            Get
                Return mvart_time
            End Get
        End Property

        Public ReadOnly Property host() As String
            Get
                Return mvarhost
            End Get
        End Property
        Public ReadOnly Property voice_command() As String
            Get
                Return mvarvoice_command
            End Get
        End Property

        Public ReadOnly Property Phone_Line() As Integer
            Get
                Return mvarPhone_Line
            End Get
        End Property

    End Class

End Namespace

Friend Class ArrayListSync
    Inherits ArrayList
    ''' <summary>
    ''' Returns the library's synchronized wrapper around this list, which shares this list's
    ''' SyncRoot.
    ''' </summary>
    Public Function Synchronized() As ArrayList
        Return (ArrayList.Synchronized(Me))
    End Function 'Synchronize

    ''' <summary>
    ''' Only Add, Insert, Remove and RemoveAt take the lock here; members not overridden, such as
    ''' Clear or the indexer, run without it.
    ''' </summary>
    Public Overrides Function Add(ByVal obj As Object) As Integer
        SyncLock Me.SyncRoot
            Return (MyBase.Add(obj))
        End SyncLock
    End Function 'Add

    Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
        SyncLock Me.SyncRoot
            MyBase.Insert(index, value)
        End SyncLock
    End Sub 'Insert

    Public Overrides Sub Remove(ByVal obj As Object)
        SyncLock Me.SyncRoot
            MyBase.Remove(obj)
        End SyncLock
    End Sub 'Remove

    Public Overrides Sub RemoveAt(ByVal index As Integer)
        SyncLock Me.SyncRoot
            MyBase.RemoveAt(index)
        End SyncLock
    End Sub 'RemoveAt
End Class

Namespace Classes

    Public Structure TIME_ZONE_INFORMATION
        Public bias As System.Int32
        <VBFixedArray(63)> Public StandardName() As Byte
        Public StandardDate As SYSTEMTIME
        Public StandardBias As System.Int32
        <VBFixedArray(63)> Public DaylightName() As Byte
        Public DaylightDate As SYSTEMTIME
        Public DaylightBias As System.Int32

        ''' <summary>
        ''' ReDim with upper bound 63 creates 64 elements, indexed 0 to 63, matching the
        ''' VBFixedArray bound. A new structure holds Nothing in both arrays until this runs.
        ''' </summary>
        Public Sub Initialize()
            ReDim StandardName(63)
            ReDim DaylightName(63)
        End Sub
    End Structure

End Namespace
