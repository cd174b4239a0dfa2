' Fills a partners drop-down from the BOS.Cache partners list and reuses its row schema; no SQL is
' run. FillData passes a fixed empty string to GetList, so the provider exposes no filter, then
' adds each row and returns the cache's TS by reference. ReloadRequired leaves the staleness check
' to the partners cache.
#Region "Imports"
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
#End Region

Namespace DropDownDataProviders

#Region "Партнерi"
    Public Class PartnersListDataProvider
        Inherits DataProviderBase(Of PartnersCacheRow, BusinessObjectsServer)

#Region "Dummy EnsureTableAdapter"
        ''' <summary>
        ''' Returns False because rows come only from FillData's cache read.
        ''' </summary>
        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property
#End Region
#Region "New"
        Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)

            Schema = BOS.Cache.Partners.mRowSchema
        End Sub
#End Region

#Region "Fill Data"
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

            For Each Row As PartnersCacheRow In BOS.Cache.Partners.GetList("")
                AddRow(Row)
            Next
            TS = BOS.Cache.Partners.TS

        End Sub

        Public Overrides Function ReloadRequired(CachedTS() As Byte) As Boolean
            Return BOS.Cache.Partners.ReloadRequired(CachedTS)
        End Function
#End Region
    End Class
#End Region

End Namespace
