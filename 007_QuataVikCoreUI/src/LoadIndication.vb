''' <summary>
''' Load indication modes, where zero is None and Allways keeps its spelling.
''' </summary>
Public Enum LoadIndication As Integer
    None = 0
    Allways = 1
    LoadOnly = 2
End Enum
