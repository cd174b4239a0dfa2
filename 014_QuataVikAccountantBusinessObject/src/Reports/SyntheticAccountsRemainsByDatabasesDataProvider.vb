' Produces the synthetic-accounts remains report across several databases. For each listed
' database it opens a separate server session, runs a plain SyntheticAccountsRemainsDataProvider
' with this provider's settings and appends all its rows. Rows come out grouped by database in
' list order, with no merging across databases, since AfterFillRows is overridden with an empty
' body. An empty list yields no rows.
Imports QuataVik.Accountant.BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider


Namespace Reports
    Public Class SyntheticAccountsRemainsByDatabasesDataProvider
        Inherits SyntheticAccountsRemainsDataProvider


        Private _databasesList As List(Of QuataVik.Core.Directories.DatabasesRow) = Nothing

        Sub New(ByVal bos As BusinessObjectsServer, listOfDatabases As List(Of QuataVik.Core.Directories.DatabasesRow))
            MyBase.New(bos)
            _databasesList = listOfDatabases
        End Sub


        Public Overrides ReadOnly Property IsSSQLBased As Boolean
            Get
                Return False
            End Get
        End Property


        Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef ts As Byte())
            For Each db As QuataVik.Core.Directories.DatabasesRow In _databasesList

                ' Each database gets its own server object, so DbName is set on its own connection
                ' manager, and Logout in Finally ends that session even when the inner report
                ' throws.
                Dim server As New BusinessObjectsServer(db.ServerName)
                Try
                    server.ConnectionManager().DbName = db.Name

                    Dim dp As New SyntheticAccountsRemainsDataProvider(server)
                    ' Settings are copied one by one; a setting added to the base provider is
                    ' passed on only if it is listed here.
                    dp.Date = MyBase.Date
                    dp.AccountCode = MyBase.AccountCode
                    dp.CurrCode = MyBase.CurrCode
                    dp.ReportCurrTypes = MyBase.ReportCurrTypes
                    dp.SyntAccBalanceTypes = MyBase.SyntAccBalanceTypes
                    dp.ShowLastLevel = MyBase.ShowLastLevel
                    dp.ShowPartners = MyBase.ShowPartners
                    dp.ShowAnalytics1 = MyBase.ShowAnalytics1
                    dp.ShowAnalytics2 = MyBase.ShowAnalytics2
                    dp.ShowNullRows = MyBase.ShowNullRows
                    dp.ShowAsTree = MyBase.ShowAsTree

                    dp.Execute(Nothing).ForEach(Sub(r) AddRow(r))

                Finally
                    server.Logout()
                End Try
            Next
        End Sub

        Protected Overrides Sub AfterFillRows(callback As Core.RowProcessedCallback)
        End Sub

    End Class

End Namespace
