' Plain data holders that print forms fill and read, covering invoice parties, fixed-asset
' reconstruction values, vacation and benefit calculations, pay journal totals, and material and
' invoice grid rows. Related shapes reuse fields through inheritance instead of repeating them.
' String properties start as empty strings, so an unfilled field reads as blank rather than
' Nothing. The only logic is in PayJournalTotal, which writes PayableSalary out in words using the
' Dram and Luma names from the imported resources.
Imports QuataVik.Accountant.BusinessObjects.Resources.Resources
Namespace PrintUtils
    Public Class InvRetailBuyerInfo
        Public Property Code As String = ""
        Public Property Name As String = ""
        Public Property FullName As String = ""
        Public Property Address As String = ""
        Public Property BusinessAddresses As String = ""
        Public Property SettlementAccount As String = ""
        Public Property Bank As String = ""
        Public Property BankCode As String = ""
        Public Property StateRegNumber As String = ""
        Public Property TaxPayerID As String = ""
        Public Property Contract As String = ""
        Public Property ContractDate As String = ""
        Public Property ManagerPost As String = ""
        Public Property ManagerName As String = ""
        Public Property Group As String = ""
        Public Property ChiefAccountantPost As String = ""
        Public Property ChiefAccountantFIO As String = ""
        Public Property PhoneNumber As String = ""
    End Class
    Public Class InvSupplierInfo
        Inherits InvRetailSupplierInfo
        Public Property LegalAddresses As String = ""
        Public Property AddressLabel As String = ""
        ''' <summary>
        ''' There is no initializer, so this stays Nothing until a caller assigns it, and readers
        ''' must check for that before using it.
        ''' </summary>
        Public Property TaxCodeSeparated As TaxCodeSeparatedClass
        Public Property BusinessAddresses As String = ""
    End Class
    Public Class InvBuyerInfo
        Inherits InvRetailBuyerInfo
        Public Property LegalAddresses As String = ""
        Public Property AddressLabel As String = ""
        Public Property TaxCodeStateRegNumLabel As String = ""
        Public Property TaxCodeStateRegNum As String = ""
        ''' <summary>
        ''' As on the supplier side, this starts as Nothing and must be set explicitly before any of
        ''' its members are read.
        ''' </summary>
        Public Property TaxCodeSeparated As TaxCodeSeparatedClass
    End Class
    Public Class AfterReconstruction
        Public Property TotalBalCost As Decimal = Decimal.Zero
        Public Property UseFulLifeRem As Short = 0
    End Class
    ''' <summary>
    ''' Because it inherits AfterReconstruction, an instance carries TotalBalCost and UseFulLifeRem
    ''' as well as the amortization and current-cost values declared here.
    ''' </summary>
    Public Class BeforeReconstruction
        Inherits AfterReconstruction
        Public Property AmortSumm As Decimal = Decimal.Zero
        Public Property CurrentBalCost As Decimal = Decimal.Zero
    End Class
    Public Class VacCalcEmployeeInfo
        Public Property Name As String = ""
        Public Property Code As String = ""
        ''' <summary>
        ''' Section and Position are created with the object, so callers can set their Code and Name
        ''' without first checking for Nothing.
        ''' </summary>
        Public Property Section As New Code_Caption()
        Public Property Position As New Code_Caption()
    End Class
    Public Class Code_Caption
        Public Property Code As String = ""
        Public Property Name As String = ""
    End Class
    Public Class VacCalcTotals
        Public Property Summ As Decimal = Decimal.Zero
        Public Property SummWithPartial As Decimal = Decimal.Zero
    End Class
    Public Class VacCalcIncluding
        Public Property Month As String = ""
        Public Property Year As String = ""
        Public Property Days As String = ""
        Public Property Summ As Decimal = Decimal.Zero
    End Class
    ''' <summary>
    ''' This adds the month label and working-day count to the Days and Summ members inherited from
    ''' VacCompensationDaySumms.
    ''' </summary>
    Public Class BenCalcDaySumms
        Inherits VacCompensationDaySumms
        Public Property Month_AtEmpl_AtNatBudget As String = ""
        Public Property WorkingDays As String = ""
    End Class
    Public Class VacCompensationDaySumms
        Public Property Days As String = ""
        Public Property Summ As Decimal = Decimal.Zero
    End Class
    Public Class PayJournalTotal
        Public Property CalculatedSalary As Decimal = Decimal.Zero
        Public Property PayableSalary As Decimal = Decimal.Zero
        ''' <summary>
        ''' The text is built on every read from the current PayableSalary, so it stays in step with
        ''' later changes. CalculatedSalary never feeds into the wording.
        ''' </summary>
        Public ReadOnly Property SumInWords() As String
            Get
                Return QuataVik.Core.DecimalExtension.STOC(PayableSalary, Dram, Luma, True, True)
            End Get
        End Property
        ''' <summary>
        ''' This makes the same STOC call as SumInWords. The only difference is that the final flag
        ''' is False instead of True.
        ''' </summary>
        Public ReadOnly Property SumInWordsAMD_En() As String
            Get
                Return QuataVik.Core.DecimalExtension.STOC(PayableSalary, Dram, Luma, True, False)
            End Get
        End Property
    End Class
    Public Class MTGridRow
        Public Property Name As String = ""
        Public Property FullName As String = ""
        Public Property Code As String = ""
        Public Property UnitBrief As String = ""
        Public Property Quantity As Decimal = Decimal.Zero
    End Class
    ''' <summary>
    ''' This does not derive from MTGridRow. It declares its own Name, Code, UnitBrief and Quantity,
    ''' so changes to MTGridRow do not reach it.
    ''' </summary>
    Public Class InvoiceGridRow
        Public Property Name As String = ""
        Public Property NameDir As String = ""
        Public Property FullNameDir As String = ""
        Public Property Code As String = ""
        Public Property UnitBrief As String = ""
        Public Property Quantity As Decimal = Decimal.Zero
        Public Property RowNumber As Integer = 0
        Public Property Price As Decimal = Decimal.Zero
        Public Property Summ As Decimal = Decimal.Zero
        Public Property InitialPrice As Decimal = Decimal.Zero
        Public Property InitialSum As Decimal = Decimal.Zero
        Public Property DiscountPercent As Decimal = Decimal.Zero
        Public Property PriceWithVAT As Decimal = Decimal.Zero
        Public Property ExciseSumm As Decimal = Decimal.Zero
        Public Property Description As String = ""
    End Class
    ''' <summary>
    ''' This extends the base grid row with a row number, the income and expense accounts, and the
    ''' price and total for each line.
    ''' </summary>
    Public Class MTMoveGridRow
        Inherits MTGridRow
        Public Property RowNumber As Integer = 0
        Public Property IncomeAcc As String = ""
        Public Property ExpenseAcc As String = ""
        Public Property Price As Decimal = Decimal.Zero
        Public Property Summ As Decimal = Decimal.Zero
    End Class
    ''' <summary>
    ''' This adds no members of its own and has the same shape as MTMoveGridRow. It exists only as a
    ''' separate type.
    ''' </summary>
    Public Class MTExpenseGridRow
        Inherits MTMoveGridRow
    End Class
    ''' <summary>
    ''' This builds on MTGridRow and adds the distributed amount, the income amount and a SyntAcc
    ''' string instead of move accounts and prices.
    ''' </summary>
    Public Class MTOverheadExpGridRow
        Inherits MTGridRow
        Public Property DistributedSumm As Decimal = Decimal.Zero
        Public Property MTIncomeSumm As Decimal = Decimal.Zero
        Public Property SyntAcc As String = ""
    End Class

End Namespace
