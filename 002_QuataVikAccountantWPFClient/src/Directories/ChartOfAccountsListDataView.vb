' Lists chart-of-accounts entries for browsing, and as a drop-down that returns an account code
' and its name. The constructor stores every filter in a field and builds the first provider.
' After that, each filter property replaces the provider through RebuildDataProvider, which reads
' all the filter fields together. A nested provider subclass trims the filled rows when only
' accounts kept in a currency are wanted. The columns shown depend on ShortMode and on the number
' of analytics configured in BOS.Params.
Imports QuataVik.Accountant.WPFClient.TableViewBehavior
Imports QuataVik.Core.UI

Namespace Directories
Public Class ChartOfAccountsListDataView
    Inherits DataView(Of BusinessObjects.Directories.AccountsCacheRow, BusinessObjects.BusinessObjectsServer)
    ''' <summary>
    ''' This is set only in the constructor. Every provider is built with it, and it also decides
    ''' whether a tree view is offered.
    ''' </summary>
    Private mShowAsTree As Boolean
    ''' <summary>
    ''' This keeps the node type requested at construction, so that node type comes back when
    ''' ExcludePartGroups is cleared.
    ''' </summary>
    Private mNodeType As BusinessObjects.Directories.ChartOfAccountsNodeType
    Private mStdCOAType As BusinessObjects.Directories.ChartOfAccountsPartnerIdentType
    Private mParentAccount As String
    Private mCurrency As String
    ''' <summary>
    ''' These two flags start as False and have no constructor argument, so they only take effect
    ''' when their properties are set.
    ''' </summary>
    Private mOnlyHasCurrencyAccounts As Boolean
    Private mExcludePartGroups As Boolean

    Public Sub New(Optional ShortMode As Boolean = True,
                   Optional NodeType As BusinessObjects.Directories.ChartOfAccountsNodeType = BusinessObjects.Directories.ChartOfAccountsNodeType.All,
                   Optional StdCOAType As BusinessObjects.Directories.ChartOfAccountsPartnerIdentType = 6,
                   Optional ParentAccount As String = "",
                   Optional Currency As String = "",
                   Optional ShowAsTree As Boolean = False,
                   Optional applyDefaultDataViewDefinition As Boolean = True)
        mShowAsTree = ShowAsTree
        mNodeType = NodeType
        mStdCOAType = StdCOAType
        mParentAccount = ParentAccount
        mCurrency = Currency
        ' The first provider is the base type, so the currency-only trimming only applies once a
        ' filter property has rebuilt the provider.
        DataProvider = New BusinessObjects.DropDownDataProviders.ChartOfAccountsDataProvider(BOS, NodeType, StdCOAType, ParentAccount, Currency, mShowAsTree)
        With Columns
            ' ShortMode shows the plain account column. Otherwise the hierarchical code and the
            ' extra columns are shown. This choice does not depend on ShowAsTree.
            If Not ShortMode Then
                .Add("AccCodeForTree", Core.Resources.Account)
            Else
                .Add("Acc", Core.Resources.Account)
            End If
            .Add("Caption", Core.Resources.Name)
            .Add("TypeName", Core.Resources.TypeWord)
            If Not ShortMode Then
                .Add("ParentAcc", Core.Resources.Parent)
                .Add("OffBalance", BusinessObjects.Resources.Resources.AccOffBalanceShort)
                .Add("Ident", BusinessObjects.Resources.Resources.PartnerShort)
                ' The analytic columns follow the configured count: 0 shows neither column, 1
                ' shows Analytic1, and 2 shows both.
                If BOS.Params().AnalyticsCount <> 0 Then .Add("Analytic1", BusinessObjects.Resources.Resources.AnalyticGroup1Short)
                If BOS.Params().AnalyticsCount = 2 Then .Add("Analytic2", BusinessObjects.Resources.Resources.AnalyticGroup2Short)
                ' The description flag is turned into an image cell instead of being shown as True
                ' or False.
                With .Add("DescrExists", Core.Resources.Description)
                    .Converter = New Converters.BooleanToDescrExists
                    .Format = "Image"
                End With
            End If
        End With

        ' This runs after all the columns have been added, and passing False skips it.
        If applyDefaultDataViewDefinition Then Me.ApplyDefaultDataViewDefinition()
    End Sub

