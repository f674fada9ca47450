' Stand-in for the PACNET SDK's error handling: the last error of the calls below, by name.

Public Enum ErrCode As UInteger
    NoError = 0
    InvalidPortName = &H10
    PortNotOpen = &H11
    InvalidAddress = &H20
    InvalidChannel = &H21
    FrequencyOutOfRange = &H30
    DutyOutOfRange = &H31
    PulseCountOutOfRange = &H32
    ModeOutOfRange = &H33
    StartMaskOutOfRange = &H34
End Enum

Public NotInheritable Class ErrHandling

    Friend Shared LastError As ErrCode = ErrCode.NoError

    Public Shared Function GetLastError() As UInteger
        Return LastError
    End Function

    ' Sets the last error and gives the result of a failed call.
    Friend Shared Function Fail(ByVal code As ErrCode) As Boolean
        LastError = code
        Return False
    End Function

End Class
