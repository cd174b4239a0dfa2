''' <summary>
''' Byte enum with implicit values: None is 0, ManualEdited is 1, and the two SystemGenerated states
''' are 2 and 3.
''' </summary>
Public Enum EntryStates As Byte
    None
    [ManualEdited]
    [SystemGenerated_Processed]
    [SystemGenerated_Draft]
End Enum
