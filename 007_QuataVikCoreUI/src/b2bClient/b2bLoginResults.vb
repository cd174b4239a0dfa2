''' <summary>
''' What b2bClient.Authenticate answers: 1 signed in, 0 a one-time key is asked for, -1 refused.
''' </summary>
Public Enum MethodResult As Integer
    Failed = -1
    Challenged = 0
    Success = 1
End Enum

Namespace ObjectLibrary
    ''' <summary>
    ''' The language of the b2b service's messages (b2bClient.Language).
    ''' </summary>
    Public Enum Language As Short
        English = 0
        Armenian = 1
    End Enum
End Namespace
