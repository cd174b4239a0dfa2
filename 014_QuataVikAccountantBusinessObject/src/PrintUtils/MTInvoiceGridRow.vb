' Plain row objects that carry per-line values for document grids, one class per layout, with no
' behavior beyond storing and returning what callers assign. Each property is a private field
' behind a Get/Set pair with no validation, rounding or conversion, so a value read back is
' exactly the last one set. Strings start as "" and numbers as 0, so an unfilled row reads back as
' empty text and zeros rather than Nothing. Some classes build on MTGridRow or InvoiceGridRow for
' shared columns, while others declare their own numbering and naming columns. No property here
' computes another, so whoever builds the rows must fill totals and tax figures consistently.
Namespace PrintUtils

''' <summary>
''' Income row on top of MTGridRow that adds one account string and six decimal amounts, each held
''' on its own, so setting Cost = 10 leaves Summ at 0 until the caller sets it too.
''' </summary>
Public Class MTIncomeGridRow
    Inherits MTGridRow

    ''' <summary>
    ''' Starts as "" so an unset account reads back as an empty string; the setter stores its
    ''' argument as given, so assigning Nothing replaces that default with Nothing.
    ''' </summary>
    Private _IncomeAcc As String = ""
    Public Property IncomeAcc() As String
        Get
            Return _IncomeAcc
        End Get
        Set(ByVal Value As String)
            _IncomeAcc = Value
        End Set
    End Property


    Private _Cost As Decimal = 0
    Public Property Cost() As Decimal
        Get
            Return _Cost
        End Get
        Set(ByVal Value As Decimal)
            _Cost = Value
        End Set
    End Property


    ''' <summary>
    ''' Summ is not derived from Cost or any other field here, so a caller that changes Cost must
    ''' update Summ itself to keep the row consistent.
    ''' </summary>
    Private _Summ As Decimal = 0
    Public Property Summ() As Decimal
        Get
            Return _Summ
        End Get
        Set(ByVal Value As Decimal)
            _Summ = Value
        End Set
    End Property


    ''' <summary>
    ''' CostCur and SummCur form a second pair beside Cost and Summ, and nothing links the pairs:
    ''' setting Cost = 5 leaves CostCur at its default 0.
    ''' </summary>
    Private _CostCur As Decimal = 0
    Public Property CostCur() As Decimal
        Get
            Return _CostCur
        End Get
        Set(ByVal Value As Decimal)
            _CostCur = Value
        End Set
    End Property


    Private _SummCur As Decimal = 0
    Public Property SummCur() As Decimal
        Get
            Return _SummCur
        End Get
        Set(ByVal Value As Decimal)
            _SummCur = Value
        End Set
    End Property


    ''' <summary>
    ''' SelfCost and MatRepSum are independent as well, and negative values are accepted unchecked
    ''' because the setters store whatever Decimal they receive.
    ''' </summary>
    Private _SelfCost As Decimal = 0
    Public Property SelfCost() As Decimal
        Get
            Return _SelfCost
        End Get
        Set(ByVal Value As Decimal)
            _SelfCost = Value
        End Set
    End Property


    Private _MatRepSum As Decimal = 0
    Public Property MatRepSum() As Decimal
        Get
            Return _MatRepSum
        End Get
        Set(ByVal Value As Decimal)
            _MatRepSum = Value
        End Set
    End Property
End Class

''' <summary>
''' Expense row on MTGridRow with SyntAcc, Price and Summ; the next three classes have the same
''' three members but are separate types, so adding a column to one does not add it to the others.
''' </summary>
Public Class MTComplectationExpenseGridRow
    Inherits MTGridRow

    Private _SyntAcc As String = ""
    Public Property SyntAcc() As String
        Get
            Return _SyntAcc
        End Get
        Set(ByVal Value As String)
            _SyntAcc = Value
        End Set
    End Property


    ''' <summary>
    ''' Price and Summ are not tied together, so a row with Price = 4 and Summ never set still reads
    ''' Summ = 0.
    ''' </summary>
    Private _Price As Decimal = 0
    Public Property Price() As Decimal
        Get
            Return _Price
        End Get
        Set(ByVal Value As Decimal)
            _Price = Value
        End Set
    End Property


    Private _Summ As Decimal = 0
    Public Property Summ() As Decimal
        Get
            Return _Summ
        End Get
        Set(ByVal Value As Decimal)
            _Summ = Value
        End Set
    End Property
