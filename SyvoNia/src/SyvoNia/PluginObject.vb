' Represents a plugin by name and optional instance, parsed from a "name:instance" string in the
' constructor, and passes capability queries to the host interface in Global_Vars2.hsiface using
' those two values. The remaining properties return fixed values.
Imports System.Reflection

Namespace SyvoNia
<Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Public Class PluginObject

    Private sName As String
    Private sInstance As String = ""

    Public ReadOnly Property Capabilities As String
        Get
            ' Queried on every read rather than cached, so a changed Name or Instance takes effect
            ' at once.
            Return CStr(Global_Vars2.hsiface.PluginFunction(sName, sInstance, "Capabilities", Nothing))
        End Get
    End Property

    Public Property Name() As String
        Get
            Return sName
        End Get
        Set(ByVal value As String)
            sName = value
        End Set
    End Property

    Public Property Instance() As String
        Get
            Return sInstance
        End Get
        Set(ByVal value As String)
            sInstance = value
        End Set
    End Property

    Public ReadOnly Property GetMultiZoneAPI() As String
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property NumInstances As Integer
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property GetInstanceName As String
        Get
            Return sInstance
        End Get
    End Property

    Public ReadOnly Property RaisesGenericCallbacks As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub New(ByVal PluginName As String)
        ' For example "Audio:Zone2" gives name "Audio" and instance "Zone2"; text after a second
        ' colon is dropped, and without a colon the instance stays empty.
        If PluginName.Contains(":") Then
            Dim parts() As String = PluginName.Split(":"c)
            sName = parts(0)
            sInstance = parts(1)
        Else
            sName = PluginName
        End If
    End Sub
End Class
End Namespace
