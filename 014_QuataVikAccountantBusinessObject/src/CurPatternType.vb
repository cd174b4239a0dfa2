''' <summary>
''' Lists five CurPatternType kinds, explicitly numbered 0 through 4.
''' </summary>
Public Enum CurPatternType
    Question_Cur = 0
    CurCode = 1
    ParamCur = 2
    CURDBRownum = 3
    CURCRRowNum = 4
End Enum
