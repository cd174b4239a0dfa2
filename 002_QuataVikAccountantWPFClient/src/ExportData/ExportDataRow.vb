' Describes each kind of data the client can export, pairing an ExportDataRows value with a
' display caption and carrying per-row selection, progress count, error count and state. GetList
' builds the whole set of rows in a fixed order inside a BindingList from System.ComponentModel,
' so a view bound to it sees rows being added or removed.
Imports System.ComponentModel

Namespace ExportData
    Public Class ExportDataRow


        ''' <summary>
        ''' A new row starts with zero progress, zero errors and state None, and Selected keeps its
        ''' Boolean default of False, so nothing is marked for export until something sets it.
        ''' </summary>
        Public Sub New(ExportData As ExportDataRows, ExportDataCaption As String)
            Me.ExportData = ExportData
            DataName = ExportDataCaption
            ProgressCount = 0
            ErrorsCount = 0
            State = ExportDataRowState.None
        End Sub

        Public Property Selected As Boolean
        ''' <summary>
        ''' The enum value identifies which data the row stands for, while DataName is only the
        ''' caption shown for it.
        ''' </summary>
        Public Property ExportData As ExportDataRows
        Public Property DataName As String
        Public Property ProgressCount As Integer
        Public Property ErrorsCount As Integer
        Public Property State As ExportDataRowState

        ''' <summary>
        ''' Builds fresh rows on each call, one for each of the 22 ExportDataRows values listed, so
        ''' changing a row in one returned list leaves the rows of any other returned list
        ''' untouched.
        ''' </summary>
        Public Shared Function GetList() As BindingList(Of ExportDataRow)
            ' The rows keep the order written here, and captions come from two resource classes
            ' whose values are read when GetList runs.
            Return New BindingList(Of ExportDataRow) From {
                New ExportDataRow(ExportDataRows.Currencies, Global.QuataVik.Core.Resources.Currencies),
                New ExportDataRow(ExportDataRows.ExchangeRates, Global.QuataVik.Core.Resources.ExchangeRates),
                New ExportDataRow(ExportDataRows.ChartOfAccounts, Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.ChartOfAccount),
                New ExportDataRow(ExportDataRows.PartGroups, Global.QuataVik.Core.Resources.PartnersGroups),
                New ExportDataRow(ExportDataRows.Partners, Global.QuataVik.Core.Resources.Partners),
                New ExportDataRow(ExportDataRows.QntUnits, Global.QuataVik.Core.Resources.MeasureUnits),
                New ExportDataRow(ExportDataRows.MaterGrps, Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterGrps),
                New ExportDataRow(ExportDataRows.Materials, Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.Materials),
                New ExportDataRow(ExportDataRows.MTPriceList, Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.MTPrices),
                New ExportDataRow(ExportDataRows.Storages, Global.QuataVik.Core.Resources.Storages),
                New ExportDataRow(ExportDataRows.Services, Global.QuataVik.Core.Resources.Services),
                New ExportDataRow(ExportDataRows.ServPriceList, Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.ServPrices),
                New ExportDataRow(ExportDataRows.Banks, Global.QuataVik.Core.Resources.Banks),
                New ExportDataRow(ExportDataRows.AccountInBanks, Global.QuataVik.Core.Resources.AccountInBank),
                New ExportDataRow(ExportDataRows.Cashes, Global.QuataVik.Core.Resources.Cashes),
                New ExportDataRow(ExportDataRows.Countries, Global.QuataVik.Core.Resources.Countries),
                New ExportDataRow(ExportDataRows.Departments, Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.Departments),
                New ExportDataRow(ExportDataRows.Employees, Global.QuataVik.Core.Resources.Employees),
                New ExportDataRow(ExportDataRows.Formulas, Global.QuataVik.Core.Resources.Formulas),
                New ExportDataRow(ExportDataRows.AccCorrs, Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.AccCorrs),
                New ExportDataRow(ExportDataRows.Patterns, Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.Patterns),
               New ExportDataRow(ExportDataRows.StandartComments, Global.QuataVik.Core.Resources.StandartComments)
        }

        End Function
    End Class
End Namespace
