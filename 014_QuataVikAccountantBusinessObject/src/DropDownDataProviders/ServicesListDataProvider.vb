' Fills a services drop-down from the BOS.Cache services list, reusing its row schema, with no
' SQL. FillData calls GetList without arguments, adds every row and then returns the cache's TS.
' ReloadRequired asks the same services cache whether the caller's cached byte array is stale.
#Region "Namespaces"
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
#End Region

Namespace DropDownDataProviders

#Region "Услуги"
    Public Class ServicesListDataProvider
        Inherits DataProviderBase(Of ServicesCacheRow, BusinessObjectsServer)

#Region "Dummy EnsureTableAdapter"
        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property
#End Region
#Region "New"
        Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)

            ' The schema comes from the cache so the columns match ServicesCacheRow.
            Schema = BOS.Cache.Services.mRowSchema
        End Sub
#End Region

#Region "Fill Data"
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

            For Each Row As ServicesCacheRow In BOS.Cache.Services.GetList
                AddRow(Row)
            Next
            TS = BOS.Cache.Services.TS

        End Sub

        Public Overrides Function ReloadRequired(CachedTS() As Byte) As Boolean
            Return BOS.Cache.Services.ReloadRequired(CachedTS)
        End Function
#End Region
    End Class
#End Region

End Namespace
