' Holds a reduced journal row with only the key, date, document number, the two account codes,
' currency amount and comment; it has no base class, schema or key matching.
Imports System.Xml.Serialization

Namespace Reports
#Region "TransactionsJournalRow"
   Public Class TransactionsJournalShortRow

      Public Property Base As Guid

      Public Property [Date] As Date

      Public Property DocNum As String = ""

      Public Property AccountCodeDb As String = ""

      Public Property AccountCodeCr As String = ""

      Public Property CurrSumm As Decimal

      Public Property Comment As String = ""

   End Class
#End Region
End Namespace