End Class

''' <summary>
''' Same shape as the expense row but a distinct type, so code that tests a row's type can tell the
''' two apart even though their members match.
''' </summary>
Public Class MTComplectationResultGridRow
    Inherits MTGridRow

    Private _SyntAcc As String = ""
    Public Property SyntAcc() As String
        Get
            Return _SyntAcc
        End Get
        Set(ByVal Value As String)
            _SyntAcc = Value
        End Set
    End Property


    Private _Price As Decimal = 0
    Public Property Price() As Decimal
        Get
            Return _Price
        End Get
        Set(ByVal Value As Decimal)
            _Price = Value
        End Set
    End Property


    Private _Summ As Decimal = 0
    Public Property Summ() As Decimal
        Get
            Return _Summ
        End Get
        Set(ByVal Value As Decimal)
            _Summ = Value
        End Set
    End Property
End Class

''' <summary>
''' Same three members again as a distinct type; like the others, Summ is stored rather than
''' computed from Price.
''' </summary>
Public Class MTDecomplectationExpenseGridRow
    Inherits MTGridRow

    Private _SyntAcc As String = ""
    Public Property SyntAcc() As String
        Get
            Return _SyntAcc
        End Get
        Set(ByVal Value As String)
            _SyntAcc = Value
        End Set
    End Property


    Private _Price As Decimal = 0
    Public Property Price() As Decimal
        Get
            Return _Price
        End Get
        Set(ByVal Value As Decimal)
            _Price = Value
        End Set
    End Property


    Private _Summ As Decimal = 0
    Public Property Summ() As Decimal
        Get
            Return _Summ
        End Get
        Set(ByVal Value As Decimal)
            _Summ = Value
        End Set
    End Property
End Class

''' <summary>
''' Fourth type of this shape; values are kept only in its own fields, so filling a matching expense
''' row does not fill this one.
''' </summary>
Public Class MTDecomplectationResultGridRow
    Inherits MTGridRow

    Private _SyntAcc As String = ""
    Public Property SyntAcc() As String
        Get
            Return _SyntAcc
        End Get
        Set(ByVal Value As String)
            _SyntAcc = Value
        End Set
    End Property


    Private _Price As Decimal = 0
    Public Property Price() As Decimal
        Get
            Return _Price
        End Get
        Set(ByVal Value As Decimal)
            _Price = Value
        End Set
    End Property


    Private _Summ As Decimal = 0
    Public Property Summ() As Decimal
        Get
            Return _Summ
        End Get
        Set(ByVal Value As Decimal)
            _Summ = Value
        End Set
    End Property
End Class

