' Provides the chart of accounts as drop-down rows taken from the BOS.Cache accounts list instead
' of a SQL query. The constructor copies the cache's row schema and stores five filter values.
' FillData passes them, plus a fixed True, to GetList, adds each row and returns the cache's TS
' through the ByRef argument. ReloadRequired leaves the staleness decision to the same accounts
' cache.
#Region " Imports "
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports DevExpress.ComponentModel
Imports System.Data.SqlClient

#End Region

Namespace DropDownDataProviders
    Public Class ChartOfAccountsDataProvider
        Inherits DataProviderBase(Of AccountsCacheRow, BusinessObjectsServer)

        Private mNodeType As ChartOfAccountsNodeType
        Private mStdCOAType As ChartOfAccountsPartnerIdentType
        Private mParentAccount As String
        Private mCurrencyCode As String
        Private mShowAsTree As Boolean

#Region " New "
        ''' <param name="ParentAccount">Коренной счет</param>
        ''' <param name="CurrencyCode">Код валюты</param>
        ''' <param name="ShowAsTree">Показывать счета в виде дерева</param>
        Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal NodeType As ChartOfAccountsNodeType = ChartOfAccountsNodeType.Leaf, Optional ByVal StdCOAType As ChartOfAccountsPartnerIdentType = ChartOfAccountsPartnerIdentType.All, Optional ParentAccount As String = "", Optional CurrencyCode As String = "", Optional ShowAsTree As Boolean = False)
            MyBase.New(BOS)
            ' The schema is taken from the accounts cache so the provider's columns describe
            ' AccountsCacheRow exactly as the cache defines it.
            Me.Schema = BOS.Cache.Accounts.mRowSchema
            mNodeType = NodeType
            mStdCOAType = StdCOAType
            mParentAccount = ParentAccount
            mCurrencyCode = CurrencyCode
            mShowAsTree = ShowAsTree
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

            ' The argument order must match GetList: node type, partner-ident type, parent
            ' account, currency code, tree flag, then the fixed True.
            For Each Row As AccountsCacheRow In BOS.Cache.Accounts.GetList(mNodeType, mStdCOAType, mParentAccount, mCurrencyCode, mShowAsTree, True)
                Me.AddRow(Row)
            Next
            TS = BOS.Cache.Accounts.TS
        End Sub
#End Region

#Region "ReloadRequired"
        Public Overrides Function ReloadRequired(CachedTS() As Byte) As Boolean
            Return BOS.Cache.Accounts.ReloadRequired(CachedTS)
        End Function
#End Region

    End Class

End Namespace
