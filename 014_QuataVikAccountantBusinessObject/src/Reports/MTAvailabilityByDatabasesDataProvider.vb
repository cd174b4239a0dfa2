' Builds one material availability report across several databases. For each database in the
' supplied list, it runs a separate MTAvailabilityDataProvider and merges that provider's rows
' into its own results. The inherited filter properties are copied into each per-database
' provider. When MaterialCode is set, it is resolved to a material ID separately in each database,
' so a database lacking that code contributes nothing. Each per-database server object is logged
' out once it has been used.
Namespace Reports
    Public Class MTAvailabilityByDatabasesDataProvider
        Inherits MTAvailabilityDataProvider
        Dim _databasesList As List(Of Core.Directories.DatabasesRow) = Nothing

        ''' <summary>
        ''' Empty or whitespace means no material filter, so MTID stays -1 for every database.
        ''' </summary>
        Property MaterialCode As String = String.Empty

        Sub New(bos As BusinessObjectsServer, listOfDatabases As List(Of Core.Directories.DatabasesRow))
            MyBase.New(bos)
            _databasesList = listOfDatabases
        End Sub

        Public Overrides ReadOnly Property IsSSQLBased As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Sub FillData(ByVal callback As Core.RowProcessedCallback, ByRef ts() As Byte)
            For Each db In _databasesList
                Dim Bos As New BusinessObjectsServer(db.ServerName)
                Bos.ConnectionManager.DbName = db.Name
                ' -1 is passed on as MTID when no material code is given.
                Dim mtID As Integer = -1
                If String.IsNullOrWhiteSpace(MaterialCode) = False Then
                    Dim mtRow = Bos.Cache.Materials.GetMaterialByCode(MaterialCode, True)
                    If mtRow IsNot Nothing Then
                        mtID = mtRow.MTID
                    Else
                        ' The code does not exist in this database, so its connection is released
                        ' and the loop moves to the next database.
                        Bos.Logout()
                        Continue For
                    End If
                End If
                Dim mtProvider As New MTAvailabilityDataProvider(Bos) With {
                    .AsOfDate = AsOfDate,
                    .Storage = Storage,
                    .MaterialGroup = MaterialGroup,
                    .MTID = mtID,
                    .AccountCode = AccountCode,
                    .ShowByDifferentAcc = ShowByDifferentAcc,
                    .ShowByDifferentParties = ShowByDifferentParties,
                    .PriceListType = PriceListType,
                    .CurrCode = CurrCode,
                    .MinQtys = MinQtys,
                    .MTCodeCaptionOption = MTCodeCaptionOption,
                    .MTGroupCodeCaptionOption = MTGroupCodeCaptionOption,
                    .StorageCodeCaptionOption = StorageCodeCaptionOption,
                    .ShowAlsoBadRows = ShowAlsoBadRows
                }
                ' The Finally block logs out even when Execute throws; the exception still
                ' propagates and stops the remaining databases from being read.
                Try
                    ' The nested provider runs with no callback, and each of its rows is appended
                    ' through the base AddRow.
                    mtProvider.Execute(Nothing).ForEach(Sub(row) MyBase.AddRow(row))
                Finally
                    Bos.Logout()
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Overridden empty without calling MyBase, so no base post-fill step runs on the merged
        ''' rows.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As Core.RowProcessedCallback)
        End Sub
    End Class
End Namespace
