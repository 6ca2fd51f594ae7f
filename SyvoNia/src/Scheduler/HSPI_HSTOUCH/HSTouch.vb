' Property-only classes that nest into one message shape: AmcrestDiscover holds a mac, a method
' and Params, whose DeviceInfo carries channel counts, ports, identity strings and the IPv4 and
' IPv6 address blocks. No logic runs here, and Newtonsoft.Json is imported, so by default its
' serializer maps keys onto these properties by name.
#Region "Imports"

Imports Newtonsoft.Json

#End Region

Namespace Scheduler.HSPI_HSTOUCH

#Region "Classes"

    Public Class IPv4Address

#Region "Members"

        Property DefaultGateway As String

        Property DhcpEnable As Boolean

        Property IPAddress As String

        Property SubnetMask As String

#End Region

    End Class


    Public Class IPv6Address

#Region "Members"

        ''' <summary>
        ''' Typed Object, unlike the String gateway in IPv4Address, so any JSON value, including
        ''' null or a nested structure, can land here without a conversion error.
        ''' </summary>
        Property DefaultGateway As Object

        Property DhcpEnable As Boolean

        Property IPAddress As String

        Property LinkLocalAddress As String

#End Region

    End Class

    Public Class DeviceInfo

#Region "Members"

        Property AlarmInputChannels As Integer

        Property AlarmOutputChannels As Integer

        Property DeviceClass As String

        Property DeviceType As String

        Property HttpPort As Integer

        Property IPv4Address As IPv4Address

        Property IPv6Address As IPv6Address

        Property MachineName As String

        Property Manufacturer As String

        Property Port As Integer

        Property RemoteVideoInputChannels As Integer

        Property SerialNo As String

        Property Vendor As String

        Property Version As String

        Property VideoInputChannels As Integer

        Property VideoOutputChannels As Integer

#End Region

    End Class

    Public Class Params

#Region "Members"

        ''' <summary>
        ''' Lowercase names here and in AmcrestDiscover still bind under Newtonsoft's default
        ''' case-insensitive matching when reading.
        ''' </summary>
        Property deviceInfo As DeviceInfo

#End Region

    End Class

    Public Class AmcrestDiscover

#Region "Members"

        Property mac As String

        Property method As String

        Property params As Params

#End Region


    End Class


#End Region

End Namespace
