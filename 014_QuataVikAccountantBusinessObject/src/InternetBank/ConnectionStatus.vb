' Three connection states with implicit values: LoggedOff 0, LoggedIn 1, Disconnected 2.
Namespace InternetBank
    Public Enum ConnectionStatus
        LoggedOff
        LoggedIn
        Disconnected
    End Enum
End Namespace
