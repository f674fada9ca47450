' Stand-in for the PACNET SDK's PWM calls: they set and read the module stand-ins of
' RemoteModule.vb. Each fails with False and a last error when the port is not open, the slot is
' no address 0 to 255, the channel is not 0 to 7 or a value is out of range.

Public NotInheritable Class PWM

    Public Shared Function SetPWMFrequency(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal ch As Short, ByVal freq As UInteger) As Boolean
        Return RemoteModule.Run(hPort, slot, ch, "SetPWMFrequency", freq, freq > 0, ErrCode.FrequencyOutOfRange,
                                Sub(c) c.Frequency = freq) IsNot Nothing
    End Function

    Public Shared Function SetPWMDuty(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal ch As Short, ByVal duty As Single) As Boolean
        Return RemoteModule.Run(hPort, slot, ch, "SetPWMDuty", duty, duty >= 0 AndAlso duty <= 100, ErrCode.DutyOutOfRange,
                                Sub(c) c.Duty = duty) IsNot Nothing
    End Function

    Public Shared Function SetPWMPulseCount(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal ch As Short, ByVal count As Integer) As Boolean
        Return RemoteModule.Run(hPort, slot, ch, "SetPWMPulseCount", count, count >= 0, ErrCode.PulseCountOutOfRange,
                                Sub(c) c.PulseCount = count) IsNot Nothing
    End Function

    Public Shared Function SetPWMMode(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal ch As Short, ByVal mode As Short) As Boolean
        Return RemoteModule.Run(hPort, slot, ch, "SetPWMMode", mode, mode = 0 OrElse mode = 1, ErrCode.ModeOutOfRange,
                                Sub(c) c.Mode = mode) IsNot Nothing
    End Function

    Public Shared Function GetPWMFrequency(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal ch As Short, ByRef freq As UInteger) As Boolean
        Dim c = RemoteModule.Run(hPort, slot, ch, "GetPWMFrequency")
        If c IsNot Nothing Then freq = c.Frequency
        Return c IsNot Nothing
    End Function

    Public Shared Function GetPWMDuty(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal ch As Short, ByRef duty As Single) As Boolean
        Dim c = RemoteModule.Run(hPort, slot, ch, "GetPWMDuty")
        If c IsNot Nothing Then duty = c.Duty
        Return c IsNot Nothing
    End Function

    Public Shared Function GetPWMPulseCount(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal ch As Short, ByRef count As Integer) As Boolean
        Dim c = RemoteModule.Run(hPort, slot, ch, "GetPWMPulseCount")
        If c IsNot Nothing Then count = c.PulseCount
        Return c IsNot Nothing
    End Function

    Public Shared Function GetPWMMode(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal ch As Short, ByRef mode As Integer) As Boolean
        Dim c = RemoteModule.Run(hPort, slot, ch, "GetPWMMode")
        If c IsNot Nothing Then mode = c.Mode
        Return c IsNot Nothing
    End Function

    ' Bit i of mask starts channel i, a clear bit stops it. A channel that is on keeps running.
    Public Shared Function SetPWMStart(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal mask As Short) As Boolean
        Dim m As RemoteModule = RemoteModule.Find(hPort, slot)
        If m Is Nothing Then Return False
        If mask < 0 OrElse mask > 255 Then
            m.Log("SetPWMStart", "mask " & mask, ErrHandling.Fail(ErrCode.StartMaskOutOfRange), "")
            Return False
        End If
        For i As Integer = 0 To 7
            Dim c As RemoteModule.Channel = m.Channels(i)
            If (mask >> i And 1) = 0 Then
                c.Started = False
            ElseIf Not c.IsOn() Then
                c.Started = True
                c.StartedAt = RemoteModule.Clock.Elapsed.TotalSeconds
            End If
        Next
        m.Log("SetPWMStart", "mask " & mask, True, "")
        Return True
    End Function

    ' Fills one byte per channel, 1 for on: the outputs, and the DI inputs that the environment
    ' variable PACNET_STUB_DI wires (0 to 255, bit i for DI i; unset: all off).
    Public Shared Function GetPWMDIOStatus(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal statusPWM As Byte(), ByVal statusDI As Byte()) As Boolean
        Dim m As RemoteModule = RemoteModule.Find(hPort, slot)
        If m Is Nothing Then Return False
        Dim di As Integer = 0
        Integer.TryParse(Environment.GetEnvironmentVariable("PACNET_STUB_DI"), di)
        For i As Integer = 0 To 7
            statusPWM(i) = If(m.Channels(i).IsOn(), 1, 0)
            statusDI(i) = CByte(di >> i And 1)
        Next
        m.Log("GetPWMDIOStatus", "", True, "PWM " & String.Join(",", statusPWM) & " DI " & String.Join(",", statusDI))
        Return True
    End Function

    Public Shared Function SavePWMConfig(ByVal hPort As IntPtr, ByVal slot As Integer) As Boolean
        Dim m As RemoteModule = RemoteModule.Find(hPort, slot)
        If m Is Nothing Then Return False
        m.Saved = Array.ConvertAll(m.Channels, Function(c) c.Copy())
        m.Log("SavePWMConfig", "", True, "saved " & String.Join("; ", m.Saved.Select(Function(c, i) i & ": " & c.ToString())))
        Return True
    End Function

End Class
