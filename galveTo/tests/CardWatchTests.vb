Public Class CardWatchTests
    Private Const SerialA As String = "11223344556677880102030405060708"
    Private Const SerialB As String = "A1A2A3A4A5A6A7A8B1B2B3B4B5B6B7B8"

    Private Sub StartWith(ParamArray readers() As String)
        Prepare(readers)
        StartReaders()
        IO.File.WriteAllText(PostsFile, "")
    End Sub

    <Fact>
    Public Sub CardsPutInAndTakenOutAreReported()
        Dim a As String = CompanyCard("a.card", "11 22 33 44 55 66 77 88", "01 02 03 04 05 06 07 08")
        Dim b As String = CompanyCard("b.card", "A1 A2 A3 A4 A5 A6 A7 A8", "B1 B2 B3 B4 B5 B6 B7 B8")
        StartWith("Reader A = " & a, "Reader B =")

        Readers("Reader A = " & a, "Reader B = " & b)
        LogicMain.cardCheck_Timer()
        Assert.Equal({Post("HOST_ADD_CARD", "", SerialB & ";Reader B")}, Posts())
        Assert.True(Timers.serialDetectionTmr.Enabled)
        StopTimers()

        Readers("Reader A =", "Reader B = " & b)
        LogicMain.cardCheck_Timer()
        Assert.Contains(Post("HOST_DELETE_CARD", "", SerialA & ";Reader A"), Posts())
        Assert.Equal(CardRoutines.NO_CARD, CardRoutines.sReadersAndCards(2, 1))
        StopTimers()
    End Sub

    ' A mute card, and one that refuses the serial number.
    <Theory>
    <InlineData("# no ATR")>
    <InlineData("atr 3B 95 13 81 01 80 73 FF 01 00 0B", "00 B0 = 69 82", "= 90 00")>
    Public Sub AMuteCardPutInIsReportedUnresponsive(ParamArray lines() As String)
        StartWith("Reader A =")

        Readers("Reader A = " & Card("mute.card", lines))
        LogicMain.cardCheck_Timer()
        StopTimers()

        Assert.Equal({Post("HOST_CARD_UNRESPONSIVE", "", "Reader A")}, Posts())
    End Sub

    <Fact>
    Public Sub AnUnresponsiveReaderIsCheckedAgain()
        StartWith("Reader A = " & Card("mute.card", "# no ATR"))

        Readers("Reader A = " & CompanyCard("a.card", "11 22 33 44 55 66 77 88", "01 02 03 04 05 06 07 08"))
        SerialCardComms.pingUnresp_Timer()
        StopTimers()

        Assert.Equal({Post("HOST_ADD_CARD", "", SerialA & ";Reader A")}, Posts())
    End Sub

    <Fact>
    Public Sub TheWin8PingKeepsTheCardsThatSessionsHold()
        StartWith("Reader A = " & CompanyCard("a.card", "11 22 33 44 55 66 77 88", "01 02 03 04 05 06 07 08"))
        IO.File.WriteAllText(PcscLog, "")
        LogicMain.win8CardPing_Timer()
        Assert.Equal("", IO.File.ReadAllText(PcscLog))

        Answer("S1", TakeCard(SerialA))
        IO.File.WriteAllText(PcscLog, "")
        LogicMain.win8CardPing_Timer()

        Assert.Equal("SCardBeginTransaction" & General.smartcardData(0).handle & " Reader A", IO.File.ReadAllText(PcscLog).Trim())
    End Sub

    <Fact>
    Public Sub ANewDayStartsANewLogFile()
        Prepare()
        Log("the day before")
        Dim sYesterday As String = LogRoutines.sLogFile.Replace(DateTime.Today.ToString("yyyyMMdd"), DateTime.Today.AddDays(-1).ToString("yyyyMMdd"))
        IO.File.Move(LogRoutines.sLogFile, sYesterday)
        LogRoutines.sLogFile = sYesterday
        LogRoutines.dLogDate = DateTime.Today.AddDays(-1)

        LogicMain.checkup_Timer()
        Log("the day after")

        Assert.DoesNotContain("the day after", IO.File.ReadAllText(sYesterday))
        Assert.Contains("the day after", LogText())
    End Sub
End Class
