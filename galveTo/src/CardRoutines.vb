''' <summary>
''' Finds smart card readers and keeps track of which card serial sits in each one. It handles two
''' kinds of reader: PC/SC readers through the WinSCard calls, and rack readers on serial ports
''' through SerialCardComms. GetReaders fills the shared sReadersAndCards table, where row 1 holds
''' the reader name and row 2 holds a serial or a state marker, in columns from 1 upward.
''' CardReader_Start walks that table, connecting to each reader, reading a serial through
''' lGetCardResponse and posting HOST_ADD_CARD; CheckCards and UpdateCardReader later re-poll one
''' reader whose presence has changed. Nearly every routine works on the column chosen by the
''' module-level lReaderPointer and on the shared lngContext and lngCard handles, so ConnectToCard
''' must run before lGetCardResponse and DisconnectFromCard for the same pointer.
''' </summary>
Module CardRoutines


  ''' <summary>
  ''' Indent prefix used by EvaluateResult and DisplayByteArray when they log result text and hex
  ''' dumps.
  ''' </summary>
  Public Const strTab = "  "                 '2 spaces

  '   Card Readers
  Public Const intByteMax = 265
  ''' <summary>
  ''' Capacity of the reader-name buffer that ConnectToCard passes to SCardStatusA.
  ''' </summary>
  Public Const intBufferSize = 2048

  ''' <summary>
  ''' Receives SCardTransmit output and the copied serial-rack data; with an upper bound of
  ''' intByteMax it has 266 bytes, while lGetCardResponse offers at most 255 of them per transmit.
  ''' </summary>
  Public abyRecvBuffer(intByteMax) As Byte

  Dim prevMsg(0) As Byte 'used to hold the previous message sent.

  ''' <summary>
  ''' Starts at -1 so the first increment yields index 0 for ReDim Preserve
  ''' smartcardData(cardCounter).
  ''' </summary>
  Public cardCounter As Integer = -1
  Public bFoundACard As Boolean = False
  ''' <summary>
  ''' Retry counter for serial sends in lGetCardResponse, which only repeats a send while it is
  ''' below 2; that function only ever increments it.
  ''' </summary>
  Public sendMessageAttempt As Integer = 0

  Public abyATR(32) As Byte
  Public udtReaderStates(2) As SCardAPI.SCARD_READERSTATEA

  Public pioSendPci As SCardAPI.SCARD_IO_REQUEST
  Public astrReaders As Object
  Public intReaderCount As Integer

  Public lngATRLen As Long
  Public lngActiveProtocol As Long
  Public lngCard As Long
  Public lngContext As Long
  Public lngResult As Long
  Public lngReadersLen As Long
  Public lngReaderStateLen As Long
  Public lngState As Long
  Public strATR As String
  Public strCurrentReader As String
  Public strOut As String
  Public strReaders As String

  ''' <summary>
  ''' Outgoing command bytes, filled one character per byte by lGetCardResponse; bytes beyond the
  ''' current message keep their values from earlier commands.
  ''' </summary>
  Public abyCommand(261) As Byte


  'Statics for reader polling
  Public localCounter As Integer
  ''' <summary>
  ''' Grows by one entry for each serial read in GetCardSerialNumber; localCounter is the next free
  ''' index.
  ''' </summary>
  Public localCardSerial(0) As String
  ''' <summary>
  ''' Row 1 holds reader names and row 2 holds a serial, NO_CARD, NOT_VALID or UNRESPONSIVE. Scans
  ''' start at column 1 because GetReaders appends after column 0.
  ''' </summary>
  Public sReadersAndCards(4, 0) As String

  ''' <summary>
  ''' Column of the reader currently being served; ConnectToCard, GetCardSerialNumber,
  ''' lGetCardResponse and DisconnectFromCard all read it. Scans reset it to 0 when they finish.
  ''' </summary>
  Public lReaderPointer As Long
  Public lNumberOfCardReaders As Long

  'get readers
  Public Const SERIAL_NOT_VALID As String = "NOT_VALID"
  Public Const NO_CARD As String = "NO_CARD"
  Public Const UNREG_CARD As String = "NOT_REG"

  ''' <summary>
  ''' Set by CheckCards to the first reader whose recorded state disagrees with what is actually in
  ''' it.
  ''' </summary>
  Public sCardReaderToUpdate As String
  Public iUnregCardCount As Integer
  ''' <summary>
  ''' Counts passes into the CardReader_Start loop; it is reset to 0 at the end of each completed
  ''' call, so it reaches 3 only when three calls entered the loop without finishing.
  ''' </summary>
  Dim cardReaderStarts As Integer = 0

  ''' <summary>
  ''' Intervals for checkCardsTmr. UpdateCardReader adds the increment while the interval is below
  ''' the maximum, so 2000 grows 10000, 18000 … 58000, 66000 and then stops.
  ''' </summary>
  Private Const CARD_CHECK_PERIOD_NORMAL As Integer = 2000
  Private Const CARD_CHECK_PERIOD_INCREMENT As Integer = 8000
  Private Const CARD_CHECK_PERIOD_MAX As Double = 60000
  Private Const CARD_CHECK_PERIOD_PNP As Double = 5000

  ''' <summary>
  ''' NAME and SERIAL match the literal rows 1 and 2 used on sReadersAndCards.
  ''' </summary>
  Public Const NAME As Integer = 1
  Public Const SERIAL As Integer = 2
  Public Const SESSION As Integer = 3
  Public Const Handle As Integer = 4

  Public cardReaderCounter As Integer
  Private lastReader As String
  Private wrongResponseCounter As Integer

  Public restartApp As Boolean
  Public cardCheckFinished As Boolean
  ''' <summary>
  ''' Reset to 0 each time a reader is newly added to unresponsiveReaders.
  ''' </summary>
  Public unresponsiveCardCount As Integer
  Public numberOfReaders As Integer
  ''' <summary>
  ''' Re-entry guard: CardReader_Start exits at once while it is True, and UpdateCardReader does
  ''' nothing while a scan runs.
  ''' </summary>
  Public cardReaderStart As Boolean

  ''' <summary>
  ''' Runs a full scan. It pauses the polling timers, re-creates the PC/SC context, rebuilds the
  ''' reader list and reads each reader's card serial. It then re-enables the timers with an
  ''' interval chosen from the OS flags and clears the guards.
  ''' </summary>
  Sub CardReader_Start()

    Dim lngReturn As Long
    Dim i As Boolean
    Dim sCardSerial As String
    Dim blnNone As Boolean

    'sets up processes for reading cards

    If cardReaderStart Then Exit Sub
    ' Polling timers stay off for the whole scan so that CheckCards and UpdateCardReader cannot
    ' move lReaderPointer or the card handle midway.
    Timers.checkCardsTmr.Enabled = False
    Timers.cardUpdateTmr.Enabled = False

    cardReaderStart = True
    ' Counts the WMI Win32_PnPEntity devices in the given device class; the count is kept in
    ' numberOfReaders.
    Dim query As New System.Management.ManagementObjectSearcher("root\cimv2", "SELECT * FROM Win32_PnPEntity WHERE ClassGuid = '{50DD5230-BA8A-11D1-BF5D-0000F805F530}'")
    numberOfReaders = query.Get().Count

    ' The previous context is released and zeroed before a new system-scope context is established
    ' into lngContext.
    SCardReleaseContext(lngContext)
    lngContext = Nothing
    lngResult = SCardEstablishContext(SCARD_SCOPE_SYSTEM, Nothing, Nothing, lngContext)
    EvaluateResult("SCardEstablishContext", lngResult)
    'turn off serial detection timer.
    Timers.serialDetectionTmr.Enabled = False

    ' GetReaders returns 0 whenever at least one reader is listed.
    lngReturn = GetReaders()

    iUnregCardCount = 0

    If lngReturn <> 0 Then
      Log("No Card Readers")
    Else

    bFoundACard = False
    lReaderPointer = 1

    ' On the pass that starts at reader 1, cardReaderStarts is bumped; at 3 restartApplication(0)
    ' is called instead.
    Do While lReaderPointer <= lNumberOfCardReaders

      'make sure we don't get stuck.
      'increment to collect information about which reader to use. only record the reinitialisation if it's the first time through.
      If cardReaderStarts = 3 Then General.restartApplication(0) Else If lReaderPointer = 1 Then cardReaderStarts = cardReaderStarts + 1

            ' Hardware is only contacted at startup, after a serial timeout, or for USB readers;
            ' otherwise a serial rack reader keeps its stored row-2 value in the Else branch.
            If LogicMain.bStartUp Or SerialCardComms.bSerialTimeout Or ReaderIsUSB(sReadersAndCards(1, lReaderPointer)) Then

                ' And binds tighter than Or, so this reads as "USB reader, or (card present and
                ' pointer not 0)"; USB readers are always connected to, even when empty.
                If ReaderIsUSB(sReadersAndCards(1, lReaderPointer)) Or CheckCardIsPresent(sReadersAndCards(1, lReaderPointer)) And lReaderPointer <> 0 Then
                ' Rises for every reader tried, not only for new serials, so smartcardData can
                ' gain empty slots between filled entries.
                cardCounter = cardCounter + 1

                Log("Checking Card Reader " & lReaderPointer & " of " & lNumberOfCardReaders)
                lngReturn = ConnectToCard()

                If lngReturn = 0 Then
                  Log("Found a Card")

                  ' Passing True appends the card type read to the serial.
                  sCardSerial = GetCardSerialNumber(True)
                  If sCardSerial = SERIAL_NOT_VALID Then
                    sReadersAndCards(2, lReaderPointer) = sCardSerial
                  Else
                    bFoundACard = True
                    sReadersAndCards(2, lReaderPointer) = sCardSerial

                    ' Duplicate check: a serial already in smartcardData is not added again, but
                    ' HOST_ADD_CARD is still posted for it.
                    For y = 0 To smartcardData.Length - 1
                      If smartcardData(y).serial = sCardSerial Then
                        i = True
                      End If
                    Next

                    If Not i Then
                      ReDim Preserve smartcardData(cardCounter)
                      smartcardData(cardCounter).serial = sCardSerial
                      ' Str gives a leading space for non-negative numbers; CardReader_Stop and
                      ' StopAllCardComms parse it back with CLng.
                      smartcardData(cardCounter).handle = Str(lngCard)
                      smartcardData(cardCounter).session = "Idle"
                      smartcardData(cardCounter).reader = sReadersAndCards(1, lReaderPointer)
                    End If
                    ' i is declared once per call, so it is cleared here for the next reader.
                    i = False

                    post("HOST_ADD_CARD", sCardSerial & ";" & sReadersAndCards(1, lReaderPointer))
                    ' Pauses 250 ms after each HOST_ADD_CARD post.
                    Threading.Thread.Sleep(250)

                  End If
                  Console.WriteLine("Card in " & sReadersAndCards(1, lReaderPointer) & " = " & sReadersAndCards(2, lReaderPointer))

                  ' A row-2 value of "B004" is replaced by UNRESPONSIVE, and
                  ' HOST_CARD_UNRESPONSIVE is posted only the first time the reader enters
                  ' unresponsiveReaders.
                  If sReadersAndCards(2, lReaderPointer) = "B004" Then
                    strCurrentReader = sReadersAndCards(1, lReaderPointer)
                    sReadersAndCards(2, lReaderPointer) = "UNRESPONSIVE"
                    If unresponsiveReaders Is Nothing Or Not unresponsiveReaders.Contains(strCurrentReader) Then
                      post("HOST_CARD_UNRESPONSIVE", strCurrentReader)
                      unresponsiveCardCount = 0
                      unresponsiveReaders.Add(strCurrentReader)
                    End If
                  End If
                  ' Must run before lReaderPointer advances, because DisconnectFromCard picks USB
                  ' or serial handling from the current column.
                  Call DisconnectFromCard()
                Else 'lngReturn = 0 then
                  ' Any non-zero connect result counts as no card, including 1 for an empty reader
                  ' and the exclusive-access code.
                  sReadersAndCards(2, lReaderPointer) = NO_CARD
                End If
                Log("-------------------------------------------------------")
              Else
                sReadersAndCards(2, lReaderPointer) = NO_CARD
              End If
              lReaderPointer = lReaderPointer + 1
            Else
                ' Serial reader outside startup or timeout: the stored value is reused and no
                ' command is sent.
                sCardSerial = sReadersAndCards(2, lReaderPointer)

                If sCardSerial = SERIAL_NOT_VALID Then
                sReadersAndCards(2, lReaderPointer) = sCardSerial
                ElseIf sCardSerial = NO_CARD Then
                    sReadersAndCards(2, lReaderPointer) = NO_CARD
                Else
                    bFoundACard = True
                    sReadersAndCards(2, lReaderPointer) = sCardSerial
                    blnNone = False
                End If

                Log("Card in " & sReadersAndCards(1, lReaderPointer) & " = " & sReadersAndCards(2, lReaderPointer))

                If sReadersAndCards(2, lReaderPointer) = "B004" Then
                    strCurrentReader = sReadersAndCards(1, lReaderPointer)
                    sReadersAndCards(2, lReaderPointer) = "UNRESPONSIVE"
                    If unresponsiveReaders Is Nothing Or Not unresponsiveReaders.Contains(strCurrentReader) Then
                        post("HOST_CARD_UNRESPONSIVE", strCurrentReader)
                        unresponsiveCardCount = 0
                        unresponsiveReaders.Add(strCurrentReader)
                    End If
                End If
                lReaderPointer = lReaderPointer + 1
            End If

    Loop

        ' Reached only when GetReaders found readers. With no readers, this status and the timer
        ' re-enabling below are skipped, so checkCardsTmr and cardUpdateTmr stay disabled after
        ' the call.
        cardCheckFinished = True

        cardReaderCounter = 0
        lReaderPointer = Nothing
    If bFoundACard = False Then
      Log("No company card found")
    ElseIf blnNone Then
      iCurrentStatus = 21
    End If

    If bWin7orLater And bScPnPEnabled Then
      checkCardsTmr.Interval = CARD_CHECK_PERIOD_PNP
    Else
      checkCardsTmr.Interval = CARD_CHECK_PERIOD_NORMAL
    End If

    checkCardsTmr.Enabled = True
    cardUpdateTmr.Enabled = True
    If bWin8orLater Then win8CardPingTmr.Enabled = True
    End If
    ' Clearing cardReaderStart lets the next call through, and zeroing cardReaderStarts resets the
    ' restart counter.
    newReader = False
    cardReaderStart = False
    cardReaderStarts = 0
        PingTimer()

  End Sub

  ''' <summary>
  ''' Builds sReadersAndCards from the PC/SC multistring and from serial boards marked "HIT". It
  ''' returns 0 when any reader is listed, otherwise the last SCardListReadersA result.
  ''' </summary>
  Function GetReaders() As Long

    Dim strReaderStr As String = vbNullChar
    Dim lngReadersLen As Long
    Dim lngResult As Long
    Dim strTemp As String
    Dim lCOM As Integer
    Dim lLoop As Integer

    ' get length of buffer needed to receive mstring of readers
    If lngResult = 0 Then
      ' Two-call pattern: the first call reports the needed length in lngReadersLen, a buffer of
      ' that many null characters is allocated, and the second call fills it. The local lngResult
      ' starts at 0, so this block always runs.
      lngResult = SCardListReadersA(lngContext, SCARD_DEFAULT_READERS, strReaderStr, lngReadersLen)
      'allocate string buffer
      strReaderStr = New String(vbNullChar, lngReadersLen)

      'get mstring of readers
      lngResult = SCardListReadersA(lngContext, SCARD_DEFAULT_READERS, strReaderStr, lngReadersLen)
    End If

    'If not a start up just gather any extra ports that have been added.  Otherwise list all ports and readers.

    If LogicMain.bStartUp Then
      ' At startup the table is emptied to a single unused column 0; at other times existing
      ' columns are kept and only new names are appended.
      ReDim sReadersAndCards(2, 0)
    End If

    ' Each name ends in a null, and the list ends with an extra null. For "A\0B\0\0", "A" is taken
    ' and "B\0\0" remains; "B" is taken and "\0" remains, which stops the loop because InStr then
    ' returns 1.
    Do While InStr(strReaderStr, vbNullChar) > 1 And Len(strReaderStr) > 2
      strTemp = Left(strReaderStr, InStr(strReaderStr, vbNullChar) - 1)
      If Not ReaderExists(strTemp) Then     'Only add readers that have not already been added.
        ' ReDim Preserve can grow only the last dimension, which here is the column count.
        ReDim Preserve sReadersAndCards(2, UBound(sReadersAndCards, 2) + 1)
        sReadersAndCards(1, UBound(sReadersAndCards, 2)) = Left(strReaderStr, InStr(strReaderStr, vbNullChar) - 1)
      End If
      'remove the added reader from the string
      strReaderStr = Mid(strReaderStr, InStr(strReaderStr, vbNullChar) + 1)
    Loop

    ' add in serial card readers. (Lisle readers)
    If lNumOfPorts > oldNoPorts Then
      lCurrentCom = 0
      lCurrentBoard = 0

      'dont redo board list if not a startup.
      If LogicMain.bStartUp Or SerialCardComms.bSerialTimeout Then
        SerialCardComms.bSerialTimeout = False
        ' Two rows per port by 256 boards; the loop below reads the even row lCOM * 2 for "HIT".
        ReDim sBoardList(lNumOfPorts * 2 - 1, 255)
        EnumerateSerialReaders()
      Else
        Log("bStartUp and bSerialTimeout are false.")
      End If
    Else
      Log("Not sending status as there are " & lNumOfPorts & " current ports and " & oldNoPorts & " old ports.")
    End If

        ' Runs on every call, so boards marked "HIT" by an earlier enumeration are still added if
        ' their names are missing.
        For lCOM = 0 To lNumOfPorts - 1
            For lLoop = 0 To 255
                If sBoardList(lCOM * 2, lLoop) = "HIT" Then
                    If Not ReaderExists(CreateSerialReaderString(lCOM, lLoop)) Then
                        ReDim Preserve sReadersAndCards(2, UBound(sReadersAndCards, 2) + 1)
                        sReadersAndCards(1, UBound(sReadersAndCards, 2)) = CreateSerialReaderString(lCOM, lLoop)
                    End If
                End If
            Next
        Next
    ' Column 0 is unused, so UBound equals the reader count: three readers give columns 1 to 3 and
    ' UBound 3.
    lNumberOfCardReaders = UBound(sReadersAndCards, 2)

    Log("Number of detected card readers: " & lNumberOfCardReaders)
    For lCOM = 1 To lNumberOfCardReaders
      Log(vbTab & sReadersAndCards(1, lCOM))
    Next
    Log("-------------------------------------------------------")

    If lNumberOfCardReaders <> 0 Then
      lngResult = 0
    End If
    Return lngResult

  End Function

  ''' <summary>
  ''' Reads the card serial with two commands on the connected card, then optionally reads the type.
  ''' On any failure it marks the reader UNRESPONSIVE, posts HOST_CARD_UNRESPONSIVE once per reader,
  ''' and returns SERIAL_NOT_VALID.
  ''' </summary>
  Function GetCardSerialNumber(ByVal bCheckType As Boolean) As String

    Dim i As String = Nothing
    Dim sCardType As String = ""
    Dim x As String = Nothing
    Dim result As Long

    ' With an empty string no bytes are copied, so abyCommand still holds the previous command,
    ' and ModifyAPDUReq chooses the sent length from those bytes.
    result = lGetCardResponse("", i)

    If result = 0 Then
      ''get company card
      result = lGetCardResponse(Chr(&H0) & ChrW(&HB0) & Chr(&H0) & Chr(&H0) & Chr(&H8), i)
      If result <> 0 Then
        Log("Card in " & sReadersAndCards(1, lReaderPointer) & " is not valid")
        Log("Wrong response from card to Serial Number")
        strCurrentReader = sReadersAndCards(1, lReaderPointer)
        sReadersAndCards(2, lReaderPointer) = "UNRESPONSIVE"
        If unresponsiveReaders Is Nothing Or Not unresponsiveReaders.Contains(strCurrentReader) Then
          post("HOST_CARD_UNRESPONSIVE", strCurrentReader)
          unresponsiveCardCount = 0
          unresponsiveReaders.Add(strCurrentReader)
        End If
        Return SERIAL_NOT_VALID
      Else

        wrongResponseCounter = 0
        ReDim Preserve localCardSerial(localCounter)

        ' The response still ends with the two status bytes that lGetCardResponse tested.
        ' Left(..., Len - 4) trims the last four characters of the hex text, and raises
        ' ArgumentException if fewer than four remain.
        i = Replace(BinToHex(i), " ", "")
        i = Left(i, Len(i) - 4)
        localCardSerial(localCounter) = i
        localCounter = localCounter + 1

        'get card type
        If bCheckType Then
          ' x only receives the response to the empty message and is not used.
          result = lGetCardResponse("", x)
          result = lGetCardResponse(Chr(&H0) & ChrW(&HB0) & Chr(&H0) & Chr(&H1) & Chr(&H8), sCardType)
          sCardType = Replace(BinToHex(sCardType), " ", "")
          ' The type text is trimmed only on success; after a failed read the untrimmed hex is
          ' still appended to the serial.
          If result = 0 Then sCardType = Left(sCardType, Len(sCardType) - 4)
        End If
      End If
    Else
      Log("Wrong response from card to Serial Number")
      sReadersAndCards(2, lReaderPointer) = "UNRESPONSIVE"
      If unresponsiveReaders Is Nothing Or Not unresponsiveReaders.Contains(sReadersAndCards(1, lReaderPointer)) Then
        post("HOST_CARD_UNRESPONSIVE", sReadersAndCards(1, lReaderPointer))
        unresponsiveCardCount = 0
        unresponsiveReaders.Add(sReadersAndCards(1, lReaderPointer))
      End If
      Return SERIAL_NOT_VALID
    End If

    'return result
    Return (i + sCardType)

  End Function

  ''' <summary>
  ''' Stops polling, cancels pending PC/SC requests, and disconnects with card reset every
  ''' smartcardData entry that has a handle. The context is released only when bReleaseContext is
  ''' True.
  ''' </summary>
  Sub CardReader_Stop(Optional ByVal bReleaseContext As Boolean = False)

    Dim i As Integer
    Dim result As Long

    Timers.checkCardsTmr.Enabled = False
    Timers.win8CardPingTmr.Enabled = False

    'cancel existing reader requests
    lngResult = SCardAPI.SCardCancel(lngContext)
    EvaluateResult("SCardCancel", lngResult)

    'check for any cards already open
    For i = 0 To smartcardData.Length - 1
      If Not (smartcardData(i).handle Is vbNullChar) And Len(smartcardData(i).handle) > 0 Then
        lngResult = SCardAPI.SCardDisconnect(CLng(smartcardData(i).handle), SCARD_RESET_CARD)
        ' The result is logged only when the disconnect succeeded.
        If lngResult = 0 Then
          EvaluateResult("SCardDisconnect", lngResult)
        End If
      End If
    Next

    If bReleaseContext Then
      result = SCardReleaseContext(lngContext)
      EvaluateResult("SCardReleaseContext", result)
    End If
      Log("CardReader Stopped")
  End Sub
''' <summary>
''' Returns True when every reader's recorded state matches its actual presence, and False when
''' there are no readers. At the first mismatch it names the reader in sCardReaderToUpdate and
''' returns False. A recorded card that has gone triggers HOST_DELETE_CARD unless it was
''' UNRESPONSIVE.
''' </summary>
Public Function CheckCards() As Boolean

    Dim i As Integer
    Dim j As Integer

    sCardReaderToUpdate = Nothing

    CheckCards = True

    If lNumberOfCardReaders < 1 Then
      CheckCards = False
      Exit Function
    End If

    For i = 1 To UBound(sReadersAndCards, 2)
      ' SERIAL_NOT_VALID and UNRESPONSIVE count as a recorded card here, so their removal is also
      ' detected.
      If Not sReadersAndCards(2, i) = NO_CARD Then
        If Not CheckCardIsPresent(sReadersAndCards(1, i)) Then
          If Not sReadersAndCards(2, i) = "UNRESPONSIVE" Then post("HOST_DELETE_CARD", sReadersAndCards(2, i) & ";" & sReadersAndCards(1, i))
          sCardReaderToUpdate = sReadersAndCards(1, i)
          CheckCards = False
          Exit Function
        Else
          j += 1
        End If
      Else
        If CheckCardIsPresent(sReadersAndCards(1, i)) Then
          sCardReaderToUpdate = sReadersAndCards(1, i)
          CheckCards = False
          Exit Function
        End If
      End If
    Next

  End Function

  ''' <summary>
  ''' Re-reads one reader by name and updates its row 2, smartcardData and the host messages. It is
  ''' skipped entirely while a full scan is running, but the pointer reset and status handling after
  ''' the guard still run.
  ''' </summary>
  Sub UpdateCardReader(ByVal sReader As Object)

    Dim X As Integer
    Dim result As Long
    Dim cardCheck As String
    Dim bItemAlreadyAdded As Boolean = False

    If Not cardReaderStart Then

    bFoundACard = False

    'if lreaderpointer is not valid, find a valid pointer
    For X = 1 To UBound(sReadersAndCards, 2)
      If sReadersAndCards(1, X) = sReader Then
        lReaderPointer = X
        Exit For
      End If
    Next

    Log("Checking Card Reader " & sReader)
    result = ConnectToCard()

    If result = 0 Then
      Log("Found a Card")
      cardCheck = GetCardSerialNumber(True)
      If cardCheck = SERIAL_NOT_VALID Then
        Log("Wrong response from card to Serial Number")
      Else

        bFoundACard = True

        ' A serial already in smartcardData only gets its handle refreshed; a new one is appended
        ' at cardCounter + 1.
        For X = 0 To smartcardData.Length - 1
          If Not IsNothing(smartcardData(X).serial) Then
            If smartcardData(X).serial.Equals(cardCheck) Then
              smartcardData(X).serial = cardCheck
              smartcardData(X).handle = Str(lngCard)
              bItemAlreadyAdded = True
              Exit For
            End If
          End If
        Next

        If Not bItemAlreadyAdded Then
          cardCounter = cardCounter + 1
          ReDim Preserve smartcardData(cardCounter)
          smartcardData(cardCounter).serial = cardCheck
          smartcardData(cardCounter).handle = Str(lngCard)
          smartcardData(cardCounter).reader = sReader
        End If

      End If
      Call DisconnectFromCard()
      ' HOST_ADD_CARD is posted after the disconnect, and only for a valid serial.
      If cardCheck <> SERIAL_NOT_VALID Then post("HOST_ADD_CARD", cardCheck & ";" & sReader)
    ElseIf result = 6 Then
      'This is here to cope with the Smartcom idle card thing where a response
      'other than a 6A88 is needed to be given.
      cardCheck = "UNRESPONSIVE"
    Else
      ' Leaving the UNREG_CARD state lowers the unregistered-card count checked further down.
      If sReadersAndCards(2, lReaderPointer) = UNREG_CARD Then iUnregCardCount = iUnregCardCount - 1
      cardCheck = NO_CARD

      'Here result could also be error 8010000F - another application has exclusive access to the card.
      If result = &H8010000F Then
        'If no card has been found try increasing the timer interval to ease the strain on the CPU.
        If checkCardsTmr.Interval < CARD_CHECK_PERIOD_MAX Then
          ' Starting from the PnP value of 5000, the steps run 13000 … 53000, 61000 and then stop.
          checkCardsTmr.Interval = checkCardsTmr.Interval + CARD_CHECK_PERIOD_INCREMENT
        End If

      End If
      ' HOST_DELETE_CARD goes out for the previously recorded value unless it was already NO_CARD
      ' or UNRESPONSIVE.
      If Not (sReadersAndCards(2, lReaderPointer) Is NO_CARD) And Not (sReadersAndCards(2, lReaderPointer) Is "UNRESPONSIVE") Then post("HOST_DELETE_CARD", sReadersAndCards(2, lReaderPointer) & ";" & sReadersAndCards(1, lReaderPointer))
    End If

    ' Overwrites whatever GetCardSerialNumber stored, so an UNRESPONSIVE written there becomes
    ' SERIAL_NOT_VALID here.
    sReadersAndCards(2, lReaderPointer) = cardCheck
    Log("Card in " & sReadersAndCards(1, lReaderPointer) & " = " & sReadersAndCards(2, lReaderPointer))

    If sReadersAndCards(2, lReaderPointer) = "B004" Then
      strCurrentReader = sReadersAndCards(1, lReaderPointer)
      sReadersAndCards(2, lReaderPointer) = "UNRESPONSIVE"
      If unresponsiveReaders Is Nothing Or Not unresponsiveReaders.Contains(strCurrentReader) Then
        post("HOST_CARD_UNRESPONSIVE", strCurrentReader)
        unresponsiveCardCount = 0
        unresponsiveReaders.Add(strCurrentReader)
      End If
    End If

    End If

    lReaderPointer = Nothing

    If bFoundACard = False Then
      ' ConnectToCard returns -2146435057, which is the same 32-bit value as the literal
      ' &H8010000F, so this test matches that exit.
      If Not result = &H8010000F Then
        'Only log "No company card found" if the card is not held by another application.
        Log("No company card found")
      End If
    Else
      cardReaderCounter = 0

      ' Status 21 is set only when no unregistered cards remain counted.
      If iUnregCardCount < 1 Then iCurrentStatus = 21

      If bWin7orLater And bScPnPEnabled Then
        checkCardsTmr.Interval = CARD_CHECK_PERIOD_PNP
      Else
        checkCardsTmr.Interval = CARD_CHECK_PERIOD_NORMAL
      End If

    End If

  End Sub

  ''' <summary>
  ''' Serial readers are asked through SerialCardComms. For USB readers, SCardGetStatusChangeA is
  ''' called with current state 0 and lngTimeout left at 0, and the result is True unless the EMPTY
  ''' bit is set. A failed call leaves the default False.
  ''' </summary>
  Function CheckCardIsPresent(ByVal sReader As String) As Boolean

    Dim udtReaderStates(2) As SCardAPI.SCARD_READERSTATEA
    Dim lngResult As Long
    Dim lngTimeout As Long

    If Not ReaderIsUSB(sReader) Then
      'check if serial card is present
      CheckCardIsPresent = SerialCardComms.CheckSerialCardIsPresent(sReader)
    Else
      'set search parameters
      lngReaderStateLen = 1
      udtReaderStates(0).szReader = sReader & vbNullChar
      udtReaderStates(0).dwCurrentState = 0
      lngResult = SCardGetStatusChangeA(lngContext, lngTimeout, udtReaderStates(0), lngReaderStateLen)
      If lngResult = 0 Then
        Select Case (udtReaderStates(0).dwEventState And SCARD_STATE_EMPTY)
          Case SCARD_STATE_EMPTY
            CheckCardIsPresent = False
          Case Else
            CheckCardIsPresent = True
        End Select
      End If
    End If
    If CheckCardIsPresent Then
      CheckCardIsPresent = True
    Else
      CheckCardIsPresent = False
    End If
  End Function

  ''' <summary>
  ''' Connects to the card in the reader at lReaderPointer. It returns 0 once the card is connected
  ''' and its status read, 1 for an empty reader or an absent serial card, or an error code. On
  ''' success lngCard holds the exclusive T0 handle used by lGetCardResponse.
  ''' </summary>
  Function ConnectToCard() As Long

    Dim dwState As Long
    Dim udtReaderStates(2) As SCardAPI.SCARD_READERSTATEA
    Dim dwReturn As Long
    Dim strState As String
    Dim lngResult As Long
    Dim strReaders As String

    strATR = ""

    strCurrentReader = sReadersAndCards(1, lReaderPointer)

    Log("Reader Name : " & strCurrentReader)

    If strCurrentReader.Length > 0 And ReaderIsUSB(sReadersAndCards(1, lReaderPointer)) Then
      Log("Card reader is USB. ")

      ' Each USB connect establishes a fresh context into lngContext, which later PC/SC calls then
      ' use.
      lngResult = SCardEstablishContext(SCARD_SCOPE_SYSTEM, Nothing, Nothing, lngContext)
      EvaluateResult("SCardEstablishContext", lngResult)

      strCurrentReader = sReadersAndCards(1, lReaderPointer)

      Log("Reader Name : " & strCurrentReader)

      'Set struct pointer to NULL and reader state length
      lngReaderStateLen = 1

      udtReaderStates(0).szReader = strCurrentReader & vbNullChar
      udtReaderStates(0).dwCurrentState = 0

      ' dwState is never assigned, so the timeout passed is 0.
      lngResult = SCardGetStatusChangeA(lngContext, dwState, udtReaderStates(0), lngReaderStateLen)
      EvaluateResult("SCardGetStatusChangeA", lngResult)

      If lngResult = 0 Then
        DisplayEventState(udtReaderStates(0).dwEventState)

        If (udtReaderStates(0).dwEventState And SCARD_STATE_EMPTY) Then
          Log("Card reader is empty")
          ' An empty reader also clears its unresponsive mark and posts HOST_CARD_REMUNRESPONSIVE.
          ConnectToCard = 1

          If unresponsiveReaders.Count > 0 Then
            If unresponsiveReaders.Contains(sReadersAndCards(1, lReaderPointer)) Then
              post("HOST_CARD_REMUNRESPONSIVE", sReadersAndCards(1, lReaderPointer))
              unresponsiveReaders.Remove(sReadersAndCards(1, lReaderPointer))
            End If
          End If

          Exit Function

        ElseIf (udtReaderStates(0).dwEventState And SCARD_STATE_MUTE) Then
          ' A mute card is marked UNRESPONSIVE, but the connect below is still attempted.
          strCurrentReader = sReadersAndCards(1, lReaderPointer)
          sReadersAndCards(2, lReaderPointer) = "UNRESPONSIVE"
          If unresponsiveReaders Is Nothing Or Not unresponsiveReaders.Contains(strCurrentReader) Then
            post("HOST_CARD_UNRESPONSIVE", strCurrentReader)
            unresponsiveCardCount = 0
            unresponsiveReaders.Add(strCurrentReader)
          End If
        ElseIf (udtReaderStates(0).dwEventState And SCARD_STATE_INUSE) Then
          ' For a reader in use, DisconnectFromCard cancels the context and disconnects lngCard
          ' with reset before reconnecting.
          Call DisconnectFromCard()
        End If
      End If

      lngCard = 0
      lngActiveProtocol = 0

      lngResult = SCardConnectA(lngContext, strCurrentReader, SCARD_SHARE_EXCLUSIVE, SCARD_PROTOCOL_T0, lngCard, lngActiveProtocol)
      EvaluateResult("SCardConnectA", lngResult)

      If lngResult = 0 Then
        If SCARD_PROTOCOL_T0 = lngActiveProtocol Then
          Log("Protocol : T0")
        ElseIf SCARD_PROTOCOL_T1 = lngActiveProtocol Then
          Log("Protocol : T1")
        Else
          Log("Protocol : UNKNOWN")
        End If
      Else
        ' These two codes do not exit, so execution continues to SCardStatusA with lngCard set to
        ' 0.
        If &H80100009 = lngResult Then
          'most likely a sleeping card
        ElseIf &H80100069 = lngResult Then
          Log("No card in card reader")
        ElseIf &H8010000F = lngResult Then
          Log("Another application has exclusive access to this card.")
          Log("Close any active processes that may be using the card")
          Log("Current protocol: " & lngActiveProtocol)
          ' Same 32-bit value as &H8010000F, which UpdateCardReader tests.
          ConnectToCard = -2146435057
          Exit Function
        ElseIf &H80100002 = lngResult Then
          Log("The action was cancelled by an SCardCancel request...")
          ' Same 32-bit value as &H80100002.
          ConnectToCard = -2146435070
          Exit Function
        End If
      End If

      'get status of reader
      strReaders = New String(vbNullChar, intBufferSize)
      lngReadersLen = Len(strReaders)

      lngState = 0
      lngActiveProtocol = 0
      ' Re-created with 33 bytes; lngATRLen passes 32 as the capacity and is updated by
      ' SCardStatusA to the real ATR length.
      abyATR = Nothing

      lngATRLen = 32
      ReDim abyATR(lngATRLen)
      lngResult = SCardStatusA(lngCard, strReaders, lngReadersLen, lngState, lngActiveProtocol, abyATR(0), lngATRLen)
      EvaluateResult("SCardStatusA", lngResult)

      SCardBeginTransaction(lngCard)

      If lngResult = 0 Then
        'display info
        astrReaders = ParseMultistring(strReaders, intReaderCount)
        DisplayStringArray(astrReaders, intReaderCount)

        ' strState is overwritten by the protocol Select below, so only the protocol text reaches
        ' the log.
        Select Case lngState
          Case SCARD_UNKNOWN
            strState = "  SCARD_UNKNOWN"
          Case SCARD_ABSENT
            strState = "  SCARD_ABSENT"
          Case SCARD_SWALLOWED
            strState = "  SCARD_SWALLOWED"
          Case SCARD_POWERED
            strState = "  SCARD_POWERED"
          Case SCARD_NEGOTIABLE
            strState = "  SCARD_NEGOTIABLE"
          Case SCARD_SPECIFIC
            strState = "  SCARD_SPECIFIC"
          Case Else
            strState = "  State indeterminate"
        End Select

        Select Case lngActiveProtocol
          Case SCARD_PROTOCOL_T0
            strState = "  SCARD_PROTOCOL_T0"
          Case SCARD_PROTOCOL_T1
            strState = "  SCARD_PROTOCOL_T1"
          Case SCARD_PROTOCOL_RAW
            strState = "  SCARD_PROTOCOL_RAW"
          Case Else
            strState = "  Protocol indeterminate"
        End Select

        Log(strState)

        SetATR(abyATR)

      End If

      ConnectToCard = lngResult
    Else
          If SerialCardComms.CheckSerialCardIsPresent(sReadersAndCards(1, lReaderPointer)) Then
              dwReturn = ConnectToSerialCardReader(sReadersAndCards(1, lReaderPointer))
              ConnectToCard = dwReturn
          Else
              ConnectToCard = 1

          End If
      End If

  End Function

  '   Procedure:  SetATR
  '   Purpose:    stores the answer-to-reset of the connected card in strATR
  '   Inputs:     rawATR      - ATR bytes returned by SCardStatus
  '   Outputs:    Boolean     - True if succeeded; False if not
  Function SetATR(ByVal rawATR As Byte()) As Object

    Dim i As Integer
    Dim ATRMask(3) As Long
    Dim Index As Long
    Dim MaskCount As Integer
    Dim ContinueSearch As Boolean

    ' Follows the ISO 7816-3 ATR layout. Starting at T0 (index 1), the count of set high bits
    ' gives the number of interface bytes that follow, and bit &H80 means another TD byte sits
    ' last among them. For 3B 90 95 80 1F, &H90 gives Index 3, &H80 gives Index 4, and &H1F stops
    ' the loop, so bytes 0 to 4 become strATR.
    ATRMask(0) = &H10
    ATRMask(1) = &H20
    ATRMask(2) = &H40
    ATRMask(3) = &H80

    Index = 1
    ContinueSearch = True

    Try

      'Loop until atr end byte - guard with index boundary
      Do While ContinueSearch

        ContinueSearch = False

        MaskCount = 0

        For i = 0 To UBound(ATRMask)

          If (rawATR(Index) And ATRMask(i)) = ATRMask(i) Then

            MaskCount = MaskCount + 1

            If i = 3 Then
              ContinueSearch = True
            End If

          End If

        Next

        Index = Index + MaskCount

      Loop

      strATR = ""

      ' make sure data length is consistent with what was returned by SCardStatus
      If Index > lngATRLen Then
        SetATR = False
        Exit Function
      End If

      ' Inclusive bounds copy Index + 1 characters, one per byte.
      For i = 0 To Index
        strATR = strATR & ChrW(rawATR(i))
      Next

      DisplayByteArray(rawATR, lngATRLen)
      Log("ATR")
      DisplayByteArray(rawATR, Index + 1)

      SetATR = True

    Catch

      SetATR = False

    End Try

  End Function

  ''' <summary>
  ''' For USB readers it cancels the context and disconnects lngCard with card reset. For serial
  ''' readers it sends "00" to the port and board parsed from the reader name. Any exception is
  ''' swallowed.
  ''' </summary>
  Sub DisconnectFromCard()


    Try

      If ReaderIsUSB(sReadersAndCards(1, lReaderPointer)) Then
        'disconnect from all shared cards on context (multiple card case)
        lngResult = SCardAPI.SCardCancel(lngContext)
        EvaluateResult("SCardCancel", lngResult)

        'disconnext from current toolkit card
        lngResult = SCardAPI.SCardDisconnect(lngCard, SCARD_RESET_CARD)
        EvaluateResult("SCardDisconnect", lngResult)

      Else

        If Not sReadersAndCards(1, lReaderPointer) Is Nothing Then
          Dim strSerialReader As String = sReadersAndCards(1, lReaderPointer)
          Dim SerialPort As Integer = ExtractSerialPort(strSerialReader)
          Dim SerialBoard As Integer = ExtractSerialReader(strSerialReader)
          SendSerialMessage("00", SerialPort, SerialBoard)
        End If

      End If

    Catch

    End Try

  End Sub

  '   Procedure:  EvaluateResult
  '   Purpose:    prints API call result string and return value
  '   Inputs:     strFnName   - string of function name
  '               lngResult   - value of API call return
  '   Outputs:    String      - printed results
  '   Dependency: strFnName and lngResult should be valid
  '               strTab should contain 2 spaces
  '               strDots should contain some characters
  Sub EvaluateResult(ByVal strFnName As String, ByVal lngResult As Long)

    Dim strOut As String
    Dim strResult As String
    Dim strLeader As Integer
    Dim lngPadString As Integer

    Dim strDots As String = ".................................................."

    ' left pad the function call string with dots
    lngPadString = 4
    strLeader = 50

    ' Pads with dots to a fixed width: "SCardTransmit" has 13 characters, so 50 - 13 - 4 = 33 dots
    ' precede PASS or FAIL. Names longer than 46 characters make Left raise ArgumentException.
    strOut = strFnName & Left(strDots, strLeader - Len(strFnName) - lngPadString)

    If lngResult = 0 Then
      Log(strOut & "PASS")
    Else
      Log(strOut & "FAIL")
      ' Error text is logged on the next line only when ApiErrorMessage returns something.
      strResult = ApiErrorMessage(lngResult)
      If Len(strResult) <> 0 Then
        Log(strTab & strResult)
      End If
    End If

  End Sub

  '   Procedure:  DisplayEventState
  '   Purpose:    disply event state output
  '   Inputs:     dwEventState    - value if state is updated
  '   Outputs:    string          - display result
  '   Dependency: dwEventState should be populated since udtReaderStates(0).dwEventState varaible
  Private Sub DisplayEventState(ByVal dwEventState As Long)

    Dim msg As String

    ' Each later matching flag overwrites msg, so only the last set flag in this order is logged.
    ' PRESENT with INUSE logs SCARD_STATE_INUSE, and a value with no listed flags logs its hex
    ' form.
    msg = "  eventstate: 0x" & Hex(dwEventState)

    If (dwEventState And SCARD_STATE_UNAWARE) <> 0 Then
      msg = "  SCARD_STATE_UNAWARE"
    End If

    If (dwEventState And SCARD_STATE_IGNORE) <> 0 Then
      msg = "  SCARD_STATE_IGNORE"
    End If

    If (dwEventState And SCARD_STATE_CHANGED) <> 0 Then
      msg = "  SCARD_STATE_CHANGED"
    End If

    If (dwEventState And SCARD_STATE_UNKNOWN) <> 0 Then
      msg = "  SCARD_STATE_UNKNOWN"
    End If

    If (dwEventState And SCARD_STATE_UNAVAILABLE) <> 0 Then
      msg = "  SCARD_STATE_UNAVAILABLE"
    End If

    If (dwEventState And SCARD_STATE_EMPTY) <> 0 Then
      msg = "  SCARD_STATE_EMPTY"
    End If

    If (dwEventState And SCARD_STATE_PRESENT) <> 0 Then
      msg = "  SCARD_STATE_PRESENT"
    End If

    If (dwEventState And SCARD_STATE_ATRMATCH) <> 0 Then
      msg = "  SCARD_STATE_ATRMATCH"
    End If

    If (dwEventState And SCARD_STATE_EXCLUSIVE) <> 0 Then
      msg = "  SCARD_STATE_EXCLUSIVE"
    End If

    If (dwEventState And SCARD_STATE_INUSE) <> 0 Then
      msg = "  SCARD_STATE_INUSE"
    End If

    If (dwEventState And SCARD_STATE_MUTE) <> 0 Then
      msg = "  SCARD_STATE_MUTE"
    End If

    If (dwEventState And SCARD_STATE_UNPOWERED) <> 0 Then
      msg = "  SCARD_STATE_UNPOWERED"
    End If

    Log("DisplayEventState: " & msg)

  End Sub

  '   Procedure:  DisplayStringArray
  '   Purpose:    prints string
  '   Inputs:     astrArray       - mstring object
  '               intArraySize    - mstring size
  '   Outputs:    string          - concatenated mstring
  '   Dependency: none
  Private Sub DisplayStringArray(ByVal astrArray As Object, ByVal intArraySize As Integer)

    Dim intIndex As Integer

    ' revert to byte array display
    If 0 < intArraySize Then
      ' Logs elements 0 to intArraySize - 1; nothing is logged for a size of 0 or below.
      For intIndex = 1 To intArraySize
        Log(astrArray(intIndex - 1))
      Next
    End If

  End Sub

  '   Procedure:  DisplayByteArray
  '   Purpose:    display bytes in array
  '   Inputs:     abytArray       - byte array
  '   Outputs:    string          - bytes in array
  '   Dependency: binary buffer should be valid
  '               strTab should contain 2 spaces
  Public Sub DisplayByteArray(ByVal abytArray() As Byte, ByVal lngArraySize As Long)

    Dim lngIndex As Integer
    Dim strHex As String
    Dim strOut As String = ""

    'check value of card value
    strOut = strTab
    strHex = ""
    For lngIndex = 0 To 2
      strHex = strHex + abytArray(lngIndex).ToString("X2")
    Next
    ' The double negative means the first three bytes equal 81 81 8B, compared without regard to
    ' case.
    If Not LCase(strHex) <> "81818b" Then
      'register card detected do stuff with it
      Call registerCardFunction(abytArray)
    End If


    For lngIndex = 0 To lngArraySize - 1
      ' Sixteen bytes per line with an extra gap every four. A 20-byte array prints bytes 0–15 on
      ' the first line, split after bytes 3, 7 and 11, then CRLF and bytes 16–19.
      If 0 <> lngIndex And 0 = lngIndex Mod 16 Then
        strOut = strOut & Chr(&HD) & Chr(&HA) & strTab
      ElseIf 0 <> lngIndex And 0 = lngIndex Mod 4 Then
        strOut = strOut & strTab
      End If

      If 0 = abytArray(lngIndex) Then
        strOut = strOut & "00 "
      ElseIf 16 > abytArray(lngIndex) Then
        strOut = strOut & "0" & Hex(abytArray(lngIndex)) & " "
      Else
        strOut = strOut & Hex(abytArray(lngIndex)) & " "
      End If
    Next

    Log(strOut)

  End Sub

  ''' <summary>
  ''' Sends a command, given one character per byte, to the card at lReaderPointer and classifies
  ''' the status word at the end of the reply. USB readers use SCardTransmit on lngCard; serial
  ''' readers get the bytes as hex after "40". It returns 0 for the accepted status words, with the
  ''' reply bytes in sCardResponse, and a negative code otherwise.
  ''' </summary>
  Function lGetCardResponse(ByVal sMessageToCard As String, ByRef sCardResponse As String) As Long

    Dim commandLength As Long
    Dim i As Long
    Dim longByte As Long
    Dim sResponse As String = ""
    Dim lOpenMessageReq As Integer
    Dim lngResultBuffer As Long
    Dim sensorCheck As Boolean

    'convert command to hex
    commandLength = Len(sMessageToCard)              ' cmd = "81 82 83 84 XX 01 02 03 04 05 .. XX"

    For i = 1 To commandLength
      ' CType to Byte raises an overflow for characters above U+00FF.
      longByte = AscW(Mid(sMessageToCard, i, 1))       'loop over the command string 1-by-1
      abyCommand(i - 1) = CType(longByte, Byte)
    Next

    commandLength = Len(sMessageToCard)                 'end byte is number of bytes sent not including the header and end byte.
    LogRoutines.Log("Message to card")
    DisplayByteArray(abyCommand, commandLength)
    'If is an open card message store it for that card in case its required when card is established.
    If abyCommand(1) = &HB0 Then
      ' Array assignment shares the same array, so prevMsg reflects every later write to
      ' abyCommand.
      prevMsg = abyCommand
    End If
    ' A positive return replaces the length of the copied message; 0 keeps it.
    lOpenMessageReq = ModifyAPDUReq(abyCommand)
    If lOpenMessageReq > 0 Then commandLength = lOpenMessageReq
    ''sends it to scardlib when there is a command to be sent
    lngResultBuffer = 255

    If ReaderIsUSB(sReadersAndCards(1, lReaderPointer)) Then

      pioSendPci.dwProtocol = SCardAPI.SCARD_PROTOCOL_T0
      ' Len of the structure gives its byte size, which PC/SC expects in cbPciLength.
      pioSendPci.cbPciLength = Len(pioSendPci)
      'transmit command to the card.
      lngResult = SCardTransmit(lngCard, pioSendPci, abyCommand(0), commandLength, pioSendPci, abyRecvBuffer(0), lngResultBuffer)
      EvaluateResult("SCardTransmit", lngResult)

      DisplayByteArray(abyRecvBuffer, lngResultBuffer)

    ElseIf Not sReadersAndCards(1, lReaderPointer) Is Nothing Then

        If Timers.serialDetectionTmr.Enabled Then          'Disable serial detection whilst the comms are underway.  Will be renabled once finished.
          sensorCheck = True
          Timers.serialDetectionTmr.Enabled = False
        End If

        lCurrentCom = ExtractSerialPort(sReadersAndCards(1, lReaderPointer))
        lCurrentBoard = ExtractSerialReader(sReadersAndCards(1, lReaderPointer))

        ' Format is "40" followed by each byte.

        sResponse = "40"
        ' Two hex digits per byte: 00 B0 0A becomes "4000B00A".
        For i = 0 To commandLength - 1
          If abyCommand(i) = 0 Then
            sResponse = sResponse & "00"
          Else
            If 16 > abyCommand(i) Then
              sResponse = sResponse & "0" & Hex(abyCommand(i))
            Else
              sResponse = sResponse & Hex(abyCommand(i))
            End If
          End If
        Next
' Target of the single retry taken for any result above RSP_MSG_ACC.
repeatComms:
        lngResult = SendSerialMessage(sResponse, lCurrentCom, lCurrentBoard)

checkResponse:
        Select Case lngResult

          ' The serial reply bytes are copied into abyRecvBuffer so the status-word check below
          ' treats both reader kinds alike.
          Case Is = eCardRackReaderState.RSP_ATR_RCVD
            lngResult = 0
            lngResultBuffer = lSerialDataLen

            For i = 0 To lSerialDataLen - 1
              abyRecvBuffer(i) = bSerialData(i)
            Next

          Case Is > eCardRackReaderState.RSP_MSG_ACC
            sendMessageAttempt = sendMessageAttempt + 1
            If sendMessageAttempt < 2 Then
              GoTo repeatComms
            End If

          ' A zero result from a board marked "HIT" is logged and then handled as RSP_ATR_RCVD,
          ' copying lSerialDataLen bytes.
          Case Is = 0
            ' if no response from card then report system error
            If sBoardList(lCurrentCom * 2, lCurrentBoard) = "HIT" Then
              LogRoutines.Log("Polling Master Error")
              lngResult = eCardRackReaderState.RSP_ATR_RCVD
              GoTo checkResponse
            End If
        End Select
        If sensorCheck Then Timers.serialDetectionTmr.Enabled = True

    End If

    If lngResult = 0 Then
      Try
        ' Status word from the last two bytes: 90 00 gives 36864, which is "9000". Hex drops
        ' leading zeros, so 00 90 gives "90". Fewer than two bytes raises an exception, and the
        ' Catch returns the timeout code.
        Dim sStatus As String = Hex(CType(abyRecvBuffer(lngResultBuffer - 2), Long) * 256 + abyRecvBuffer(lngResultBuffer - 1))

        Select Case True

          Case _
              sStatus.StartsWith("9000"),
              sStatus.StartsWith("61"),
              sStatus.StartsWith("6A88"),
              sStatus.StartsWith("6A82")
            ' The returned text keeps the two status bytes at its end.
            sCardResponse = BytesToString(abyRecvBuffer, lngResultBuffer)         'Message is standard LPC format so convert apdu response to the 
            Return (0)

          Case sStatus.StartsWith("6982")     'Response when there is a card error. 6982, 6400 & 6581 are a stuck Smartcom card
            Return -2146434966

             Case sStatus.StartsWith("6400"),
              sStatus.StartsWith("6581"),
              sStatus.StartsWith("6281"), sStatus.StartsWith("6F16")   'Command failed so return fault.
                    Return (-2146435071)

                Case sStatus.StartsWith("6700"), sStatus.StartsWith("6B00")
                    Return -2146435031
          ' Writes the second status byte into byte 4 and resends the first five bytes, so 6C 10
          ' resends with length &H10. There is no depth limit while the card keeps answering 6C.
          Case sStatus.StartsWith("6C")
            'Needed to reopen card
            abyCommand(4) = CType("&H" & sStatus.Substring(2, 2), Byte)
            Return (lGetCardResponse(BytesToString(abyCommand, 5), sCardResponse))
          Case Else 'Indicates timeout.
            Return -2146435041

        End Select
      Catch ex As Exception
        Log(ex.Message)
        Return -2146435041
      End Try

    Else
      ' On a failed serial transmit the reader is reconnected unless it is already marked
      ' UNRESPONSIVE.
      If Not ReaderIsUSB(sReadersAndCards(1, lReaderPointer)) And Not sReadersAndCards(2, lReaderPointer) = "UNRESPONSIVE" Then
        'sometimes the transmit fails but a new connect resets the serial reader and allows the next message to be sent.
        ConnectToSerialCardReader(sReadersAndCards(1, lReaderPointer))
      End If
      Return (-2146435052)        'If any timeout errors occur then return as transmit failed.
    End If
  End Function

  ''' <summary>
  ''' Maps each byte to one character, the reverse of the copy at the top of lGetCardResponse.
  ''' </summary>
  Function BytesToString(ByRef ByteArray() As Byte, ByRef lngLength As Long) As String
    Dim lPointer As Long
    BytesToString = ""

    For lPointer = 0 To lngLength - 1
      BytesToString = BytesToString & ChrW(ByteArray(lPointer))
    Next

  End Function

  Public Function ReaderIsUSB(sreader As String) As Boolean

    ' Every name without "SmartCardRack" counts as a PC/SC reader; Nothing counts as serial.
    If InStr(sreader, "SmartCardRack") > 0 Or sreader Is Nothing Then
      ReaderIsUSB = False
    Else
      ReaderIsUSB = True
    End If
  End Function

  ''' <summary>
  ''' Cancels the context and disconnects, with card reset, each card that has a handle and is not
  ''' located on a SmartCardRack reader.
  ''' </summary>
  Public Sub StopAllCardComms()


    'releases handle to all cards.
    lngResult = SCardCancel(lngContext)

    'disconnects all cards
    For Each item In smartcardData
      If Not item.handle = vbNullChar And Len(item.handle) > 0 Then
        ' An unlocated serial gets the text "False" from FindCardLocation, which has no
        ' "SmartCardRack" in it, so that card is disconnected too.
        If InStr(FindCardLocation(item.serial), "SmartCardRack") = 0 Then


          lngResult = SCardAPI.SCardDisconnect(CLng(item.handle), SCARD_RESET_CARD)
          EvaluateResult("SCardDisconnect", lngResult)

        End If
      End If
    Next
  End Sub

    ''' <summary>
    ''' Returns the reader name holding the serial, searching from column 1. The False return
    ''' becomes the string "False" when no column matches.
    ''' </summary>
    Function FindCardLocation(sCardSerial As String) As String
        Dim X As Integer

        For X = 1 To UBound(sReadersAndCards, 2)
            If sReadersAndCards(2, X) = sCardSerial Then
                FindCardLocation = sReadersAndCards(1, X)
                Exit Function
            End If
        Next
        Return False
    End Function
    Function ReaderExists(ByVal sReaderName As String) As Boolean

        Dim X As Integer

        ReaderExists = False

        ' Searches column 0 as well and does not stop at the first match; a Nothing name matches
        ' empty cells.
        For X = 0 To UBound(sReadersAndCards, 2)
            If sReadersAndCards(1, X) = sReaderName Then
                ReaderExists = True
            End If
        Next


    End Function

  ''' <summary>
  ''' Returns the byte length to send for certain command shapes, and 0 to keep the caller's length.
  ''' With class 00 and instruction 86, byte 4 at 16 gives 21; 00 88 always gives 21. With class 0C,
  ''' B0 adds 10 to byte 9, and D6 adds 14 to byte 7 when byte 6 is 81, otherwise 13 to byte 6.
  ''' </summary>
  Function ModifyAPDUReq(ByVal apdu_req() As Byte) As Integer

    ModifyAPDUReq = 0

    Select Case apdu_req(0)

      Case &H0
        Select Case apdu_req(1)
          Case &H86
            'Closing read.
            ModifyAPDUReq = apdu_req(4) + 5
          Case &H88
            'Reopening - length is always 21 regardless of previous opening message.
            Return 21

          Case Else

        End Select

      Case &HC

        Select Case apdu_req(1)

          Case &HB0 'Serial number.
            ModifyAPDUReq = apdu_req(9) + 10

          Case &HD6

            Select Case apdu_req(6)

              Case &H81 'Text of messages to driver

                ModifyAPDUReq = apdu_req(7) + 14

              Case Else 'All other messages apart from serial number which has no data.

                ModifyAPDUReq = apdu_req(6) + 13

            End Select

          Case Else

        End Select

      Case Else
        ModifyAPDUReq = 0
    End Select

    Return ModifyAPDUReq

  End Function

End Module
