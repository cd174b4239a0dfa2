' Two drop-down providers, one for first-group and one for second-group analytic names, fill their
' rows from the BOS.Cache lists rather than from SQL. Each constructor stores a node type, a
' parent account and a tree-sort flag. FillData later passes those three values to the matching
' cache list's GetList, adds every returned row, and then copies that cache's TS into the ByRef
' argument. ReloadRequired hands the caller's cached byte array to the same cache list, so filling
' and reload checks consult one source. The two classes differ only in cache list and row type, so
' a change to one usually needs mirroring in the other.
#Region "Imports"
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports System.ComponentModel
Imports DevExpress.ComponentModel
Imports System.Data.SqlClient
#End Region

Namespace DropDownDataProviders

#Region "Найменування аналітики 1 групи"
  Public Class AnalyticGroup1ListDataProvider
    Inherits DataProviderBase(Of AnalyticGroup1CacheRow, BusinessObjectsServer)


    Private mParentAccount As String
    Private mSortAsTree As Boolean
    Private mNodeType As ChartOfAccountsNodeType

#Region "Constructor"
    ''' <summary>
    ''' The defaults are Leaf nodes with tree sorting. The stored values are read only in FillData,
    ''' so they fix the list's content for this instance's lifetime.
    ''' </summary>
    Sub New(ByVal BOS As BusinessObjectsServer, Optional NodeType As ChartOfAccountsNodeType = ChartOfAccountsNodeType.Leaf, _
            Optional ParentAccount As String = "", Optional SortAsTree As Boolean = True)
      MyBase.New(BOS)
      mParentAccount = ParentAccount
      mSortAsTree = SortAsTree
      mNodeType = NodeType
    End Sub
#End Region

#Region "EnsureTableAdapter"
    ''' <summary>
    ''' Returns False because this provider builds no SQL; its rows come only from FillData reading
    ''' the cache.
    ''' </summary>
    Public Overrides ReadOnly Property IsSSQLBased() As Boolean
      Get
        Return False
      End Get
    End Property
#End Region

#Region "FillData"
    Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

      For Each Row As AnalyticGroup1CacheRow In BOS.Cache.AnalyticGroup1.GetList(mNodeType, mParentAccount, mSortAsTree)
        AddRow(Row)
      Next
      TS = BOS.Cache.AnalyticGroup1.TS
    End Sub
#End Region

#Region "ReloadRequired"
    Public Overrides Function ReloadRequired(CachedTS() As Byte) As Boolean
      Return BOS.Cache.AnalyticGroup1.ReloadRequired(CachedTS)
    End Function
#End Region

  End Class
#End Region

#Region "Найменування аналітики 2 групи"
  Public Class AnalyticGroup2ListDataProvider
    Inherits DataProviderBase(Of AnalyticGroup2CacheRow, BusinessObjectsServer)

    Private mParentAccount As String
    Private mSortAsTree As Boolean
    Private mNodeType As ChartOfAccountsNodeType

#Region "Constructor"
    Sub New(ByVal BOS As BusinessObjectsServer, Optional NodeType As ChartOfAccountsNodeType = ChartOfAccountsNodeType.Leaf, _
            Optional ParentAccount As String = "", Optional SortAsTree As Boolean = True)
      MyBase.New(BOS)
      mParentAccount = ParentAccount
      mSortAsTree = SortAsTree
      mNodeType = NodeType
    End Sub
#End Region

#Region "EnsureTableAdapter"
    Public Overrides ReadOnly Property IsSSQLBased() As Boolean
      Get
        Return False
      End Get
    End Property
#End Region

#Region "FillData"
    Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

      For Each Row As AnalyticGroup2CacheRow In BOS.Cache.AnalyticGroup2.GetList(mNodeType, mParentAccount, mSortAsTree)
        AddRow(Row)
      Next
      TS = BOS.Cache.AnalyticGroup2.TS
    End Sub
#End Region


#Region "ReloadRequired"
    Public Overrides Function ReloadRequired(CachedTS() As Byte) As Boolean
      Return BOS.Cache.AnalyticGroup2.ReloadRequired(CachedTS)
    End Function
#End Region

  End Class
#End Region

End Namespace
