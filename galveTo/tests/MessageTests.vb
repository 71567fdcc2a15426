Public Class MessageTests
    Private Const SerialA As String = "11223344556677880102030405060708"
    Private Const SerialB As String = "A1A2A3A4A5A6A7A8B1B2B3B4B5B6B7B8"
    Private Const Registration As String = "81 81 8B 01 45 58 41 4D 50 4C 45 20 48 41 55 4C 41 47 45 20 4C 54 44 20 20 20 20 20 20 20 20 20 20 20 20 20 20 20 20 72 BB BA 80 90 00"

    ''' <summary>
    ''' 0x96: send an APDU to the session's card, as message number iNumber.
    ''' </summary>
    Private Shared Function Exchange(ByVal iNumber As Integer, ByVal sApdu As String) As String
        Return Message(&H96, ChrW(iNumber) & General.HexToString("80 EE F0 00 00 00 00 00 03 " & sApdu & " 00"))
    End Function

    ''' <summary>
    ''' The reply data HandleMessage builds for an answer (code 1: the ATR, 3: a card answer).
    ''' </summary>
    Private Shared Function Reply(ByVal iCode As Integer, ByVal sAnswerHex As String) As String
        Dim sAnswer As String = General.HexToString(sAnswerHex)
        Dim sData As String = General.HexToString("80 EE F0") & ChrW(Len(sAnswer) + 5) & ChrW(iCode) & sAnswer
        Return sData & General.CheckSum(sData)
    End Function

    ''' <summary>
    ''' Readers A and B with company cards, and the given readers between them.
    ''' </summary>
    Private Sub PrepareTwoCards(ParamArray between() As String)
        Dim readers As New List(Of String) From {"Reader A = " & CompanyCard("a.card", "11 22 33 44 55 66 77 88", "01 02 03 04 05 06 07 08", "00 CA 01 00 00 = 61 2B", "00 C0 00 00 2B = " & Registration)}
        readers.AddRange(between)
        readers.Add("Reader B = " & CompanyCard("b.card", "A1 A2 A3 A4 A5 A6 A7 A8", "B1 B2 B3 B4 B5 B6 B7 B8"))
        Prepare(readers.ToArray())
        StartReaders()
        IO.File.WriteAllText(PostsFile, "")
        IO.File.WriteAllText(PcscLog, "")
    End Sub

    Private Function Transmits() As String()
        Return Array.FindAll(IO.File.ReadAllLines(PcscLog), Function(l) l.StartsWith("SCardTransmit"))
    End Function

    <Fact>
    Public Sub ASessionTakesACardExchangesWithItAndEnds()
        PrepareTwoCards()

        Answer("S1", TakeCard(SerialA & "|FFFFFFFF"))
        Assert.Contains("Card is in Reader A", LogText())
        Assert.Equal({Post("HOST_MULTI_RESPONSE", "S1", Reply(1, "3B 95 13 81 01"))}, Posts())
        Assert.EndsWith("Reader A: 00 A4 02 0C 02 00 02 -> 90 00", Transmits().Last())

        IO.File.WriteAllText(PcscLog, "")
        Answer("S1", Exchange(2, "00 B0 00 00 08"))
        Assert.Equal(Post("HOST_MULTI_RESPONSE", "S1", Reply(3, "11 22 33 44 55 66 77 88 90 00")), Posts().Last())
        Assert.Equal({"00 B0 00 00 08", "00 A4 04 0C 06 FF 54 41 43 48 4F", "00 A4 02 0C 02 05 01", "00 B0 00 00 01"},
                     Array.ConvertAll(Transmits(), Function(l) Split(Split(l, ": ")(1), " -> ")(0)))

        Answer("S1", Message(&H99, Chr(1)))
        Assert.Equal("Idle", General.smartcardData(0).session)
        Assert.DoesNotContain("S1", General.currentSessions)

        Answer("S2", TakeCard(SerialA))
        Assert.Equal("S2", General.smartcardData(0).session)
        Assert.Equal(Post("HOST_MULTI_RESPONSE", "S2", Reply(1, "3B 95 13 81 01")), Posts().Last())
    End Sub

    <Fact>
    Public Sub ASessionExchangesWithACardInTheRack()
        Prepare()
        OpenRack("1 = " & RackCard())
        SerialCardComms.SendSerialMessage("00", 0, 1)
        General.oldNoPorts = 1
        StartReaders()

        Answer("S1", TakeCard("C1C2C3C4C5C6C7C8D1D2D3D4D5D6D7D8"))
        Answer("S1", Exchange(2, "00 B0 00 00 08"))

        Assert.Equal({Post("HOST_ADD_CARD", "", "C1C2C3C4C5C6C7C8D1D2D3D4D5D6D7D8;PritaFen-SmartCardRack 0:Reader 1"),
                      Post("HOST_MULTI_RESPONSE", "S1", Reply(1, "3B 95 13 81 01")),
                      Post("HOST_MULTI_RESPONSE", "S1", Reply(3, "C1 C2 C3 C4 C5 C6 C7 C8 90 00"))}, Posts())
    End Sub

    <Fact>
    Public Sub AnAnswerInTwoStepsIsFetchedAndARegistrationIsReported()
        PrepareTwoCards()
        Answer("S1", TakeCard(SerialA))

        Answer("S1", Exchange(2, "00 CA 01 00 00"))

        Assert.Contains(Post("HOST_REGISTER_CARD", "S1", SerialA & ";EXAMPLE HAULAGE LTD;2030-12-31;1"), Posts())
        Assert.Contains(Post("HOST_MULTI_RESPONSE", "S1", Reply(3, Registration)), Posts())
    End Sub

    <Fact>
    Public Sub ACardThatASessionHoldsIsRefusedToAnother()
        PrepareTwoCards("Reader E =")
        Answer("S1", TakeCard(SerialB))

        Answer("S2", TakeCard(SerialB))

        Assert.Equal(Post("HOST_MULTI_PLEASE_ERROR", "S2", "S2"), Posts().Last())
        Assert.Equal("S1", General.smartcardData(2).session)
        Assert.Equal({"S1"}, General.currentSessions)
    End Sub

    <Fact>
    Public Sub RequestsThatFindNoCardAreRefused()
        PrepareTwoCards()

        Answer("S1", Exchange(2, "00 B0 00 00 08"))
        Answer("S2", TakeCard("FFFFFFFF"))
        General.settings.veldelixBaseRemAuthEnabled = False
        General.settings.onlineRemAuthEnabled = False
        Answer("S3", TakeCard(SerialB))

        Assert.Equal({Post("HOST_MULTI_PLEASE_ERROR", "S1", ""), Post("HOST_MULTI_RESPONSE", "S2", ChrW(0)), Post("HOST_MULTI_RESPONSE", "S3", ChrW(0))}, Posts())
        Assert.Empty(Transmits())
    End Sub

    <Fact>
    Public Sub AFileSentInPartsIsSavedInTheReceivedFilesFolder()
        Prepare()

        For Each sName In {"DRIVER_0001.ddd", "short.ddd"}
            Answer("S1", Message(&H3C, General.HexToString("05 00 00 00")))
            Answer("S1", Message(&H3D, sName))
            Answer("S1", Message(&H3E, "dri"))
            Answer("S1", Message(&H3E, "ver"))
            Answer("S1", Message(&H3F, ""))
        Next

        Assert.Equal(Post("HOST_MULTI_RESPONSE", "S1", "?" & Chr(1) & Chr(1) & "A"), Posts().Last())
        Assert.Equal("driver", IO.File.ReadAllText(IO.Path.Combine(General.settings.receivedFilesFolder, "DRIVER_0001.ddd")))
        Dim made As String() = IO.Directory.GetFiles(General.settings.receivedFilesFolder, "CD_*.ddd")
        Assert.Equal("driver", IO.File.ReadAllText(Assert.Single(made)))
    End Sub
End Class
