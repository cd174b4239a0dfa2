' Describes one document in an expense report: its name, type and amount, plus two text forms of
' the amount produced by DecimalExtension.STOC.
Imports QuataVik.Core

Namespace PrintUtils
    Public Class ExpenseReportBaseDoc
        Public Property Document As String = ""
        Public Property DocumentType As String = ""
        Public Property Summ As Decimal = 0@

        Public ReadOnly Property SumInWords As String
            Get
                Return DecimalExtension.STOC(Summ, Resources.Resources.Dram, Resources.Resources.Luma, True, True)
            End Get
        End Property

        ''' <summary>
        ''' This is the same call as SumInWords but with False as the last flag; both properties
        ''' read Summ on every access.
        ''' </summary>
        Public ReadOnly Property SumInWordsAMD_En As String
            Get
                Return DecimalExtension.STOC(Summ, Resources.Resources.Dram, Resources.Resources.Luma, True, False)
            End Get
        End Property

    End Class
End Namespace
