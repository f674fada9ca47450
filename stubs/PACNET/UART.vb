' Stand-in for the PACNET SDK's serial port calls: no real port is opened. A handle stands for
' the port number that the module stand-ins of RemoteModule.vb are found on.

Public NotInheritable Class UART

    Private Shared ReadOnly openPorts As New Dictionary(Of IntPtr, Integer)
    Private Shared lastHandle As Integer = 0

    ' Takes "COM<port>:,<baud>", for example "COM5:,9600".
    Public Shared Function Open(ByVal port As String) As IntPtr
        Dim m = Text.RegularExpressions.Regex.Match(port, "^COM(\d+):,(\d+)$")
        Dim number As Integer, baud As Integer
        If Not m.Success OrElse Not Integer.TryParse(m.Groups(1).Value, number) OrElse number = 0 _
            OrElse Not Integer.TryParse(m.Groups(2).Value, baud) Then
            ErrHandling.Fail(ErrCode.InvalidPortName)
            Return New IntPtr(-1)
        End If
        lastHandle += 1
        openPorts(New IntPtr(lastHandle)) = number
        Return New IntPtr(lastHandle)
    End Function

    Public Shared Function Close(ByVal hPort As IntPtr) As Boolean
        If Not openPorts.Remove(hPort) Then Return ErrHandling.Fail(ErrCode.PortNotOpen)
        Return True
    End Function

    ' The port number of an open handle, or -1 with the last error set.
    Friend Shared Function PortOf(ByVal hPort As IntPtr) As Integer
        Dim number As Integer
        If openPorts.TryGetValue(hPort, number) Then Return number
        ErrHandling.Fail(ErrCode.PortNotOpen)
        Return -1
    End Function

End Class
