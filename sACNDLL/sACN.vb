' Sends DMX frames as E1.31 (sACN) packets over UDP multicast for four universe slots, indexed 0
' to 3, through one shared UdpClient bound to port 5568. The constructor must run before any send.
' It builds a packet template for each slot, assigns default universe numbers, priorities and
' multicast addresses, and joins those groups. SendDMX stamps a slot's template with its current
' universe, priority and next sequence number. It then marshals the structure into a 638-byte
' buffer, copies the caller's data in after the start code and sends the buffer to that slot's
' endpoint. Changing a destination address rebuilds that slot's endpoint and moves its group
' membership.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices


Public Class sACN

    Private UDP_Server As UdpClient
    Private UDP_Client As UdpClient
    Private MulticastAddress(3) As IPAddress
    Private EndPointIP(3) As IPEndPoint

    ''' <summary>
    ''' Holds the loopback octets followed by the port's low byte and then its high byte; for 5568
    ''' (&amp;H15C0) these are 192 and 21.
    ''' </summary>
    Private sACNAddr() As Byte = {127, 0, 0, 1, LoByte(DefaultPort), HiByte(DefaultPort)}
    ''' <summary>
    ''' Holds the E1.31 universe number for each slot. The slot index and the universe differ: slot
    ''' 0 defaults to universe 1.
    ''' </summary>
    Private shrtsACNUniverse(3) As UInt16
    Private shrtsACNPriority(3) As Byte
    Const LongNameLength As UInt16 = 64
    Const ShortNameLength As UInt16 = 18
    Private sACNinterface(3) As String
    Const DefaultPort As UInt16 = 5568
    ''' <summary>
    ''' Holds a per-slot counter that SendDMX advances before each packet, so the first packet of a
    ''' slot carries 1.
    ''' </summary>
    Private byteSequenceNumber(3) As Byte
    Public DestinationAddress(3) As String
    Public sACNPacket(3) As sACNDataPacket
    Public Const VECTOR_ROOT_E131_DATA As Byte = &H4
    Public Const VECTOR_ROOT_E131_EXTENDED As Byte = &H8
    Public Const VECTOR_DMP_SET_PROPERTY As Byte = &H2
    Public Const VECTOR_E131_DATA_PACKET As Byte = &H2
    Public Const VECTOR_E131_EXTENDED_SYNCHRONIZATION As Byte = &H1
    Public Const VECTOR_E131_EXTENDED_DISCOVERY As Byte = &H2
    Public Const VECTOR_UNIVERSE_DISCOVERY_UNIVERSE_LIST As Byte = &H1
    Public Const E131_E131_UNIVERSE_DISCOVERY_INTERVAL As Byte = 10
    Public Const E131_NETWORK_DATA_LOSS_TIMEOUT As Integer = 2
    Public Const E131_DISCOVERY_UNIVERSE As Integer = &HFACE
    Public Event NetworkError(ByVal ErrorStr As String)
    Private Event DataArrival(ByVal data() As Byte)

    ''' <summary>
    ''' Fills one slot's template with the fixed header bytes. The flags-and-length fields are
    ''' constants sized for the full 638-byte packet, so every packet goes out at full length
    ''' whatever DataLength is.
    ''' </summary>
    Private Sub InitsACNPacket(ByVal iUniverse As Integer, ByVal iPriority As Byte)
        With sACNPacket(iUniverse)

            sACNPacket(iUniverse).DimArrays()

            .ACNRootPreAmbleSize = End16(&H10)
            .ACNRootPostAmbleSize = 0
            .ACNRootPacketIDentifier(0) = &H41 'A
            .ACNRootPacketIDentifier(1) = &H53 'S
            .ACNRootPacketIDentifier(2) = &H43 'C
            .ACNRootPacketIDentifier(3) = &H2D 'dash
            .ACNRootPacketIDentifier(4) = &H45 'E
            .ACNRootPacketIDentifier(5) = &H31 '1
            .ACNRootPacketIDentifier(6) = &H2E 'DOT
            .ACNRootPacketIDentifier(7) = &H31 '1
            .ACNRootPacketIDentifier(8) = &H37 '7
            .ACNRootPacketIDentifier(9) = &H0
            .ACNRootPacketIDentifier(10) = &H0
            .ACNRootPacketIDentifier(11) = &H0
            ' &H726E keeps the flags in the top nibble and 622 in the low 12 bits, that is 638
            ' minus the 16 preamble bytes. The framing value &H7258 gives 600 (638 − 38), and the
            ' DMP value &H720B gives 523 (638 − 115).
            .ACNRootFlagsAndLenth(0) = &H72
            .ACNRootFlagsAndLenth(1) = &H6E
            .ACNRootVector(3) = VECTOR_ROOT_E131_DATA
            ' The same 16-byte component identifier is written into every slot of every instance.
            .ACNRootCID(0) = &HA4
            .ACNRootCID(1) = &HE6
            .ACNRootCID(2) = &H7C
            .ACNRootCID(3) = &HBC
            .ACNRootCID(4) = &H94
            .ACNRootCID(5) = &H8E
            .ACNRootCID(6) = &H42
            .ACNRootCID(7) = &H4C
            .ACNRootCID(8) = &HAA
            .ACNRootCID(9) = &H11
            .ACNRootCID(10) = &H64
            .ACNRootCID(11) = &H13
            .ACNRootCID(12) = &H8A
            .ACNRootCID(13) = &H51
            .ACNRootCID(14) = &H0
            .ACNRootCID(15) = &HCE
            .ACNFramingFlagsAndLenth(0) = &H72
            .ACNFramingFlagsAndLenth(1) = &H58
            .ACNFramingVector(3) = VECTOR_E131_DATA_PACKET
            .ACNFramingSourceName = "Freestyler DMX controller"
            ' Priority and universe set here only last until the first SendDMX, which overwrites
            ' both from the per-slot arrays.
            .ACNFramingPriority = &H65
            .ACNFramingSyncAddress = 0
            .ACNFramingSequence = 0
            .ACNFramingOptions = 0
            .ACNFramingUniverse = End16(iUniverse)
            .ACNDMPFlagsAndLenth(0) = &H72
            .ACNDMPFlagsAndLenth(1) = &HB
            .ACNDMPVector = VECTOR_DMP_SET_PROPERTY
            .ACNDMPAddressType = &HA1
            .ACNDMPFirstAddress = 0
            .ACNDMPAddressIncrement = End16(1)
            ' &H0201 is 513: the start code plus 512 DMX slots.
            .ACNDMPPropertyValueCount(0) = &H2
            .ACNDMPPropertyValueCount(1) = &H1



        End With


    End Sub
    ''' <summary>
    ''' The index is the slot, 0 to 3, and any other index throws. The value only reaches the wire
    ''' on the next SendDMX.
    ''' </summary>
    Default Property SetUniverse(ByVal universe As UInt16) As UInt16
        Get
            Return shrtsACNUniverse(universe)
        End Get
        Set(ByVal Value As UInt16)
            shrtsACNUniverse(universe) = Value
        End Set
    End Property
    Property SetPriority(ByVal universe As UInt16) As UInt16
        Get
            Return shrtsACNPriority(universe)
        End Get
        Set(ByVal Value As UInt16)
            shrtsACNPriority(universe) = Value
        End Set
    End Property


    Private Sub JoinGroup(ByVal ip As IPAddress)
        Dim octets() As String = ip.ToString().Split(".")
        ' Only a first octet from 225 through 239 is joined, so 224.x.x.x is skipped. Join errors
        ' are swallowed. The address must not be Nothing, because ToString runs outside the Try.
        If ((Val(octets(0)) > 224) And (Val(octets(0)) <= 239)) Then
            Try
                UDP_Client.JoinMulticastGroup(ip)
            Catch ex As Exception

            End Try
        End If

    End Sub
    Private Sub LeaveGroup(ByVal ip As IPAddress)
        Dim octets() As String = ip.ToString().Split(".")
        If ((Val(octets(0)) > 224) And (Val(octets(0)) <= 239)) Then
            Try
                UDP_Client.DropMulticastGroup(ip)
            Catch ex As Exception

            End Try
        End If
    End Sub
    Property SetDestinationAddr(ByVal universe As UInt16) As String
        Get
            Return DestinationAddress(universe)
        End Get
        Set(ByVal Value As String)
            ' A string that does not parse is ignored, leaving the slot unchanged. On success the
            ' old group is left before the new one is joined, and the endpoint is rebuilt so the
            ' next send goes to the new address.
            Dim oldIP As IPAddress = MulticastAddress(universe)
            Dim newIP As IPAddress = Nothing

            If (IPAddress.TryParse(Value, newIP)) Then
                MulticastAddress(universe) = newIP
                DestinationAddress(universe) = Value
                LeaveGroup(oldIP)
                EndPointIP(universe) = New IPEndPoint(MulticastAddress(universe), DefaultPort)
                JoinGroup(Me.MulticastAddress(universe))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Universe is the slot index, 0 to 3. DataLength must lie in 0..512, and anything outside that
    ''' returns without sending. With 0, a frame of all-zero levels is sent.
    ''' </summary>
    Public Sub SendDMX(ByVal Universe As Short, ByVal Data() As Byte, ByVal DataLength As Short)

        If DataLength > 512 Then Exit Sub
        If DataLength < 0 Then Exit Sub

        ' Wraps 255 to 0. The counter advances even when the copy below fails and nothing is sent.
        If byteSequenceNumber(Universe) < 255 Then
            byteSequenceNumber(Universe) += 1
        Else
            byteSequenceNumber(Universe) = 0
        End If


        sACNPacket(Universe).ACNFramingUniverse = End16(shrtsACNUniverse(Universe))
        sACNPacket(Universe).ACNFramingSequence = byteSequenceNumber(Universe)
        sACNPacket(Universe).ACNFramingPriority = shrtsACNPriority(Universe)

        Dim packet As Byte() = StructToByte(sACNPacket(Universe))

        Try
            ' Offset 126 is the byte after the start code at 125, so Data(0) becomes DMX slot 1.
            ' Slots past DataLength stay zero from the template. A null or too-short Data throws
            ' here and the frame is dropped silently.
            Buffer.BlockCopy(Data, 0, packet, 126, DataLength)
        Catch ex As Exception
            Exit Sub
        End Try


        Call UDP_Send(EndPointIP(Universe), packet)
    End Sub

    Private Sub UDP_Send(ByVal EndPoint As IPEndPoint, ByVal Data() As Byte)
        Try
            ' The one client serves all four endpoints, so it is reconnected to this slot's
            ' endpoint before every send.
            UDP_Client.Connect(EndPoint)
            UDP_Client.Send(Data, Data.Length)

        Catch ex As Exception
            RaiseEvent NetworkError(ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Marshals the structure through a temporary unmanaged buffer of Marshal.SizeOf bytes and
    ''' copies that buffer into a new array. For sACNDataPacket the size is 638.
    ''' </summary>
    Private Function StructToByte(ByVal Struct As Object) As Byte()
        Dim iLen As Integer = System.Runtime.InteropServices.Marshal.SizeOf(Struct)
        Dim ptr As IntPtr
        ptr = System.Runtime.InteropServices.Marshal.AllocHGlobal(iLen)
        System.Runtime.InteropServices.Marshal.StructureToPtr(Struct, ptr, False)
        Dim arrSend(iLen - 1) As Byte
        System.Runtime.InteropServices.Marshal.Copy(ptr, arrSend, 0, iLen)
        System.Runtime.InteropServices.Marshal.FreeHGlobal(ptr)

        Return arrSend
    End Function
    'Method: CloseSocket ()
    'Leaves the multicast groups of all four universes.
    Private Sub CloseSocket()

        ' The Catch only sees errors that LeaveGroup does not swallow itself, such as a slot whose
        ' address is Nothing.
        Try
            Me.LeaveGroup(Me.MulticastAddress(0))
            Me.LeaveGroup(Me.MulticastAddress(1))
            Me.LeaveGroup(Me.MulticastAddress(2))
            Me.LeaveGroup(Me.MulticastAddress(3))
        Catch ex As Exception
            RaiseEvent NetworkError(ex.ToString)
        End Try
    End Sub
    Private Function HiByte(ByVal wParam As Int32) As Object
        ' For 5568 this gives 5568 \ 256 = 21.
        HiByte = ((wParam \ 256) And &HFFL)
    End Function
    Private Function LoByte(ByVal wParam As Int32) As Object
        LoByte = (wParam And &HFFL)
    End Function
    Private Function End16(ByVal iNum As UInt16) As UInt16
        ' Swaps the two bytes, so 1 becomes &H0100. On a little-endian host, marshaling then
        ' writes 00 01, the network order the packet needs.
        Return ((iNum And &HFF) * &H100) Or ((iNum And -256) / &H100)
    End Function

    Private Function MakeInt16(ByVal lsb As Byte, ByVal msb As Byte) As Int16
        ' For lsb &HC0 and msb &H15 this gives &H15C0 = 5568. An msb of 128 or more yields a
        ' negative result.
        Dim res As Int16 = msb
        res <<= 8
        res += lsb
        Return res
    End Function

    Sub New()

        Me.InitsACNPacket(0, 100)
        Me.InitsACNPacket(1, 100)
        Me.InitsACNPacket(2, 100)
        Me.InitsACNPacket(3, 100)


        Me.shrtsACNUniverse(0) = 1
        Me.shrtsACNUniverse(1) = 2
        Me.shrtsACNUniverse(2) = 3
        Me.shrtsACNUniverse(3) = 4
        shrtsACNPriority(0) = 100
        shrtsACNPriority(1) = 100
        shrtsACNPriority(2) = 100
        shrtsACNPriority(3) = 100

        Me.DestinationAddress(0) = "239.255.0.1"
        Me.DestinationAddress(1) = "239.255.0.2"
        Me.DestinationAddress(2) = "239.255.0.3"
        Me.DestinationAddress(3) = "239.255.0.4"

        ' Binds the shared socket to port 5568 and throws from the constructor if that port is
        ' taken. Addresses must be parsed before the endpoints and joins that use them.
        Me.UDP_Client = New System.Net.Sockets.UdpClient(DefaultPort)

        MulticastAddress(0) = IPAddress.Parse(DestinationAddress(0))
        MulticastAddress(1) = IPAddress.Parse(DestinationAddress(1))
        MulticastAddress(2) = IPAddress.Parse(DestinationAddress(2))
        MulticastAddress(3) = IPAddress.Parse(DestinationAddress(3))

        EndPointIP(0) = New IPEndPoint(MulticastAddress(0), DefaultPort)
        EndPointIP(1) = New IPEndPoint(MulticastAddress(1), DefaultPort)
        EndPointIP(2) = New IPEndPoint(MulticastAddress(2), DefaultPort)
        EndPointIP(3) = New IPEndPoint(MulticastAddress(3), DefaultPort)



        ' Unlike JoinGroup, these joins are not guarded, so a failure here throws out of the
        ' constructor.
        Me.UDP_Client.JoinMulticastGroup(Me.MulticastAddress(0))
        Me.UDP_Client.JoinMulticastGroup(Me.MulticastAddress(1))
        Me.UDP_Client.JoinMulticastGroup(Me.MulticastAddress(2))
        Me.UDP_Client.JoinMulticastGroup(Me.MulticastAddress(3))

    End Sub

    ''' <summary>
    ''' Fields are laid out sequentially with no padding, so field order is wire order. Root fields
    ''' take bytes 0–37, framing fields 38–114 and DMP fields from 115, with the property values
    ''' starting at offset 125.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sACNDataPacket
        Public ACNRootPreAmbleSize As UInt16
        Public ACNRootPostAmbleSize As UInt16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=12)> _
        Public ACNRootPacketIDentifier() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
        Public ACNRootFlagsAndLenth() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
        Public ACNRootVector() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> _
        Public ACNRootCID() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
        Public ACNFramingFlagsAndLenth() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
        Public ACNFramingVector() As Byte
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> _
        Public ACNFramingSourceName As String
        Public ACNFramingPriority As Byte
        Public ACNFramingSyncAddress As UInt16
        Public ACNFramingSequence As Byte
        Public ACNFramingOptions As Byte
        Public ACNFramingUniverse As UInt16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
        Public ACNDMPFlagsAndLenth() As Byte
        Public ACNDMPVector As Byte
        Public ACNDMPAddressType As Byte
        Public ACNDMPFirstAddress As UInt16
        Public ACNDMPAddressIncrement As UInt16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
        Public ACNDMPPropertyValueCount() As Byte
        ''' <summary>
        ''' Holds the start code at index 0 and DMX slots 1 to 512 after it.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=513)> _
        Public ACNDMPPropertyValues() As Byte

        ''' <summary>
        ''' Each ReDim upper bound is one less than the matching SizeConst, so every array marshals
        ''' exactly its declared byte count.
        ''' </summary>
        Public Sub DimArrays()
            ReDim ACNRootFlagsAndLenth(1)
            ReDim ACNRootPacketIDentifier(11)
            ReDim ACNRootVector(3)
            ReDim ACNRootCID(15)
            ReDim ACNFramingFlagsAndLenth(1)
            ReDim ACNFramingVector(3)
            ReDim ACNDMPFlagsAndLenth(1)
            ReDim ACNDMPPropertyValueCount(1)
            ReDim ACNDMPPropertyValues(512)
        End Sub
    End Structure

End Class
