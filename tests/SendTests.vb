<Collection("Net")>
Public Class SendTests
    Private ReadOnly Net As NetFixture

    Public Sub New(fixture As NetFixture)
        Net = fixture
    End Sub

    <Fact>
    Public Sub ArtNetSendDMXSendsArtDmx()
        Net.Art.SetBroadcastAddr = "127.0.0.2"
        Net.Art.SetNetwork = 3
        Using p = Peer("127.0.0.2", 6454)
            Net.Art.SendDMX(7, New Byte(512) {}, 513)
            Net.Art.SendDMX(7, {11, 22, 33}, 3)
            Dim d = Take(p)
            Assert.Equal(21, d.Length)
            Assert.Equal("Art-Net" & Chr(0), Text.Encoding.ASCII.GetString(d, 0, 8))
            Assert.Equal(New Byte() {&H0, &H50, 0, 14}, d.Skip(8).Take(4))
            Assert.Equal(New Byte() {7, 3, 0, 3, 11, 22, 33}, d.Skip(14))
        End Using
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
            Assert.Equal(638, d.Length)
            Assert.Equal(New Byte() {0, &H10}, d.Take(2))
            Assert.Equal("ASC-E1.17", Text.Encoding.ASCII.GetString(d, 4, 9))
            Assert.Equal(150, d(108))
            Assert.Equal(CByte((d(111) + 1) Mod 256), d2(111))
            Assert.Equal(New Byte() {1, 44}, d.Skip(113).Take(2))
            Assert.Equal(New Byte() {0, 11, 22, 33, 0}, d.Skip(125).Take(5))
        End Using
    End Sub
End Class
