' Fills a materials drop-down from the BOS.Cache materials list, reusing that cache's row schema,
' with no SQL involved. FillData calls GetList with two fixed empty strings, so the provider
' exposes no filter of its own, and then returns the cache's TS. ReloadRequired defers to the same
' cache.
#Region "Imports"
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
#End Region

Namespace DropDownDataProviders

#Region "Наименование материалов"

    Public Class MaterialsListDataProvider
        Inherits DataProviderBase(Of MaterialsCacheRow, BusinessObjectsServer)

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

            Schema = BOS.Cache.Materials.mRowSchema
        End Sub
#End Region

#Region "Fill Data"
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

            ' Both arguments are fixed, so every instance requests the same list.
            For Each Row As MaterialsCacheRow In BOS.Cache.Materials.GetList("", "")
                AddRow(Row)
            Next
            TS = BOS.Cache.Materials.TS

        End Sub

        Public Overrides Function ReloadRequired(CachedTS() As Byte) As Boolean
            Return BOS.Cache.Materials.ReloadRequired(CachedTS)
        End Function
#End Region
    End Class
#End Region

End Namespace
