''' <summary>
''' Exercises the shared ArtNet instance over loopback UDP port 6454. Outgoing frames are caught by
''' Peer sockets, while incoming datagrams are sent from chosen source addresses and the raised
''' events are queued for the test to wait on. Fixture settings persist between tests, so each test
''' sets what it depends on.
''' </summary>
<Collection("Net")>
Public Class ArtNetTests
    Implements IDisposable
    Private ReadOnly Net As NetFixture
    ''' <summary>
    ''' Filled from the library's receive thread through Recieved, and drained on the test thread by
    ''' NextDmx.
    ''' </summary>
    Private ReadOnly Got As New Concurrent.BlockingCollection(Of Tuple(Of Integer, Byte()))

    Public Sub New(fixture As NetFixture)
        Net = fixture
        ' xUnit builds a new instance per test, so the handler is attached here and detached in
        ' Dispose, which keeps finished instances from collecting later events.
        AddHandler Net.Art.DMX_Recieved, AddressOf Recieved
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Net.Art.DMX_Recieved, AddressOf Recieved
    End Sub

    Private Sub Recieved(universe As Integer, dmx() As Byte)
        Got.Add(Tuple.Create(universe, dmx))
    End Sub

    ''' <summary>
    ''' Layout: the eight-byte "Art-Net" header ending in NUL, the opcode with its low byte first,
    ''' then 0 and 14, then the rest.
    ''' </summary>
    Private Shared Function Packet(opLow As Byte, opHigh As Byte, ParamArray rest() As Byte) As Byte()
        Return Text.Encoding.ASCII.GetBytes("Art-Net" & Chr(0)).Concat({opLow, opHigh, CByte(0), CByte(14)}).Concat(rest).ToArray()
    End Function

    Private Shared Sub Send(from As String, ParamArray datagrams()() As Byte)
        Using s As New UdpClient(New IPEndPoint(IPAddress.Parse(from), 0))
            For Each d In datagrams
                s.Send(d, d.Length, "127.0.0.1", 6454)
            Next
        End Using
    End Sub

    Private Function NextDmx() As Tuple(Of Integer, Byte())
        Dim r As Tuple(Of Integer, Byte()) = Nothing
        ' Waits up to 3000 ms. On timeout r stays Nothing, so the caller's Item1 access fails the
        ' test.
        Got.TryTake(r, 3000)
        Return r
    End Function

    <Fact>
    Public Sub ArtNetSendDMXSendsArtDmx()
        Net.Art.SetBroadcastAddr = "127.0.0.2"
        Net.Art.SetNetwork = 3
        Using p = Peer("127.0.0.2", 6454)
            Net.Art.SendDMX(7, New Byte(512) {}, 513)
            Net.Art.SendDMX(7, {11, 22, 33}, 3)
            ' Only one datagram is read, and it must be the three-slot frame, so the 513-byte call
            ' must put nothing on the wire.
            Dim d = Take(p)
            Assert.Equal(21, d.Length)
            Assert.Equal("Art-Net" & Chr(0), Text.Encoding.ASCII.GetString(d, 0, 8))
            Assert.Equal(New Byte() {&H0, &H50, 0, 14}, d.Skip(8).Take(4))
            ' From offset 14 come universe 7, network 3, and the length 0,3 with its high byte
            ' first, then the slots. 18 bytes plus 3 slots give 21.
            Assert.Equal(New Byte() {7, 3, 0, 3, 11, 22, 33}, d.Skip(14))
        End Using
    End Sub

    <Fact>
    Public Sub ArtDmxRaisesDmxRecievedWithUniverse()
        ' The plain-text datagram must be dropped, because the first event has to be universe 1.
        Send("127.0.0.1", Text.Encoding.ASCII.GetBytes("not an Art-Net packet"),
             Packet(0, &H50, 0, 0, 1, 0, 0, 2, 5, 6), Packet(0, &H50, 0, 0, 3, 2, 0, 1, 7))
        Dim r = NextDmx()
        Assert.Equal(1, r.Item1)
        ' Slot data starts at index 1 of the delivered array.
        Assert.Equal(New Byte() {5, 6}, r.Item2.Skip(1).Take(2))
        r = NextDmx()
        ' In the second packet 3 is the low universe byte and 2 the network, giving 515.
        Assert.Equal(2 * 256 + 3, r.Item1)
        Assert.Equal(7, r.Item2(1))
        Assert.True(Net.Art.Detected)
        ' A node that was sent to answers from its port 6454.
        Net.Art.SetLocalIPAddr = "127.0.0.1"
        Net.Art.SetBroadcastAddr = "127.0.0.2"
        Net.Art.SendDMX(1, {0}, 1)
        ' Peer shares port 6454 through ReuseAddress, so this reply comes from the address that
        ' was just the broadcast target.
        Using node = Peer("127.0.0.2", 6454)
            Dim d = Packet(0, &H50, 0, 0, 4, 0, 0, 1, 9)
            node.Send(d, d.Length, "127.0.0.1", 6454)
        End Using
        Assert.Equal(4, NextDmx().Item1)
    End Sub

    <Fact>
    Public Sub ArtDmxFromLocalAddressIsIgnored()
        Net.Art.SetLocalIPAddr = "127.0.0.3"
        Send("127.0.0.3", Packet(0, &H50, 0, 0, 9, 0, 0, 1, 1))
        Send("127.0.0.1", Packet(0, &H50, 0, 0, 10, 0, 0, 1, 1))
        ' The packet from the configured local address is dropped, so the first event is universe
        ' 10, not 9.
        Assert.Equal(10, NextDmx().Item1)
    End Sub

    <Fact>
    Public Sub ArtPollIsAnsweredWithArtPollReply()
        With Net.Art
            .SetBroadcastAddr = "127.0.0.2"
            .SetLocalIPAddr = "127.0.0.4"
            .SetNetwork = 5
            .SetSubnet = 6
            .ShortName = "Test node"
            .LongName = "Test node long name"
            .SetPort1 = &H80
            .SetPort2 = &H40
            .SetPort3 = &HC0
            .SetPort4 = &H40
            .SetUniverse1 = 11
            .SetUniverse2 = 12
            .SetUniverse3 = 13
            .SetUniverse4 = 14
        End With
        Using p = Peer("127.0.0.2", 6454)
            Send("127.0.0.1", Packet(0, &H20, 0, 0))
            Dim d = Take(p)
            Assert.Equal(240, d.Length)
            Assert.Equal(New Byte() {0, &H21, 127, 0, 0, 4}, d.Skip(8).Take(6))
            Assert.Equal(New Byte() {127, 0, 0, 4}, d.Skip(207).Take(4))
            Assert.Equal(New Byte() {5, 6}, d.Skip(18).Take(2))
            Assert.Equal("Test node" & Chr(0), Text.Encoding.ASCII.GetString(d, 26, 10))
            Assert.Equal("Test node long name" & Chr(0), Text.Encoding.ASCII.GetString(d, 44, 20))
            Assert.Equal(New Byte() {&H80, &H40, &HC0, &H40}, d.Skip(174).Take(4))
            ' Bytes 182–185 keep only the &H80 bit of each port setting: &H80 stays &H80, &H40
            ' gives 0, and &HC0 gives &H80.
            Assert.Equal(New Byte() {&H80, 0, &H80, 0}, d.Skip(182).Take(4))
            Assert.Equal(New Byte() {11, 12, 13, 14}, d.Skip(190).Take(4))
        End Using
    End Sub
End Class
