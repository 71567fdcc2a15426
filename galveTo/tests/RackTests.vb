Public Class RackTests
    Private Const Reader1 As String = "PritaFen-SmartCardRack 0:Reader 1"
    Private Const Reader2 As String = "PritaFen-SmartCardRack 0:Reader 2"
    Private Const Reader3 As String = "PritaFen-SmartCardRack 0:Reader 3"

    ''' <summary>
    ''' Puts a port that raises no DataReceived in place of the rack's, so that a reply waits in it
    ''' until the test or SCRackRx_Timer reads it.
    ''' </summary>
    Private Sub UnwatchedPort()
        SerialCardComms.SCRackComm(0).Close()
        SerialCardComms.SCRackComm(0) = New IO.Ports.SerialPort(RackPort)
        SerialCardComms.SCRackComm(0).Open()
    End Sub

    ' The whole job: every address of the rack is polled, then the cards are read.
    <Fact>
    Public Sub RackStartUpReportsTheCardsInTheRackBesideThePcscReader()
        Prepare("Reader A = " & CompanyCard("a.card", "11 22 33 44 55 66 77 88", "01 02 03 04 05 06 07 08"))
        OpenRack("1 = " & RackCard(), "2 =", "3 = " & Card("mute.card", "# no ATR"))
        StartReaders()

        Assert.Contains(vbTab & Reader1 & vbLf, LogText())
        Assert.Contains(vbTab & Reader2 & vbLf, LogText())
        Assert.Contains(vbTab & Reader3 & vbLf, LogText())
        Assert.Equal({Post("HOST_ADD_CARD", "", "11223344556677880102030405060708;Reader A"),
                      Post("HOST_ADD_CARD", "", "C1C2C3C4C5C6C7C8D1D2D3D4D5D6D7D8;" & Reader1),
                      Post("HOST_CARD_UNRESPONSIVE", "", Reader3)}, Posts())
    End Sub

    <Fact>
    Public Sub TheChecksumBringsTheFrameToZero()
        ' 55 AB 00 00: the header alone sums to 0x100, so the checksum byte is 00.
        Prepare()
        OpenRack("171 =")
        Assert.Equal(1, SerialCardComms.Serial_GetStatus(SerialCardComms.CreateSerialReaderString(0, 171)))
        Assert.Equal("HIT", SerialCardComms.sBoardList(0, 171))
        Assert.Equal("No card", SerialCardComms.sBoardList(1, 171))
    End Sub

    <Fact>
    Public Sub AReplySplitOverTwoReadsIsJoined()
        Prepare()
        OpenRack("1 = " & RackCard())
        UnwatchedPort()
        ' Board 1 is polled, as Serial_GetStatus does.
        SerialCardComms.lCurrentBoard = 1
        SerialCardComms.SCRackComm(0).Write(General.HexStringToByteArray("55 01 00 00 AA"), 0, 5)
        Threading.Thread.Sleep(500)
        Dim firstRead(2) As Byte
        SerialCardComms.SCRackComm(0).Read(firstRead, 0, 3)
        General.sReceivedString = General.StringToHex(CardRoutines.BytesToString(firstRead, 3))

        SerialCardComms.CardRackMsgIncoming(0)

        Assert.Equal(2, SerialCardComms.bSerialStatusByte)
        Assert.Equal("HIT", SerialCardComms.sBoardList(1, 1))
        Assert.Equal("", General.sReceivedString)
    End Sub

    <Fact>
    Public Sub TwoRepliesInOneReadAreBothTakenAndTheAddressedOneAnswers()
        Prepare()
        OpenRack("1 = " & RackCard(), "2 =")
        UnwatchedPort()
        ' Board 2's reply is waiting when board 1 is polled.
        SerialCardComms.SCRackComm(0).Write(General.HexStringToByteArray("55 02 00 00 A9"), 0, 5)
        Threading.Thread.Sleep(500)

        Assert.Equal(2, SerialCardComms.Serial_GetStatus(Reader1))
        Assert.Equal("No card", SerialCardComms.sBoardList(1, 2))
        Assert.Equal("HIT", SerialCardComms.sBoardList(1, 1))

        ' Board 2's reply comes after board 1's: the status and board stay board 1's.
        SerialCardComms.SCRackComm(0).Write(General.HexStringToByteArray("55 01 00 00 AA 55 02 00 00 A9"), 0, 10)
        Threading.Thread.Sleep(500)
        SerialCardComms.CardRackMsgIncoming(0)
        Assert.Equal(2, SerialCardComms.bSerialStatusByte)
        Assert.Equal(1, SerialCardComms.lCurrentBoard)
    End Sub

    <Fact>
    Public Sub TheRackListIsComparedWithoutTheReplyThatFollowsIt()
        Prepare()
        OpenRack("1 = " & RackCard(), "2 =")
        SerialCardComms.Serial_GetStatus(Reader1)
        SerialCardComms.Serial_GetStatus(Reader2)
        Rack({"1 = c.card"})
        Assert.Equal(0, SerialCardComms.Serial_GetStatus(Reader2))
        UnwatchedPort()
        ' The C0 ping's list and board 1's status come in one read.
        SerialCardComms.SCRackComm(0).Write(General.HexStringToByteArray("55 00 00 C0 EB 55 01 00 00 AA"), 0, 10)
        Threading.Thread.Sleep(500)

        SerialCardComms.CardRackMsgIncoming(0)

        Assert.False(SerialCardComms.bOutOfSync)
    End Sub

    <Fact>
    Public Sub AReaderWaitingOnItsCardIsInSyncWithTheRackList()
        Prepare()
        OpenRack("1 = " & RackCard())
        SerialCardComms.Serial_GetStatus(Reader1)

        ' Board 1 answers status 4, then the rack lists it in state 4.
        SerialCardComms.ProcessSerialMessage(0, "55010004A6")
        SerialCardComms.ProcessSerialMessage(0, "550001C514D1")

        Assert.Equal("WAIT", SerialCardComms.sBoardList(1, 1))
        Assert.False(SerialCardComms.bOutOfSync)
    End Sub

    <Fact>
    Public Sub TheRackPingFindsACardTakenOutAndResyncs()
        Prepare()
        OpenRack("1 = " & RackCard(), "2 =", "3 = " & Card("mute.card", "# no ATR"))
        StartReaders()
        SerialCardComms.bOutOfSync = False
        SerialCardComms.SendSerialMessage("C0", 0, 0)
        Assert.False(SerialCardComms.bOutOfSync)

        Rack({"1 =", "2 = c.card", "3 = mute.card"})
        SerialCardComms.SendSerialMessage("C0", 0, 0)
        Assert.True(SerialCardComms.bOutOfSync)
        Assert.Contains("Reader 0 is out of sync", LogText())
        ' The resync's restart of the readers clears bOutOfSync when it ends.
        For i = 1 To 600
            If Not SerialCardComms.bOutOfSync Then Exit For
            Threading.Thread.Sleep(100)
        Next
        StopTimers()

        Assert.False(SerialCardComms.bOutOfSync)
        Assert.Equal(Post("HOST_ADD_CARD", "", "C1C2C3C4C5C6C7C8D1D2D3D4D5D6D7D8;" & Reader2), Posts().Last())
    End Sub

    <Fact>
    Public Sub TheMuteCardTakenOutOfTheRackIsReported()
        Prepare()
        OpenRack("3 =")
        SerialCardComms.unresponsiveReaders.Add(Reader3)

        Assert.Equal(1, SerialCardComms.Serial_GetStatus(Reader3))
        StopTimers()

        Assert.Equal({Post("HOST_CARD_REMUNRESPONSIVE", "", Reader3)}, Posts())
        Assert.Empty(SerialCardComms.unresponsiveReaders)
    End Sub

    <Fact>
    Public Sub ASecondRackPortIsFoundAndTheReadersRestart()
        Prepare()
        OpenRack("1 =")
        Rack({"1 ="}, RackPort, RackPort.Replace("rack0", "rack1"))

        SerialCardComms.CheckForNewSerialDevices()
        StopTimers()

        Assert.Equal({RackPort, RackPort.Replace("rack0", "rack1")}, SerialCardComms.SerialComPorts)
        Assert.True(SerialCardComms.SCRackComm(1).IsOpen)
        Assert.Contains("Searching for new serial readers", LogText())
    End Sub

    <Fact>
    Public Sub ARescanFindingTheSameRackKeepsItsPortOpenAndTheReaders()
        Prepare()
        OpenRack("1 =")

        SerialCardComms.CheckForNewSerialDevices()
        StopTimers()

        Assert.Equal({RackPort}, SerialCardComms.SerialComPorts)
        Assert.True(SerialCardComms.SCRackComm(0).IsOpen)
        Assert.Equal(4, SerialCardComms.SCRackComm.Count)
        Assert.DoesNotContain("Number of detected card readers", LogText())
    End Sub
End Class
