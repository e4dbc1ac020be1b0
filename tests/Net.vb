' One ArtNet and one sACN for all tests: each binds its fixed port for good.
Public Class NetFixture
    Public ReadOnly Art As New ArtDLL2.ArtNet()
    Public ReadOnly Acn As New sACNDLL.sACN()
End Class

<CollectionDefinition("Net")>
Public Class NetCollection
    Implements ICollectionFixture(Of NetFixture)
End Class

Public Module Net
    ' A socket bound to address:port beside the libraries' own, joined to the group if it is one.
    Public Function Peer(address As String, port As Integer) As UdpClient
        Dim ip = IPAddress.Parse(address)
        Dim p As New UdpClient()
        p.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        p.Client.ReceiveTimeout = 3000
        p.Client.Bind(New IPEndPoint(ip, port))
        If ip.GetAddressBytes()(0) >= 224 Then p.JoinMulticastGroup(ip)
        Return p
    End Function

    Public Function Take(p As UdpClient) As Byte()
        Dim from As IPEndPoint = Nothing
        Return p.Receive(from)
    End Function
End Module
