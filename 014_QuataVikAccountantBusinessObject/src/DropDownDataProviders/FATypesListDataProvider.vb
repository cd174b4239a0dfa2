' Provides FATypes entries as drop-down rows from the BOS.Cache list rather than from SQL. The
' constructor stores a parent type and a tree flag and takes the cache's row schema. FillData
' passes both values to GetList, adds every row and returns the cache's TS by reference.
' ReloadRequired lets the FATypes cache decide whether the caller's cached byte array is out of
' date.
#Region " Imports "
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports DevExpress.ComponentModel
#End Region

Namespace DropDownDataProviders

#Region "Typy ECB"
    Public Class FATypesListDataProvider : Inherits DataProviderBase(Of FATypesCacheRow, BusinessObjectsServer)

        Private mParentFAType As String
        Private mSortAsTree As Boolean
#Region "Constructor"
        ''' <param name="ParentFAType">Коренной тип</param>
        ''' <param name="SortAsTree">Отображать дерево</param>
        Sub New(ByVal BOS As BusinessObjectsServer, Optional ParentFAType As String = "", Optional SortAsTree As Boolean = True)
            MyBase.New(BOS)
            mParentFAType = ParentFAType
            mSortAsTree = SortAsTree
            Me.Schema = BOS.Cache.FATypes.mRowSchema
        End Sub
#End Region
#Region " EnsureTableAdapter "
        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property
#End Region
#Region " FillData "
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

            ' The parent type and tree flag come straight from the constructor, where the defaults
            ' are an empty parent and tree sorting on.
            For Each Row As FATypesCacheRow In BOS.Cache.FATypes.GetList(mParentFAType, mSortAsTree)
                AddRow(Row)
            Next
            TS = BOS.Cache.FATypes.TS
        End Sub
#End Region
#Region "ReloadRequired"
        Public Overrides Function ReloadRequired(CachedTS() As Byte) As Boolean
            Return BOS.Cache.FATypes.ReloadRequired(CachedTS)
        End Function
#End Region

    End Class

#End Region

End Namespace
