Option Compare Text

Public Class ArtNet

    '
    ' -----------------------------------------------------------------------
    ' - Art-Net event messages
    ' -----------------------------------------------------------------------
    '
    '								   Description 	     	Direction 	Reply
    ' ArtPoll 			OpCode (limited broadcast or unicast) 	o->n 	ArtPollReply
    ' ArtPollReply 		Node information in response to ArtPoll. 	n->c 	
    ' ArtDmx 			Packet contains a single universe of DMX data 	o<->n 	 
    ' ArtAddress 		This message sets the Net, Sub Net, Universe and Port 	o->n 	ArtPollReply

    ' Declare network variables
    Private UDP_Server As System.Net.Sockets.UdpClient
    Private UDP_Client As System.Net.Sockets.UdpClient
    Private RecieveThread As System.Threading.Thread

    ' Declare an network error event
    Public Event NetworkError(ByVal ErrorStr As String)

    ' Declare an data arrival event
    Private Event DataArrival(ByVal data() As Byte)

    ' Declare an DMX value recieved event
    Public Event DMX_Recieved(ByVal Universe As Integer, ByVal DMX() As Byte)

    ' Declare Operate codes
    Const OemUser As Int16 = &HFF
    Const ProtocolVersion As Int16 = &HE
    Const DefaultPort As Int16 = &H1936
    Const OpPoll As Int16 = &H2000
    Const OpPollReply As Int16 = &H2100
    Const OpPollFpReply As Int16 = &H2200
    Const OpOutput As Int16 = &H5000
    Const OpAddress As Int16 = &H6000
    Const OpInput As Int16 = &H7000
    Const StyleNode As Int16 = &H0
    Const StyleServer As Int16 = &H1

    Private shrtPortMode1 As Int16
    Private shrtPortMode2 As Int16
    Private shrtPortMode3 As Int16
    Private shrtPortMode4 As Int16

    Private shrtPortOutState1 As Int16
    Private shrtPortOutState2 As Int16
    Private shrtPortOutState3 As Int16
    Private shrtPortOutState4 As Int16

    Private shrtArtNetNetwork As Int16
    Private shrtArtNetSubnet As Int16
    Private shrtArtNetUniverse(3) As Int16

    Const MaxNumPorts As Int16 = &H1
    Const MaxExNumPorts As Int16 = &H20
    Const ShortNameLength As Int16 = &H12
    Const LongNameLength As Int16 = &H40
    Const PortNameLength As Int16 = &H20
    Const MaxDataLength As Int16 = &H1FF

    Private ArtNetHead() As Byte = {&H41, &H72, &H74, &H2D, &H4E, &H65, &H74, &H0}
    Private ArtAddr() As Byte = {&H7F, 0, 0, 1, LoByte(DefaultPort), HiByte(DefaultPort)}
    Private LocalIPAddress As String
    Private ArtShortName As String = "FreeStyler"
    Private ArtLongName As String = "Freestyler DMX controller"
    Private ArtNodeReport As String = ""
    Private ArtDetected As Boolean
    Public BroadcastAddress As String = "255.255.255.255"

    Structure NodeInfoStruct
        Dim Name As String
        Dim ShortName As String
        Dim NodeReport As String
        Dim NumberOfPorts As String
        Dim IPAddress As String
    End Structure

    Public ReadOnly Property Detected() As Boolean
        Get
            Return ArtDetected
        End Get
    End Property

    Public Property ShortName() As String
        Get
            Return ArtShortName
        End Get
        Set(ByVal value As String)
            ArtShortName = Left(value, ShortNameLength)
        End Set
    End Property

    Public Property LongName() As String
        Get
            Return ArtLongName
        End Get
        Set(ByVal value As String)
            ArtLongName = Left(value, LongNameLength)
        End Set
    End Property

    Public Property SetPort1() As Int16
        Get
            Return shrtPortMode1
        End Get
        Set(ByVal Value As Int16)
            shrtPortMode1 = Value
            Select Case shrtPortMode1
                Case &H40
                    shrtPortOutState1 = 0
                Case &H80
                    shrtPortOutState1 = &H80
                Case &HC0
                    shrtPortOutState1 = &H80
            End Select
        End Set
    End Property

    Public Property SetPort2() As Int16
        Get
            Return shrtPortMode2
        End Get
        Set(ByVal Value As Int16)
            shrtPortMode2 = Value
            Select Case shrtPortMode2
                Case &H40
                    shrtPortOutState2 = 0
                Case &H80
                    shrtPortOutState2 = &H80
                Case &HC0
                    shrtPortOutState2 = &H80
            End Select
        End Set
    End Property

    Public Property SetPort3() As Int16
        Get
            Return shrtPortMode3
        End Get
        Set(ByVal Value As Int16)
            shrtPortMode3 = Value
            Select Case shrtPortMode3
                Case &H40
                    shrtPortOutState3 = 0
                Case &H80
                    shrtPortOutState3 = &H80
                Case &HC0
                    shrtPortOutState3 = &H80
            End Select
        End Set
    End Property

    Public Property SetPort4() As Int16
        Get
            Return shrtPortMode4
        End Get
        Set(ByVal Value As Int16)
            shrtPortMode4 = Value
            Select Case shrtPortMode4
                Case &H40
                    shrtPortOutState4 = 0
                Case &H80
                    shrtPortOutState4 = &H80
                Case &HC0
                    shrtPortOutState4 = &H80
            End Select
        End Set
    End Property

    Public Property SetNetwork() As Int16
        Get
            Return shrtArtNetNetwork
        End Get
        Set(ByVal Value As Int16)
            shrtArtNetNetwork = Value
        End Set
    End Property

    Public Property SetSubnet() As Int16
        Get
            Return shrtArtNetSubnet
        End Get
        Set(ByVal Value As Int16)
            shrtArtNetSubnet = Value
        End Set
    End Property


    Public Property SetUniverse1() As Int16
        Get
            Return shrtArtNetUniverse(0)
        End Get
        Set(ByVal Value As Int16)
            shrtArtNetUniverse(0) = Value
        End Set
    End Property

    Public Property SetUniverse2() As Int16
        Get
            Return shrtArtNetUniverse(1)
        End Get
        Set(ByVal Value As Int16)
            shrtArtNetUniverse(1) = Value
        End Set
    End Property

    Public Property SetUniverse3() As Int16
        Get
            Return shrtArtNetUniverse(2)
        End Get
        Set(ByVal Value As Int16)
            shrtArtNetUniverse(2) = Value
        End Set
    End Property

    Public Property SetUniverse4() As Int16
        Get
            Return shrtArtNetUniverse(3)
        End Get
        Set(ByVal Value As Int16)
            shrtArtNetUniverse(3) = Value
        End Set
    End Property

    Public Property SetBroadcastAddr() As String
        Get
            Return BroadcastAddress
        End Get
        Set(ByVal value As String)
            BroadcastAddress = Left(value, ShortNameLength)
        End Set
    End Property

    Public Property SetLocalIPAddr() As String
        Get
            Return LocalIPAddress
        End Get
        Set(ByVal value As String)
            Dim arrStr() As String
            LocalIPAddress = Left(value, ShortNameLength)
            arrStr = Split(value, ".")
            If UBound(arrStr) = 3 Then
                ArtAddr = {CByte(arrStr(0)), CByte(arrStr(1)), CByte(arrStr(2)), CByte(arrStr(3)), LoByte(DefaultPort), HiByte(DefaultPort)}
            End If
        End Set
    End Property


    Sub SendDMX(ByVal Universe As Int16, ByVal Data() As Byte, ByVal DataLength As Int16)
        ' Too much data
        If DataLength > &H200 Then Exit Sub
        ' Negative length
        If DataLength < 0 Then Exit Sub

        Dim DataArray(17 + DataLength) As Byte

        ' Add ID header to data packet
        Buffer.BlockCopy(ArtNetHead, 0, DataArray, 0, ArtNetHead.Length)
        ' Add OpCode value 
        DataArray(8) = LoByte(OpOutput)
        DataArray(9) = HiByte(OpOutput)
        ' Add protocol version, 14
        DataArray(10) = 0
        DataArray(11) = ProtocolVersion
        ' Add sequence number, always zero
        DataArray(12) = 0
        ' Add physical port, always zero
        DataArray(13) = 0
        ' Add universe value
        DataArray(14) = LoByte(Universe)
        ' Add net value
        DataArray(15) = shrtArtNetNetwork
        ' Add DMX data length, same length as data
        DataArray(16) = HiByte(DataLength)
        DataArray(17) = LoByte(DataLength)

        Try
            ' Copy in the DMX data
            Buffer.BlockCopy(Data, 0, DataArray, 18, DataLength)
        Catch ex As Exception
            ' Exit sub 
            Exit Sub
        End Try
        ' Send the datapacket on the network
        UDP_Send(BroadcastAddress, DefaultPort, DataArray)
    End Sub

    Private Sub ArtRecieve(ByVal Data() As Byte)
        Dim tmpArr() As Byte
        Dim pOffset As Int16
        Dim pType As Int16
        Dim shrtNumLen As Int16
        Dim shrtUniverse As Int16
        Dim bytVersionMsb As Byte
        Dim bytVersionLsb As Byte
        Dim bytSequence As Byte
        Dim bytPhysical As Byte

        ' Ignore all errors
        Try
            ' Make sure this is an Art-Net packet
            For pOffset = 0 To ArtNetHead.Length - 1
                ' If doesn't have the correct header, it's not Art-Net
                If Data(pOffset) <> ArtNetHead(pOffset) Then Exit Sub
            Next

            ArtDetected = True
            pType = MakeInt16(Data(8), Data(9))

            Select Case pType
                Case OpOutput 'Output
                    bytVersionMsb = Data(10)
                    bytVersionLsb = Data(11)
                    If bytVersionLsb <> ProtocolVersion Then
                        ' Wrong protocol version
                    End If
                    bytSequence = Data(12)
                    bytPhysical = Data(13)
                    shrtUniverse = MakeInt16(Data(14), Data(15))
                    shrtNumLen = MakeInt16(Data(17), Data(16))

                    ' DMX data
                    ReDim tmpArr(0 To &H200)
                    For pOffset = 0 To shrtNumLen
                        tmpArr(pOffset) = Data(pOffset + 17)
                    Next
                    ' OUT -> shrtUniverse and tmpArr(0 To shrtNumLen)

                    RaiseEvent DMX_Recieved(shrtUniverse, tmpArr)
                    Exit Sub

                Case OpPoll  'Poll
                    Send_ArtPollReply()

                Case OpPollReply  'Reply

            End Select
        Catch ex As Exception
        End Try

    End Sub

    Private Sub Send_ArtPoll()
        Dim DataArray(13) As Byte

        ' Add ID header to data packet
        Buffer.BlockCopy(ArtNetHead, 0, DataArray, 0, ArtNetHead.Length)
        ' Add OpCode value to data packet
        DataArray(8) = LoByte(OpPoll)
        DataArray(9) = HiByte(OpPoll)
        ' Add protocol version, 14
        DataArray(10) = 0
        DataArray(11) = ProtocolVersion
        ' Add sequence number, always zero
        DataArray(12) = 0
        ' Add physical port, always zero
        DataArray(13) = 0
        ' Send the datapacket on the local broadcast network
        UDP_Send(BroadcastAddress, DefaultPort, DataArray)
    End Sub

    Private Sub Send_ArtPollReply()
        Dim DataArray(239) As Byte
        Dim pOffset As Byte

        ' Add ID header to data packet
        Buffer.BlockCopy(ArtNetHead, 0, DataArray, 0, ArtNetHead.Length)
        ' Add OpCode value to data packet
        DataArray(8) = LoByte(OpPollReply)
        DataArray(9) = HiByte(OpPollReply)
        ' Add IPAddress and port to the packet offset 10-15
        Buffer.BlockCopy(ArtAddr, 0, DataArray, 10, ArtAddr.Length)
        ' Add hi and low version number
        DataArray(16) = 0
        DataArray(17) = 1
        DataArray(18) = shrtArtNetNetwork
        DataArray(19) = shrtArtNetSubnet
        ' Add default OEM user code values into the datapacket
        DataArray(20) = HiByte(OemUser)
        DataArray(21) = LoByte(OemUser)
        DataArray(22) = 0
        DataArray(23) = 0
        DataArray(24) = 0
        DataArray(25) = 0
        ' Short name
        For pOffset = 26 To 26 + ArtShortName.Length - 1
            DataArray(pOffset) = Asc(ArtShortName.Chars(pOffset - 26))
        Next
        ' Long name
        For pOffset = 44 To 44 + ArtLongName.Length - 1
            DataArray(pOffset) = Asc(ArtLongName.Chars(pOffset - 44))
        Next
        ' Report text
        For pOffset = 108 To 108 + ArtNodeReport.Length - 1
            DataArray(pOffset) = Asc(ArtNodeReport.Chars(pOffset - 108))
        Next

        DataArray(172) = 0
        DataArray(173) = 4
        DataArray(174) = shrtPortMode1
        DataArray(175) = shrtPortMode2
        DataArray(176) = shrtPortMode3
        DataArray(177) = shrtPortMode4
        DataArray(178) = 8
        DataArray(179) = 8
        DataArray(180) = 8
        DataArray(181) = 8
        DataArray(182) = shrtPortOutState1
        DataArray(183) = shrtPortOutState2
        DataArray(184) = shrtPortOutState3
        DataArray(185) = shrtPortOutState4
        DataArray(186) = 1
        DataArray(187) = 2
        DataArray(188) = 3
        DataArray(189) = 4
        DataArray(190) = shrtArtNetUniverse(0)
        DataArray(191) = shrtArtNetUniverse(1)
        DataArray(192) = shrtArtNetUniverse(2)
        DataArray(193) = shrtArtNetUniverse(3)
        DataArray(194) = 0
        DataArray(195) = 0
        DataArray(196) = 0
        For pOffset = 197 To 199
            DataArray(pOffset) = 0
        Next
        DataArray(200) = 0
        DataArray(201) = 0
        DataArray(202) = 0
        DataArray(203) = 0
        DataArray(204) = 0
        DataArray(205) = 0
        DataArray(206) = 0
        DataArray(207) = ArtAddr(0)       'IP
        DataArray(208) = ArtAddr(1)       'IP
        DataArray(209) = ArtAddr(2)       'IP
        DataArray(210) = ArtAddr(3)       'IP
        DataArray(211) = 0
        DataArray(212) = 8
        For pOffset = 213 To 239
            DataArray(pOffset) = pOffset
        Next
        DataArray(239) = OemUser
        ' Send the datapacket on the broadcast network
        UDP_Send(BroadcastAddress, DefaultPort, DataArray)
    End Sub

    Private Function UDP_Listen(ByVal Port As Integer) As Boolean
        Try
            ' Start the socket and listen for data
            UDP_Server = New System.Net.Sockets.UdpClient(Port)

            ' Start listening
            RecieveThread = New System.Threading.Thread(AddressOf UDP_Recieve)
            RecieveThread.Start()

        Catch ex As Exception

            ' Report error back
            RaiseEvent NetworkError(ex.ToString())
        End Try

    End Function

    Private Sub UDP_Send(ByVal Host As String, ByVal Port As Integer, ByVal Data() As Byte)
        Try
            ' Start the socket and send data
            UDP_Client.Connect(Host, Port)
            UDP_Client.Send(Data, Data.Length)
        Catch ex As Exception

            ' Report error back
            RaiseEvent NetworkError(ex.ToString())
        End Try
    End Sub

    Private Sub UDP_Recieve()
        Dim receivedData() As Byte
        Dim EndPoint As Net.IPEndPoint

        Do
            Try
                ' Bind to all connections
                EndPoint = New Net.IPEndPoint(Net.IPAddress.Broadcast, 0)

                receivedData = UDP_Server.Receive(EndPoint)

                ' Remove own IP address
                If LocalIPAddress <> EndPoint.Address.ToString() Then
                    ' Raise event
                    RaiseEvent DataArrival(receivedData)
                End If
                System.Threading.Thread.Sleep(0)
            Catch ex As Exception

                ' Report error back
                RaiseEvent NetworkError(ex.ToString())
            End Try
        Loop

    End Sub

    Private Sub CloseSocket()
        Try
            ' Close the socket
            UDP_Server.Close()
            RecieveThread.Abort()
        Catch ex As Exception
            ' Report error back
            RaiseEvent NetworkError(ex.ToString())
        End Try
    End Sub

    ' Gets the most significant byte from a word
    Private Function HiByte(ByVal wParam As Int32)
        HiByte = (wParam \ 256) And &HFF&
    End Function

    ' Gets the least significant byte from a word
    Private Function LoByte(ByVal wParam As Int32)
        LoByte = wParam And &HFF&
    End Function

    ' Reverses a two-byte integer
    Private Function End16(ByVal iNum As Int16) As Int16
        ' Masks and translates a byte up one
        End16 = (iNum And &HFF) * 256.0
        ' Masks and translates a byte down one
        End16 = End16 Or ((iNum And &HFFFFFF00) / &H100)
        ' Converts the two's complement sign
        End16 = End16 - (IIf(End16 > &H7FFF, &H10000, 0))
    End Function

    ' Converst two bytes to a signed two byte integer
    Private Function MakeInt16(ByVal lsb As Byte, ByVal msb As Byte) As Int16
        MakeInt16 = CType(msb, Int16) << 8
        MakeInt16 = MakeInt16 + lsb
    End Function

    Sub New()
        shrtArtNetUniverse(0) = 1
        shrtArtNetUniverse(1) = 2
        shrtArtNetUniverse(2) = 3
        shrtArtNetUniverse(3) = 4
        AddHandler DataArrival, AddressOf ArtRecieve
        UDP_Client = New System.Net.Sockets.UdpClient()
        UDP_Listen(DefaultPort)
    End Sub

End Class
