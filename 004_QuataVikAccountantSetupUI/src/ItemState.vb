''' <summary>
''' Integer-backed state of one listed component: Present 0, Absent 1, InProgress 2, Failed 3.
''' </summary>
Public Enum ItemState As Integer
    Present
    Absent
    InProgress
    Failed
End Enum
