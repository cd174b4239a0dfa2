''' <summary>
''' Lists four PartnerPatternType kinds, explicitly numbered 0 through 3.
''' </summary>
Public Enum PartnerPatternType
    Question_Partner = 0
    Partner = 1
    PRDBRownum = 2
    PRCrRowNum = 3
End Enum
