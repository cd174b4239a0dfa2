''' <summary>
''' Lists five AccountPatternType kinds, explicitly numbered 0 through 4.
''' </summary>
Public Enum AccountPatternType
    Question_Account = 0
    Account = 1
    Account_Question = 2
    DBRownum = 3
    CrRowNum = 4
End Enum
