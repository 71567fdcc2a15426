' Test helper: starts the server stand-in once, writes the PC/SC stand-in's readers and cards,
' and gives galveTo fresh state and settings for each test.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module StandIns
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "galveTo-tests-" & Process.GetCurrentProcess().Id)
    Public ReadOnly PostsFile As String = IO.Path.Combine(Folder, "posts.txt")
    Public ReadOnly PcscLog As String = IO.Path.Combine(Folder, "pcsc.log")
    Private server As Process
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
        IO.File.WriteAllLines(IO.Path.Combine(Folder, "readers.txt"), readers)
        Environment.SetEnvironmentVariable("PCSC_STANDIN_READERS", IO.Path.Combine(Folder, "readers.txt"))
        Environment.SetEnvironmentVariable("PCSC_STANDIN_LOG", PcscLog)
        General.settings = New General.AppSettings With {.serverAddress = serverAddress, .veldelixBaseRemAuthEnabled = True,
            .onlineRemAuthEnabled = True, .logFolder = IO.Path.Combine(Folder, "logs"), .receivedFilesFolder = IO.Path.Combine(Folder, "received")}
        LogRoutines.sLogFile = Nothing
        General.smartcardData = {}
        General.currentSessions.Clear()
        General.currentSession = Nothing
        CardRoutines.cardCounter = -1
        SerialCardComms.unresponsiveReaders.Clear()
        Timers.createTimers()
        StopTimers()
    End Sub

    Public Sub StopTimers()
        For Each tmr In {pingTmr, checkCardsTmr, win8CardPingTmr, newLogTmr, serialDetectionTmr, cardUpdateTmr, pingRackTmr, unrespPingTmr}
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
    ''' The server stand-in's posts: command, session and data, tab-separated.
    ''' </summary>
    Public Function Posts() As String()
        Return Array.FindAll(IO.File.ReadAllLines(PostsFile), Function(l) Not l.StartsWith("HOST_PING"))
    End Function

    Public Sub Queue(ByVal sSession As String, ByVal sMessageHex As String)
        Using client As New Net.WebClient()
            client.UploadString(serverAddress & "queue", "session=" & sSession & "&message=" & sMessageHex)
        End Using
    End Sub

    Private Sub StartServer()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim iPort As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        serverAddress = "http://127.0.0.1:" & iPort & "/"
        server = Process.Start(New ProcessStartInfo("python3", IO.Path.Combine(StubsFolder(), "server.py") & " " & iPort & " " & PostsFile) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() server.Kill()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() server.Kill()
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
End Module
