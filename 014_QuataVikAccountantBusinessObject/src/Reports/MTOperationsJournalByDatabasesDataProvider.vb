' Builds one materials operations journal across several databases by running the single-database
' journal provider once per database and appending its rows here. For each database in the list it
' opens a fresh server connection and looks up any partner and material codes in that database.
' Databases where a requested code cannot be found are skipped. Each remaining database gets a
' nested provider that copies this provider's filters, and the connection is logged out
' afterwards.
Imports QuataVik.Core
Imports QuataVik.Core.MetaData

Namespace Reports
    Public Class MTOperationsJournalByDatabasesDataProvider
        Inherits MTOperationsJournalDataProvider


        Private _onlyForTAccount As Boolean
        ''' <summary>
        ''' Databases are processed in list order, so the rows of each database follow those of the
        ''' previous one.
        ''' </summary>
        Private _databasesList As List(Of QuataVik.Core.Directories.DatabasesRow) = Nothing

        Public Sub New(bos As BusinessObjectsServer, listOfDatabases As List(Of QuataVik.Core.Directories.DatabasesRow), Optional onlyForTAccount As Boolean = False)
            MyBase.New(bos, onlyForTAccount)
            _databasesList = listOfDatabases
            _onlyForTAccount = onlyForTAccount
        End Sub

        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Codes are used instead of IDs because IDs differ between databases; an empty or
        ''' whitespace code means no filter.
        ''' </summary>
        Public Property PartnerCode() As String = String.Empty

        Public Property MaterialCode() As String = String.Empty

        Protected Overrides Sub FillData(callback As QuataVik.Core.RowProcessedCallback, ByRef ts() As Byte)
            For Each dtRow In _databasesList
                Dim bos As BusinessObjectsServer = New BusinessObjectsServer(dtRow.ServerName)
                Try
                    bos.ConnectionManager().DbName = dtRow.Name
                    ' -1 marks an ID that is not resolved and is passed on as-is when its code is
                    ' empty.
                    Dim MTID = -1
                    Dim PartID = -1
                    Dim MaterialCodeIsEmpty = String.IsNullOrWhiteSpace(Me.MaterialCode)
                    Dim PartnerCodeIsEmpty = String.IsNullOrWhiteSpace(Me.PartnerCode)
                    If Not MaterialCodeIsEmpty OrElse Not PartnerCodeIsEmpty Then
                        If Not MaterialCodeIsEmpty Then
                            Dim mt = bos.Cache.Materials().GetMaterialByCode(Me.MaterialCode, True)
                            If mt IsNot Nothing Then
                                MTID = mt.MTID
                            End If
                        End If
                        If Not PartnerCodeIsEmpty Then
                            Dim prt = bos.Cache.Partners().GetPartnerByCode(Me.PartnerCode, True)
                            If prt IsNot Nothing Then
                                PartID = prt.PartID
                            End If
                        End If
                    End If
                    ' AndAlso binds tighter than OrElse. Example: a material code that is not
                    ' found with an empty partner code skips the database, and so does a found
                    ' material with a partner code that is not found.
                    If (Not MaterialCodeIsEmpty OrElse Not PartnerCodeIsEmpty) AndAlso (MTID = -1 AndAlso PartID = -1) _
                            OrElse (Not MaterialCodeIsEmpty AndAlso Not PartnerCodeIsEmpty) AndAlso (MTID = -1 OrElse PartID = -1) Then
                        Continue For
                    End If
                    Dim dp = New MTOperationsJournalDataProvider(bos, _onlyForTAccount) With {
                        .DateBegin = Me.DateBegin,
                        .DateEnd = Me.DateEnd,
                        .Storage = Me.Storage,
                        .MaterialGroup = Me.MaterialGroup,
                        .MTID = MTID,
                        .AccountCode = Me.AccountCode,
                        .PartnerID = PartID,
                        .OperationTypes = Me.OperationTypes,
                        .CurrCode = Me.CurrCode,
                        .ShowCurrencies = Me.ShowCurrencies,
                        .ShowSalePrice = Me.ShowSalePrice,
                        .ShowVATSumma = Me.ShowVATSumma,
                        .ShowParties = Me.ShowParties,
                        .MTCodeCaptionOption = Me.MTCodeCaptionOption,
                        .MTGroupCodeCaptionOption = Me.MTGroupCodeCaptionOption,
                        .StorageCodeCaptionOption = Me.StorageCodeCaptionOption,
                        .ShowMTAdditionalColumns = Me.ShowMTAdditionalColumns
                        }
                    dp.Execute(Nothing).ForEach(Sub(row) AddRow(row))
                Finally
                    ' Runs even when a lookup or the nested report throws, so each per-database
                    ' connection is closed.
                    bos.Logout()
                End Try
            Next

        End Sub

        ''' <summary>
        ''' The empty override means no step runs after the rows are filled.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(callback As QuataVik.Core.RowProcessedCallback)

        End Sub
    End Class
End Namespace