#Region "Filters"
    ' The provider takes its filters only in its constructor, so each filter set after the view is
    ' built makes a new provider from all the current values.

    Public Property PartIdent As BusinessObjects.Directories.ChartOfAccountsPartnerIdentType
        Get
            Return mStdCOAType
        End Get
        Set(value As BusinessObjects.Directories.ChartOfAccountsPartnerIdentType)
            mStdCOAType = value
            RebuildDataProvider()
        End Set
    End Property

    ''' <summary>
    ''' The parent account whose accounts are listed; empty lists all.
    ''' </summary>
    Public Property AccountFilterStr As String
        Get
            Return mParentAccount
        End Get
        Set(value As String)
            mParentAccount = value
            RebuildDataProvider()
        End Set
    End Property

    ''' <summary>
    ''' Only accounts kept in this currency are listed; empty lists all.
    ''' </summary>
    Public Property CurrencyFilterStr As String
        Get
            Return mCurrency
        End Get
        Set(value As String)
            mCurrency = value
            RebuildDataProvider()
        End Set
    End Property

    ''' <summary>
    ''' Only accounts kept in at least one currency are listed.
    ''' </summary>
    Public Property OnlyHasCurrencyAccounts As Boolean
        Get
            Return mOnlyHasCurrencyAccounts
        End Get
        Set(value As Boolean)
            mOnlyHasCurrencyAccounts = value
            RebuildDataProvider()
        End Set
    End Property

    ''' <summary>
    ''' Group accounts are left out, so only accounts that take entries are listed.
    ''' </summary>
    Public Property ExcludePartGroups As Boolean
        Get
            Return mExcludePartGroups
        End Get
        Set(value As Boolean)
            mExcludePartGroups = value
            RebuildDataProvider()
        End Set
    End Property

    ''' <summary>
    ''' Its callers set it to False: the list does not depend on remains at a date.
    ''' </summary>
    Public Property CheckRestForDate As Boolean

    Private Sub RebuildDataProvider()
        ' ExcludePartGroups replaces the node type with Leaf here without overwriting mNodeType.
        ' Each setter calls this method, so setting three filters one after another builds three
        ' providers, and only the last one is kept.
        DataProvider = New AccountsDataProvider(BOS, If(mExcludePartGroups, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, mNodeType), mStdCOAType, mParentAccount, mCurrency, mShowAsTree) With {.OnlyHasCurrencyAccounts = mOnlyHasCurrencyAccounts}
    End Sub

    ''' <summary>
    ''' The cache's account list, less the accounts kept in no currency when OnlyHasCurrencyAccounts is set.
    ''' </summary>
    Private Class AccountsDataProvider
        Inherits BusinessObjects.DropDownDataProviders.ChartOfAccountsDataProvider

        ''' <summary>
        ''' AfterFillRows reads this flag, and RebuildDataProvider sets it straight after
        ''' constructing the provider.
        ''' </summary>
        Public OnlyHasCurrencyAccounts As Boolean

        Sub New(ByVal BOS As BusinessObjects.BusinessObjectsServer, NodeType As BusinessObjects.Directories.ChartOfAccountsNodeType, StdCOAType As BusinessObjects.Directories.ChartOfAccountsPartnerIdentType, ParentAccount As String, CurrencyCode As String, ShowAsTree As Boolean)
            MyBase.New(BOS, NodeType, StdCOAType, ParentAccount, CurrencyCode, ShowAsTree)
        End Sub

        Protected Overrides Sub AfterFillRows(callback As Core.RowProcessedCallback)
            MyBase.AfterFillRows(callback)
            ' The base fill runs first, and then, if the flag is set, only rows with a CountCurr
            ' above zero are kept. For example, rows with counts 0, 1 and 3 leave the last two.
            If OnlyHasCurrencyAccounts Then SetRows(GetRows().Where(Function(row) row.CountCurr > 0).ToList())
        End Sub
    End Class
#End Region

    Public Overrides Function TreeViewAllowed(ByRef SetIsDefault As Boolean) As Boolean
        ' A tree view is offered only when the list was not already built as a tree, and either
        ' way it is not made the default.
        If mShowAsTree Then SetIsDefault = False Else SetIsDefault = False
        Return Not mShowAsTree
    End Function

    Public Overrides Function Caption() As String
        ' A view extension named in the schema supplies its own caption. Otherwise the standard
        ' chart-of-accounts title is used.
        If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
            Return BusinessObjects.Resources.Resources.ChartOfAccount
        Else
            Return DataProvider.Schema.Caption
        End If
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "AccountsList" 'должен быть уникален
        End Get
    End Property

    Public Overrides ReadOnly Property DataViewGroup As String
        Get
            Return "AccountsList" 'может быть одинаковым для разных Views
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Accounting_Lists_ChartOfAccounts"
        End Get
    End Property

    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ValueMemberLength() As Short
        Return 12
    End Function

    ''' <summary>
    ''' Choosing a row returns its account code as the value and its name as the comment.
    ''' </summary>
    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data(Index).Acc
    End Function

    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data(Index).Caption
    End Function

End Class

End Namespace
