' Produces synthetic account turnovers across several databases by running the ordinary turnovers
' provider once per database and merging its rows into this one. FillData walks the supplied
' database list in order, opens a server connection aimed at each database, and copies every
' report filter into a fresh per-database provider. Each database's rows are appended as they
' arrive, so the merged output keeps database list order.
Imports System.Collections.Generic
Imports QuataVik.Core.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider

Namespace Reports
Public Class SyntheticAccountsTurnoversByDatabasesDataProvider
    Inherits SyntheticAccountsTurnoversDataProvider

    ''' <summary>
    ''' Set only by the constructor; must not be Nothing when FillData runs, because For Each over
    ''' Nothing throws.
    ''' </summary>
    Private _databasesList As List(Of DatabasesRow) = Nothing
    Public Sub New(bos As BusinessObjectsServer, listOfDatabases As List(Of DatabasesRow))
        MyBase.New(bos)
        _databasesList = listOfDatabases
    End Sub

    Public Overrides ReadOnly Property IsSSQLBased As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub FillData(callback As QuataVik.Core.RowProcessedCallback, ByRef ts As Byte())
        For Each row As DatabasesRow In _databasesList
            Dim bos As New BusinessObjectsServer(row.ServerName)
            ' Setting the database name before the provider is built makes its query read that
            ' database.
            bos.ConnectionManager().DbName = row.Name

            Dim p As New SyntheticAccountsTurnoversDataProvider(bos) With {
                .DateBegin = Me.DateBegin,
                .DateEnd = Me.DateEnd,
                .AccountCode = Me.AccountCode,
                .CurrCode = Me.CurrCode,
                .ReportCurrTypes = Me.ReportCurrTypes,
                .SyntAccBalanceTypes = Me.SyntAccBalanceTypes,
                .ShowLastLevel = Me.ShowLastLevel,
                .ShowPartners = Me.ShowPartners,
                .ShowAnalytic1 = Me.ShowAnalytic1,
                .ShowAnalytic2 = Me.ShowAnalytic2,
                .ShowNullRows = Me.ShowNullRows,
                .ShowAsTree = Me.ShowAsTree
            }

            Try
                ' Each database's rows go straight into this provider's result; the callback and
                ' ts arguments are not passed on.
                p.Execute(Nothing).ForEach(Sub(row1 As DataRow)
                                               MyBase.AddRow(row1)
                                           End Sub)
            Finally
                ' Runs even when Execute throws, so every opened connection is logged out.
                bos.Logout()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Overriding with an empty body keeps the base post-fill step from running on the merged rows.
    ''' </summary>
    Protected Overrides Sub AfterFillRows(callback As QuataVik.Core.RowProcessedCallback)
    End Sub

End Class
End Namespace
