' Stand-in for the remote I/O module (a device): each DCON address 0 to 255 on each port holds
' one, with eight PWM outputs and eight DI inputs, kept in memory as long as the process runs.
' Every call that reaches a module prints one line on standard error.

Friend NotInheritable Class RemoteModule

    Friend Class Channel
        Friend Frequency As UInteger = 1000
        Friend Duty As Single = 50
        Friend PulseCount As Integer = 10000
        ' 0 is burst count, 1 is continuous.
        Friend Mode As Integer = 0
        Friend Started As Boolean = False
        Friend StartedAt As Double

        ' A started channel in burst-count mode stops once its pulses at its frequency have gone by.
        Friend Function IsOn() As Boolean
            Return Started AndAlso (Mode = 1 OrElse Clock.Elapsed.TotalSeconds - StartedAt < PulseCount / Frequency)
        End Function

        Friend Function Copy() As Channel
            Return DirectCast(MemberwiseClone(), Channel)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0} Hz, duty {1} %, count {2}, mode {3}", Frequency, Duty, PulseCount, Mode)
        End Function
    End Class

    Friend Shared ReadOnly Clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
    Private Shared ReadOnly modules As New Dictionary(Of String, RemoteModule)

    Private port As Integer
    Private address As Integer
    Friend ReadOnly Channels As Channel() = {New Channel, New Channel, New Channel, New Channel,
                                             New Channel, New Channel, New Channel, New Channel}
    Friend Saved As Channel()

    ' The module at slot on the port of hPort, or Nothing with the last error set.
    Friend Shared Function Find(ByVal hPort As IntPtr, ByVal slot As Integer) As RemoteModule
        Dim port As Integer = UART.PortOf(hPort)
        Dim address As Integer = slot - PAC_IO.RemoteBase
        If port < 0 Then Return Nothing
        If address < 0 OrElse address > 255 Then
            ErrHandling.Fail(ErrCode.InvalidAddress)
            Return Nothing
        End If
        Dim key As String = port & ":" & address
        If Not modules.ContainsKey(key) Then modules(key) = New RemoteModule With {.port = port, .address = address}
        Return modules(key)
    End Function

    ' Runs call name on channel ch of the module at slot and prints it. When valid is False, or
    ' ch is no channel, the call fails with err and the module stays as it was; else work runs.
    ' Gives the channel, or Nothing when the call failed.
    Friend Shared Function Run(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal ch As Integer, ByVal name As String,
                               Optional ByVal value As Object = Nothing, Optional ByVal valid As Boolean = True,
                               Optional ByVal err As ErrCode = ErrCode.NoError,
                               Optional ByVal work As Action(Of Channel) = Nothing) As Channel
        Dim m As RemoteModule = Find(hPort, slot)
        If m Is Nothing Then Return Nothing
        If ch < 0 OrElse ch > 7 Then
            valid = False
            err = ErrCode.InvalidChannel
        End If
        Dim values As String = "channel " & ch & If(value Is Nothing, "", ", " & value.ToString())
        If Not valid Then
            m.Log(name, values, ErrHandling.Fail(err), "")
            Return Nothing
        End If
        If work IsNot Nothing Then work(m.Channels(ch))
        m.Log(name, values, True, "channel now " & m.Channels(ch).ToString())
        Return m.Channels(ch)
    End Function

    Friend Sub Log(ByVal name As String, ByVal values As String, ByVal ok As Boolean, ByVal state As String)
        Console.Error.WriteLine("PACNET stub: COM{0} address {1} {2}({3}) -> {4} {5}", port, address, name, values,
                                If(ok, "OK", CType(ErrHandling.LastError, ErrCode).ToString()), state)
    End Sub

End Class
