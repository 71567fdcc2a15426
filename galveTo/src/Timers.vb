' Holds the program's shared System.Timers timers and their Elapsed handlers. createTimers must
' run first, since every field stays Nothing until then; it builds each repeating timer with its
' interval in milliseconds and its handler. Only win8CardPingTmr starts running there, and other
' code turns the rest on through Enabled. Most handlers just call one routine, and System.Timers
' raises Elapsed on thread-pool threads, so these routines can run alongside other code.
Imports System.Timers

Module Timers
    Public pingTmr As Timer
    Public checkCardsTmr As Timer
    Public win8CardPingTmr As Timer
    Public newLogTmr As Timer
    Public serialDetectionTmr As Timer
    Public SCRackRxTmr As Timer
    Public cardUpdateTmr As Timer
    Public pingRackTmr As Timer
    Public unrespPingTmr As Timer
    Public syncTmr As Timer

    Public Sub createTimers()
        ' 6000 ms, so an authentication ping runs every 6 seconds once enabled.
        pingTmr = New Timer(6000)
        AddHandler pingTmr.Elapsed, AddressOf OnTimedEventAuthPing
        pingTmr.AutoReset = True
        pingTmr.Enabled = False

        checkCardsTmr = New Timer(5000)
        AddHandler checkCardsTmr.Elapsed, AddressOf OnTimedEventCardPing
        checkCardsTmr.AutoReset = True
        checkCardsTmr.Enabled = False

        win8CardPingTmr = New Timer(5000)
        AddHandler win8CardPingTmr.Elapsed, AddressOf OnTimedEventWin8Ping
        win8CardPingTmr.AutoReset = True
        ' This is the only timer that starts ticking as soon as createTimers returns.
        win8CardPingTmr.Enabled = True

        newLogTmr = New Timer(60000)
        AddHandler newLogTmr.Elapsed, AddressOf OnTimedEventLogTimer
        newLogTmr.AutoReset = True
        newLogTmr.Enabled = False

        ' At 10 ms this fires very often, which is why its handler switches it off straight away.
        serialDetectionTmr = New Timer(10)
        AddHandler serialDetectionTmr.Elapsed, AddressOf OnTimedEventSerialDetectionTimer
        serialDetectionTmr.AutoReset = True
        serialDetectionTmr.Enabled = False

        SCRackRxTmr = New Timer(5)
        AddHandler SCRackRxTmr.Elapsed, AddressOf OnTimedEventSCRackRxTimer
        SCRackRxTmr.AutoReset = True
        SCRackRxTmr.Enabled = False

        cardUpdateTmr = New Timer(60000)
        AddHandler cardUpdateTmr.Elapsed, AddressOf OnTimedEventCardUpdateTimer
        cardUpdateTmr.AutoReset = True
        cardUpdateTmr.Enabled = False

        pingRackTmr = New Timer(120000)
        AddHandler pingRackTmr.Elapsed, AddressOf OnTimedEventPingRackTimer
        pingRackTmr.AutoReset = True
        pingRackTmr.Enabled = False

        unrespPingTmr = New Timer(120000)
        AddHandler unrespPingTmr.Elapsed, AddressOf OnTimedEventunrespPingTimer
        unrespPingTmr.AutoReset = True
        unrespPingTmr.Enabled = False
    End Sub

    Public Sub OnTimedEventAuthPing(source As Object, e As ElapsedEventArgs)
        PingTimer()
    End Sub

    Public Sub OnTimedEventCardPing(source As Object, e As ElapsedEventArgs)
        cardCheck_Timer()
    End Sub

    Public Sub OnTimedEventWin8Ping(source As Object, e As ElapsedEventArgs)
        win8CardPing_Timer()
    End Sub

    Public Sub OnTimedEventLogTimer(source As Object, e As ElapsedEventArgs)
        checkup_Timer()
    End Sub

    Public Sub OnTimedEventSerialDetectionTimer(source As Object, e As ElapsedEventArgs)

        Try
            ' Because the timer disables itself here, each time other code enables it this handler
            ' runs once instead of every 10 ms.
            serialDetectionTmr.Enabled = False
            Log("Serial Detection Timer")
            ' Static keeps t between calls, so the device scan runs only on the 2001st pass: t
            ' climbs 1 to 2001, the scan runs, and t goes back to 0.
            Static t As Long
            t += 1
            If t > 2000 Then
                t = 0
                CheckForNewSerialDevices()
            End If
            ' Clearing newReader after the start means one set of the flag starts the reader only
            ' once.
            If newReader Then
                CardReader_Start()
                newReader = False
            End If

        Catch
            ' Any exception in the block above falls back to a device scan.
            CheckForNewSerialDevices()
        End Try
    End Sub

    Public Sub OnTimedEventSCRackRxTimer(source As Object, e As ElapsedEventArgs)
        SCRackRx_Timer()
    End Sub

    Public Sub OnTimedEventCardUpdateTimer(source As Object, e As ElapsedEventArgs)
        cardUpdate_Timer()
    End Sub

    Public Sub OnTimedEventPingRackTimer(source As Object, e As ElapsedEventArgs)
        pingCardRack_Timer()
    End Sub

    Public Sub OnTimedEventunrespPingTimer(source As Object, e As ElapsedEventArgs)
        pingUnresp_Timer()
    End Sub

    Public Sub OnTimedEventSyncTimer(source As Object, e As ElapsedEventArgs)
        ' bStartUp is raised only for this one CardReader_Start call, then lowered again.
        bStartUp = True
        CardReader_Start()
        bStartUp = False
        bOutOfSync = False
        Console.WriteLine("[" & DateTime.Now.ToString("HH:mm:ss.fff") & "] hopefully not out of sync")
    End Sub

End Module
