' Forwards web page requests and postbacks from the host to a plugin's remote interface, and
' defines serializable types for tunnel messages and device change lists. A proxyPage is created
' with a page name and then given its RemAppObj. GetPage builds the plugin page name from its own
' name and the request link, while postBackProc passes the page name through as it is. Errors in
' either call are written to the monitor log and the call returns an empty string. Tunnel messages
' carry a command code, an ID, a version and a byte payload, and device change lists hold old and
' new values per device.
#Region "Imports"
Imports System.Runtime.Serialization.Formatters.Binary
Imports SyvoNia
Imports SyvoNia.Console
Imports HomeSeerAPI

#End Region

Namespace Scheduler
    Partial Public Class hsapplication
        Inherits HSCF.Communication.ScsServices.Service.ScsService
        Implements HomeSeer.PluginSdk.IHsController
        Implements HomeSeerAPI.IHSApplication

        Public Delegate Sub dummyEventHandler()

    End Class

    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Friend Class proxyPage
        Inherits PageBuilderAndMenu.clsPageBuilder
        ''' <summary>
        ''' Set this before pages are served. While it is Nothing, GetPage returns Nothing rather
        ''' than an empty string, and postBackProc logs an error and returns an empty string.
        ''' </summary>
        Public RemAppObj As HomeSeerAPI.IPlugInAPI
        Dim _pagename As String = ""
        Public Sub New(ByVal pagename As String)
            MyBase.New(pagename)
            _pagename = pagename
        End Sub
        Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
            Try
                Dim pluginPage As String = ""
                ' Only the text before the first colon names the plugin page, so "Foo:2" gives
                ' "Foo".
                If Me.PageName.Contains(":") Then
                    pluginPage = Me.PageName.Substring(0, Me.PageName.IndexOf(":"))
                Else
                    pluginPage = Me.PageName
                End If
                Dim link As String = state.Link
                ' Drops the first character, then any query string, then keeps the path from the
                ' next slash onward. For example, PageName "Foo" with link "/Foo/sub?x=1" becomes
                ' "Foo/sub?x=1", then "Foo/sub", then "/sub", giving "Foo/sub". An empty link
                ' throws here, and the Catch logs it and returns an empty string.
                link = link.Substring(1)
                If link.Contains("?") Then
                    link = link.Substring(0, link.IndexOf("?"))
                End If
                If link.Contains("/") Then
                    link = link.Substring(link.IndexOf("/"))
                    pluginPage &= link
                End If
                Return RemAppObj?.GetPagePlugin(pluginPage, state.UserName, state.UserRights, queryString)
            Catch ex As Exception
                WriteMon("Error", "Getting web page from plugin page " & _pagename & ":" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
            Return ""

        End Function

        Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
            Try
                If RemAppObj Is Nothing Then WriteMon("Error", "Posting back to plugin web page " & _pagename & " RemAppObj is nothing", "", 0, "HomeSeer", 0, True, 0, 0) : Return ""
                ' Passes the full PageName, including any colon suffix, unlike GetPage, which
                ' trims it.
                Return RemAppObj?.PostBackProc(Me.PageName, Data, state.UserName, state.UserRights)
            Catch ex As Exception
                WriteMon("Error", "Posting back to plugin web page " & _pagename & ": " & ex.Message & "->" & ex.StackTrace, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
            Return ""
        End Function

    End Class

End Namespace

Namespace SyvoNia

    Public Module TunnelCommands

#Region "Types"

        ''' <summary>
        ''' Commands used for HomeSeer Remote Tunnel
        ''' </summary>
        <Serializable()>
        Public Enum ETunnelCommand
            ''' <summary>
            ''' These numeric codes are what serialized messages carry, so renumbering an existing
            ''' member changes how stored or exchanged commands are read.
            ''' </summary>
            Unknown = 0
            OpenConnection = 1
            CloseConnection = 2
            Data = 3
            Ack = 4
            RegisterHS = 5
            [NULL] = 6
            OpenConnectionHStouch = 7
            DataHSTouch = 8
            CloseConnectionHSTouch = 9
            ErrorMessage = 10
            ErrorMessageHSTouch = 11
            CreateHSTouchUser = 12
            RequestLicID = 13
            DeviceChange = 14
            UseBOISSerialization = 15
            DeviceChangeAll = 16
            AppendFile = 17
            FileAck = 18
            JSONRequest = 19
            JSONResponse = 20
            DeviceChangeVoice = 21
        End Enum

        ''' <summary>
        '''  Class to represent the New Tunnel Message!!
        ''' </summary>
        <Serializable()>
        Public Class NewTunnelMessage
            Public Command As ETunnelCommand = ETunnelCommand.Unknown
            Public ID As Int32
            ''' <summary>
            ''' Version defaults to 1. Data stays Nothing until a payload is attached.
            ''' </summary>
            Public version As Int32 = 1
            Public Data() As Byte = Nothing
        End Class

        <Serializable()>
        Public Class DeviceChangeList
            Public Name As String = "HomeSeer Device Change List"
            Public Version As String = "1.0"
            Public License As String
            Public All As Boolean
            Private _Devices As New List(Of DeviceChangeListItem)
            ''' <summary>
            ''' The setter replaces the whole list and accepts Nothing, so Devices may be null after
            ''' assignment even though it starts as an empty list.
            ''' </summary>
            Public Property Devices As List(Of DeviceChangeListItem)
                Get
                    Return _Devices
                End Get
                Set(value As List(Of DeviceChangeListItem))
                    _Devices = value
                End Set
            End Property
        End Class

        <Serializable()>
        Public Class DeviceChangeListItem
            Public ref As Integer
            Public OldValue As Double
            Public NewValue As Double
            Public ChangeTime As DateTime
            Public status As String = ""
        End Class

#End Region

    End Module

End Namespace
