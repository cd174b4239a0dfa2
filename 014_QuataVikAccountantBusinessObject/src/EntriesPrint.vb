' Builds a print model for a document's accounting entries. The constructor fills it once: header
' text from the document, the entries list from BOS.CS.GetEntriesListForPrint, two totals summed
' over that list, and the company requisites.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.Collections
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Linq
Public Class EntriesPrint
  Public Property DocNum As String = ""

  Public Property DocDate As String = ""

  Public Property Comment As String = ""

  Public Property DocDateToSymbol As String = ""

  Public Property Company As CompanyRequisites

  Public Property SumNCC As Decimal = 0

  Public Property SumCUR As Decimal = 0

  Public Property EntriesList As BindingList(Of OrderEntries)
  Public Sub New(ByVal Doc As Document, ByVal BOS As BusinessObjectsServer)
    With Doc
      DocNum = .DocNum
      Comment = .Comment
      ' An unset document date leaves both date strings empty, so the print shows no date instead
      ' of a default one.
      If .DocDate <> Nothing Then
        DocDate = .DocDate.FormatDDMMYY
        DocDateToSymbol = .DocDate.DateToSymbol(False, True)
      End If
    End With
    'Библиотека проводок
    EntriesList = BOS.CS.GetEntriesListForPrint(Doc)
    ' Both totals are rounded once after summing, not row by row, and an empty entries list gives
    ' 0.
    SumNCC = EntriesList.Sum(Function(row) row.SumAMD).RoundAs(2)
    SumCUR = EntriesList.Sum(Function(row) row.SumCUR).RoundAs(2)
    'Реквизиты предприятия
    Company = New PrintUtils.CompanyRequisites(BOS)
  End Sub
End Class