''' <summary>
''' Stock-taking row with no base class, so it declares its own RowNumber, Name, FullName, Code and
''' UnitBrief; it holds ActualQty/ActualSumm beside AccQty/AccSumm and leaves any difference between
''' the pairs for the caller to compute.
''' </summary>
Public Class MTStockTakingMTListGridRow
    ''' <summary>
    ''' RowNumber starts at 0 and is never assigned by this class, so a caller numbering rows from 1
    ''' must set it on each row.
    ''' </summary>
    Private _RowNumber As Integer = 0
    Public Property RowNumber() As Integer
        Get
            Return _RowNumber
        End Get
        Set(ByVal Value As Integer)
            _RowNumber = Value
        End Set
    End Property

    Private _Name As String = ""
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Private _FullName As String = ""
    Public Property FullName() As String
        Get
            Return _FullName
        End Get
        Set(ByVal Value As String)
            _FullName = Value
        End Set
    End Property

    Private _Code As String = ""
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal Value As String)
            _Code = Value
        End Set
    End Property

    Private _UnitBrief As String = ""
    Public Property UnitBrief() As String
        Get
            Return _UnitBrief
        End Get
        Set(ByVal Value As String)
            _UnitBrief = Value
        End Set
    End Property


    ''' <summary>
    ''' Quantities are Decimal, so fractional counts such as 2.5 are held exactly rather than
    ''' rounded to whole units.
    ''' </summary>
    Private _ActualQty As Decimal = 0
    Public Property ActualQty() As Decimal
        Get
            Return _ActualQty
        End Get
        Set(ByVal Value As Decimal)
            _ActualQty = Value
        End Set
    End Property

    Private _ActualSumm As Decimal = 0
    Public Property ActualSumm() As Decimal
        Get
            Return _ActualSumm
        End Get
        Set(ByVal Value As Decimal)
            _ActualSumm = Value
        End Set
    End Property

    ''' <summary>
    ''' AccQty and AccSumm are set apart from the actual pair; ActualQty = 7 with AccQty = 9 is held
    ''' as given, with no shortfall stored anywhere in the row.
    ''' </summary>
    Private _AccQty As Decimal = 0
    Public Property AccQty() As Decimal
        Get
            Return _AccQty
        End Get
        Set(ByVal Value As Decimal)
            _AccQty = Value
        End Set
    End Property

    Private _AccSumm As Decimal = 0
    Public Property AccSumm() As Decimal
        Get
            Return _AccSumm
        End Get
        Set(ByVal Value As Decimal)
            _AccSumm = Value
        End Set
    End Property

End Class

''' <summary>
''' Row with no base class that pairs deficit and surplus columns; the pairs are independent, so a
''' row can hold nonzero deficit and surplus at once unless the caller keeps one side at zero.
''' </summary>
Public Class MTColStListGridRow
    Private _RowNumber As Integer = 0
    Public Property RowNumber() As Integer
        Get
            Return _RowNumber
        End Get
        Set(ByVal Value As Integer)
            _RowNumber = Value
        End Set
    End Property

    Private _Name As String = ""
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Private _FullName As String = ""
    Public Property FullName() As String
        Get
            Return _FullName
        End Get
        Set(ByVal Value As String)
            _FullName = Value
        End Set
    End Property

    Private _Code As String = ""
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal Value As String)
            _Code = Value
        End Set
    End Property

    Private _UnitBrief As String = ""
    Public Property UnitBrief() As String
        Get
            Return _UnitBrief
        End Get
        Set(ByVal Value As String)
            _UnitBrief = Value
        End Set
    End Property

    ''' <summary>
    ''' DeficitQTY and DeficitSumm are not linked by any price, so DeficitQTY = 2 leaves DeficitSumm
    ''' at 0 until it is set.
    ''' </summary>
    Private _DeficitQTY As Decimal = 0
    Public Property DeficitQTY() As Decimal
        Get
            Return _DeficitQTY
        End Get
        Set(ByVal Value As Decimal)
            _DeficitQTY = Value
        End Set
    End Property

    Private _DeficitSumm As Decimal = 0
    Public Property DeficitSumm() As Decimal
        Get
            Return _DeficitSumm
        End Get
        Set(ByVal Value As Decimal)
            _DeficitSumm = Value
        End Set
    End Property

    ''' <summary>
    ''' The surplus pair follows the same rule: each value stands alone and defaults to 0.
    ''' </summary>
    Private _SurplusQTY As Decimal = 0
    Public Property SurplusQTY() As Decimal
        Get
            Return _SurplusQTY
        End Get
        Set(ByVal Value As Decimal)
            _SurplusQTY = Value
        End Set
    End Property

    Private _SurplusSumm As Decimal = 0
    Public Property SurplusSumm() As Decimal
        Get
            Return _SurplusSumm
        End Get
        Set(ByVal Value As Decimal)
            _SurplusSumm = Value
        End Set
    End Property


End Class

