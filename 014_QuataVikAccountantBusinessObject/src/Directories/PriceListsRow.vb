' Describes one price entry for an item, identified by date, item ID, type and currency code. It
' exposes a match test that compares a separate key object against these four fields.
Imports QuataVik.Core

Namespace Directories

    Public Class PriceListsRow
        Implements IMatchedUpdateKey

        ''' <summary>
        ''' Carries exactly the four fields that Matched compares.
        ''' </summary>
        Public Class [PriceListsRowKey]
            Property [Date] As Date
            Property ItemID As Integer
            Property Type As String
            Property CurrCode As String
        End Class

        Public Property [Date] As Date
        Public Property ItemID As Integer
        Public Property MTID As Integer = -1
        Public Property ServID As Integer = -1
        Public Property ItemCode As String = ""
        Public Property MTCode As String = ""
        Public Property ServCode As String = ""
        Public Property Caption As String = ""
        Public Property Unit As String = ""
        Public Property UnitBrief As String = ""
        Public Property Type As String = ""
        Public Property TypeCaption As String = ""
        Public Property CurrCode As String = ""
        Public Property Price As Decimal

        ''' <summary>
        ''' Array of eight bytes, indexes 0 through 7.
        ''' </summary>
        Public TS(7) As Byte

        ''' <summary>
        ''' The key must be a PriceListsRowKey. The row matches only when Date, ItemID, Type and
        ''' CurrCode are all equal, and the strings are compared exactly.
        ''' </summary>
        Public Function Matched(ByVal Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Dim k As PriceListsRowKey = Key

            Return k.Date = [Date] AndAlso k.ItemID = ItemID AndAlso k.Type = Type AndAlso k.CurrCode = CurrCode

        End Function

    End Class

End Namespace
