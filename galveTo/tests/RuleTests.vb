Public Class RuleTests
    <Fact>
    Public Sub CheckSumIsTheSumOfTheCharactersMod256()
        Assert.Equal(":", General.CheckSum("8" & Chr(1) & Chr(1)))
        Assert.Equal(ChrW(0), General.CheckSum(""))
        Assert.Equal(ChrW(&H1), General.CheckSum(ChrW(&HFF) & ChrW(&H2)))
    End Sub

    <Theory>
    <InlineData("00 86 00 00 10", 21)>
    <InlineData("00 88 00 00 05", 21)>
    <InlineData("0C B0 00 00 09 97 01 02 03 04", 14)>
    <InlineData("0C D6 00 00 00 00 81 07", 21)>
    <InlineData("0C D6 00 00 00 00 04 00", 17)>
    <InlineData("00 A4 02 0C 02", 0)>
    Public Sub ModifyAPDUReqGivesTheLengthToSend(ByVal sApdu As String, ByVal iLength As Integer)
        Dim apdu(261) As Byte
        General.HexStringToByteArray(sApdu).CopyTo(apdu, 0)
        Assert.Equal(iLength, CardRoutines.ModifyAPDUReq(apdu))
    End Sub
End Class
