Public Class StartUpTests
    Private Const SerialA As String = "11223344556677880102030405060708"
    Private Const SerialB As String = "A1A2A3A4A5A6A7A8B1B2B3B4B5B6B7B8"

    <Fact>
    Public Sub StartUpReportsTheCardsInThePcscReaders()
        StandIns.Prepare("Reader A = " & CompanyCard("a.card", "11 22 33 44 55 66 77 88", "01 02 03 04 05 06 07 08"),
                         "Reader B = " & CompanyCard("b.card", "A1 A2 A3 A4 A5 A6 A7 A8", "B1 B2 B3 B4 B5 B6 B7 B8"),
                         "Reader C =",
                         "Reader D = " & Card("mute.card", "# no ATR"))
        SerialCardComms.GetComPorts()
        SerialCardComms.DefineComPorts()
        StartReaders()

        Assert.Equal({Post("HOST_ADD_CARD", "", SerialA & ";Reader A"),
                      Post("HOST_ADD_CARD", "", SerialB & ";Reader B"),
                      Post("HOST_CARD_UNRESPONSIVE", "", "Reader D")}, StandIns.Posts())
        Assert.Contains("Checking Card Reader 4 of 4", IO.File.ReadAllText(LogRoutines.sLogFile))
        Assert.Equal(4, CardRoutines.lNumberOfCardReaders)
        Assert.Equal({SerialA, SerialB}, Array.ConvertAll(General.smartcardData, Function(c) c.serial))
    End Sub

    ' A card that refuses the serial number, and one that answers no command at all.
    <Theory>
    <InlineData("00 B0 = 69 82", "= 90 00")>
    <InlineData()>
    Public Sub ACardThatRefusesTheSerialNumberReadIsUnresponsive(ParamArray rules() As String)
        StandIns.Prepare("Reader A = " & Card("refusing.card", {"atr 3B 95 13 81 01 80 73 FF 01 00 0B"}.Concat(rules).ToArray()))
        StartReaders()

        Assert.Equal({Post("HOST_CARD_UNRESPONSIVE", "", "Reader A")}, StandIns.Posts())
        Assert.Equal(CardRoutines.SERIAL_NOT_VALID, CardRoutines.sReadersAndCards(2, 1))
        Assert.Empty(General.smartcardData)
    End Sub

    <Fact>
    Public Sub ACardWhoseTypeReadFailsIsAddedByItsSerial()
        StandIns.Prepare("Reader A = " & Card("a.card", "atr 3B 95 13 81 01 80 73 FF 01 00 0B", "00 B0 00 00 08 = 11 22 33 44 55 66 77 88 90 00", "00 B0 00 01 08 = 6D 00", "= 90 00"))
        StartReaders()

        Assert.Equal({Post("HOST_ADD_CARD", "", "1122334455667788;Reader A")}, StandIns.Posts())
    End Sub
End Class
