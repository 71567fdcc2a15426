''' <summary>
''' Dispatches incoming frames by their first character code, runs a multi-step file receive and a
''' smart-card session exchange, and builds the reply frame for each command. HandleMessage stores
''' each reply in LogicMain.sTxMessage and, unless the command was flagged unexpected, hands it to
''' MessageOut, which posts it over HTTP only when LogicMain.bDORAisActive is set. The file state
''' (name, collected content, size) lives in Static locals of HandleMessage, so the size, name, data
''' and finish commands must arrive in that order across separate calls. Card commands link sessions
''' to readers through the shared smartcardData and CardRoutines.sReadersAndCards tables. A
''' successful card answer starts LocalMessages, which walks a fixed chain of card commands supplied
''' by LocalMessageHelper.
''' </summary>
Module MessageRoutines
    ''' <summary>
    ''' Uses the first character code of sMessage as the command. Most branches set
    ''' LogicMain.sTxMessage, and the shared tail after the Select sends it; branches that Return or
    ''' Exit Sub skip that tail, so nothing is sent for them.
    ''' </summary>
    Sub HandleMessage(sMessage As String)

        ' These are Static, so they survive between calls: the 0x3C, 0x3D, 0x3E and 0x3F commands
        ' build one file across several invocations, with sTempPath collecting the received file
        ' content rather than a path.
        Static sFileName, sTempPath As String, lFileSize, lBytesReceived As Long, iDataLength As Long
        Dim sMessageData As String
        Dim iLoopCounter, lngError As Long
        ' Target folder for received files; the 0x3F branch creates it on demand.
        Dim sFilePath As String = General.settings.receivedFilesFolder

        Dim sNextByte As String
        Dim sAPDU As String
        Dim sAPDUResponse As String = Nothing
        Dim iMessageNumber As Char
        Dim iTries As Integer

        Dim checkSum As String
        Dim sSendMessage As String

        Dim ackMessage As String = "" 'added to make sure ackmessage is empty! &HFB is not needed!!
        ' ackMessage is CheckSum applied to an empty string; it is the reply whenever a 0x91
        ' presence query cannot be served.
        ackMessage &= General.CheckSum(ackMessage)

        ' A fixed three-character header plus an empty second part; the card reply bodies in the
        ' 0x91 and 0x96 branches are built from these two pieces around a length byte.
        Dim sBodyData() As String = {ChrW(&H80) & ChrW(&HEE) & ChrW(&HF0), ""}
        ' Set for commands that must get no reply; it skips both the update of
        ' General.sLastCardResponse and the call to MessageOut at the end.
        Dim bUnexpectedCommand As Boolean = False

        Select Case (AscW(sMessage))
            Case (&H2)
                ' A third character of Chr(2) selects protocol version 2 and any other value falls
                ' back to 1; the version later decides how the 0x3F branch validates the file
                ' name.
                If (Mid(sMessage, 3, 1) = Chr(&H2)) Then
                    LogicMain.iProtocolVersion = 2
                    LogRoutines.Log("Protocol 2")
                Else
                    LogicMain.iProtocolVersion = 1
                    LogRoutines.Log("Protocol 1")
                End If
                LogicMain.sTxMessage = ""
            Case (&H5)
                LogRoutines.Log("Connecting Device MAC = " & LogicMain.sDeviceMAC)
                ' Mid from position 3 with length Len-3 drops the two leading characters and the
                ' final one; the same slice is used for the text payloads of the commands below.
                LogRoutines.Log("Veldelix Version - " & Mid(sMessage, 3, Len(sMessage) - 3))

                LogicMain.sTxMessage = ""
            Case (&H38)
                If (LogicMain.iProtocolVersion = 1) Then
                    LogRoutines.Log("To address - " & Mid(sMessage, 3, Len(sMessage) - 3))
                Else
                    LogRoutines.Log("To address - " & Mid(sMessage, 3, Len(sMessage) - 3))
                End If
                ' Acknowledgement pattern used by the file-transfer commands: echo the command
                ' character, two Chr(1), then a character whose code is the sum of the three
                ' before it, e.g. 0x38 + 1 + 1 = 0x3A, which is ":".
                LogicMain.sTxMessage = "8" & Chr(1) & Chr(1) & ":"
            Case (&H39)
                ' AscW reads only the character at position 3, so the file count is a single byte
                ' value.
                LogRoutines.Log("No of files - " & AscW(Mid(sMessage, 3)))
                LogicMain.sTxMessage = "9" & Chr(1) & Chr(1) & ";"
            Case (&H3A)
                LogicMain.sTxMessage = ":" & Chr(1) & Chr(1) & "<"
            Case (&H3B)
                LogicMain.sTxMessage = ";" & Chr(1) & Chr(1) & "="
                ' lCommState 2 marks the file phase; it is set to 3 after a file is written and to
                ' 4 by command 0x66.
                LogicMain.lCommState = 2
            Case (&H3C)
                ' The four size bytes at positions 3 to 6 arrive least significant first, so
                ' StrReverse puts the most significant byte first before the hex string is parsed
                ' by Val; bytes 10 27 00 00 become 00002710, i.e. 10000.
                lFileSize = Val("&H" & General.BinToHex(StrReverse(Mid(sMessage, 3, 4))))
                LogRoutines.Log("File size - " & lFileSize)
                ' Restarts the running byte count for the new file.
                lBytesReceived = 0
                LogicMain.sTxMessage = "<" & Chr(1) & Chr(1) & ">"
            Case (&H3D)
                ' Kept for the 0x3F branch; under protocol 2 the name is stored but not logged.
                sFileName = Mid(sMessage, 3, Len(sMessage) - 3)
                If (LogicMain.iProtocolVersion = 1) Then
                    LogRoutines.Log("File name - " & sFileName)
                ElseIf (LogicMain.iProtocolVersion = 2) Then
                End If
                ' Clears the content buffer so data of an earlier file is not carried into this
                ' one.
                sTempPath = ""
                iDataLength = 0
                LogicMain.sTxMessage = "=" & Chr(1) & Chr(1) & "?"
            Case (&H3E)
                ' Appends this chunk's payload, and adds the code of the second character to
                ' lBytesReceived as the chunk's length.
                sTempPath = sTempPath & Mid(sMessage, 3, Len(sMessage) - 3)
                lBytesReceived += AscW(Mid(sMessage, 2))
                LogicMain.sTxMessage = ">" & Chr(1) & Chr(1) & "@"
            Case (&H3F)
                'a file is transferred:

                Dim bValidFileName As Boolean

                ' Names of 11 characters or fewer, including an empty name when no 0x3D arrived,
                ' are always replaced by a generated name.
                If Len(sFileName) > 11 Then
                    If LogicMain.iProtocolVersion = 2 Then
                        bValidFileName = True
                        iLoopCounter = 1
                        ' Protocol 2 tests nine two-character slices of sInvalidFileChars, at
                        ' positions 1, 3, ..., 17, with a case-sensitive binary compare, and stops
                        ' at the first slice found in the name.
                        Do While bValidFileName And iLoopCounter <= 17
                            If InStr(1, sFileName, Mid(LogicMain.sInvalidFileChars, iLoopCounter, 2), vbBinaryCompare) Then
                                bValidFileName = False
                                LogRoutines.Log("Invalid character in file name: " + Mid(LogicMain.sInvalidFileChars, iLoopCounter, 2))
                            End If
                            iLoopCounter += 2
                        Loop
                    Else
                        ' Protocol 1 accepts a name only if no character lies outside dot,
                        ' underscore, space, digits and ASCII letters, and the fourth character
                        ' from the end is a dot; "ABCDEFGH.ddd" has its dot at position 9 of 12.
                        If Not sFileName Like "*[!._ 0-9A-Za-z]*" And Mid(sFileName, Len(sFileName) - 3, 1) = "." Then
                            bValidFileName = True
                        Else
                            'make a name manually
                            bValidFileName = False
                        End If
                    End If
                Else
                    bValidFileName = False
                End If

                If Not bValidFileName Then
                    'make a name manually
                    Dim sDateString As String
                    ' Builds yyyyMMdd_HHmmss from the current time for the generated name.
                    sDateString = Format(Now(), "yyyy") & Format(Now(), "MM") & Format(Now(), "dd") & "_" & Format(Now(), "HH") & Format(Now(), "mm") & Format(Now(), "ss")
                    ' Content starting with a lowercase "v" gets the VU_ prefix; anything else
                    ' gets CD_.
                    If (Left(sTempPath, 1) = "v") Then
                        sFileName = "VU_" & sDateString & ".ddd"
                    Else
                        sFileName = "CD_" & sDateString & ".ddd"
                    End If

                End If

                ' Dir returns an empty string when the folder is missing, which triggers
                ' General.MakePath before the write.
                If (Len(Dir(sFilePath, FileAttribute.Directory)) = 0) Then
                    'create anew path if it does not exist
                    General.MakePath(sFilePath)
                End If
                ' Code page 28591 (ISO-8859-1) maps character codes 0 to 255 to the same byte
                ' values, so the collected characters are written back as the received bytes;
                ' WriteAllBytes replaces any existing file of that name.
                IO.File.WriteAllBytes(IO.Path.Combine(sFilePath, sFileName), Text.Encoding.GetEncoding(28591).GetBytes(sTempPath))
                LogicMain.sTxMessage = "?" & Chr(1) & Chr(1) & "A"
                LogicMain.lCommState = 3
            Case (&H64)
                General.iCurrentStatus = 15 '26/08/09 new code (stops Veldelix and CardHost from crashing)
                LogicMain.sTxMessage = "d" & Chr(1) & Chr(1) & "f"
            Case (&H65)
                LogicMain.sTxMessage = "e" & Chr(1) & Chr(1) & "g"
            Case (&H66)
                LogicMain.lRepeatCount = 4
                LogicMain.sTxMessage = "f" & Chr(1) & Chr(1) & "h"
                LogicMain.lCommState = 4
                General.iCurrentStatus = 17

            Case (&H91)

                'Veldelix base is asking if the OBU is present

                If Not General.settings.veldelixBaseRemAuthEnabled And Not General.settings.onlineRemAuthEnabled Then
                    'Remote authentication disabled
                    LogRoutines.Log("Authentication disabled - sending 91 02 01 0D")
                    ' Both remote-authentication settings off: the presence query is answered with
                    ' ackMessage and no card is touched.
                    LogicMain.sTxMessage = ackMessage
                ElseIf CardRoutines.lNumberOfCardReaders < 1 Then
                    'No Card readers
                    LogRoutines.Log("No cards readers found")
                    LogicMain.sTxMessage = ackMessage

                Else

                    Dim dsrcSourceId As String
                    ' Two layouts of the source id: if the first "&" is at position 2, everything
                    ' through it is dropped and the id runs from position 2 to the next "&";
                    ' otherwise the id runs from position 4 up to the first "&".
                    If InStr(sMessage, "&") = 2 Then
                        'sometimes end up with messages like 913 VIA & AAA&... (padding) but we're using multiple readers now, so there is no padding now
                        sMessage = Right(sMessage, Len(sMessage) - InStr(sMessage, "&"))
                        dsrcSourceId = Mid(sMessage, 2, InStr(sMessage, "&") - 2)
                    Else
                        dsrcSourceId = Mid(sMessage, 4, InStr(sMessage, "&") - 4)
                    End If

                    'at this point the idle cards should be detected
                    System.Threading.Thread.Sleep(1)
                    ' Each Right(..., Len - InStr(...)) step drops everything through the next
                    ' "&", so the fields are consumed left to right: location name, location code,
                    ' card type, then the company list. If an "&" is missing, InStr returns 0 and
                    ' Left gets a length of -1, which throws.
                    sMessage = Right(sMessage, Len(sMessage) - InStr(sMessage, "&"))
                    Dim dsrcLocationName As String = Left(sMessage, InStr(sMessage, "&") - 1)
                    sMessage = Right(sMessage, Len(sMessage) - InStr(sMessage, "&"))
                    Dim dsrcLocationCode As String = Trim(Left(sMessage, InStr(sMessage, "&") - 1))
                    sMessage = Right(sMessage, Len(sMessage) - InStr(sMessage, "&"))
                    ' The card type is the remaining text from position 2 to its second-last
                    ' character, trimmed.
                    Dim dsrcCardType As String = Trim(Mid(sMessage, 2, Len(sMessage) - 2))
                    sMessage = Right(sMessage, Len(sMessage) - InStr(sMessage, "&"))

                    Dim companyNames As String()
                    Dim temp As String()

                    ' The remainder is either the literal NO_CARD; or a "|"-separated list whose
                    ' final character is dropped before splitting; General.GetIdleCompanyCards
                    ' turns that list into the candidate values.
                    If sMessage.StartsWith("NO_CARD;") Then
                        companyNames = {"NO_CARD"}
                    Else
                        'a company name is specified
                        temp = sMessage.Substring(0, Len(sMessage) - 1).Trim.Split("|")
                        companyNames = General.GetIdleCompanyCards(temp)
                    End If

                    ' Element 0 is used only for this NO_CARD test; the search below reads
                    ' candidates from index 1 upward.
                    If companyNames(0) = "NO_CARD" Then
                        LogRoutines.Log("No cards found")
                        LogicMain.sTxMessage = ackMessage
                    Else


                        'first check each company is the one we want to connect to
                        'and find the emptiest reader of the right type

                        Dim cardSerial As String = Nothing
                        Dim card_detected As Object
                        Dim loopOverCardSerials As Integer
                        card_detected = False

                        loopOverCardSerials = 1
                        ' Outer loop over candidates, inner loop over readers 1 to
                        ' lNumberOfCardReaders; row 2 of sReadersAndCards is compared with the
                        ' candidate and row 1 is the reader name that is logged. The first match
                        ' sets lReaderPointer and ends both loops, so earlier candidates win.
                        While ((loopOverCardSerials <= UBound(companyNames)) And (Not card_detected))

                            Dim intCardReaderCounter As Integer
                            For intCardReaderCounter = 1 To CardRoutines.lNumberOfCardReaders
                                If (CardRoutines.sReadersAndCards(2, intCardReaderCounter) = companyNames(loopOverCardSerials)) Then
                                    CardRoutines.lReaderPointer = intCardReaderCounter
                                    LogRoutines.Log("Card is in " + CardRoutines.sReadersAndCards(1, CardRoutines.lReaderPointer))
                                    cardSerial = companyNames(loopOverCardSerials)
                                    card_detected = True
                                    Exit For
                                End If
                            Next intCardReaderCounter
                            loopOverCardSerials += 1
                        End While

                        If Not card_detected Then
                            LogRoutines.Log("No suitable cards present")
                            LogicMain.sTxMessage = ackMessage
                        Else

                            LogRoutines.Log("Card Serial = " & cardSerial)

                            'CheckIdleSession start
                            Try

                                ' Checks every smartcardData entry with this serial. A non-Idle
                                ' session older than 600000 ms is reset to Idle; a younger one
                                ' means the card is busy, so the current session is closed, an
                                ' error is posted and the method returns with no reply. Ticks are
                                ' 100 ns, so dividing by 10000 gives milliseconds, and 600000 ms
                                ' is ten minutes.
                                For i = 0 To smartcardData.Length - 1
                                    If smartcardData(i).serial IsNot Nothing AndAlso smartcardData(i).serial.Equals(cardSerial) Then
                                        If Not smartcardData(i).session.Equals("Idle") Then

                                            Dim sessionAge As Double = (DateTime.Now.Ticks - smartcardData(i).timestamp) / 10000
                                            If sessionAge > 600000 Then
                                                smartcardData(i).session = "Idle"
                                            Else
                                                General.CloseSession(currentSession)
                                                HttpRoutines.post("HOST_MULTI_PLEASE_ERROR", currentSession)
                                                Return
                                            End If
                                        End If
                                    End If
                                Next

                            Catch ex As Exception
                                ' An exception in the idle check is only written to the console,
                                ' and the connect still goes ahead.
                                Console.WriteLine("idle check failed")

                            End Try
                            'CheckIdleSession end

                            If LogicMain.bDORAisActive Then
                                iCurrentStatus = 35
                            Else
                                iCurrentStatus = 25
                            End If

                            iTries = 0
                            ' At most two attempts: the first with no delay because iTries is 0,
                            ' the second after 2000 ms.
                            Do 'allow 1 retry if connecting to card fails
                                Threading.Thread.Sleep(iTries * 2000)
                                lngError = CardRoutines.ConnectToCard()
                                iTries += 1
                            Loop While lngError <> 0 And iTries < 2

                            ' Copies the connect result into the shared lngResult, which decides
                            ' the branch below.
                            lngResult = lngError

                            If (lngResult <> 0) Then


                                LogicMain.sTxMessage = ackMessage
                                iCurrentStatus = 23
                            Else

                                ' Binds every entry for this serial to General.currentSession with
                                ' a fresh timestamp and the card handle; the 0x96 and 0x99
                                ' branches later find the card through this session link. Str puts
                                ' a leading space before a non-negative number.
                                For i = 0 To (smartcardData.Length - 1) Step 1

                                    If smartcardData(i).serial IsNot Nothing Then
                                        If smartcardData(i).serial.Equals(cardSerial) Then
                                            smartcardData(i).session = General.currentSession
                                            smartcardData(i).timestamp = DateTime.Now.Ticks
                                            smartcardData(i).handle = Str(CardRoutines.lngCard)
                                            LogRoutines.Log("Associating session " & currentSession & " with " & cardSerial & " handle: " & Str(CardRoutines.lngCard))
                                        End If
                                    End If

                                Next

                                LogRoutines.Log("Good response from card (1)")

                                ' The length byte equals the body's own length: three header
                                ' characters, the length byte, the empty second part, Chr(1) and
                                ' the ATR, so a 10-character ATR gives 15.
                                sMessageData = sBodyData(0) & ChrW(Len(CardRoutines.strATR) + 5) & sBodyData(1) & Chr(1) & CardRoutines.strATR 'card response code (1)

                                checkSum = General.CheckSum(sMessageData)
                                ' Wraps the body with command 0x91, an outer length byte, Chr(1)
                                ' and a checksum over the body; the next step appends a second
                                ' checksum over the whole frame.
                                sSendMessage = ChrW(&H91) & ChrW(Len(CardRoutines.strATR) + 11) & Chr(1) & sMessageData & checkSum

                                LogicMain.sTxMessage = sSendMessage
                                LogicMain.sTxMessage = LogicMain.sTxMessage & General.CheckSum(LogicMain.sTxMessage)
                                ' The local card command chain runs now, before the tail of
                                ' HandleMessage sends this reply.
                                LocalMessages(1)

                            End If
                        End If
                    End If

                End If

            Case (&H96)

                'Veldelix base is exchanging data with the card

                If General.settings.veldelixBaseRemAuthEnabled Or General.settings.onlineRemAuthEnabled Then
                    ' find most recently used card
                    Dim cardSerial As String = Nothing

                    ' Takes the first smartcardData entry bound to currentSession, refreshes its
                    ' timestamp so the 0x91 idle check sees it as active, and restores its handle
                    ' into lngCard. A session with no bound card gets an error post and no reply.
                    For i = 0 To smartcardData.Length - 1

                        If smartcardData(i).session IsNot Nothing Then
                            If smartcardData(i).session.Equals(currentSession) Then
                                cardSerial = smartcardData(i).serial
                                smartcardData(i).timestamp = DateTime.Now.Ticks
                                lngCard = smartcardData(i).handle
                                Exit For
                            End If
                        End If

                    Next

                    If cardSerial = Nothing Then

                        LogRoutines.Log("No card is associated with this session")
                        HttpRoutines.post("HOST_MULTI_PLEASE_ERROR", "")
                        Exit Sub
                    End If

                    LogRoutines.Log("Session matched to card: " + cardSerial)

                    Dim lngCardCounter As Long


                    ' This search starts at reader index 0 and has no Exit For, so when several
                    ' readers match, the last one sets lReaderPointer; with no match,
                    ' lReaderPointer keeps its previous value.
                    For lngCardCounter = 0 To CardRoutines.lNumberOfCardReaders
                        If (CardRoutines.sReadersAndCards(2, lngCardCounter) = cardSerial) Then
                            CardRoutines.lReaderPointer = lngCardCounter
                            LogRoutines.Log("Card is in " + CardRoutines.sReadersAndCards(1, CardRoutines.lReaderPointer))
                        End If
                    Next lngCardCounter

                    ' The APDU is the text after the first 12 characters, minus the last two.
                    sAPDU = Mid(sMessage, 13, Len(sMessage) - 14)

                    ' Assigning the string to a Char keeps its first character, i.e. the third
                    ' character of sMessage; it is echoed in the reply and used to pick the next
                    ' local command.
                    iMessageNumber = Mid(sMessage, 3)
                    LogRoutines.Log("Message no " & Hex(AscW(iMessageNumber)))

                    'Message 0xB2 asks for the full filename of the currently active VU file.
                    'This is stored in a card (G-DRI) so the previous card request message must be executed
                    '(either selection of data file 05 01, or selection of the card via 05 20)

                    Dim sPreviousMessage As String = Nothing

                    If (Len(sAPDU) > 7) Then

                        'Possible message B2 (or 96 0C b0 00 00 09 97 for example)

                        Dim sCommand As String = Nothing
                        Dim dblNextCommandByteVal As Double
                        Dim iCounter As Integer
                        ' Hex does not pad, so bytes 0C B0 00 00 09 97 01 concatenate to
                        ' CB0009971, the string tested next.
                        For iCounter = 1 To 7
                            sNextByte = Mid(sAPDU, iCounter, 1)
                            dblNextCommandByteVal = AscW(sNextByte)
                            sCommand = sCommand & Hex(dblNextCommandByteVal)
                        Next
                        sPreviousMessage = Nothing

                        If StrComp(sCommand, "CB0009971") = 0 Then
                            'message begins 0CB0009971...
                            LogRoutines.Log("Message begins: 0C B0 00 00 09 97 01")
                            ' An eighth byte of 0x8B picks the 05 20 selection; any other value
                            ' picks 05 01.
                            If (AscW(Mid(sAPDU, 8)) <> &H8B) Then
                                LogRoutines.Log("Sending 00 A4 02 0C 02 05 01 as previous message")
                                sPreviousMessage = General.HexToString("00 A4 02 0C 02 05 01")
                            Else
                                LogRoutines.Log("Sending 00 A4 02 0C 02 05 20 as previous message")
                                sPreviousMessage = General.HexToString("00 A4 02 0C 02 05 20")
                            End If
                        End If

                        ' iTries is still zero here, so the pre-command goes out without delay;
                        ' its lngError and sAPDUResponse are overwritten by the main exchange, so
                        ' only that exchange decides the reply.
                        If (sPreviousMessage <> Nothing) Then
                            'send the required pre-message (which gets us a response of 61 xx, which is taken care of
                            'by CardRoutines.lGetCardResponse)
                            Threading.Thread.Sleep(iTries * 2000)
                            lngError = CardRoutines.lGetCardResponse(sPreviousMessage, sAPDUResponse)

                        End If
                    End If


                    iTries = 0
                    ' Up to two attempts 2000 ms apart; for a reader that is not USB, error
                    ' &H80100014 forces iTries to 2 so no retry happens.
                    Do 'allow 1 retry if we get a bad response
                        Threading.Thread.Sleep(iTries * 2000)
                        lngError = CardRoutines.lGetCardResponse(sAPDU, sAPDUResponse)
                        iTries += 1
                        'possible &H80100014 error

                        If Not CardRoutines.ReaderIsUSB(CardRoutines.sReadersAndCards(1, CardRoutines.lReaderPointer)) And lngError = &H80100014 Then
                            iTries = 2 ' exit the loop if we get an error with a serial card

                        End If

                    Loop While lngError <> 0 And iTries < 2

                    If (lngError = 0) Then

                        ' A two-character answer starting 0x61 means more data is waiting; a GET
                        ' RESPONSE (00 C0 00 00 with the second byte as length) fetches it, under
                        ' the same retry rule.
                        If ((Left(sAPDUResponse, 1) = Chr(&H61)) And Len(sAPDUResponse) = 2) Then
                            iTries = 0
                            Do
                                Threading.Thread.Sleep(iTries * 2000)
                                lngError = CardRoutines.lGetCardResponse(Chr(&H0) & ChrW(&HC0) & Chr(&H0) & Chr(&H0) & Mid(sAPDUResponse, 2, 1), sAPDUResponse)

                                ' The registration post happens at most once per setting of
                                ' registerCard, because the flag is cleared right after, and it is
                                ' reached only on a 61 xx answer.
                                If General.registerCard Then
                                    HttpRoutines.post("HOST_REGISTER_CARD", cardSerial & ";" & General.companyName & ";" & General.expiryDate & ";" & General.codePage)
                                    General.registerCard = False


                                End If
                                If lngError <> 0 Then
                                    LogRoutines.Log("no error " & sAPDUResponse)
                                End If

                                iTries += 1
                                If Not CardRoutines.ReaderIsUSB(CardRoutines.sReadersAndCards(1, CardRoutines.lReaderPointer)) And lngError = &H80100014 Then
                                    iTries = 2 : End If 'another possible &H80100014 error
                            Loop While lngError <> 0 And iTries < 2
                        End If
                    End If

                    If lngError = 0 Then
                        LogRoutines.Log("Good response from card (2)")

                        ' Same body layout as the 0x91 reply but with Chr(3) before the card
                        ' answer; a two-character answer gives a length byte of 7.
                        sMessageData = sBodyData(0) & ChrW(Len(sAPDUResponse) + 5) & sBodyData(1) & Chr(3) & sAPDUResponse
                        checkSum = General.CheckSum(sMessageData)
                        ' The third character echoes the request's message number where the 0x91
                        ' reply puts Chr(1).
                        sSendMessage = ChrW(&H96) & ChrW(Len(sAPDUResponse) + 11) & iMessageNumber & sMessageData & checkSum  'ADD A 1 HERE FOR DLG AND 3 FOR CLD

                        LogicMain.sTxMessage = sSendMessage

                        LogicMain.sTxMessage = LogicMain.sTxMessage & General.CheckSum(LogicMain.sTxMessage)

                        ' Continues the local chain after this message number: number 2 runs local
                        ' commands 3, 4 and 5, number 0 runs command 1, and a number whose
                        ' successor is not 1, 3, 4 or 5 runs nothing.
                        LocalMessages(AscW(iMessageNumber) + 1)

                    Else

                        LogRoutines.Log("Bad response from card")


                        ' On failure the reply is only CheckSum of an empty string, and only a USB
                        ' reader is stopped.
                        LogicMain.sTxMessage = ""
                        LogicMain.sTxMessage = LogicMain.sTxMessage & General.CheckSum(LogicMain.sTxMessage)

                        If CardRoutines.ReaderIsUSB(CardRoutines.sReadersAndCards(1, CardRoutines.lReaderPointer)) Then
                            CardRoutines.CardReader_Stop(False)

                        End If
                        If LogicMain.bDORAisActive Then
                            iCurrentStatus = 36
                        Else
                            iCurrentStatus = 26
                        End If

                    End If
                Else
                    LogRoutines.Log("Remote Authentication is Disabled")
                    ' With both settings off the reply is the same empty-checksum frame, and the
                    ' reader is stopped whatever its type.
                    LogicMain.sTxMessage = ""
                    LogicMain.sTxMessage = LogicMain.sTxMessage & General.CheckSum(LogicMain.sTxMessage)
                    CardRoutines.CardReader_Stop(False)
                    If LogicMain.bDORAisActive Then
                        iCurrentStatus = 36
                    Else
                        iCurrentStatus = 26
                    End If

                End If

            Case (&H99)
                'Veldelix base requested to end session and shut down OBU
                If Not General.settings.veldelixBaseRemAuthEnabled And Not General.settings.onlineRemAuthEnabled Then
                    'Remote authentication disabled
                    LogicMain.sTxMessage = ""
                    ' Both settings off: empty-checksum reply and reader stop, with no session
                    ' lookup.
                    LogicMain.sTxMessage = LogicMain.sTxMessage & General.CheckSum(LogicMain.sTxMessage)
                    CardRoutines.CardReader_Stop(False)

                Else

                    Dim cardSerial As String = Nothing

                    ' Same session lookup as 0x96 but without a timestamp refresh; the handle is
                    ' restored into lngCard and the reader selected before the session is closed.
                    For i = 0 To smartcardData.Length - 1

                        If smartcardData(i).session IsNot Nothing Then
                            If smartcardData(i).session.Equals(currentSession) Then
                                cardSerial = smartcardData(i).serial
                                lngCard = smartcardData(i).handle
                                Exit For
                            End If
                        End If

                    Next

                    If cardSerial = Nothing Then
                        LogRoutines.Log("No card is associated with this session")
                        HttpRoutines.post("HOST_MULTI_PLEASE_ERROR", "")
                        Exit Sub
                    End If

                    LogRoutines.Log("Card Serial = " & cardSerial)

                    Dim lngCardCounter As Long


                    For lngCardCounter = 0 To CardRoutines.lNumberOfCardReaders
                        If (CardRoutines.sReadersAndCards(2, lngCardCounter) = cardSerial) Then
                            CardRoutines.lReaderPointer = lngCardCounter
                            LogRoutines.Log("Card is in " + CardRoutines.sReadersAndCards(1, CardRoutines.lReaderPointer))
                        End If
                    Next lngCardCounter

                    LogRoutines.Log("CardHost Exit Request")

                    ' Here the reply is empty with no checksum appended, and General.CloseSession
                    ' ends the session.
                    LogicMain.sTxMessage = ""
                    General.CloseSession(currentSession)

                End If


                ' With bDORAisActive set, the command is flagged unexpected, which skips the tail;
                ' without it, status 27 is set and the tail runs, though MessageOut posts only
                ' when bDORAisActive is set.
                If LogicMain.bDORAisActive = False Then
                    iCurrentStatus = 27
                Else
                    bUnexpectedCommand = True
                End If

            Case Else
                ' Unknown commands are logged and get no reply.
                LogRoutines.Log("Unexpected command - &H" + Hex(AscW(sMessage)))
                bUnexpectedCommand = True

        End Select

        If bUnexpectedCommand = False Then
            ' Frames longer than four characters are stored without their first three characters
            ' and their final one; shorter ones, such as the four-character file acknowledgements,
            ' are stored whole.
            If (Len(LogicMain.sTxMessage) > 4) Then
                General.sLastCardResponse = Mid(LogicMain.sTxMessage, 4, Len(LogicMain.sTxMessage) - 4)
            Else
                General.sLastCardResponse = LogicMain.sTxMessage
            End If

            MessageOut(LogicMain.sTxMessage)

        End If
    End Sub

    ''' <summary>
    ''' Runs one step of a fixed chain of local card commands and recurses to the next step on
    ''' success; counts other than 1, 3, 4 and 5 end the chain. Card answers are fetched but not
    ''' returned, and a failure stops the reader, sets status 36 or 26 depending on bDORAisActive,
    ''' and ends the chain.
    ''' </summary>
    Public Sub LocalMessages(ByVal iMessageCount As Integer)
        Dim lRetVal As Long
        Dim strRequest As String
        Dim strResponse As String = Nothing

        If (iMessageCount <> 1) And (iMessageCount <> 3) And (iMessageCount <> 4) And (iMessageCount <> 5) Then
            Exit Sub

        End If


        strRequest = LocalMessageHelper(iMessageCount)

        LogRoutines.Log("Local Request " & iMessageCount)

        Dim iTries As Integer = 0

        ' Two attempts, 2000 ms apart, as in HandleMessage.
        Do
            Threading.Thread.Sleep(iTries * 2000)
            lRetVal = CardRoutines.lGetCardResponse(strRequest, strResponse)
            iTries += 1
        Loop While lRetVal <> 0 And iTries < 2

        If (lRetVal = 0) Then

            'take care of a 61 xx response
            If ((Left(strResponse, 1) = Chr(&H61)) And Len(strResponse) = 2) Then
                iTries = 0
                Do
                    Threading.Thread.Sleep(iTries * 2000)
                    lRetVal = CardRoutines.lGetCardResponse(Chr(&H0) & ChrW(&HC0) & Chr(&H0) & Chr(&H0) & Mid(strResponse, 2, 1), strResponse)
                    iTries += 1
                Loop While lRetVal <> 0 And iTries < 2
            End If
        End If

        If lRetVal <> 0 Then

            CardRoutines.CardReader_Stop(False)
            If LogicMain.bDORAisActive Then
                iCurrentStatus = 36
            Else
                iCurrentStatus = 26
            End If
            Exit Sub

        End If

        ' The recursion ends once the count leaves 1, 3, 4 and 5; starting from 3 the chain runs
        ' 3, 4, 5, and then 6 stops it.
        LocalMessages(iMessageCount + 1)

    End Sub

    ''' <summary>
    ''' Returns the stored command string for a count. Entries other than 1, 3, 4 and 5 hold
    ''' Nothing, and a count outside 0 to 13 throws IndexOutOfRangeException; LocalMessages requests
    ''' only the four filled entries.
    ''' </summary>
    Public Function LocalMessageHelper(ByVal iMessageCount As Integer) As String
        ' Static, so the 14 slots (0 to 13) and their contents persist across calls.
        Static sLocalMessages(13) As String
        Static bFirstRun As Boolean

        ' bFirstRun starts False and becomes True after the fill, so the command strings are built
        ' only on the first call.
        If Not bFirstRun Then
            sLocalMessages(1) = General.HexToString("00 A4 02 0C 02 00 02")
            sLocalMessages(3) = General.HexToString("00 A4 04 0C 06 FF 54 41 43 48 4F")
            sLocalMessages(4) = General.HexToString("00 A4 02 0C 02 05 01")
            sLocalMessages(5) = General.HexToString("00 B0 00 00 01")
            bFirstRun = True
        End If

        LocalMessageHelper = sLocalMessages(iMessageCount)

    End Function
    ''' <summary>
    ''' Posts the reply as HOST_MULTI_RESPONSE only when bDORAisActive is set, and sends nothing
    ''' otherwise. Frames longer than four characters first lose their three leading characters and
    ''' the final one, the same slice used for General.sLastCardResponse.
    ''' </summary>
    Public Sub MessageOut(ByVal sTxMessage As String)
        If LogicMain.bDORAisActive Then
            If (Len(sTxMessage) > 4) Then
                sTxMessage = Mid(sTxMessage, 4, Len(sTxMessage) - 4)
            End If

            HttpRoutines.post("HOST_MULTI_RESPONSE", sTxMessage)
        End If

    End Sub

End Module
