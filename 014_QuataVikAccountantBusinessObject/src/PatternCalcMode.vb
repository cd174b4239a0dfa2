''' <summary>
''' From 0 to 5, even values are DB and odd values are CR.
''' </summary>
Public Enum PatternCalcMode
    AccDB = 0                 '/	 Hashvi N DB
    AccCR = 1                 '/	 Hashvi N CR
    CurrDB = 2                 '/	 Arjuyti N DB
    CurrCR = 3                  '/	 Arjuyti N CR
    PartDB = 4
    PartCR = 5
    Comment = 6
    SummaCurr = 7
    SummaNCC = 8
End Enum
