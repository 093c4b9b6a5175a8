' Stand-in for the FSUIPC client library and for the flight simulator behind it: the simulator is
' the 64 KB offset area held in this process, which keeps what the program writes and answers the
' PC clock at the clock offsets.
Public NotInheritable Class FSUIPCConnection

    Private Shared ReadOnly simulator(&HFFFF) As Byte
    Private Shared ReadOnly groups As New Dictionary(Of String, List(Of IExchangedOffset))
    Private Shared isOpen As Boolean

    Public Shared ReadOnly Property PayloadServices As New PayloadServices

    ''' <summary>
    ''' The stand-in simulator is always there, so opening always connects.
    ''' </summary>
    Public Shared Sub Open()
        isOpen = True
    End Sub

    Public Shared Sub Close()
        isOpen = False
    End Sub

    ''' <summary>
    ''' Writes each offset of the group whose bytes changed since the last exchange, and reads
    ''' every other one.
    ''' </summary>
    Public Shared Sub Process(group As String)
        SyncLock simulator
            CheckOpen()
            Dim utc As DateTime = DateTime.UtcNow
            Dim local As DateTime = utc.ToLocalTime()
            simulator(&H238) = local.Hour
            simulator(&H239) = local.Minute
            simulator(&H23A) = utc.Second
            simulator(&H23B) = utc.Hour
            simulator(&H23C) = utc.Minute
            BitConverter.GetBytes(CShort(utc.DayOfYear)).CopyTo(simulator, &H23E)
            BitConverter.GetBytes(CShort(utc.Year)).CopyTo(simulator, &H240)
            simulator(&H245) = local.Day
            If groups.ContainsKey(group) Then
                For Each groupOffset As IExchangedOffset In groups(group)
                    groupOffset.Exchange(simulator)
                Next
            End If
        End SyncLock
    End Sub

    Friend Shared Sub CheckOpen()
        If Not isOpen Then Throw New FSUIPCException("FSUIPC is not open")
    End Sub

    Friend Shared Sub Add(group As String, groupOffset As IExchangedOffset)
        SyncLock simulator
            If Not groups.ContainsKey(group) Then groups(group) = New List(Of IExchangedOffset)
            groups(group).Add(groupOffset)
        End SyncLock
    End Sub

End Class

Friend Interface IExchangedOffset
    Sub Exchange(simulator As Byte())
End Interface
