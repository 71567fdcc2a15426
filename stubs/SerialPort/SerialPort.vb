' Stand-in for the DataReceived event of System.IO.Ports.SerialPort, which Mono declares but never
' raises. galveTo.vbproj compiles this file only where the build is not on Windows, so that
' DefineComPorts' New SerialPort makes this class there; Windows builds keep the framework's class.
' While the port is open, a background watcher raises the inherited DataReceived whenever bytes are
' waiting, through Mono's non-public OnDataReceived, as the framework does on Windows.
Public Class SerialPort
    Inherits System.IO.Ports.SerialPort

    Private Shared ReadOnly onDataReceivedMethod As Reflection.MethodInfo = GetType(System.IO.Ports.SerialPort).GetMethod("OnDataReceived",
        Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {GetType(System.IO.Ports.SerialDataReceivedEventArgs)}, Nothing)
    Private Shared ReadOnly charsReceived As Object = Activator.CreateInstance(GetType(System.IO.Ports.SerialDataReceivedEventArgs),
        Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {System.IO.Ports.SerialData.Chars}, Nothing)

    Public Sub New()
        Dim watcher As New Threading.Thread(AddressOf Watch) With {.IsBackground = True}
        watcher.Start()
    End Sub

    ''' <summary>
    ''' Runs for the object's life, since a closed port may be opened again; the handlers run on
    ''' this thread, one event at a time.
    ''' </summary>
    Private Sub Watch()
        Do
            Try
                If IsOpen AndAlso BytesToRead > 0 Then onDataReceivedMethod.Invoke(Me, {charsReceived})
            Catch ex As Exception
                ' The port was closed between the check and the read; the next pass sees it closed.
            End Try
            Threading.Thread.Sleep(5)
        Loop
    End Sub
End Class
