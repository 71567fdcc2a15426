Module General
    Public Class AppSettings
        Public serverAddress As String
        Public veldelixBaseRemAuthEnabled As Boolean
        Public onlineRemAuthEnabled As Boolean
        Public logFolder As String
        Public receivedFilesFolder As String

        ''' <summary>
        ''' Reads the program's config file; a relative folder is taken from the program's folder.
        ''' </summary>
        Public Shared Function Load() As AppSettings
            Dim config = Configuration.ConfigurationManager.AppSettings
            Dim sBase As String = AppDomain.CurrentDomain.BaseDirectory
            Return New AppSettings With {
                .serverAddress = config("serverAddress"),
                .veldelixBaseRemAuthEnabled = CBool(config("veldelixBaseRemAuthEnabled")),
                .onlineRemAuthEnabled = CBool(config("onlineRemAuthEnabled")),
                .logFolder = IO.Path.Combine(sBase, config("logFolder")),
                .receivedFilesFolder = IO.Path.Combine(sBase, config("receivedFilesFolder"))}
        End Function
    End Class

    Public Enum eControlStatus
        Scanning = 1
        Syncing = 2
        EndOfSession = 3
    End Enum

    Public Enum eCardReaderStates
        DeviceName = 1
        CurrentState = 2
    End Enum

    ''' <summary>
    ''' The status byte of a card rack's reply.
    ''' </summary>
    Public Enum eCardRackReaderState
        CARD_MISSING = 1
        CARD_PRESENT = 2
        CARD_UNRESPONSIVE = 3
        RSP_ATR_RCVD = 5
        RSP_MSG_ACC = 6
    End Enum

    Public Structure SmartCard
        Public serial As String
        Public handle As String
        Public session As String
        Public reader As String
        Public timestamp As Long
    End Structure

    Public settings As AppSettings
    Public iCurrentStatus As Integer
    Public bStarting As Boolean
    Public currentSession As String
    Public currentSessions As New List(Of String)
    Public sLastCardResponse As String
    Public smartcardData() As SmartCard = {}

    Public sReceivedString As String
    Public newReader As Boolean
    Public serialDeviceExists As Boolean
    Public oldNoPorts As Long

    Public registerCard As Boolean
    Public companyName As String
    Public expiryDate As String
    Public codePage As Integer

    ''' <summary>
    ''' Frees the card the session holds and drops the session.
    ''' </summary>
    Public Sub CloseSession(ByVal session As String)
        For i = 0 To smartcardData.Length - 1
            If smartcardData(i).session = session Then smartcardData(i).session = "Idle"
        Next
        currentSessions.Remove(session)
    End Sub

    ''' <summary>
    ''' Element 0 is NO_CARD when none of the serials is a card sitting in a reader; the serials
    ''' that are follow it.
    ''' </summary>
    Public Function GetIdleCompanyCards(ByVal serials() As String) As String()
        Dim cards As New List(Of String) From {CardRoutines.NO_CARD}
        For Each sSerial In serials
            For i = 1 To CardRoutines.lNumberOfCardReaders
                If CardRoutines.sReadersAndCards(2, i) = sSerial Then
                    cards(0) = ""
                    cards.Add(sSerial)
                End If
            Next
        Next
        Return cards.ToArray()
    End Function

    ''' <summary>
    ''' One character: the sum of the characters mod 256.
    ''' </summary>
    Public Function CheckSum(ByVal s As String) As String
        Dim lSum As Long
        For Each c In s
            lSum += AscW(c)
        Next
        Return ChrW(lSum Mod 256)
    End Function

    ''' <summary>
    ''' Each character as two hex digits, with no spaces.
    ''' </summary>
    Public Function StringToHex(ByVal s As String) As String
        Return Replace(BinToHex(s), " ", "")
    End Function

    ''' <summary>
    ''' Hex pairs, spaces allowed between them, to bytes.
    ''' </summary>
    Public Function HexStringToByteArray(ByVal sHex As String) As Byte()
        sHex = Replace(sHex, " ", "")
        Dim bytes(sHex.Length \ 2 - 1) As Byte
        For i = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(sHex.Substring(i * 2, 2), 16)
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Hex pairs, such as "00 A4 02", to a string of byte-sized characters.
    ''' </summary>
    Public Function HexToString(ByVal sHex As String) As String
        Dim s As String = ""
        For Each b In HexStringToByteArray(sHex)
            s &= ChrW(b)
        Next
        Return s
    End Function

    ''' <summary>
    ''' Each character as two hex digits followed by a space: "AB" gives "41 42 ".
    ''' </summary>
    Public Function BinToHex(ByVal s As String) As String
        BinToHex = ""
        For Each c In If(s, "")
            BinToHex &= Right("0" & Hex(AscW(c)), 2) & " "
        Next
    End Function

    Public Sub MakePath(ByVal sPath As String)
        IO.Directory.CreateDirectory(sPath)
    End Sub

    ''' <summary>
    ''' A card reply that starts 81 81 8B carries the card's registration: the code page (byte 3),
    ''' the company name (bytes 4 to 38, padded) and the expiry date (bytes 39 to 42, seconds
    ''' since 1970).
    ''' </summary>
    Public Sub registerCardFunction(ByVal bytes() As Byte)
        codePage = bytes(3)
        companyName = Text.Encoding.GetEncoding(28591).GetString(bytes, 4, 35).Trim(" "c, vbNullChar)
        expiryDate = New DateTime(1970, 1, 1).AddSeconds(CLng(bytes(39)) << 24 Or CLng(bytes(40)) << 16 Or CLng(bytes(41)) << 8 Or bytes(42)).ToString("yyyy-MM-dd")
        registerCard = True
    End Sub

    ''' <summary>
    ''' Checks the card of each unresponsive reader again.
    ''' </summary>
    Public Sub CheckUnresponsiveReaders(ByVal readers As List(Of String))
        For Each sReader In readers.ToArray()
            CardRoutines.UpdateCardReader(sReader)
        Next
    End Sub

    ''' <summary>
    ''' Starts the program anew and ends this one.
    ''' </summary>
    Public Sub restartApplication(ByVal iExitCode As Integer)
        Log("Restarting")
        Process.Start(Reflection.Assembly.GetEntryAssembly().Location)
        Environment.Exit(iExitCode)
    End Sub
End Module
