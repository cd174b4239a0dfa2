''' <summary>
''' Lists six AnalyticPatternType kinds, explicitly numbered 0 through 5.
''' </summary>
Public Enum AnalyticPatternType
    Question_Analitc = 0
    Analytic = 1
    AN1DBRownum = 2
    AN2DBRownum = 3
    AN1CRRownum = 4
    AN2CRRownum = 5
End Enum
