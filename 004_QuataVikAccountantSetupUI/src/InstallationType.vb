''' <summary>
''' Integer-backed setup scope: Client 0, Server 1, Full 2, None 3.
''' </summary>
Public Enum InstallationType As Integer
    Client
    Server
    Full
    None
End Enum
