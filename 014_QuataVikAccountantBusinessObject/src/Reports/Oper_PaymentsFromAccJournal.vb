' Plain data rows for several reports. WgOperPaymentsFromAccJournalRow holds one payments journal
' entry keyed by its ISN Guid, which Matched compares with an update key. SalesAnalysis1 carries
' per-date totals. BestSalesRow and its subclass BestSalesPercRow differ only in how strSumm
' formats Summ.
Imports System.Data.SqlClient
Imports QuataVik.Core

Namespace Reports

    Public Class WgOperPaymentsFromAccJournalRow
        Implements QuataVik.Core.IMatchedUpdateKey

        Public Property ISN As Guid
        Public Property [Date] As Date
        Public Property OrderNum As Integer
        Public Property DocNum As String = ""
        Public Property SettlementAccount As String = ""
        Public Property CurrCode As String = ""
        Public Property Summ As Decimal
        Public Property ExportedToBank As Boolean = False
        Public Property EmplID As Integer
        Public Property EmplCode As String = ""
        Public Property EmplName As String = ""
        Public Property Comment As String = ""
        Public Property fDocState As Byte
        Public Property DocState As String = ""
        Public Property EntryState As EntryStates
        Public Property EntryExists As String
        Public Property UserName As String = ""

        Public Property ChangeDate As Date
        ''' <summary>
        ''' TS starts as an eight-byte zero array, so a new row never holds Nothing here.
        ''' </summary>
        Public TS() As Byte = New Byte(7) {}

        ''' <summary>
        ''' A key of any type other than Guid makes the cast throw.
        ''' </summary>
        Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return CType(key, Guid) = ISN
        End Function

    End Class

    Public Class SalesAnalysis1
        Public Property strDate As String
        Public Property Summ As Decimal
        Public Property SaleSumm As Decimal
        Public Property Profit As Decimal
    End Class

    Public Class BestSalesRow
        Public Property strCode As String
        Public Property Summ As Decimal
        Public Property Caption As String

        ''' <summary>
        ''' Overridable so a subclass can change only the formatting while keeping the same Summ
        ''' value.
        ''' </summary>
        Public Overridable ReadOnly Property strSumm As String
            Get
                Return Summ.CurrencyFormat(16, 2)
            End Get
        End Property
    End Class

    Public Class BestSalesPercRow
        Inherits BestSalesRow

        ''' <summary>
        ''' Keeps the width of 16 and changes the decimal places from two to three.
        ''' </summary>
        Public Overrides ReadOnly Property strSumm As String
            Get
                Return Summ.CurrencyFormat(16, 3)
            End Get
        End Property
    End Class

End Namespace
