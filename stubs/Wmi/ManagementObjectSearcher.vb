' Stand-in for WMI (System.Management), whose searcher Mono does not implement. A query's
' result counts the smart-card readers that the PC/SC stand-in (libwinscard.so) lists.

Namespace System.Management
    Public Class ManagementObjectSearcher
        Private Declare Function SCardListReadersA Lib "winscard.dll" (ByVal hContext As Integer, ByVal mszGroups As String, ByVal mszReaders As String, ByRef pcchReaders As Integer) As Integer

        Public Sub New(ByVal scope As String, ByVal queryString As String)
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim length As Integer
            SCardListReadersA(0, "", "", length)
            Dim readers As New String(vbNullChar, length)
            If SCardListReadersA(0, "", readers, length) <> 0 Then readers = ""
            Return New ManagementObjectCollection(Array.FindAll(readers.Split(vbNullChar), Function(r) r <> "").Length)
        End Function
    End Class

    Public Class ManagementObjectCollection
        Public ReadOnly Property Count As Integer

        Public Sub New(ByVal iCount As Integer)
            Count = iCount
        End Sub
    End Class
End Namespace
