Module HttpRoutines
    Public lastPingTime As Date

    ''' <summary>
    ''' Posts an event to the server named in the settings: the command is the last part of the
    ''' address, the current session and the data (as hex) are the form's fields. Returns the reply,
    ''' or "" when the server cannot be reached.
    ''' </summary>
    Public Function post(ByVal command As String, ByVal data As String) As String
        Try
            Using client As New Net.WebClient()
                client.Headers(Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                Return client.UploadString(General.settings.serverAddress & command, "session=" & Uri.EscapeDataString(If(General.currentSession, "")) & "&data=" & General.StringToHex(data))
            End Using
        Catch ex As Exception
            Log("post " & command & " failed: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Asks the server for the messages waiting for sessions, a line each: the session, a space,
    ''' the message as hex. Each is answered under its session; pingTmr stays on while sessions
    ''' are open.
    ''' </summary>
    Public Sub PingTimer()
        Dim sReply As String = post("HOST_PING", "")
        lastPingTime = DateTime.Now
        For Each sLine In Split(sReply, vbLf)
            If InStr(sLine, " ") > 1 Then
                General.currentSession = Left(sLine, InStr(sLine, " ") - 1)
                If Not General.currentSessions.Contains(General.currentSession) Then General.currentSessions.Add(General.currentSession)
                LogicMain.bDORAisActive = True
                MessageRoutines.HandleMessage(General.HexToString(Mid(sLine, InStr(sLine, " ") + 1).Trim()))
                LogicMain.bDORAisActive = False
            End If
        Next
        If General.currentSessions.Count > 0 Then Timers.pingTmr.Enabled = True
    End Sub
End Module