''' <summary>
''' Revaluation row on MTGridRow with a storage name, old and new cost, and SyntAcc; the change
''' between OldCost and NewCost is not derived here.
''' </summary>
Public Class MTRevaluationGridRow
    Inherits MTGridRow

    ''' <summary>
    ''' Storage is plain text with an "" default, and no lookup or check is made against it.
    ''' </summary>
    Private _Storage As String = ""
    Public Property Storage() As String
        Get
            Return _Storage
        End Get
        Set(ByVal Value As String)
            _Storage = Value
        End Set
    End Property


    Private _OldCost As Decimal = 0
    Public Property OldCost() As Decimal
        Get
            Return _OldCost
        End Get
        Set(ByVal Value As Decimal)
            _OldCost = Value
        End Set
    End Property


    Private _NewCost As Decimal = 0
    Public Property NewCost() As Decimal
        Get
            Return _NewCost
        End Get
        Set(ByVal Value As Decimal)
            _NewCost = Value
        End Set
    End Property

    Private _SyntAcc As String = ""
    Public Property SyntAcc() As String
        Get
            Return _SyntAcc
        End Get
        Set(ByVal Value As String)
            _SyntAcc = Value
        End Set
    End Property
End Class
''' <summary>
''' Extends MTRevaluationGridRow, so it carries Storage, OldCost, NewCost and SyntAcc and adds four
''' sums, none computed: OldSum = 100 and NewSum = 120 still leave DiffSum at 0 until the caller
''' sets it to 20.
''' </summary>
Public Class MTRevaluationExtGridRow
    Inherits MTRevaluationGridRow

    Private _OldSum As Decimal = 0
    Public Property OldSum() As Decimal
        Get
            Return _OldSum
        End Get
        Set(ByVal Value As Decimal)
            _OldSum = Value
        End Set
    End Property

    Private _DiffSum As Decimal = 0
    Public Property DiffSum() As Decimal
        Get
            Return _DiffSum
        End Get
        Set(ByVal Value As Decimal)
            _DiffSum = Value
        End Set
    End Property


    ''' <summary>
    ''' DiffPrice is likewise stored and not computed from OldCost and NewCost, so the caller must
    ''' keep it in step with them.
    ''' </summary>
    Private _DiffPrice As Decimal = 0
    Public Property DiffPrice() As Decimal
        Get
            Return _DiffPrice
        End Get
        Set(ByVal Value As Decimal)
            _DiffPrice = Value
        End Set
    End Property


    Private _NewSum As Decimal = 0
    Public Property NewSum() As Decimal
        Get
            Return _NewSum
        End Get
        Set(ByVal Value As Decimal)
            _NewSum = Value
        End Set
    End Property
End Class

''' <summary>
''' Declares nothing of its own, so its members are exactly those of InvoiceGridRow; it exists as a
''' separate type that code can tell apart from other invoice rows.
''' </summary>
Public Class MTInvoiceRetailGridRow
    Inherits InvoiceGridRow
End Class

