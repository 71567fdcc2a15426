' Stand-in for FTDI's D2XX driver and its FTD2XX_NET wrapper (not served by NuGet). It lists
' the serial card racks named, one port path a line, in the file that the variable
' FTDI_STANDIN_PORTS points at; the file is read again on each call, so a rack can be added
' while galveTo runs. Without the variable or the file it lists no device.

Public Module D2XX
    Friend Function ListedPorts() As String()
        Dim sFile As String = Environment.GetEnvironmentVariable("FTDI_STANDIN_PORTS")
        If String.IsNullOrEmpty(sFile) OrElse Not IO.File.Exists(sFile) Then Return New String() {}
        Return Array.FindAll(IO.File.ReadAllLines(sFile), Function(l) l.Trim() <> "")
    End Function

    Public Function FT_CreateDeviceInfoList(ByRef lNumDevs As Long) As Integer
        lNumDevs = ListedPorts().Length
        Return 0
    End Function
End Module

Namespace FTD2XX_NET
    Public Class FTDI
        Private sOpenPort As String

        Public Function OpenByIndex(ByVal index As Long) As Integer
            Dim ports As String() = ListedPorts()
            If index >= ports.Length Then Return 2
            sOpenPort = ports(CInt(index)).Trim()
            Return 0
        End Function

        Public Function GetDescription(ByRef description As String) As Integer
            If sOpenPort Is Nothing Then Return 1
            description = "Smart Card Rack"
            Return 0
        End Function

        Public Function GetCOMPort(ByRef comPort As String) As Integer
            If sOpenPort Is Nothing Then Return 1
            comPort = sOpenPort
            Return 0
        End Function

        Public Function Close() As Integer
            sOpenPort = Nothing
            Return 0
        End Function
    End Class
End Namespace
