Module LogicMain
    Public bStartUp As Boolean
    ''' <summary>
    ''' True while the message being answered came from the server.
    ''' </summary>
    Public bDORAisActive As Boolean
    Public iProtocolVersion As Integer
    Public sTxMessage As String
    Public lCommState As Long
    Public lRepeatCount As Long
    Public sDeviceMAC As String
    ''' <summary>
    ''' The nine characters a file name may not hold, two characters an entry.
    ''' </summary>
    Public sInvalidFileChars As String = "\ / : * ? "" < > | "
    Public bWin7orLater As Boolean
    Public bWin8orLater As Boolean
    Public bScPnPEnabled As Boolean

    Sub Main()
        General.bStarting = True
        General.settings = General.AppSettings.Load()
        Log("galveTo starting")
        Dim os As OperatingSystem = Environment.OSVersion
        bWin7orLater = os.Platform = PlatformID.Win32NT AndAlso os.Version >= New Version(6, 1)
        bWin8orLater = os.Platform = PlatformID.Win32NT AndAlso os.Version >= New Version(6, 2)
        bScPnPEnabled = bWin7orLater
        createTimers()
        GetComPorts()
        DefineComPorts()
        General.bStarting = False

        bStartUp = True
        CardReader_Start()
        bStartUp = False
        pingTmr.Enabled = True
        newLogTmr.Enabled = True
        pingRackTmr.Enabled = True
        unrespPingTmr.Enabled = True
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Updates the reader whose card has come or gone, then re-arms the serial detection timer.
    ''' </summary>
    Public Sub cardCheck_Timer()
        CheckCards()
        If sCardReaderToUpdate IsNot Nothing Then UpdateCardReader(sCardReaderToUpdate)
        serialDetectionTmr.Enabled = True
    End Sub

    ''' <summary>
    ''' Keeps each card that a session holds from Windows 8's idle reset.
    ''' </summary>
    Public Sub win8CardPing_Timer()
        For Each card In General.smartcardData
            If card.session IsNot Nothing AndAlso card.session <> "Idle" AndAlso Len(card.handle) > 0 Then
                SCardBeginTransaction(CLng(card.handle))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Starts a new log file when the day has changed.
    ''' </summary>
    Public Sub checkup_Timer()
        If DateTime.Today <> LogRoutines.dLogDate Then LogRoutines.NewLogFile()
    End Sub
End Module
