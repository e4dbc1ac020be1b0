''' <summary>
''' Checks the E1.31 packets that the shared sACN instance sends for slot 0 by listening on the
''' slot's multicast group at port 5568. Slot settings stay on the fixture, so each test sets what
''' it reads back.
''' </summary>
<Collection("Net")>
Public Class SacnTests
    Private ReadOnly Net As NetFixture

    Public Sub New(fixture As NetFixture)
        Net = fixture
    End Sub

    <Fact>
    Public Sub SacnSendDMXSendsE131()
        Net.Acn(0) = 300
        Net.Acn.SetPriority(0) = 150
        Using p = Peer("239.255.0.1", 5568)
            Net.Acn.SendDMX(0, {11, 22, 33}, -1)
            Net.Acn.SendDMX(0, {11, 22, 33}, 3)
            Net.Acn.SendDMX(0, {11, 22, 33}, 3)
            Dim d = Take(p), d2 = Take(p)
            ' The length is 638 although only three slots are given: data starts at 126 and is
            ' padded to 512 slots, as the zero at 129 shows.
            Assert.Equal(638, d.Length)
            Assert.Equal(New Byte() {0, &H10}, d.Take(2))
            Assert.Equal("ASC-E1.17", Text.Encoding.ASCII.GetString(d, 4, 9))
            Assert.Equal(150, d(108))
            Assert.Equal(CByte((d(111) + 1) Mod 256), d2(111))
            ' Universe 300 is 1*256 + 44.
            Assert.Equal(New Byte() {1, 44}, d.Skip(113).Take(2))
            Assert.Equal(New Byte() {0, 11, 22, 33, 0}, d.Skip(125).Take(5))
        End Using
    End Sub

    <Fact>
    Public Sub UniverseGoesOutHighByteFirst()
        Using p = Peer("239.255.0.1", 5568)
            For Each u In {128, 63999}
                Net.Acn(0) = u
                Net.Acn.SendDMX(0, {1}, 1)
                Dim d = Take(p)
                ' For 63999 this expects 249 and then 255.
                Assert.Equal(New Byte() {CByte(u \ 256), CByte(u Mod 256)}, d.Skip(113).Take(2))
                Assert.Equal(New Byte() {0, &H10}, d.Take(2))
                Assert.Equal(New Byte() {0, 1}, d.Skip(121).Take(2))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SetDestinationAddrMovesTheSlot()
        Try
            Using p = Peer("239.255.0.9", 5568)
                Net.Acn.SetDestinationAddr(0) = "239.255.0.9"
                Net.Acn.SendDMX(0, {42}, 1)
                Assert.Equal(42, Take(p)(126))
                ' An unparsable address leaves the slot's previous destination in place.
                Net.Acn.SetDestinationAddr(0) = "not-an-ip"
                Assert.Equal("239.255.0.9", Net.Acn.SetDestinationAddr(0))
                Net.Acn.SendDMX(0, {43}, 1)
                Assert.Equal(43, Take(p)(126))
            End Using
        Finally
            ' Restores the group that the other tests listen on, because the fixture outlives this
            ' test.
            Net.Acn.SetDestinationAddr(0) = "239.255.0.1"
        End Try
    End Sub
End Class
