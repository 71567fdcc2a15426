' Finds serial card-reader racks, opens their COM ports, and exchanges framed commands with the
' readers on them, keeping each reader's state in sBoardList. SendSerialMessage frames a hex
' command, writes it, and spins until SCRackRxTmr is disabled. A DataReceived handler, or the
' timer's first tick, calls CardRackMsgIncoming, which turns the incoming bytes into hex text,
' splits it into frames and passes each one to ProcessSerialMessage. ProcessSerialMessage sets
' bSerialStatusByte and sBoardList. The module-level lCurrentCom, lCurrentBoard, msgSentTo,
' sReceivedString and bSerialStatusByte tie one send to its reply, so only one command can be
' outstanding at a time. Timer routines ping the rack, retry unresponsive readers and restart all
' readers once each night.
Imports System.IO.Ports
Module SerialCardComms
    ''' <summary>
    ''' COM port names of the matching FTDI devices; index i is the port number used in reader
    ''' strings and in SCRackComm.
    ''' </summary>
    Public SerialComPorts(0) As String
    Public lNumOfPorts As Long
    ''' <summary>
    ''' Two rows per port: row port*2 holds the board state ("HIT", "MISS", "NAK") and row port*2+1
    ''' holds the card state ("No card", "HIT", "WAIT", "MSG_ACC"); the column is the board address,
    ''' 0-255.
    ''' </summary>
    Public sBoardList(0, 0) As String
    Public lDevHandles() As Long
    ''' <summary>
    ''' Board address of the current command; ProcessSerialMessage copies a reply's status into
    ''' bSerialStatusByte only when the reply's address equals this.
    ''' </summary>
    Public lCurrentBoard As Integer
    Public lCurrentCom As Integer
    Public lngComPort As Long
    Public bOutOfSync As Boolean
    Public sLastBoardState As String
    Public sCurrentBoardState As String
    Public lNumberOfSerialCards As Long
    Public lSerialATRsReceived As Long
    Public sSerialPriorityList1() As String
    Public sSerialPriorityList2() As String
    Public lSerialPriorityList2Pointer As Long
    ''' <summary>
    ''' Status of the last reply from the addressed board, masked to its low five bits;
    ''' SCRackRx_Timer sets it to 0 on a full timeout, and SendSerialMessage returns it.
    ''' </summary>
    Public bSerialStatusByte As Byte
    ''' <summary>
    ''' Holds four ports once DefineComPorts has run; the index is the port number, and each index
    ''' has its own DataReceived handler.
    ''' </summary>
    Public SCRackComm As List(Of System.IO.Ports.SerialPort) = New List(Of System.IO.Ports.SerialPort)
    ''' <summary>
    ''' ATR bytes taken from the last RSP_ATR_RCVD reply for the addressed board, with
    ''' lSerialDataLen holding their count.
    ''' </summary>
    Public bSerialData() As Byte
    Public lSerialDataLen As Long
    Public bSerialTimeout As Boolean
    ''' <summary>
    ''' FTDI device count at the last full scan; GetComPorts rescans only when the current count
    ''' differs from it.
    ''' </summary>
    Public oldDevs As Integer = 0
    Private FTD2XX As FTD2XX_NET.FTDI = New FTD2XX_NET.FTDI
    ''' <summary>
    ''' Reader strings already posted as HOST_CARD_UNRESPONSIVE, so each is posted only once; an
    ''' entry is removed when its reader reports CARD_MISSING.
    ''' </summary>
    Public unresponsiveReaders As List(Of String) = New List(Of String)
    ''' <summary>
    ''' While True, EnumerateSerialReaders asks the master and the first reader for firmware, and
    ''' ProcessSerialMessage treats every reply as RSP_ATR_RCVD.
    ''' </summary>
    Private checkingFirmware As Boolean = False
    ''' <summary>
    ''' cardsSynced and isMidnightCards form the state of the nightly restart in cardUpdate_Timer.
    ''' </summary>
    Private cardsSynced As Boolean = False
    Private isMidnight = False
    Private isMidnightCards = False
    Public processingData As Boolean
    ''' <summary>
    ''' Set by an RSP_MSG_ACC reply; while it is set, a reply from another board makes
    ''' ProcessSerialMessage wait again instead of ending.
    ''' </summary>
    Public cardIsAuthenticating As Boolean = False
    ''' <summary>
    ''' Two-stage timeout: the first timer tick sets this flag and tries to drain the port, and the
    ''' next tick gives up.
    ''' </summary>
    Public realTimeout As Boolean
    Public timeoutCounter As Integer
    ''' <summary>
    ''' Port of the last command, read by SCRackRx_Timer when it drains the port.
    ''' </summary>
    Public currentPort As Integer
    ''' <summary>
    ''' Board address of the last command; only a frame carrying this address ends
    ''' SendSerialMessage's wait.
    ''' </summary>
    Private msgSentTo As Integer
    Private rxLock As New Object

    ''' <summary>
    ''' Sends the firmware query E0 to each non-USB reader in CardRoutines' table, one at a time;
    ''' each send blocks until a reply or a timeout.
    ''' </summary>
    Sub GetReaderVersion()
        Dim reader As Integer = 0
        Call LogRoutines.Log("~~~~~~ Reader Firmware Check ~~~~~~")
        While reader < CardRoutines.lNumberOfCardReaders
            Dim strCurrentReader As String = CardRoutines.sReadersAndCards(eCardReaderStates.DeviceName, reader)
            If CardRoutines.ReaderIsUSB(strCurrentReader) = False Then
                Dim lComPort As Long = ExtractSerialPort(strCurrentReader)
                Dim lReaderNum As Long = ExtractSerialReader(strCurrentReader)
                Call SendSerialMessage("E0", lComPort, lReaderNum)
            End If
            reader += 1
        End While
    End Sub

    ''' <summary>
    ''' Rescans for racks and restarts the readers only when the list of COM ports has changed; it
    ''' does nothing while scanning, syncing, ending a session or starting.
    ''' </summary>
    Sub CheckForNewSerialDevices()
        ' An empty array; when there were no ports, the comparison below runs only if the new
        ' count is also zero, and then its loop does not run.
        Dim sCurrentCom(-1) As String
        Dim oldnoports As Long
        Dim isDiff As Boolean
        Dim j As Integer
        If Not (General.iCurrentStatus = eControlStatus.Scanning) And Not General.iCurrentStatus = eControlStatus.Syncing And Not (General.iCurrentStatus = eControlStatus.EndOfSession) And Not General.bStarting Then
            Call Log("Searching for new serial readers")
            isDiff = False

            ' The old names are copied and the old ports closed first, because DefineComPorts
            ' opens the ports again, and opening a port that is already open throws.
            oldnoports = lNumOfPorts
            If lNumOfPorts > 0 Then
                ReDim sCurrentCom(lNumOfPorts - 1)
                While j < lNumOfPorts
                    sCurrentCom(j) = SerialComPorts(j)
                    j = j + 1
                End While
                j = 0
                While j < lNumOfPorts
                    If SCRackComm(j).IsOpen Then
                        SCRackComm(j).Close()
                    End If
                    j = j + 1
                End While
            End If
            Call GetComPorts()
            Call DefineComPorts()
            ' Example: if COM3,COM4 becomes COM3,COM5, the counts match but the second name
            ' differs, so isDiff is set; if GetComPorts skipped its scan, the list is unchanged
            ' and nothing restarts.
            If oldnoports = lNumOfPorts Then
                j = 0
                While j < lNumOfPorts
                    If Not sCurrentCom(j) = SerialComPorts(j) Then
                        isDiff = True
                    End If
                    j = j + 1
                End While
            Else
                isDiff = True
            End If
            If isDiff Then
                ' bStartUp stays True only for the duration of the restart call.
                LogicMain.bStartUp = True
                CardRoutines.CardReader_Start()
                LogicMain.bStartUp = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts the FTDI devices, then opens each one by index and keeps the COM port of those whose
    ''' description equals one of the two strings below. A port equal to the one just added is
    ''' skipped; this only compares with the previous entry.
    ''' </summary>
    Sub GetComPorts()
        Dim lFunctionStatus As Long
        Dim lNoOfDevs As Long
        Dim i As Long
        Dim strDescription As String = ""
        Dim strSerial As String = ""
        Dim strCurrentSerial As String = ""
        Dim cCardReadersIndex As Long

        lFunctionStatus = D2XX.FT_CreateDeviceInfoList(lNoOfDevs)
        ReDim lDevHandles(lNoOfDevs)
        ' This is the same as a plain "<>": any change in the device count, up or down, causes a
        ' full rescan, and an unchanged count keeps SerialComPorts and lNumOfPorts as they are.
        If lNoOfDevs <> oldDevs Or lNoOfDevs > oldDevs Then
            oldDevs = lNoOfDevs
            ReDim SerialComPorts(0)
            While i < lNoOfDevs
                lFunctionStatus = FTD2XX.OpenByIndex(i)
                If lFunctionStatus = 0 Then
                    lFunctionStatus = FTD2XX.GetDescription(strDescription)
                    Log(strDescription)
                    If lFunctionStatus = 0 Then
                        If strDescription = "Smart Card Rack" Or strDescription = "Serial Card Reader Test" Then
                            lFunctionStatus = FTD2XX.GetCOMPort(strSerial)
                            If lFunctionStatus = 0 And strSerial <> strCurrentSerial Then
                                ' The array stays one slot ahead of the data: it starts at UBound
                                ' 0, and each match grows it by one and writes at
                                ' cCardReadersIndex. With two matches, UBound ends at 2, so
                                ' lNumOfPorts becomes 2 and the trim below leaves indexes 0-1.
                                ReDim Preserve SerialComPorts(GetArrayLength(SerialComPorts) + 1)
                                SerialComPorts(cCardReadersIndex) = strSerial
                                cCardReadersIndex += 1
                                strCurrentSerial = strSerial
                            End If
                        End If
                    End If
                End If
                ' Close runs after every index, including ones that failed to open.
                lFunctionStatus = FTD2XX.Close
                i = i + 1
            End While
            lNumOfPorts = GetArrayLength(SerialComPorts)
            If lNumOfPorts > 0 Then
                ReDim Preserve SerialComPorts(GetArrayLength(SerialComPorts) - 1)
                ' Two rows per port (board state and card state) by 256 board addresses; with no
                ' ports the old table is left as it was.
                ReDim sBoardList(lNumOfPorts * 2 - 1, 255)
            End If
        ElseIf lNoOfDevs < oldDevs Then
            lNumOfPorts = 0
        End If
    End Sub
    ''' <summary>
    ''' Returns UBound, not the element count; the spare slot above makes these equal. Returns 0 if
    ''' UBound throws.
    ''' </summary>
    Private Function GetArrayLength(ArrayName As Object) As Integer
        Try
            GetArrayLength = UBound(ArrayName)
        Catch ex As Exception
            GetArrayLength = 0
        End Try
    End Function

    ''' <summary>
    ''' Four SerialPort objects are added at the first call, whatever the rack count. Only the first
    ''' lNumOfPorts are opened, at 115200 baud 8N1, and each of indexes 0-3 gets its own DataReceived
    ''' handler at the first call; a rescan's call opens the same ports again.
    ''' </summary>
    Sub DefineComPorts()
        Dim i As Long
        ' Only the first call creates the four ports and attaches the handlers, so a rescan never
        ' adds duplicate handlers.
        Dim bFirstCall As Boolean = SCRackComm.Count = 0

        ' Set even when no ports are found.
        serialDeviceExists = True

        If bFirstCall Then
            SCRackComm.Add(New SerialPort)
            SCRackComm.Add(New SerialPort)
            SCRackComm.Add(New SerialPort)
            SCRackComm.Add(New SerialPort)
        End If


        While i < lNumOfPorts
            ' An empty name is skipped, and that port stays closed.
            If Not SerialComPorts(i) = Nothing Then
                SCRackComm(i).PortName = SerialComPorts(i)
                SCRackComm(i).BaudRate = 115200
                SCRackComm(i).Parity = IO.Ports.Parity.None
                SCRackComm(i).StopBits = IO.Ports.StopBits.One
                SCRackComm(i).DataBits = 8
                SCRackComm(i).Open()
            End If
            i += 1
        End While

        If bFirstCall Then
            AddHandler SCRackComm(0).DataReceived, AddressOf SCRackComm1ReceivedHandler
            AddHandler SCRackComm(1).DataReceived, AddressOf SCRackComm2ReceivedHandler
            AddHandler SCRackComm(2).DataReceived, AddressOf SCRackComm3ReceivedHandler
            AddHandler SCRackComm(3).DataReceived, AddressOf SCRackComm4ReceivedHandler
        End If
        ' DTR is set on all four ports, including ones that were not opened.
        SCRackComm(0).DtrEnable = True
        SCRackComm(1).DtrEnable = True
        SCRackComm(2).DtrEnable = True
        SCRackComm(3).DtrEnable = True

    End Sub



    ''' <summary>
    ''' Closes only the first lNumOfPorts ports; OpenComPorts expects these same ports to be closed
    ''' beforehand.
    ''' </summary>
    Public Sub CloseComPorts()
        Dim i As Long
        While i < lNumOfPorts
            SCRackComm(i).Close()
            i += 1
        End While

    End Sub
    Public Sub OpenComPorts()
        Dim i As Long
        While i < lNumOfPorts
            SCRackComm(i).Open()
            i += 1
        End While
    End Sub
    ''' <summary>
    ''' Polls every board address 1-255 on each port with status command "00", then on the next
    ''' port. Each send blocks until a reply or a timeout. Any exception ends the poll silently.
    ''' </summary>
    Public Sub EnumerateSerialReaders()
        Try
            If Not (General.iCurrentStatus = eControlStatus.Scanning) And Not General.iCurrentStatus = eControlStatus.Syncing And Not (General.iCurrentStatus = eControlStatus.EndOfSession) And Not General.bStarting Then
                ' lCurrentCom is not reset here, so a poll resumes on the port where the previous
                ' one stopped.
                lCurrentBoard = 0 'byte at start of each comms line indicates card reader
                While lNumOfPorts > 0
                    lCurrentBoard = lCurrentBoard + 1
                    ' Example with two ports: port 0 boards 1-255, then port 1 boards 1-255; when
                    ' the board reaches 256 on the last port, the exit below resets to port 0
                    ' board 1.
                    If lCurrentBoard > 255 Then 'gone through this board - move on to next board
                        If lCurrentCom < lNumOfPorts - 1 Then 'try next comm port
                            lCurrentCom = lCurrentCom + 1
                            lCurrentBoard = 1
                        End If
                    End If
                    If lCurrentBoard >= 256 And lCurrentCom = lNumOfPorts - 1 Then 'no hits and gone through all com ports - wait for next timer interrupt
                        lCurrentCom = 0
                        lCurrentBoard = 1
                        sLastBoardState = "MISS"
                        sCurrentBoardState = "MISS"
                        Exit While
                    End If
                    If checkingFirmware Then
                        Log("--------------- Firmware --------------")
                        Log("Master:")
                        'checks the firmware of the master at the start of every comms cycle 
                        SendSerialMessage("E1", lCurrentCom, "00")
                        lCurrentBoard = 1
                        Log("Card reader:")
                        SendSerialMessage("E0", lCurrentCom, lCurrentBoard)
                        checkingFirmware = False
                        Log("---------------------------------------")
                    End If
                    SendSerialMessage("00", lCurrentCom, lCurrentBoard)
                End While
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Resets the card with command "20" until an ATR is accepted (returns 0) or the reader gives
    ''' up (returns 1). Any status other than an ATR or CARD_UNRESPONSIVE ends the loop with 1, as
    ''' does any exception.
    ''' </summary>
    Public Function ConnectToSerialCardReader(ByVal sreader As String) As Long
        Try
            Dim lResult As Long
            Dim lTries As Integer = 0
            lCurrentCom = ExtractSerialPort(sreader)
            lCurrentBoard = ExtractSerialReader(sreader)
            ' The loop also stops when the card row reads "No card", which includes after this
            ' method marks the reader unresponsive.
            While sBoardList(lCurrentCom * 2 + 1, lCurrentBoard) <> "No card"
                Dim lThisCard As Integer = lCurrentBoard
                lResult = SendSerialMessage("20", lCurrentCom, lCurrentBoard)
                ' A reply from another board during the wait hands on neither its status nor an
                ' ATR, and leaves lCurrentBoard at this reader.
                If lResult = eCardRackReaderState.RSP_ATR_RCVD And lThisCard = lCurrentBoard Then 'card reset
                    ' The ATR was copied into bSerialData by ProcessSerialMessage during the send;
                    ' an ATR that SetATR rejects is counted as an unresponsive card.
                    lngATRLen = lSerialDataLen
                    Dim bATRSet As Boolean = SetATR(bSerialData)
                    If Not bATRSet Then
                        lResult = eCardRackReaderState.CARD_UNRESPONSIVE
                    Else
                        lSerialATRsReceived += 1
                        Return 0
                    End If
                End If
                If lResult = eCardRackReaderState.CARD_UNRESPONSIVE Then
                    'card unresponsive - try resetting again a couple of times
                    Log("Serial card reset failed")
                    lTries += 1
                    ' The third failure reports the reader once, marks its card row "No card" so
                    ' later presence checks fail, and returns 1.
                    If lTries > 2 Then
                        If unresponsiveReaders Is Nothing Or Not unresponsiveReaders.Contains(CreateSerialReaderString(lCurrentCom, lCurrentBoard)) Then
                            unresponsiveReaders.Add(CreateSerialReaderString(lCurrentCom, lCurrentBoard))
                            post("HOST_CARD_UNRESPONSIVE", CreateSerialReaderString(lCurrentCom, lCurrentBoard))
                            unresponsiveCardCount = 0
                            sBoardList(lCurrentCom * 2 + 1, lCurrentBoard) = "No card"
                        End If
                        Return 1
                    End If
                Else
                    Exit While
                End If
            End While
            Return 1
        Catch
            Return 1
        End Try

    End Function

    ''' <summary>
    ''' Local copies of the port and board shadow the module fields, so this check does not change
    ''' which board replies are matched against. Any card state other than "No card", including an
    ''' empty one, counts as present unless the reader is in unresponsiveReaders.
    ''' </summary>
    Public Function CheckSerialCardIsPresent(ByVal sreader As String) As Boolean
        Dim lCurrentCom As Long
        Dim lCurrentBoard As Long

        lCurrentCom = ExtractSerialPort(sreader)
        lCurrentBoard = ExtractSerialReader(sreader)
        If sBoardList(lCurrentCom * 2 + 1, lCurrentBoard) = "No card" Then
            Return (False)
        Else
            If unresponsiveReaders.Contains(CreateSerialReaderString(lCurrentCom, lCurrentBoard)) Then
                Return (False)
            Else
                Return True
            End If
        End If

    End Function
    ''' <summary>
    ''' First tick after a send: marks realTimeout and drains currentPort; if that completes a frame
    ''' for msgSentTo, the timer is disabled and the wait ends. Second tick with no such frame:
    ''' status 0, partial input dropped, timer disabled, which releases SendSerialMessage's wait
    ''' with 0. So with a 2000 ms interval, a silent board costs about 4 s.
    ''' </summary>
    Sub SCRackRx_Timer()
        Try
            If realTimeout Then
                realTimeout = False
                bSerialStatusByte = 0
                Log("SerialTimeout")
                sReceivedString = ""

                SCRackRxTmr.Enabled = False
                timeoutCounter = 0
            Else
                realTimeout = True
                Log("timeout, checking for bytes")
                CardRackMsgIncoming(currentPort)
            End If


        Catch ex As Exception
            Log("Rx error")
        End Try

    End Sub
    ''' <summary>
    ''' Nightly restart: a tick in hour 1 sets the flag. The next tick with no sessions pauses the
    ''' timers, clears the unresponsive list, restarts all readers and sets cardsSynced. A tick in
    ''' hour 2 clears both flags for the next night.
    ''' </summary>
    Sub cardUpdate_Timer()
        Log("Old number of ports is: " + oldNoPorts.ToString)
        If Not cardsSynced Then
            If isMidnightCards Then
                ' The restart runs only with no open sessions; otherwise it is retried every
                ' minute, even after hour 1 has passed.
                If currentSessions.Count = 0 Then
                    ' These timers stay off while CardReader_Start runs, so their ticks cannot
                    ' send commands during the restart.
                    pingRackTmr.Enabled = False
                    pingTmr.Enabled = False
                    newLogTmr.Enabled = False
                    Log("No sessions, checking cards")
                    pingTmr.Enabled = False
                    cardUpdateTmr.Enabled = False
                    ' Zeroing oldNoPorts makes the next device check treat every port as new.
                    oldNoPorts = 0
                    unresponsiveCardCount = 0
                    unresponsiveReaders.Clear()
                    bStartUp = True
                    CardReader_Start()
                    bStartUp = False
                    cardUpdateTmr.Enabled = True
                    pingRackTmr.Enabled = True
                    newLogTmr.Enabled = True
                    PingTimer()
                    cardsSynced = True
                Else
                    cardUpdateTmr.Interval = 60000
                    cardUpdateTmr.Enabled = True
                    pingRackTmr.Enabled = True
                    newLogTmr.Enabled = True
                    PingTimer()
                    Log("Current session number = " + currentSessions.Count.ToString)
                End If
            Else
                If DateTime.Now.Hour = 1 Then
                    isMidnightCards = True
                End If
            End If
        Else
            If DateTime.Now.Hour = 2 Then
                cardsSynced = False
                isMidnightCards = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Frame layout: 0x55, board, payload count minus one, payload, checksum. Example: "00" to
    ''' board 3 gives 55 03 00 00; the sum is 88, 256-88 = 168, so the checksum is A8. The checksum
    ''' makes all bytes sum to 0 mod 256; a sum already 0 mod 256 gives 256, and Mod 256 turns it
    ''' into 0. Returns 0 for an empty payload or on any exception.
    ''' </summary>
    Function SendSerialMessage(ByVal sHexMessage As String, ByVal lport As Long, ByVal lBoardIndex As Long) As Byte
        Dim bTx() As Byte
        Dim i As Long
        Dim iByteCount As Integer
        Dim lChkSum As Long
        Dim sTxMessage As String
        Dim bByteList As New List(Of Byte)
        ' Set before sending so that a timeout tick drains the same port.
        currentPort = lport

        Try
            msgSentTo = lBoardIndex
            'Add at end of serial message if it is sent from firmware check to determine how long the response should be
            If InStr(sHexMessage, "/") > 0 Then
                sHexMessage = Left(sHexMessage, InStr(sHexMessage, "/") - 1)
            End If
            'split the incoming hex string into elements of a byte array
            For i = 1 To Len(sHexMessage) Step 2
                bByteList.Add(Val("&H" & Mid(sHexMessage, i, 2)))
            Next i
            If bByteList.Count < 1 Then
                Return (0)
            Else
                iByteCount = bByteList.Count
            End If
            ' 0x55 is the frame start that the receive side checks for.
            bByteList.Insert(0, &H55)
            bByteList.Insert(1, CByte(lBoardIndex))
            ' The receive side reads this byte plus 5 as the frame length: 3 header bytes, count+1
            ' payload bytes and 1 checksum byte.
            bByteList.Insert(2, CByte(iByteCount - 1))
            For i = 1 To bByteList.Count
                lChkSum = lChkSum + bByteList.Item(i - 1)
            Next i
            lChkSum = 256 - (lChkSum Mod 256)
            bByteList.Add(lChkSum Mod 256)
            bTx = bByteList.ToArray

            ' Cleared so that leftover bytes from an earlier reply do not become the start of this
            ' one.
            sReceivedString = ""
            'reset timeout for first byte
            SCRackRxTmr.Interval = 2000
            realTimeout = False

            SCRackRxTmr.Enabled = True
            sTxMessage = "Tx- "
            For i = 0 To bTx.Length - 1
                sTxMessage += bTx(i).ToString("X").PadLeft(2, "0") + " "
            Next i
            Log(sTxMessage)

            lChkSum = 0

            If Not SCRackComm(lport).IsOpen Then SCRackComm(lport).Open()
            SCRackComm(lport).Write(bTx, 0, bTx.Length)

            SCRackRxTmr.Enabled = True

            ' The spin ends only when the receive path or the second timeout tick disables the
            ' timer, so those must run on threads other than the caller's.
            While SCRackRxTmr.Enabled = True
                'sets the timer so that reader responses can be processed
            End While


            ' RSP_MSG_ACC means a second reply is expected: wait up to two 15 s stages for it, and
            ' return that reply's status.
            If bSerialStatusByte = eCardRackReaderState.RSP_MSG_ACC Then
                cardIsAuthenticating = True
                SCRackRxTmr.Interval = 15000
                SCRackRxTmr.Enabled = True
                While SCRackRxTmr.Enabled = True
                End While
            End If
            Return bSerialStatusByte
        Catch
            Return (0)
        End Try
    End Function
    ''' <summary>
    ''' Assembles bytes from one port into the hex text sReceivedString; a frame's length is its
    ''' third byte plus 5. A full frame goes to ProcessSerialMessage, and a frame addressed to
    ''' msgSentTo disables SCRackRxTmr, ending the sender's wait.
    ''' </summary>
    Sub CardRackMsgIncoming(ByVal Index As Integer)
        ' This Static shadows the module's lSerialDataLen, so frame lengths here never overwrite
        ' the ATR length.
        Static lSerialDataLen As Long
        Dim sHexInput As String
        Dim bByteList As New List(Of Byte)
        Dim iTries As Integer = 0
        Dim i As Integer
        Dim lFrameBoard As Integer
        ' One reader of the ports at a time: DataReceived handlers and SCRackRx_Timer both come here.
        SyncLock rxLock
        Try
            ' ReadBufferSize is the buffer's capacity, not a byte count, so the loop ends only
            ' through an Exit While; an incomplete frame goes round again into a blocking
            ' ReadByte.
            While SCRackComm(Index).ReadBufferSize > 0
                bByteList.Clear()
                i = 0
                Do

                    bByteList.Add(SCRackComm(Index).ReadByte)

                Loop While SCRackComm(Index).BytesToRead > 0
                For m As Integer = 0 To bByteList.Count - 1
                    sReceivedString = sReceivedString + bByteList(m).ToString("X").PadLeft(2, "0")
                Next

                i = Len(sReceivedString)

                Select Case i
                    ' Under 6 hex characters the length byte has not arrived, so 500 keeps the
                    ' frame counted as incomplete.
                    Case Is < 6
                        lSerialDataLen = 500
                    Case Else
                        lSerialDataLen = CInt("&H" & Mid(sReceivedString, 5, 2)) + 5
                End Select
                Select Case i
                    Case Is < lSerialDataLen * 2
                    ' Example: 55 03 00 00 A8 is 10 hex characters, and 0+5 bytes times 2 is 10,
                    ' so this is exactly one frame.
                    Case Is = lSerialDataLen * 2

                        lFrameBoard = CInt("&H" + Mid(sReceivedString, 3, 2))

                        Log("Rx- " + System.Text.RegularExpressions.Regex.Replace(sReceivedString, ".{2}", "$0 "))
                        ProcessSerialMessage(Index, sReceivedString)
                        If msgSentTo = lFrameBoard Then
                            SCRackRxTmr.Enabled = False

                        Else
                            Log("wrong board num")
                        End If
                        sReceivedString = ""
                        Exit While

                    ' More text than one frame: each frame at the front is processed and cut off
                    ' until nothing is left.
                    Case Else
                        While sReceivedString <> ""
                            Try
                                lSerialDataLen = CInt("&H" & Mid(sReceivedString, 5, 2)) + 5
                            Catch
                                ' If the length byte cannot be parsed, 100 bytes is used instead.
                                lSerialDataLen = 100
                            End Try
                            sHexInput = ""

                            sHexInput = Mid(sReceivedString, 1, lSerialDataLen * 2)

                            If Len(sHexInput) < lSerialDataLen * 2 Then
                                'wait - this prevents partial messages getting stuck
                                iTries = 0
                                ' Reads more bytes until the frame is complete, re-reading the
                                ' length whenever the text starts with 85 (0x55). After eleven
                                ' rounds all input is dropped: Exit While leaves the frame loop,
                                ' and the lines after it end the outer loop.
                                Do While Len(sReceivedString) < lSerialDataLen * 2
                                    Do
                                        sReceivedString = sReceivedString + (SCRackComm(Index).ReadByte.ToString("X").PadLeft(2, "0"))
                                    Loop While SCRackComm(Index).BytesToRead > 0
                                    If Len(sReceivedString) > 5 Then
                                        If CInt("&H" & Left(sReceivedString, 2)) = 85 Then
                                            Dim lenBytes As String = Mid(sReceivedString, 5, 2)
                                            If lenBytes.Length = 2 Then
                                                lSerialDataLen = CInt("&H" & Mid(sReceivedString, 5, 2)) + 5
                                            End If
                                        Else
                                            Log("card error")
                                        End If
                                    End If
                                    Log("Received bytes: " + System.Text.RegularExpressions.Regex.Replace(sReceivedString, ".{2}", "$0 "))
                                    If iTries < 10 Then
                                        iTries = iTries + 1
                                    Else
                                        sReceivedString = ""
                                        Exit While
                                    End If
                                Loop
                            End If

                            Log("Rx-" + System.Text.RegularExpressions.Regex.Replace(sReceivedString, ".{2}", "$0 "))
                            lFrameBoard = CInt("&H" + Mid(sReceivedString, 3, 2))
                            ProcessSerialMessage(Index, Left(sReceivedString, lSerialDataLen * 2))
                            If msgSentTo = lFrameBoard Then
                                SCRackRxTmr.Enabled = False

                            Else
                                Log("wrong board num " & msgSentTo)
                            End If
                            ' Example: 20 hex characters holding two 5-byte frames are split into
                            ' two 10-character frames, each processed in turn.
                            If Len(sReceivedString) > lSerialDataLen * 2 Then
                                'if more than one message has been received that is paste the first one in the stream
                                sReceivedString = Right(sReceivedString, Len(sReceivedString) - (lSerialDataLen * 2))
                            Else
                                sReceivedString = ""
                            End If
                        End While
                        sReceivedString = ""
                        Exit While
                End Select
            End While
        Catch ex As Exception
            Log("CardRackMsgIncoming: " & ex.Message)
            ' The next timer tick then treats the wait as failed and returns status 0.
            realTimeout = True
        End Try
        End SyncLock


    End Sub

    ''' <summary>
    ''' Each port's DataReceived handler passes that port's index; the serial library raises these
    ''' events on its own threads, not on the thread that sent the command.
    ''' </summary>
    Private Sub SCRackComm1ReceivedHandler(sender As Object, e As SerialDataReceivedEventArgs)
        CardRackMsgIncoming(0)
    End Sub
    Private Sub SCRackComm2ReceivedHandler(sender As Object, e As SerialDataReceivedEventArgs)
        CardRackMsgIncoming(1)
    End Sub
    Private Sub SCRackComm3ReceivedHandler(sender As Object, e As SerialDataReceivedEventArgs)
        CardRackMsgIncoming(2)
    End Sub
    Private Sub SCRackComm4ReceivedHandler(sender As Object, e As SerialDataReceivedEventArgs)
        CardRackMsgIncoming(3)
    End Sub

    ''' <summary>
    ''' Sets the module's port and board so the reply is matched, then returns the status reply to
    ''' "00", or 0 on timeout.
    ''' </summary>
    Function Serial_GetStatus(ByVal sRackAndCard As String) As Byte
        lCurrentCom = ExtractSerialPort(sRackAndCard)
        lCurrentBoard = ExtractSerialReader(sRackAndCard)
        Serial_GetStatus = SendSerialMessage("00", lCurrentCom, lCurrentBoard)
    End Function
    ''' <summary>
    ''' Parses one hex frame: the board is at characters 3-4 and the status at 7-8. It records the
    ''' board and card state in sBoardList rows lport*2 and lport*2+1, and copies ATR data into
    ''' bSerialData. Any exception is swallowed.
    ''' </summary>
    Sub ProcessSerialMessage(ByVal lport As Integer, ByVal Msg As String)
        System.Threading.ThreadPool.SetMinThreads(2, 4)

        Dim sInput As String
        Dim lMsgBoard As Integer
        Dim bStatusByte As Byte
        Dim bList As New List(Of Byte)
        Try
            lMsgBoard = CByte("&H" + Mid(Msg, 3, 2))
            ' Frames over 70 bytes whose bytes 4-6 match the values below lose their first four
            ' bytes, and the rest, checksum included, goes to registerCardFunction.
            If Msg.Length > 140 Then

                For i As Integer = 0 To Msg.Length - 1 Step 2

                    Dim s As String = Msg.Substring(i, 2)
                    bList.Add(Convert.ToByte(s, 16))

                Next
                If bList(4) = &H81 And bList(5) = &H81 And bList(6) = &H8B Then
                    For a As Integer = 0 To 3
                        bList.RemoveAt(0)
                    Next
                    Call registerCardFunction(bList.ToArray)
                End If
            End If
            If Msg.Length < 10 Then
                Log("Invalid message length from card reader")
            Else
                If checkingFirmware Then
                    bStatusByte = eCardRackReaderState.RSP_ATR_RCVD
                Else
                    bStatusByte = CByte("&H" + Mid(Msg, 7, 2))
                    ' A C5 status carries a per-reader state list, which is checked against
                    ' sBoardList.
                    If bStatusByte = &HC5 Then
                        Call compareCards(Msg)

                    End If
                    ' Only the low five bits are kept, e.g. C5 And 1F = 05.
                    bStatusByte = bStatusByte And &H1F
                End If
                ' Rows are chosen by the port the frame arrived on, so the check below depends
                ' only on whether the frame's board equals lCurrentBoard.
                lCurrentCom = lport
                If lCurrentCom = lport And lCurrentBoard = lMsgBoard Then
                    bSerialStatusByte = bStatusByte
                Else
                    'Returning a status when the rack is swiched off
                End If
                ' Frames from address 0 never change sBoardList.
                If CInt("&H" + Mid(Msg, 1, 2)) = &H55 And lMsgBoard <> 0 Then

                    If bStatusByte > 0 Then
                        ' A board that was "MISS" and answers with a nonzero status sets
                        ' newReader.
                        If sBoardList(lCurrentCom * 2, lMsgBoard) = "MISS" Then newReader = True
                        sBoardList(lCurrentCom * 2, lMsgBoard) = "HIT"
                        If bStatusByte = eCardRackReaderState.CARD_MISSING Then
                            sBoardList(lCurrentCom * 2 + 1, lMsgBoard) = "No card" 'no card
                            ' A card removed from an unresponsive reader clears that reader's
                            ' report and turns the ping timer back on.
                            If unresponsiveReaders.Count > 0 Then
                                If (unresponsiveReaders.Contains(CreateSerialReaderString(lCurrentCom, lMsgBoard))) Then
                                    post("HOST_CARD_REMUNRESPONSIVE", CreateSerialReaderString(lCurrentCom, lMsgBoard))

                                    Call unresponsiveReaders.Remove(CreateSerialReaderString(lCurrentCom, lMsgBoard))
                                    pingTmr.Enabled = True
                                End If
                            End If

                        ElseIf bStatusByte = eCardRackReaderState.CARD_PRESENT Then
                            sBoardList(lCurrentCom * 2 + 1, lMsgBoard) = "HIT" 'card
                        ElseIf bStatusByte = eCardRackReaderState.CARD_UNRESPONSIVE Then
                            ' This marks the reader selected by lReaderPointer, not the one given
                            ' by the frame's address.
                            sReadersAndCards(eCardReaderStates.CurrentState, lReaderPointer) = "UNRESPONSIVE"
                            strCurrentReader = sReadersAndCards(eCardReaderStates.DeviceName, lReaderPointer)
                            If unresponsiveReaders Is Nothing Or Not unresponsiveReaders.Contains(strCurrentReader) Then
                                post("HOST_CARD_UNRESPONSIVE", strCurrentReader)
                                unresponsiveCardCount = 0
                                unresponsiveReaders.Add(strCurrentReader)
                            End If

                            sBoardList(lCurrentCom * 2 + 1, lMsgBoard) = "HIT" 'card present
                        ElseIf bStatusByte = 4 Then
                            sBoardList(lCurrentCom * 2 + 1, lMsgBoard) = "WAIT"
                        ElseIf bStatusByte = eCardRackReaderState.RSP_ATR_RCVD And lCurrentBoard = lMsgBoard Then
                            sBoardList(lCurrentCom * 2 + 1, lMsgBoard) = "HIT"
                            lSerialDataLen = CInt("&H" & Mid(Msg, 5, 2))
                            ReDim bSerialData(lSerialDataLen)
                            sInput = Mid(Msg, 9, lSerialDataLen * 2)
                            For j As Double = 1 To Len(sInput) / 2
                                bSerialData(j - 1) = CByte("&H" + Mid(sInput, j * 2 - 1, 2))
                            Next
                            ' When the first two data bytes match these values, the status becomes
                            ' 7 and the reader at lReaderPointer is reported unresponsive.
                            If bSerialData(0) = &H6F And bSerialData(1) = &H16 Then
                                bSerialStatusByte = 7


                                sReadersAndCards(eCardReaderStates.CurrentState, lReaderPointer) = "UNRESPONSIVE"
                                strCurrentReader = sReadersAndCards(eCardReaderStates.DeviceName, lReaderPointer)
                                If unresponsiveReaders Is Nothing Or Not unresponsiveReaders.Contains(strCurrentReader) Then
                                    post("HOST_CARD_UNRESPONSIVE", strCurrentReader)
                                    unresponsiveCardCount = 0
                                    unresponsiveReaders.Add(strCurrentReader)

                                End If
                                sendMessageAttempt = 3
                            End If
                        ElseIf bStatusByte = eCardRackReaderState.RSP_MSG_ACC Then
                            sBoardList(lCurrentCom * 2 + 1, lMsgBoard) = "MSG_ACC"
                        ElseIf bStatusByte > eCardRackReaderState.CARD_MISSING And bStatusByte < eCardRackReaderState.RSP_MSG_ACC Then
                            sBoardList(lCurrentCom * 2 + 1, lMsgBoard) = "HIT"
                        ElseIf bStatusByte > eCardRackReaderState.RSP_MSG_ACC Then
                            sBoardList(lCurrentCom * 2, lMsgBoard) = "NAK"
                        Else
                            sBoardList(lCurrentCom * 2, lMsgBoard) = "NAK"
                        End If
                    Else
                        If sBoardList(lCurrentCom * 2, lMsgBoard) = "HIT" Then
                            sBoardList(lCurrentCom * 2, lMsgBoard) = "MISS"
                            Log("Polling Master Error 1")
                        End If
                    End If
                    ' While authenticating, a frame from another board waits another 15 s period
                    ' for the addressed board's reply.
                    If Not lCurrentBoard = lMsgBoard And cardIsAuthenticating Then
                        SCRackRxTmr.Interval = 15000
                        SCRackRxTmr.Enabled = True
                        While SCRackRxTmr.Enabled = True
                        End While
                    Else
                        cardIsAuthenticating = False
                    End If


                End If
            End If
        Catch
        End Try


    End Sub

    ''' <summary>
    ''' Example: "A" gives "41 "; only the last two hex digits of each character code are kept.
    ''' </summary>
    Function ConvertSerialToHex(ByVal sString As String) As String
        Dim i As Long

        ConvertSerialToHex = ""
        For i = 1 To Len(sString)
            ConvertSerialToHex = ConvertSerialToHex + Right("0" + Hex(AscW(Mid(sString, i, 1))), 2) + " "
        Next i
    End Function
    Sub ShowSerialHex(ByVal sString As String)
        Dim i As Long
        Dim sHex As String
        sHex = ""
        For i = 1 To Len(sString)
            sHex = sHex + Right("0" + Hex(AscW(Mid(sString, i, 1))), 2) + " "
        Next i
    End Sub
    ''' <summary>
    ''' Expects "&lt;prefix&gt; &lt;port&gt;:Reader &lt;n&gt;", as CreateSerialReaderString builds
    ''' it. Example: "&lt;prefix&gt; 1:Reader 5" gives the text before the colon, then from its
    ''' first space " 1", which is 1. A string without a colon makes Left throw, and a prefix that
    ''' contains a space cannot be parsed into the port.
    ''' </summary>
    Function ExtractSerialPort(ByVal sString As String) As Long
        Dim sResult As String
        Dim lLen As Integer
        Dim lPosn As Integer
        lPosn = InStr(sString, ":")
        sResult = Left(sString, lPosn - 1)
        lLen = InStr(sResult, " ")
        sResult = Mid(sResult, lLen, lPosn - lLen)
        ExtractSerialPort = CInt(sResult)
    End Function
    ''' <summary>
    ''' Takes the text after the colon, "Reader 5", and from its first space on, " 5", giving 5.
    ''' </summary>
    Function ExtractSerialReader(ByVal sString As String) As Long
        Dim sTemp As String
        Dim lLen As Integer
        Dim lPosn As Integer
        lPosn = InStr(sString, ":")
        sTemp = Left(sString, lPosn - 1)
        lLen = InStr(sTemp, " ")
        sTemp = Right(sString, Len(sString) - lPosn)
        lLen = InStr(sTemp, " ")
        sTemp = Mid(sTemp, lLen, Len(sTemp) + 1 - lLen)
        ExtractSerialReader = CInt(sTemp)
    End Function
    ''' <summary>
    ''' Builds the format that ExtractSerialPort and ExtractSerialReader parse, so the three
    ''' round-trip.
    ''' </summary>
    Function CreateSerialReaderString(ByVal lport As Integer, ByVal lreader As Integer) As String
        Return ("PritaFen-SmartCardRack " & lport & ":Reader " & lreader)
    End Function
    ''' <summary>
    ''' Bytes after the four header bytes and before the checksum stand for readers 1 onwards on
    ''' port 0. The second hex digit of each byte is compared with sBoardList rows 0 and 1, and the
    ''' check stops at the first mismatch.
    ''' </summary>
    Sub compareCards(ByVal msg As String)
        ' A mismatch sets bOutOfSync and starts a new one-shot 2 s timer that calls
        ' OnTimedEventSyncTimer.
        Dim bList As New List(Of Byte)
        Dim bandID As String
        Dim outOfSync As Boolean = False
        For i As Integer = 0 To msg.Length - 1 Step 2
            Dim temp As String = msg.Substring(i, 2)
            bList.Add(Convert.ToByte(temp, 16))
        Next

        For a As Integer = 0 To 3
            bList.RemoveAt(0)
        Next
        bList.RemoveAt(bList.Count - 1)

        For q As Integer = 0 To bList.Count - 1

            ' Hex gives one digit for bytes below 0x10, so Mid returns "" and no case matches;
            ' e.g. 0x21 gives "1", which expects "No card".
            bandID = Hex(bList(q))
            bandID = Mid(bandID, 2, 1)
            ' Columns with no recorded board state are skipped; the logged reader number is the
            ' column minus one.
            If Not sBoardList(0, q + 1) = Nothing Then
                Select Case bandID
                    Case "0"
                        If Not sBoardList(0, q + 1) = "MISS" Then
                            outOfSync = True
                            Call Log("Reader " + q.ToString + " is out of sync")
                            Exit For
                        End If
                    Case "1"
                        If Not sBoardList(1, q + 1) = "No card" Then
                            outOfSync = True
                            Call Log("Reader " + q.ToString + " is out of sync")
                            Exit For
                        End If
                    Case "2"
                        If Not sBoardList(0, q + 1) = "HIT" Then
                            outOfSync = True
                            Call Log("Reader " + q.ToString + " is out of sync")
                            Exit For
                        End If
                    Case "3"
                        If Not sBoardList(0, q + 1) = "HIT" Then
                            outOfSync = True
                            Call Log("Reader " + q.ToString + " is out of sync")
                            Exit For
                        End If
                    Case "4"
                        If Not sBoardList(1, q + 1) = "WAIT" Then
                            outOfSync = True
                            Call Log("Reader " + q.ToString + " is out of sync")
                            Exit For
                        End If
                    Case "5"
                        If Not sBoardList(0, q + 1) = "HIT" Then
                            Log("Reader " + q.ToString + " is out of sync")
                            outOfSync = True
                            Exit For
                        End If
                End Select
            End If

        Next
        If outOfSync Then
            Console.WriteLine("[" & DateTime.Now.ToString("HH:mm:ss.fff") & "] out of sync")
            bOutOfSync = True
            syncTmr = New System.Timers.Timer(2000)
            AddHandler syncTmr.Elapsed, AddressOf OnTimedEventSyncTimer
            syncTmr.AutoReset = False
            syncTmr.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' With ports and no sessions, pings master 0 on port 0 every 5 minutes. With sessions, it
    ''' rechecks every minute and re-enables pingTmr after more than 10 minutes without a ping.
    ''' Without ports it only logs and leaves pingRackTmr unchanged.
    ''' </summary>
    Sub pingCardRack_Timer()
        If lNumOfPorts > 0 Then
            If currentSessions.Count = 0 Then
                'Pings card rack every 5 minutes
                pingTmr.Enabled = False
                Call SendSerialMessage("C0", 0, 0)
                pingRackTmr.Interval = 300000
                pingRackTmr.Enabled = True
                PingTimer()
            Else
                LogRoutines.Log("Ping timer, current sessions: " + currentSessions.Count.ToString)
                'Makes sure that currentSession isn't retaining its previous value and has finished
                pingRackTmr.Interval = 60000
                pingRackTmr.Enabled = True
                If Not pingTmr.Enabled = True Then
                    If DateDiff(DateInterval.Minute, lastPingTime, DateTime.Now) > 10 Then
                        pingTmr.Enabled = True
                    End If
                End If
            End If
        Else
            Log("Number of ports is " + lNumOfPorts.ToString)
        End If

    End Sub
    ''' <summary>
    ''' Retries the unresponsive readers only when no sessions are open, then sets pingRackTmr's
    ''' next tick 10 minutes away.
    ''' </summary>
    Sub pingUnresp_Timer()
        If currentSessions.Count = 0 Then
            If unresponsiveReaders.Count > 0 Then
                CheckUnresponsiveReaders(unresponsiveReaders)
                pingRackTmr.Interval = 600000
                pingRackTmr.Enabled = True
            End If
        End If
    End Sub


End Module
