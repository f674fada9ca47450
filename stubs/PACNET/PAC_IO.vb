' Stand-in for the PACNET SDK's slot numbering: a remote module's DCON address as a slot value.

Public NotInheritable Class PAC_IO

    Friend Const RemoteBase As Integer = &H1000

    Public Shared Function PAC_REMOTE_IO(ByVal address As Integer) As Integer
        Return RemoteBase + address
    End Function

End Class
