Module LogRoutines
    Public sLogFile As String
    Public dLogDate As Date
    Private ReadOnly logLock As New Object

    ''' <summary>
    ''' Starts the log file of the day in the settings' log folder.
    ''' </summary>
    Public Sub NewLogFile()
        dLogDate = DateTime.Today
        General.MakePath(General.settings.logFolder)
        sLogFile = IO.Path.Combine(General.settings.logFolder, "galveTo_" & dLogDate.ToString("yyyyMMdd") & ".log")
    End Sub

    ''' <summary>
    ''' Appends a time-stamped line to the current log file and shows it on the console.
    ''' </summary>
    Public Sub Log(ByVal sText As String)
        Dim sLine As String = "[" & DateTime.Now.ToString("HH:mm:ss.fff") & "] " & sText
        SyncLock logLock
            If sLogFile Is Nothing Then NewLogFile()
            Console.WriteLine(sLine)
            IO.File.AppendAllText(sLogFile, sLine & Environment.NewLine)
        End SyncLock
    End Sub
End Module
