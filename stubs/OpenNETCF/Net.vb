' Stand-in for OpenNETCF's Smart Device Framework network classes: only the members that DKLoader
' calls, handed on to System.Net.NetworkInformation. This machine's interfaces that are up and not
' loopback stand in for the device's adapters; it has no radio, so they count as wireless, and
' their signal strength is the environment variable WLAN_DBM (in dBm, -50 when unset).
Imports System.Net.NetworkInformation

Namespace Net

    Public Class Networking
        Public Shared Function GetAdapters() As AdapterCollection
            Dim colAdapters As New AdapterCollection
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If nic.OperationalStatus = OperationalStatus.Up AndAlso nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                    colAdapters.Add(New Adapter(nic))
                End If
            Next
            Return colAdapters
        End Function
    End Class

    Public Class AdapterCollection
        Inherits System.Collections.ObjectModel.Collection(Of Adapter)
    End Class

    Public Class Adapter
        Private nic As NetworkInterface

        Friend Sub New(ByVal Interface_ As NetworkInterface)
            nic = Interface_
        End Sub

        Public ReadOnly Property IsWireless() As Boolean
            Get
                ' Always True in this stub, whatever the interface, whereas OpenNETCF's Adapter
                ' reports whether the adapter really is wireless.
                Return True
            End Get
        End Property

        Public ReadOnly Property SignalStrengthInDecibels() As Integer
            Get
                Dim sDbm As String = Environment.GetEnvironmentVariable("WLAN_DBM")
                If String.IsNullOrEmpty(sDbm) Then Return -50
                Return CInt(sDbm)
            End Get
        End Property

        Public ReadOnly Property CurrentIpAddress() As String
            Get
                For Each addr As UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                    If addr.Address.AddressFamily = Global.System.Net.Sockets.AddressFamily.InterNetwork Then Return addr.Address.ToString
                Next
                Return "0.0.0.0"
            End Get
        End Property

        Public ReadOnly Property MacAddress() As Byte()
            Get
                Return nic.GetPhysicalAddress().GetAddressBytes()
            End Get
        End Property
    End Class

    Namespace NetworkInformation

        Public Enum IPStatus
            ''' <summary>
            ''' Only Success is named, so Send passes any other status from System.Net on as a bare
            ''' number, unlike OpenNETCF's IPStatus, which names the failures too.
            ''' </summary>
            Success = 0
        End Enum

        Public Class Ping
            Private MyPing As New System.Net.NetworkInformation.Ping

            Public Function Send(ByVal address As String, ByVal timeout As Integer) As PingReply
                Return New PingReply(CType(MyPing.Send(address, timeout).Status, IPStatus))
            End Function
        End Class

        Public Class PingReply
            Private eStatus As IPStatus

            Friend Sub New(ByVal Status As IPStatus)
                eStatus = Status
            End Sub

            Public ReadOnly Property Status() As IPStatus
                Get
                    Return eStatus
                End Get
            End Property
        End Class

    End Namespace

End Namespace