''' <summary>
''' Invoice row on InvoiceGridRow that adds tax fields and a further set of price and sum fields; no
''' amount is derived from VATPercent, so VATPercent = 20 leaves SumVAT and SumWithVAT at 0.
''' </summary>
Public Class MTInvoiceGridRow
    Inherits InvoiceGridRow

    Private _VATPercent As Decimal = 0
    Public Property VATPercent() As Decimal
        Get
            Return _VATPercent
        End Get
        Set(ByVal Value As Decimal)
            _VATPercent = Value
        End Set
    End Property

    Private _SumVAT As Decimal = 0
    Public Property SumVAT() As Decimal
        Get
            Return _SumVAT
        End Get
        Set(ByVal Value As Decimal)
            _SumVAT = Value
        End Set
    End Property

    ''' <summary>
    ''' SumWithVAT is its own field, not a sum of other fields, so it can disagree with SumVAT
    ''' unless the caller fills both together.
    ''' </summary>
    Private _SumWithVAT As Decimal = 0
    Public Property SumWithVAT() As Decimal
        Get
            Return _SumWithVAT
        End Get
        Set(ByVal Value As Decimal)
            _SumWithVAT = Value
        End Set
    End Property

    'MultiCurrency
    Private _InvPrice As Decimal = 0
    ''' <summary>
    ''' InvPrice and InvSumm are a separate pair from CurPrice and CurSum, and nothing in the class
    ''' converts between them or between either pair and the base row's values.
    ''' </summary>
    Public Property InvPrice() As Decimal
        Get
            Return _InvPrice
        End Get
        Set(ByVal Value As Decimal)
            _InvPrice = Value
        End Set
    End Property

    Private _InvSumm As Decimal = 0
    Public Property InvSumm() As Decimal
        Get
            Return _InvSumm
        End Get
        Set(ByVal Value As Decimal)
            _InvSumm = Value
        End Set
    End Property

    Private _CurPrice As Decimal = 0
    Public Property CurPrice() As Decimal
        Get
            Return _CurPrice
        End Get
        Set(ByVal Value As Decimal)
            _CurPrice = Value
        End Set
    End Property

    Private _CurSum As Decimal = 0
    Public Property CurSum() As Decimal
        Get
            Return _CurSum
        End Get
        Set(ByVal Value As Decimal)
            _CurSum = Value
        End Set
    End Property

    ''' <summary>
    ''' CurSumWithVAT is not computed from CurSum and CurSumVAT; CurSum = 50 and CurSumVAT = 10
    ''' leave it at 0 until it is set to 60.
    ''' </summary>
    Private _CurSumWithVAT As Decimal = 0
    Public Property CurSumWithVAT() As Decimal
        Get
            Return _CurSumWithVAT
        End Get
        Set(ByVal Value As Decimal)
            _CurSumWithVAT = Value
        End Set
    End Property

    Private _CurSumVAT As Decimal = 0
    Public Property CurSumVAT() As Decimal
        Get
            Return _CurSumVAT
        End Get
        Set(ByVal Value As Decimal)
            _CurSumVAT = Value
        End Set
    End Property
End Class

''' <summary>
''' Return row on MTGridRow that declares its own RowNumber and carries price, sum and VAT fields,
''' all stored independently with zero defaults.
''' </summary>
Public Class MTReturnToSupplierGridRow
    Inherits MTGridRow

    Private _RowNumber As Integer = 0
    Public Property RowNumber() As Integer
        Get
            Return _RowNumber
        End Get
        Set(ByVal Value As Integer)
            _RowNumber = Value
        End Set
    End Property


    Private _Price As Decimal = 0
    Public Property Price() As Decimal
        Get
            Return _Price
        End Get
        Set(ByVal Value As Decimal)
            _Price = Value
        End Set
    End Property


    Private _Summ As Decimal = 0
    Public Property Summ() As Decimal
        Get
            Return _Summ
        End Get
        Set(ByVal Value As Decimal)
            _Summ = Value
        End Set
    End Property


    Private _SumVAT As Decimal = 0
    Public Property SumVAT() As Decimal
        Get
            Return _SumVAT
        End Get
        Set(ByVal Value As Decimal)
            _SumVAT = Value
        End Set
    End Property


    ''' <summary>
    ''' SumWithVAT is kept apart from Summ and SumVAT; Summ = 100 with SumVAT = 20 still reads
    ''' SumWithVAT = 0 until it is assigned 120.
    ''' </summary>
    Private _SumWithVAT As Decimal = 0
    Public Property SumWithVAT() As Decimal
        Get
            Return _SumWithVAT
        End Get
        Set(ByVal Value As Decimal)
            _SumWithVAT = Value
        End Set
    End Property


    ''' <summary>
    ''' VATPercent is a plain Decimal that nothing here interprets, so whether a rate is stored as
    ''' 20 or 0.2 is decided by the caller and its readers.
    ''' </summary>
    Private _VATPercent As Decimal = 0
    Public Property VATPercent() As Decimal
        Get
            Return _VATPercent
        End Get
        Set(ByVal Value As Decimal)
            _VATPercent = Value
        End Set
    End Property
