' Carries the header, signer and period fields of an expense report plus its total. The two
' read-only properties recompute text forms of Summ on every read through DecimalExtension.STOC
' and differ only in the final flag.
Imports QuataVik.Core

Namespace PrintUtils
    Public Class ExpenseReportGeneral
        Public Property CompanyName_Address As String = ""
        Public Property Summ As Decimal = 0@
        Public ReadOnly Property SumInWords As String
            Get
                Return DecimalExtension.STOC(Summ, Resources.Resources.Dram, Resources.Resources.Luma, True, True)
            End Get
        End Property
        Public ReadOnly Property SumInWordsAMD_En As String
            Get
                Return DecimalExtension.STOC(Summ, Resources.Resources.Dram, Resources.Resources.Luma, True, False)
            End Get
        End Property
        ''' <summary>
        ''' The signer and report details below are plain strings that default to empty, so unset
        ''' values come out blank instead of Nothing.
        ''' </summary>
        Public Property ChiefAccountantFIO As String = ""
        Public Property ChiefAccountantPost As String = ""
        Public Property ManagerPost As String = ""
        Public Property ManagerName As String = ""
        Public Property DocDate As String = ""
        Public Property DocNum As String = ""
        Public Property DatePeriod As String = ""
        Public Property ExpenseRepPerson As String = ""
        Public Property Department As String = ""
        Public Property Position As String = ""
        Public Property Comment As String = ""
    End Class
End Namespace
