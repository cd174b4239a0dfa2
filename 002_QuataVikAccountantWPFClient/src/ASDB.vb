''' <summary>
''' The program's subsystems by their database numbers, the same numbers as SubSystemTypes:
''' accounting 1, wages 2, fixed assets 3, materials 4, short-life items 5, bank 6.
''' </summary>
Public Enum ASDB As Short
    ЛВ_ХАЗ = 1
    Заплати = 2
    ДМА = 3
    Склад = 4
    МБП = 5
    Банка = 6
End Enum

''' <summary>
''' The period the analysis reports group by. The values are positions in BestSellers.PeriodList
''' (daily, monthly, yearly), so the order must stay.
''' </summary>
Public Enum ReportPeriod
    Day = 0
    Month = 1
    Year = 2
End Enum

''' <summary>
''' Which caption and list of receipt kinds MTIncomeTypesDataView offers.
''' </summary>
Public Enum ReceivedTypeCaption
    MTIncomeType
    OverheadExpType
    QWInputType
    ServiceIncomType
End Enum

''' <summary>
''' The kind of value a pattern cell holds; it chooses the editor PatternAccountCellEdit shows.
''' </summary>
Public Enum PatternCellType
    Account
    Partner
    Analytic1
    Analytic2
    Currency
    Summa
    SummaNC
End Enum
