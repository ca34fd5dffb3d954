Imports System.Net
Imports System.Net.NetworkInformation

''' <summary>
''' A network adapter as read at start: its name, description, MAC address and IPv4 addresses.
''' </summary>
Public Class NetWorkAdapter
    Public ReadOnly Property Name As String
    Public ReadOnly Property Description As String
    Public ReadOnly Property Mac As PhysicalAddress
    Public ReadOnly Property IPv4Adresses As List(Of IPAddress)

    Public Sub New(id As String, name As String, description As String, gateways As GatewayIPAddressInformationCollection, mac As PhysicalAddress, ipv4Adresses As List(Of IPAddress), ipv6Adresses As List(Of IPAddress), speed As Long, status As OperationalStatus)
        Me.Name = name
        Me.Description = description
        Me.Mac = mac
        Me.IPv4Adresses = ipv4Adresses
    End Sub
End Class
