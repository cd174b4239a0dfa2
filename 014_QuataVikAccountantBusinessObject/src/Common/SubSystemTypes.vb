' Numbers the subsystems as Short values 1 to 6 and 8; no member takes 7.
Namespace Common
    Public Enum SubSystemTypes As Short
        AccountantSS = 1
        SalarySS = 2
        FixedAssetsSS = 3
        MaterialsSS = 4
        ShortLifeItemsSS = 5
        BankSS = 6
        [AdminTools] = 8
    End Enum
End Namespace
