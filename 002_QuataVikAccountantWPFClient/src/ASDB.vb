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

''' <summary>
''' How the formulas chart splits the period: by months (ByDays) or as one whole period.
''' </summary>
Public Enum DiagramPeriodKind
    ByDays = 0
    ByPeriod = 1
End Enum

''' <summary>
''' Field lengths and scales of a material row in the row dialogs (code, name, unit, quantity,
''' price, discount), the same the other row dialogs give their editors.
''' </summary>
Public NotInheritable Class DirectoryConst
    Public Const ItemSmallCodeLength As Integer = 12
    Public Const FullNameLength As Integer = 200
    Public Const UnitBriefLength As Integer = 6
    Public Const ItemQuantityLength As Integer = 14
    Public Const ItemQuantityScale As Integer = 4
    Public Const ItemPriceLength As Integer = 18
    Public Const ItemPriceScale As Integer = 4
    Public Const ItemDiscountLength As Integer = 6
End Class

''' <summary>
''' Codes of the kinds of an invoice row (InvoiceRowTypesDataProvider): material value, service,
''' fixed asset by inventory number.
''' </summary>
Public NotInheritable Class GoodsItemType
    Public Const Material As String = "1"
    Public Const OtherService As String = "2"
    Public Const Invoice As String = "3"
End Class