End Class

''' <summary>
''' Movement row with no base class holding naming columns plus Quantity, Price and Summ; these are
''' independent, so Quantity = 3 and Price = 2 leave Summ at 0 until it is set to 6.
''' </summary>
Public Class QWMoveGridRow
    ''' <summary>
    ''' As in the other standalone rows, RowNumber defaults to 0 and must be assigned per row by the
    ''' caller.
    ''' </summary>
    Private _RowNumber As Integer = 0
    Public Property RowNumber() As Integer
        Get
            Return _RowNumber
        End Get
        Set(ByVal Value As Integer)
            _RowNumber = Value
        End Set
    End Property

    Private _Name As String = ""
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Private _FullName As String = ""
    Public Property FullName() As String
        Get
            Return _FullName
        End Get
        Set(ByVal Value As String)
            _FullName = Value
        End Set
    End Property

    Private _Code As String = ""
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal Value As String)
            _Code = Value
        End Set
    End Property

    Private _UnitBrief As String = ""
    Public Property UnitBrief() As String
        Get
            Return _UnitBrief
        End Get
        Set(ByVal Value As String)
            _UnitBrief = Value
        End Set
    End Property

    Private _Quantity As Decimal = 0
    Public Property Quantity() As Decimal
        Get
            Return _Quantity
        End Get
        Set(ByVal Value As Decimal)
            _Quantity = Value
        End Set
    End Property

    Private _Price As Decimal = 0
    Public Property Price() As Decimal
        Get
            Return _Price
        End Get
        Set(ByVal Value As Decimal)
            _Price = Value
        End Set
    End Property

    Private _Summ As Decimal = 0
    Public Property Summ() As Decimal
        Get
            Return _Summ
        End Get
        Set(ByVal Value As Decimal)
            _Summ = Value
        End Set
    End Property

End Class

''' <summary>
''' Has the same columns as QWMoveGridRow plus ExploitDate; the two classes share no base, so a
''' column added to one is not seen in the other.
''' </summary>
Public Class QWOffGridRow
    Private _RowNumber As Integer = 0
    Public Property RowNumber() As Integer
        Get
            Return _RowNumber
        End Get
        Set(ByVal Value As Integer)
            _RowNumber = Value
        End Set
    End Property

    Private _Name As String = ""
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Private _FullName As String = ""
    Public Property FullName() As String
        Get
            Return _FullName
        End Get
        Set(ByVal Value As String)
            _FullName = Value
        End Set
    End Property

    Private _Code As String = ""
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal Value As String)
            _Code = Value
        End Set
    End Property

    Private _UnitBrief As String = ""
    Public Property UnitBrief() As String
        Get
            Return _UnitBrief
        End Get
        Set(ByVal Value As String)
            _UnitBrief = Value
        End Set
    End Property

    ''' <summary>
    ''' ExploitDate is held as a String with no parsing, so any text, including "", is accepted and
    ''' its format is left to whoever sets and reads it.
    ''' </summary>
    Private _ExploitDate As String = ""
    Public Property ExploitDate() As String
        Get
            Return _ExploitDate
        End Get
        Set(ByVal Value As String)
            _ExploitDate = Value
        End Set
    End Property

    Private _Quantity As Decimal = 0
    Public Property Quantity() As Decimal
        Get
            Return _Quantity
        End Get
        Set(ByVal Value As Decimal)
            _Quantity = Value
        End Set
    End Property

    Private _Price As Decimal = 0
    Public Property Price() As Decimal
        Get
            Return _Price
        End Get
        Set(ByVal Value As Decimal)
            _Price = Value
        End Set
    End Property

    ''' <summary>
    ''' Summ is stored rather than derived from Quantity and Price, matching every other amount
    ''' here.
    ''' </summary>
    Private _Summ As Decimal = 0
    Public Property Summ() As Decimal
        Get
            Return _Summ
        End Get
        Set(ByVal Value As Decimal)
            _Summ = Value
        End Set
    End Property

End Class

End Namespace
