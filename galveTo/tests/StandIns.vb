' Test helper: starts the server stand-in once, writes the PC/SC stand-in's readers and cards,
' and gives galveTo fresh state and settings for each test.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module StandIns
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "galveTo-tests-" & Process.GetCurrentProcess().Id)
    Public ReadOnly PostsFile As String = IO.Path.Combine(Folder, "posts.txt")
    Public ReadOnly PcscLog As String = IO.Path.Combine(Folder, "pcsc.log")
    Public ReadOnly RackPort As String = IO.Path.Combine(Folder, "rack0")
    Private server As Process
    Private ReadOnly racks As New Dictionary(Of String, Process)
    Private serverAddress As String

    Public Function StubsFolder() As String
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(sFolder, "stubs", "server.py"))
            sFolder = IO.Path.GetDirectoryName(sFolder.TrimEnd("/"c))
        Loop
        Return IO.Path.Combine(sFolder, "stubs")
    End Function

    ''' <summary>
    ''' Fresh state for a test: readers as "name = card file" lines, no posts, timers made and
    ''' stopped.
    ''' </summary>
    Public Sub Prepare(ParamArray readers() As String)
        If server Is Nothing Then StartServer()
        IO.File.WriteAllText(PostsFile, "")
        IO.File.WriteAllText(PcscLog, "")
        StandIns.Readers(readers)
        Environment.SetEnvironmentVariable("PCSC_STANDIN_READERS", IO.Path.Combine(Folder, "readers.txt"))
        Environment.SetEnvironmentVariable("PCSC_STANDIN_LOG", PcscLog)
        General.settings = New General.AppSettings With {.serverAddress = serverAddress, .veldelixBaseRemAuthEnabled = True,
            .onlineRemAuthEnabled = True, .logFolder = IO.Path.Combine(Folder, "logs"), .receivedFilesFolder = IO.Path.Combine(Folder, "received")}
        LogRoutines.sLogFile = Nothing
        If IO.Directory.Exists(General.settings.logFolder) Then IO.Directory.Delete(General.settings.logFolder, True)
        If IO.Directory.Exists(General.settings.receivedFilesFolder) Then IO.Directory.Delete(General.settings.receivedFilesFolder, True)
        General.smartcardData = {}
        General.currentSessions.Clear()
        General.currentSession = Nothing
        CardRoutines.cardCounter = -1
        Environment.SetEnvironmentVariable("FTDI_STANDIN_PORTS", Nothing)
        SerialCardComms.SCRackComm.ForEach(Sub(port) port.Close())
        SerialCardComms.SCRackComm.Clear()
        SerialCardComms.oldDevs = 0
        General.oldNoPorts = 0
        SerialCardComms.lNumOfPorts = 0
        ReDim SerialCardComms.SerialComPorts(0)
        SerialCardComms.unresponsiveReaders.Clear()
        SerialCardComms.bOutOfSync = False
        If pingTmr IsNot Nothing Then StopTimers()
        Timers.createTimers()
        StopTimers()
    End Sub

    ''' <summary>
    ''' The PC/SC stand-in's readers, "name = card file" a line; it reads them on each call.
    ''' </summary>
    Public Sub Readers(ParamArray lines() As String)
        IO.File.WriteAllLines(IO.Path.Combine(Folder, "readers.txt"), lines)
    End Sub

    ''' <summary>
    ''' Boards of the rack on RackPort as "address = card file" lines; the FTDI stand-in lists
    ''' the given ports.
    ''' </summary>
    Public Sub Rack(ByVal boards() As String, ParamArray ports() As String)
        If ports.Length = 0 Then ports = {RackPort}
        For Each sPort In ports
            IO.File.WriteAllLines(sPort & ".txt", If(sPort = RackPort, boards, {}))
            If Not racks.ContainsKey(sPort) Then
                racks(sPort) = Background(IO.Path.Combine(StubsFolder(), "native", "rack"), sPort & " " & sPort & ".txt")
                Do Until IO.File.Exists(sPort)
                    Threading.Thread.Sleep(50)
                Loop
            End If
        Next
        IO.File.WriteAllLines(IO.Path.Combine(Folder, "ports.txt"), ports)
        Environment.SetEnvironmentVariable("FTDI_STANDIN_PORTS", IO.Path.Combine(Folder, "ports.txt"))
    End Sub

    ''' <summary>
    ''' A rack with these boards, found and opened as Main does.
    ''' </summary>
    Public Sub OpenRack(ParamArray boards() As String)
        Rack(boards)
        SerialCardComms.GetComPorts()
        SerialCardComms.DefineComPorts()
        ' Replies left on the pseudo-terminal by an earlier test are dropped.
        SerialCardComms.SCRackComm(0).DiscardInBuffer()
        General.sReceivedString = ""
        SerialCardComms.bSerialStatusByte = 0
    End Sub

    ''' <summary>
    ''' The log of this test's run.
    ''' </summary>
    Public Function LogText() As String
        Return IO.File.ReadAllText(LogRoutines.sLogFile)
    End Function

    Public Sub StopTimers()
        For Each tmr In {pingTmr, checkCardsTmr, win8CardPingTmr, newLogTmr, serialDetectionTmr, SCRackRxTmr, cardUpdateTmr, pingRackTmr, unrespPingTmr}
            tmr.Enabled = False
        Next
    End Sub

    ''' <summary>
    ''' Writes a card file: "atr ..." and "prefix = answer" lines.
    ''' </summary>
    Public Function Card(ByVal sName As String, ParamArray lines() As String) As String
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllLines(IO.Path.Combine(Folder, sName), lines)
        Return sName
    End Function

    Public Function CompanyCard(ByVal sName As String, ByVal sSerialStart As String, ByVal sSerialEnd As String, ParamArray more() As String) As String
        Dim lines As New List(Of String) From {"atr 3B 95 13 81 01 80 73 FF 01 00 0B", "00 B0 00 00 08 = " & sSerialStart & " 90 00", "00 B0 00 01 08 = " & sSerialEnd & " 90 00", "= 90 00"}
        lines.AddRange(more)
        Return Card(sName, lines.ToArray())
    End Function

    ''' <summary>
    ''' The card of the rack tests, serial C1C2C3C4C5C6C7C8D1D2D3D4D5D6D7D8.
    ''' </summary>
    Public Function RackCard() As String
        Return CompanyCard("c.card", "C1 C2 C3 C4 C5 C6 C7 C8", "D1 D2 D3 D4 D5 D6 D7 D8")
    End Function

    ''' <summary>
    ''' Starts the card readers as Main does, then stops the timers that starts.
    ''' </summary>
    Public Sub StartReaders()
        LogicMain.bStartUp = True
        CardRoutines.CardReader_Start()
        LogicMain.bStartUp = False
        StopTimers()
    End Sub

    ''' <summary>
    ''' The server stand-in's posts: command, session and data, tab-separated.
    ''' </summary>
    Public Function Posts() As String()
        Return Array.FindAll(IO.File.ReadAllLines(PostsFile), Function(l) Not l.StartsWith("HOST_PING"))
    End Function

    ''' <summary>
    ''' A post as the server stand-in records it, its data's non-printing bytes as \xNN.
    ''' </summary>
    Public Function Post(ByVal sCommand As String, ByVal sSession As String, ByVal sData As String) As String
        Dim sShown As String = ""
        For Each c In sData
            sShown &= If(AscW(c) >= 32 AndAlso AscW(c) < 127 AndAlso c <> "\"c, c, "\x" & Hex(AscW(c)).PadLeft(2, "0"c))
        Next
        Return sCommand & vbTab & sSession & vbTab & sShown
    End Function

    ''' <summary>
    ''' A server message: its command, its length, the body and a checksum.
    ''' </summary>
    Public Function Message(ByVal iCommand As Integer, ByVal sBody As String) As String
        Dim s As String = ChrW(iCommand) & ChrW(Len(sBody) + 3) & sBody
        Return s & General.CheckSum(s)
    End Function

    ''' <summary>
    ''' 0x91: take one of these cards (serials separated by "|") for the session.
    ''' </summary>
    Public Function TakeCard(ByVal sSerials As String) As String
        Return Message(&H91, Chr(1) & "SRC1&DEPOT&0001&C&" & sSerials)
    End Function

    ''' <summary>
    ''' Queues a server message for a session and lets galveTo fetch it, as its ping timer does.
    ''' </summary>
    Public Sub Answer(ByVal sSession As String, ByVal sMessage As String)
        Queue(sSession, General.StringToHex(sMessage))
        HttpRoutines.PingTimer()
        StopTimers()
    End Sub

    Public Sub Queue(ByVal sSession As String, ByVal sMessageHex As String)
        Using client As New Net.WebClient()
            client.UploadString(serverAddress & "queue", "session=" & sSession & "&message=" & sMessageHex)
        End Using
    End Sub

    Private Sub StartServer()
        IO.Directory.CreateDirectory(Folder)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim iPort As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        serverAddress = "http://127.0.0.1:" & iPort & "/"
        server = Background("python3", IO.Path.Combine(StubsFolder(), "server.py") & " " & iPort & " " & PostsFile)
        For i = 1 To 50
            Try
                Using client As New Net.Sockets.TcpClient("127.0.0.1", iPort)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Starts a stand-in that ends with the tests; its output is read and dropped.
    ''' </summary>
    Private Function Background(ByVal sProgram As String, ByVal sArguments As String) As Process
        Dim child As Process = Process.Start(New ProcessStartInfo(sProgram, sArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        child.BeginOutputReadLine()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() child.Kill()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() child.Kill()
        Return child
    End Function
End Module
