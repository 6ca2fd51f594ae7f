' Holds two serializable trigger-evaluation records that share the clsEventTriggerEval_BASE
' contract and a small name/value pair structure. Each record returns a fixed trigger type, so
' code holding only the base type can tell which concrete record it has before casting. Both
' records keep a time, host, voice command and phone line. The voice-recognition record also keeps
' a phrase, a record id and its source, and the notification record keeps a reference and a
' category. String setters turn Nothing into "", so getters never return Nothing.
Imports System.Drawing


Namespace Classes

    <Serializable()>
    Public Class clsEventTriggerEval_VOICEREC
        Implements clsEventTriggerEval_BASE

#Region "Members"
        ''' <summary>
        ''' Nothing sets this at construction, so TimeVal returns DateTime.MinValue until a value is
        ''' assigned.
        ''' </summary>
        Dim mvarTV As DateTime
        Dim mvarPhrase As String = ""
        Dim mvarHost As String = ""
        Public RecID As Integer
        ''' <summary>
        ''' RecogThread is the same value as Microphone (2), so code that compares VRFrom cannot
        ''' tell these two sources apart.
        ''' </summary>
        Enum enumFrom
            Phone = 1
            Microphone = 2
            RecogThread = Microphone
        End Enum
        ''' <summary>
        ''' Nothing sets this at construction, so it holds 0 until assigned, and 0 matches no named
        ''' member.
        ''' </summary>
        Public VRFrom As enumFrom

        Dim mvarVoice_CMD As String = ""
        Dim mvarPhone_Line As Integer
#End Region

#Region "Properties"
        ''' <summary>
        ''' Always TYPE_VOICE_REC, so callers can check the type against the base contract before
        ''' casting to this class.
        ''' </summary>
        Public ReadOnly Property EventTriggerEvalType As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
            Get
                EventTriggerEvalType = TRIGGER_TYPE.TYPE_VOICE_REC
            End Get
        End Property

        Public Property TimeVal() As DateTime Implements clsEventTriggerEval_BASE.TimeVal
            Get
                TimeVal = mvarTV
            End Get
            Set(value As DateTime)
                mvarTV = value
            End Set
        End Property

        ''' <summary>
        ''' Phrase is not part of the base contract, so it can only be reached through this concrete
        ''' class.
        ''' </summary>
        Public Property Phrase() As String
            Get
                If Global_Utils.StringIsNullOrEmpty(mvarPhrase) Then
                    Return ""
                Else
                    Return mvarPhrase
                End If
            End Get
            Set(value As String)
                ' Nothing and empty input are both stored as "", so the getter and later
                ' comparisons never meet a Nothing value.
                If Global_Utils.StringIsNullOrEmpty(value) Then
                    mvarPhrase = ""
                Else
                    mvarPhrase = value
                End If
            End Set
        End Property

        Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
            Get
                If Global_Utils.StringIsNullOrEmpty(mvarHost) Then
                    Return ""
                Else
                    Return mvarHost
                End If
            End Get
            Set(value As String)
                If Global_Utils.StringIsNullOrEmpty(value) Then
                    mvarHost = ""
                Else
                    mvarHost = value
                End If
            End Set
        End Property

        Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
            Get
                Voice_CMD = mvarVoice_CMD
            End Get
            Set(value As String)
                mvarVoice_CMD = value
                ' Only Nothing is replaced here. Empty input is stored as given, which gives the
                ' same "" result.
                If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
            End Set
        End Property

        Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
            Get
                Phone_Line = mvarPhone_Line
            End Get
            Set(value As Integer)
                mvarPhone_Line = value
            End Set
        End Property
#End Region
    End Class

    <Serializable()>
    Public Class clsEventTriggerEval_NOTIFICATION
        Implements clsEventTriggerEval_BASE

#Region "Members"
        Dim mvarTV As DateTime
        ''' <summary>
        ''' A public field with no checks, so any integer, including 0 by default, is accepted
        ''' as-is.
        ''' </summary>
        Public evRef As Integer
        Dim mvarHost As String = ""
        Dim mvarVoice_CMD As String = ""
        Dim mvarPhone_Line As Integer

#End Region

#Region "Properties"
        ''' <summary>
        ''' Defaults to the enum's zero value until it is assigned.
        ''' </summary>
        Public NotificationType As ZenmeTo.NotificationManager.NotificationCategory

        Public ReadOnly Property EventTriggerEvalType As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
            Get
                EventTriggerEvalType = TRIGGER_TYPE.TYPE_NOTIFICATION
            End Get
        End Property

        Public Property TimeVal() As DateTime Implements clsEventTriggerEval_BASE.TimeVal
            Get
                TimeVal = mvarTV
            End Get
            Set(value As DateTime)
                mvarTV = value
            End Set
        End Property

        Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
            Get
                Host = mvarHost
            End Get
            Set(value As String)
                mvarHost = value
                ' Unlike the voice-recognition Host, only Nothing is checked here, but null and
                ' empty input both still end up as "".
                If mvarHost Is Nothing Then mvarHost = ""
            End Set
        End Property

        Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
            Get
                Voice_CMD = mvarVoice_CMD
            End Get
            Set(value As String)
                mvarVoice_CMD = value
                If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
            End Set
        End Property

        Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
            Get
                Phone_Line = mvarPhone_Line
            End Get
            Set(value As Integer)
                mvarPhone_Line = value
            End Set
        End Property

#End Region
    End Class

    <Serializable()>
    Public Structure DVSPair
        Public Name As String
        Public Value As String
        Public Selected As Boolean

        ''' <summary>
        ''' A DVSPair built without this constructor has Nothing for Name and Value, because nothing
        ''' normalizes them.
        ''' </summary>
        Sub New(ByVal _name As String, ByVal _value As String, ByVal _selected As Boolean)
            Name = _name
            Value = _value
            Selected = _selected
        End Sub
    End Structure

End Namespace
