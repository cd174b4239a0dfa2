' Builds a report view of synthetic account balances at a date, in one of two modes chosen by the
' constructor: the current database, or a list of databases served by a separate data provider.
' Parameters registered in the constructor are read through typed properties, edited in the nested
' AccRemsShowDialog, copied to the data provider before loading, and then drive column visibility,
' footer sums and sorting in BeforeLoadData. The analytics count fixed at construction decides
' which analytics parameters, columns, checkboxes and context actions exist, so every use of
' ShowAnalytics1 or ShowAnalytics2 sits behind the same count checks. InitContextFunctions builds
' a context menu for the current selection whose actions open T-account, remains, journal and
' materials views, or create revaluation and closing documents from the selected rows. In tree
' mode partner rows hold the partner code in AccCode and the account code in PartCode, and the
' actions read them in that swapped order.
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core.UI.Inputs
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Xpf.LayoutControl
Imports System.Collections.Generic
Imports QuataVik.Accountant.BusinessObjects.Reports.PartnersRemainsDataProvider

Namespace Reports
    Public Class SyntheticAccountsRemainsDataView
        Inherits DataView(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow, BusinessObjects.BusinessObjectsServer)

        ''' <summary>
        ''' Lookup sources for the ReportCurrTypes and SyntAccBalanceTypes parameters. The dialog
        ''' passes these same instances to its drop-downs, so one object backs both the parameter
        ''' and its editor.
        ''' </summary>
        Private mReportCurrsDataView As ReportCurrsDataView = New ReportCurrsDataView
        Private mSyntheticAccountsBalanceTypesDataView As SyntheticAccountsBalanceTypesDataView = New SyntheticAccountsBalanceTypesDataView

        ''' <summary>
        ''' Set only through the write-only ShowForReval property. When True, the dialog passes a
        ''' different flag to the currency-type, balance-type and last-level editors, leaves out the
        ''' partner, analytics, zero-row and tree options, and appends "Reval" to its dialog name.
        ''' </summary>
        Private IsShowForReval As Boolean = False
        ''' <summary>
        ''' Number of analytics groups this view supports. It is forced to 2 in multi-database mode
        ''' and otherwise read from the server params. Every check is either &lt;&gt; 0 or = 2, so 0
        ''' turns off all analytics features, 1 turns on only group 1, and 2 turns on both.
        ''' </summary>
        Private AnalyticsCount As Integer

        ''' <summary>
        ''' Columns the user may choose from: the system columns added in the constructor plus, in
        ''' single-database mode only, the partner directory columns. PotentiallyColumns returns
        ''' this list.
        ''' </summary>
        Private mPotentiallyColumns As List(Of DataViewColumn)
        ''' <summary>
        ''' True when the constructor got a database list. It selects the provider, the name and the
        ''' help id, turns off the context menu and the tree option, and drops the tabbed layout in
        ''' the dialog.
        ''' </summary>
        Private _isFromDatabasesDataView As Boolean
        ''' <summary>
        ''' Only Nothing is tested, so passing any list, even an empty one, selects multi-database
        ''' mode. AnalyticsCount must be set before the parameters and columns are added, because
        ''' both blocks branch on it. For example, with a count of 1 the code registers
        ''' ShowAnalytics1, Analytic1Code, Analytic1Caption and Analytic1Row, and nothing for group
        ''' 2.
        ''' </summary>
        Public Sub New(Optional listOfDatabases As List(Of Core.Directories.DatabasesRow) = Nothing)
            MyBase.New()
            _isFromDatabasesDataView = (listOfDatabases IsNot Nothing)

            If _isFromDatabasesDataView Then
                AnalyticsCount = 2
                DataProvider = New BusinessObjects.Reports.SyntheticAccountsRemainsByDatabasesDataProvider(BOS, listOfDatabases)
            Else
                AnalyticsCount = BOS.Params.AnalyticsCount
                DataProvider = New BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider(BOS)
            End If

            ' The date defaults to the hosting environment's current date and the three code
            ' parameters default to empty strings. The two type parameters take the directory
            ' views above as their lookup sources.
            AddParameter("Date", Core.Resources.DateWord, Settings.HostingEnvironment.CurrentDate, "dd/MM/yy")
            AddParameter("AccountCode", Core.Resources.Account, "")
            AddParameter("CurrCode", Core.Resources.Curr, "")
            AddParameter("ReportCurrTypes", Core.Resources.ReportCurr, "", "", , mReportCurrsDataView)
            AddParameter("SyntAccBalanceTypes", QuataVik.Accountant.BusinessObjects.Resources.Resources.AccTypeBalance, "", "", , mSyntheticAccountsBalanceTypesDataView)

            ' Display switches, all off by default. The analytics switches are registered only for
            ' the groups that AnalyticsCount allows, which is why every later read of
            ' ShowAnalytics1 or ShowAnalytics2 is behind the same count test.
            AddParameter("ShowLastLevel", BusinessObjects.Resources.Resources.ShowLastLevel, False)
            AddParameter("ShowNames", Core.Resources.ShowNames, False)
            AddParameter("ShowPartners", Core.Resources.ShowPartners, False)
            If AnalyticsCount <> 0 Then
                AddParameter("ShowAnalytics1", BusinessObjects.Resources.Resources.ShowAnalytics1, False)
                If AnalyticsCount = 2 Then AddParameter("ShowAnalytics2", BusinessObjects.Resources.Resources.ShowAnalytics2, False)
            End If
            AddParameter("ShowNullRows", Core.Resources.ShowZeroRows, False)
            AddParameter("ShowAsTree", Core.Resources.TreeView, False)


            ' Every column is marked as a system column. Partner and analytics data come in two
            ' shapes: code and caption pairs for flat mode, and the PartnerRow, Analytic1Row and
            ' Analytic2Row marker columns for tree mode. BeforeLoadData shows at most one shape
            ' for each enabled option.
            With Columns
                ' The database name column exists only in multi-database mode and is added before
                ' all the others.
                If _isFromDatabasesDataView Then .Add("DatabaseName", Core.Resources.Database).isSystem = True

                .Add("AccCode", Core.Resources.Account).isSystem = True
                .Add("CurrCode", Core.Resources.Curr).isSystem = True
                .Add("Caption", Core.Resources.Name).isSystem = True
                .Add("PartCode", BusinessObjects.Resources.Resources.PartnerShort).isSystem = True
                .Add("PartCaption", Core.Resources.Name).isSystem = True
                If AnalyticsCount <> 0 Then
                    .Add("Analytic1Code", BusinessObjects.Resources.Resources.AnalyticGroup1Short).isSystem = True
                    .Add("Analytic1Caption", Core.Resources.Name).isSystem = True
                End If
                If AnalyticsCount = 2 Then
                    .Add("Analytic2Code", BusinessObjects.Resources.Resources.AnalyticGroup2Short).isSystem = True
                    .Add("Analytic2Caption", Core.Resources.Name).isSystem = True
                End If
                .Add("RemDbCurr", Core.Resources.CurrDb).isSystem = True
                .Add("RemCrCurr", Core.Resources.CurrCr).isSystem = True
                ' At construction only the national-currency debit and credit remains get footer
                ' sums. BeforeLoadData later turns footers on or off for these and the currency
                ' columns according to ShowLastLevel.
                With .Add("RemDbNCC", BusinessObjects.Resources.Resources.DebitNC)
                    .FooterSum = True
                    .isSystem = True
                End With
                With .Add("RemCrNCC", BusinessObjects.Resources.Resources.CreditNC)
                    .FooterSum = True
                    .isSystem = True
                End With
                .Add("PartnerRow", BusinessObjects.Resources.Resources.PartnerShort).isSystem = True
                If AnalyticsCount <> 0 Then
                    .Add("Analytic1Row", BusinessObjects.Resources.Resources.AnalyticGroup1).isSystem = True
                End If
                If AnalyticsCount = 2 Then
                    .Add("Analytic2Row", BusinessObjects.Resources.Resources.AnalyticGroup2).isSystem = True
                End If
                .Add("OffBalance", BusinessObjects.Resources.Resources.AccOffBalanceShort).isSystem = True

                ' The candidate list is copied from ViewList at this point, after all system
                ' columns have been added, so it misses any column added to Columns later. Partner
                ' directory columns are wrapped as DataViewColumn with True as the second argument
                ' and are not added in multi-database mode.
                mPotentiallyColumns = New List(Of DataViewColumn)
                mPotentiallyColumns.AddRange(.ViewList)
                If Not _isFromDatabasesDataView Then
                    For Each dc As Core.DataColumn In BOS.Cache.Partners.GetDataViewColumns(Core.Resources.Partner, "", "", False, False, True)
                        mPotentiallyColumns.Add(New DataViewColumn(dc, True))
                    Next
                End If
            End With
        End Sub

        ''' <summary>
        ''' Returns the list built once in the constructor; every caller gets the same instance.
        ''' </summary>
        Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
            Get
                Return mPotentiallyColumns
            End Get
        End Property

        ''' <summary>
        ''' Users may not change sorting; BeforeLoadData sets or removes the sort itself.
        ''' </summary>
        Public Overrides ReadOnly Property AllowChangeSorting As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Tree display is allowed exactly when the ShowAsTree parameter is on, and SetIsDefault is
        ''' always set to True through the reference.
        ''' </summary>
        Public Overrides Function TreeViewAllowed(ByRef SetIsDefault As Boolean) As Boolean
            SetIsDefault = True
            Return ShowAsTree
        End Function

        ''' <summary>
        ''' The tree hierarchy is built from the row fields named by these three functions:
        ''' AccCodeForTree is a node's key, Parent refers to its parent's key, and Leaf marks nodes
        ''' without children.
        ''' </summary>
        Public Overrides Function KeyFieldName() As String
            Return "AccCodeForTree"
        End Function

        Public Overrides Function ParentFieldName() As String
            Return "Parent"
        End Function

        Public Overrides Function IsLeafFieldName() As String
            Return "Leaf"
        End Function

        ''' <summary>
        ''' Tree nodes open expanded.
        ''' </summary>
        Public Overrides Function ShowExpanded() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Must be set before the dialog is shown, because AccRemsShowDialog reads IsShowForReval
        ''' both while it builds its controls and when it applies values.
        ''' </summary>
        Public WriteOnly Property ShowForReval As Boolean
            Set(value As Boolean)
                IsShowForReval = value
            End Set
        End Property

#Region "Parameters"
        ''' <summary>
        ''' Typed wrappers over the parameters registered in the constructor. Each getter returns
        ''' the stored Value converted to the property's type, and each string key must match the
        ''' name passed to AddParameter.
        ''' </summary>
        Public Property [Date]() As Date
            Get
                Return Parameters("Date").Value
            End Get
            Set(ByVal value As Date)
                Parameters("Date").Value = value
            End Set
        End Property
        Public Property AccountCode() As String
            Get
                Return Parameters("AccountCode").Value
            End Get
            Set(ByVal value As String)
                Parameters("AccountCode").Value = value
            End Set
        End Property
        Public Property CurrCode() As String
            Get
                Return Parameters("CurrCode").Value
            End Get
            Set(ByVal value As String)
                Parameters("CurrCode").Value = value
            End Set
        End Property
        ''' <summary>
        ''' Report currency type code, always compared as a string. "1" hides the currency columns
        ''' and currency-only actions, "2" hides the national-currency columns, and any other value
        ''' keeps both.
        ''' </summary>
        Public Property ReportCurrTypes() As String
            Get
                Return Parameters("ReportCurrTypes").Value
            End Get
            Set(ByVal value As String)
                Parameters("ReportCurrTypes").Value = value
            End Set
        End Property
        ''' <summary>
        ''' Balance type code; only the value "3" makes the OffBalance column visible.
        ''' </summary>
        Public Property SyntAccBalanceTypes() As String
            Get
                Return Parameters("SyntAccBalanceTypes").Value
            End Get
            Set(ByVal value As String)
                Parameters("SyntAccBalanceTypes").Value = value
            End Set
        End Property

        ''' <summary>
        ''' When on, footer sums are enabled and, if no column is sorted, rows are sorted by
        ''' account. In the dialog it takes part in the lock rules with tree mode.
        ''' </summary>
        Public Property ShowLastLevel() As Boolean
            Get
                Return Parameters("ShowLastLevel").Value
            End Get
            Set(ByVal value As Boolean)
                Parameters("ShowLastLevel").Value = value
            End Set
        End Property

        Public Property ShowNames() As Boolean
            Get
                Return Parameters("ShowNames").Value
            End Get
            Set(ByVal value As Boolean)
                Parameters("ShowNames").Value = value
            End Set
        End Property
        Public Property ShowPartners() As Boolean
            Get
                Return Parameters("ShowPartners").Value
            End Get
            Set(ByVal value As Boolean)
                Parameters("ShowPartners").Value = value
            End Set
        End Property
        ''' <summary>
        ''' Read only after AnalyticsCount &lt;&gt; 0 has been checked, because otherwise the
        ''' parameter was never registered.
        ''' </summary>
        Public Property ShowAnalytics1() As Boolean
            Get
                Return Parameters("ShowAnalytics1").Value
            End Get
            Set(ByVal value As Boolean)
                Parameters("ShowAnalytics1").Value = value
            End Set
        End Property
        ''' <summary>
        ''' Read only after AnalyticsCount = 2 has been checked, because otherwise the parameter was
        ''' never registered.
        ''' </summary>
        Public Property ShowAnalytics2() As Boolean
            Get
                Return Parameters("ShowAnalytics2").Value
            End Get
            Set(ByVal value As Boolean)
                Parameters("ShowAnalytics2").Value = value
            End Set
        End Property
        Public Property ShowNullRows() As Boolean
            Get
                Return Parameters("ShowNullRows").Value
            End Get
            Set(ByVal value As Boolean)
                Parameters("ShowNullRows").Value = value
            End Set
        End Property


        ''' <summary>
        ''' Switches between flat and tree layout. It changes which partner and analytics columns
        ''' appear, which context actions are offered, and how partner rows are read by the actions.
        ''' </summary>
        Public Property ShowAsTree() As Boolean
            Get
                Return Parameters("ShowAsTree").Value
            End Get
            Set(ByVal value As Boolean)
                Parameters("ShowAsTree").Value = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Name and help id differ between the two modes. The dialog builds its own name from this
        ''' value, so each mode also gets its own dialog name.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return If(_isFromDatabasesDataView, "SyntheticAccountsRemainsByDatabases", "SyntheticAccountsRemains")
            End Get
        End Property

        ''' <summary>
        ''' Both modes belong to the same group.
        ''' </summary>
        Public Overrides ReadOnly Property DataViewGroup() As String
            Get
                Return "AccountsRemains"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return If(_isFromDatabasesDataView, "Accounting_Reports_Remains_by_Databases", "Accounting_Reports_Remains")
            End Get
        End Property

        ''' <summary>
        ''' Uses the schema caption when the schema names a data-view extension and the generic
        ''' balance word otherwise, followed by the word "at" and the date in FormatDDMMYY form.
        ''' </summary>
        Public Overrides Function Caption() As String
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return BusinessObjects.Resources.Resources.Balance & " " & Core.Resources.At & " " & [Date].FormatDDMMYY
            Else
                Return DataProvider.Schema.Caption & " " & Core.Resources.At & " " & [Date].FormatDDMMYY
            End If
        End Function

        ''' <summary>
        ''' The currency suffix is added only when a non-blank currency code is set and
        ''' ReportCurrTypes is "1". For CurrCode " EUR " the tooltip ends with " - (EUR)" because
        ''' the code is trimmed.
        ''' </summary>
        Public Overrides Function CaptionToolTip() As String
            Return String.Format(BusinessObjects.Resources.Resources.RemainsforDate, [Date].FormatDDMMYY) & If(Not String.IsNullOrWhiteSpace(CurrCode) AndAlso ReportCurrTypes = "1", " - (" & CurrCode.Trim & ")", "")
        End Function

        ''' <summary>
        ''' When the schema has no data-view extension name, no loading indicator is shown;
        ''' otherwise the base class decides.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                    Return LoadIndication.None
                End If
                Return MyBase.LoadingIndication
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Parameters are edited in the nested AccRemsShowDialog, and its ShowDialog result is
        ''' returned unchanged.
        ''' </summary>
        Protected Overrides Function ShowDialog(useParamValues As Boolean, isRefreshMode As Boolean) As Boolean
            Return (New AccRemsShowDialog(Me)).ShowDialog(useParamValues, isRefreshMode)
        End Function

        ''' <summary>
        ''' Copies each parameter onto the provider before loading; the cast requires the provider
        ''' to be, or derive from, SyntheticAccountsRemainsDataProvider. The analytics flags use
        ''' AndAlso, so a parameter is read only when the count guarantees it was registered: with a
        ''' count of 1, ShowAnalytics2 is never evaluated and the provider gets False. ShowNames is
        ''' not copied; in this view it only controls the Caption column.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            Dim dp = CType(DataProvider, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider)
            dp.Date = [Date]
            dp.AccountCode = AccountCode
            dp.CurrCode = CurrCode
            dp.ReportCurrTypes = ReportCurrTypes
            dp.SyntAccBalanceTypes = SyntAccBalanceTypes
            dp.ShowLastLevel = ShowLastLevel
            dp.ShowPartners = ShowPartners
            dp.ShowAnalytics1 = AnalyticsCount <> 0 AndAlso ShowAnalytics1
            dp.ShowAnalytics2 = AnalyticsCount = 2 AndAlso ShowAnalytics2
            dp.ShowNullRows = ShowNullRows
            dp.ShowAsTree = ShowAsTree
        End Sub

        ''' <summary>
        ''' Runs after the base preparation and sets visibility, footer sums and sorting from the
        ''' parameters. With currency type "1", valutIsVisible is False and nativeCurrIsVisible is
        ''' True, so CurrCode and the currency remains are hidden and the national-currency remains
        ''' are shown. Type "2" is the reverse, and any other value shows both groups.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            MyBase.BeforeLoadData(dvp)
            With dvp
                Dim valutIsVisible As Boolean = ReportCurrTypes <> "1"
                Dim nativeCurrIsVisible As Boolean = ReportCurrTypes <> "2"
                .ColumnVisible("CurrCode") = valutIsVisible
                .ColumnVisible("RemDbCurr") = valutIsVisible
                .ColumnVisible("RemCrCurr") = valutIsVisible
                .ColumnVisible("RemDbNCC") = nativeCurrIsVisible
                .ColumnVisible("RemCrNCC") = nativeCurrIsVisible
                .ColumnVisible("Caption") = ShowNames
                ' Each partner or analytics option shows either its tree marker column (tree mode)
                ' or its code and caption columns (flat mode), never both. With the option off,
                ' all of its columns are hidden.
                .ColumnVisible("PartnerRow") = ShowPartners AndAlso ShowAsTree
                .ColumnVisible("PartCode") = ShowPartners AndAlso Not ShowAsTree
                .ColumnVisible("PartCaption") = ShowPartners AndAlso Not ShowAsTree
                If AnalyticsCount <> 0 Then
                    .ColumnVisible("Analytic1Row") = ShowAnalytics1 AndAlso ShowAsTree
                    .ColumnVisible("Analytic1Code") = ShowAnalytics1 AndAlso Not ShowAsTree
                    .ColumnVisible("Analytic1Caption") = ShowAnalytics1 AndAlso Not ShowAsTree
                End If
                If AnalyticsCount = 2 Then
                    .ColumnVisible("Analytic2Row") = ShowAnalytics2 AndAlso ShowAsTree
                    .ColumnVisible("Analytic2Code") = ShowAnalytics2 AndAlso Not ShowAsTree
                    .ColumnVisible("Analytic2Caption") = ShowAnalytics2 AndAlso Not ShowAsTree
                End If
                .ColumnVisible("OffBalance") = (SyntAccBalanceTypes = "3")
                ' ValutIsEmpty is True when a currency code was given. Footer sums are on only
                ' with ShowLastLevel. The currency-amount footers also need a currency code, so
                ' when there is no currency filter, rows in several currencies are not summed into
                ' one footer.
                Dim ValutIsEmpty As Boolean = Not String.IsNullOrWhiteSpace(CurrCode)
                .ColumnFooterSum("RemDbNCC") = ShowLastLevel
                .ColumnFooterSum("RemCrNCC") = ShowLastLevel
                .ColumnFooterSum("RemDbCurr") = ShowLastLevel AndAlso ValutIsEmpty
                .ColumnFooterSum("RemCrCurr") = ShowLastLevel AndAlso ValutIsEmpty

                ' When nothing is sorted and the report shows last-level accounts without
                ' partners, rows are sorted by account and, if the currency column is visible,
                ' then by currency. An existing sort is kept only at the last level; otherwise it
                ' is removed.
                If Not .IsSorted Then
                    If ShowLastLevel AndAlso Not ShowPartners Then
                        .ColumnSortOrder("AccCode") = DevExpress.Data.ColumnSortOrder.Ascending
                        If valutIsVisible Then .ColumnSortOrder("CurrCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    End If
                ElseIf Not ShowLastLevel Then
                    .RemoveSort()
                End If
            End With
        End Sub

        ''' <summary>
        ''' Parameter dialog for this view. Prepare builds the editors from the view's current
        ''' values or from defaults, the EditValueChanged handlers keep the tree, last-level,
        ''' partner and analytics options consistent, and ApplyParams writes the editor values back
        ''' to the view's parameters.
        ''' </summary>
        Private Class AccRemsShowDialog
            Inherits DataViewParametersDialogWindow
            Private mDataView As SyntheticAccountsRemainsDataView

            Public Sub New(dataView As SyntheticAccountsRemainsDataView)
                MyBase.New(dataView, Nothing)
                mDataView = dataView
            End Sub

            ''' <summary>
            ''' useParamValues chooses between the view's current values and the defaults: current
            ''' date, empty codes, "1" for both type codes, names on, other switches off.
            ''' isRefreshMode hides the store-values button and collapses the tree option.
            ''' </summary>
            Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)
                Caption = BusinessObjects.Resources.Resources.Balance
                Name = mDataView.Name & If(mDataView.IsShowForReval, "Reval", "")
                HelpId = mDataView.HelpID
                Dim mainGroup As LayoutGroup = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group)
                Dim dateCE As DateEditControl = AddDateControl(mainGroup, "Date", Core.Resources.DateWord)
                dateCE.EditValue = If(useParamValues, mDataView.Date, Settings.HostingEnvironment.CurrentDate)
                AddSpecialDateButton(mainGroup, dateCE)
                If Not isRefreshMode Then
                    AddStoreValuesButton(mainGroup)
                End If
                Dim Tabcontrol As DevExpress.Xpf.Core.DXTabControl = Nothing
                Dim DefineOptionsGroup As LayoutGroup = Nothing


                ' Only single-database mode gets a tab control with a General tab. In
                ' multi-database mode DefineOptionsGroup stays Nothing, and the option editors are
                ' added with a Nothing group.
                If Not mDataView._isFromDatabasesDataView Then
                    Tabcontrol = AddTabControl(Nothing)
                    DefineOptionsGroup = Me.AddTabedGroup(Tabcontrol, Core.Resources.General)
                End If

                ' The account lookup lists every node type and every partner identification type,
                ' so both summary and leaf accounts can be chosen.
                Dim accLookUp As DropDownControl = AddDropDownControl(DefineOptionsGroup, "AccountCode", Core.Resources.Account, New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All))
                accLookUp.Code = If(useParamValues, mDataView.AccountCode, String.Empty)
                Dim currLookUp As DropDownControl = AddDropDownControl(DefineOptionsGroup, "CurrCode", Core.Resources.Curr, New Core.UI.Directories.CurrencyDataView(True))
                currLookUp.Code = If(useParamValues, mDataView.CurrCode, String.Empty)

                ' Both type drop-downs use the view's own lookup instances. Their last argument is
                ' False in reval mode, and both default to "1" when stored values are not used.
                Dim repairedReportCurrTypes As DropDownControl = AddDropDownControl(DefineOptionsGroup, "ReportCurrTypes", Core.Resources.ReportCurr, mDataView.mReportCurrsDataView, True, False, Not mDataView.IsShowForReval)
                repairedReportCurrTypes.Code = If(useParamValues, mDataView.ReportCurrTypes, "1")
                Dim repairedSyntAccBalanceTypes As DropDownControl = AddDropDownControl(DefineOptionsGroup, "SyntAccBalanceTypes", BusinessObjects.Resources.Resources.AccTypeBalance, mDataView.mSyntheticAccountsBalanceTypesDataView, True, False, Not mDataView.IsShowForReval)
                repairedSyntAccBalanceTypes.Code = If(useParamValues, mDataView.SyntAccBalanceTypes, "1")
                AddLine(DefineOptionsGroup)


                ' Kept in a WithEvents field so that its changes drive the lock handlers below.
                ' Its checked state is assigned only after the other checkbox fields exist.
                CE_ShowLastLevel = AddBooleanControl(DefineOptionsGroup, "ShowLastLevel", BusinessObjects.Resources.Resources.ShowLastLevel, Not mDataView.IsShowForReval, False)

                Dim ShowNames As CheckEdit = AddBooleanControl(DefineOptionsGroup, "ShowNames", Core.Resources.ShowNames)
                ShowNames.IsChecked = If(useParamValues, mDataView.ShowNames, True)


                ' Reval mode skips the partner, analytics, zero-row and tree options entirely, so
                ' those CE_ fields stay Nothing. ApplyParams and the last-level handler test
                ' IsShowForReval before they touch them.
                If Not mDataView.IsShowForReval Then
                    CE_ShowPartners = AddBooleanControl(DefineOptionsGroup, "ShowPartners", Core.Resources.ShowPartners)
                    If mDataView.AnalyticsCount <> 0 Then
                        CE_ShowAnalytic1 = AddBooleanControl(DefineOptionsGroup, "ShowAnalytics1", BusinessObjects.Resources.Resources.ShowAnalytics1)
                        If mDataView.AnalyticsCount = 2 Then
                            CE_ShowAnalytic2 = AddBooleanControl(DefineOptionsGroup, "ShowAnalytics2", BusinessObjects.Resources.Resources.ShowAnalytics2)
                        End If
                    End If


                    Dim _ShowNullRows As CheckEdit = AddBooleanControl(DefineOptionsGroup, "ShowNullRows", Core.Resources.ShowZeroRows)
                    _ShowNullRows.IsChecked = If(useParamValues, mDataView.ShowNullRows, False)


                    ' The tree option exists only in single-database mode. In refresh mode its
                    ' layout item is collapsed so the layout cannot be changed on refresh;
                    ' otherwise a columns-selection tab is added beside the General tab.
                    If Not mDataView._isFromDatabasesDataView Then
                        CE_ShowAsTree = AddBooleanControl(DefineOptionsGroup, "ShowAsTree", Core.Resources.TreeView)
                        If isRefreshMode Then
                            CType(CType(CE_ShowAsTree, System.Windows.FrameworkElement).Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
                        Else
                            AddColumnsSelectionTab(Tabcontrol, DefineOptionsGroup, DefineOptionsGroup)
                        End If
                        ' Check states are assigned only after every CE_ field has been created,
                        ' because setting IsChecked can raise EditValueChanged, and the handlers
                        ' read the other CE_ fields. ShowAsTree is set first, then ShowLastLevel,
                        ' then partners and analytics.
                        CType(CE_ShowAsTree, CheckEdit).IsChecked = If(useParamValues, mDataView.ShowAsTree, False)
                    End If

                    CE_ShowLastLevel.IsChecked = If(useParamValues, mDataView.ShowLastLevel, False)
                    CE_ShowPartners.IsChecked = If(useParamValues, mDataView.ShowPartners, False)
                    If mDataView.AnalyticsCount <> 0 Then
                        CE_ShowAnalytic1.IsChecked = If(useParamValues, mDataView.ShowAnalytics1, False)
                        If mDataView.AnalyticsCount = 2 Then
                            CE_ShowAnalytic2.IsChecked = If(useParamValues, mDataView.ShowAnalytics2, False)
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Runs after the base ApplyParams. The last-level, partner and analytics values come
            ''' straight from the CE_ fields; the rest are read by name through Value. Options that
            ''' reval mode never created are left unchanged, and ShowAsTree is not written in
            ''' refresh mode or multi-database mode, so the layout stays as it was.
            ''' </summary>
            Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
                MyBase.ApplyParams(useParamValues, isRefreshMode)
                With mDataView
                    .Date = CDate(Value("Date"))
                    .AccountCode = CStr(Value("AccountCode"))
                    .CurrCode = CStr(Value("CurrCode"))
                    .ReportCurrTypes = CStr(Value("ReportCurrTypes"))
                    .SyntAccBalanceTypes = CStr(Value("SyntAccBalanceTypes"))
                    .ShowLastLevel = CE_ShowLastLevel.IsChecked.Value
                    .ShowNames = CBool(Value("ShowNames"))
                    If Not .IsShowForReval Then
                        .ShowPartners = CE_ShowPartners.IsChecked
                        If .AnalyticsCount <> 0 Then
                            .ShowAnalytics1 = CE_ShowAnalytic1.IsChecked.Value
                            If .AnalyticsCount = 2 Then .ShowAnalytics2 = CE_ShowAnalytic2.IsChecked.Value
                        End If
                        .ShowNullRows = CBool(Value("ShowNullRows"))
                        If Not isRefreshMode AndAlso Not mDataView._isFromDatabasesDataView Then .ShowAsTree = CE_ShowAsTree.IsChecked.Value
                    End If
                End With
            End Sub

            ''' <summary>
            ''' Used only in single-database, non-reval mode. With tree mode on, checking last level
            ''' clears and locks the partner and analytics boxes, and unchecking unlocks them. In
            ''' either layout the tree box is read-only while last level is checked. Example: tree
            ''' on, last level checked gives unchecked, read-only partners and a read-only tree box.
            ''' Exceptions go to the shared error handler.
            ''' </summary>
            Private WithEvents CE_ShowLastLevel As CheckEditExt
            Private Sub CE_ShowLastLevel_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowLastLevel.EditValueChanged
                Try
                    If mDataView._isFromDatabasesDataView Then
                        Exit Sub
                    End If
                    If Not mDataView.IsShowForReval Then
                        If CType(CE_ShowAsTree, CheckEdit).IsChecked.Value Then
                            Dim ShowLastLevel As Boolean = CType(CE_ShowLastLevel, CheckEdit).IsChecked.Value
                            If ShowLastLevel Then
                                UnchackPartnersAndAnalytics()
                            End If
                            CE_ShowPartners.IsReadOnly = ShowLastLevel
                            If mDataView.AnalyticsCount <> 0 Then
                                CE_ShowAnalytic1.IsReadOnly = ShowLastLevel
                                If mDataView.AnalyticsCount = 2 Then CE_ShowAnalytic2.IsReadOnly = ShowLastLevel
                            End If
                        End If
                        CE_ShowAsTree.IsReadOnly = CType(CE_ShowLastLevel, CheckEdit).IsChecked.Value
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Mirror of the last-level handler. Checking tree mode locks last level, and if last
            ''' level is already checked, the partner and analytics boxes are cleared and locked;
            ''' unchecking tree mode unlocks them. Together the two handlers stop the user from
            ''' combining tree mode and last level with partners or analytics.
            ''' </summary>
            Private WithEvents CE_ShowAsTree As CheckEditExt
            Private Sub CE_ShowAsTree_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowAsTree.EditValueChanged
                Try
                    CE_ShowLastLevel.IsReadOnly = CType(CE_ShowAsTree, CheckEdit).IsChecked.Value
                    If CType(CE_ShowLastLevel, CheckEdit).IsChecked.Value Then

                        Dim ShowAsTree As Boolean = CType(CE_ShowAsTree, CheckEdit).IsChecked.Value
                        If ShowAsTree Then
                            UnchackPartnersAndAnalytics()
                        End If
                        CE_ShowPartners.IsReadOnly = ShowAsTree
                        If mDataView.AnalyticsCount <> 0 Then
                            CE_ShowAnalytic1.IsReadOnly = ShowAsTree
                            If mDataView.AnalyticsCount = 2 Then CE_ShowAnalytic2.IsReadOnly = ShowAsTree
                        End If
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Clears only the partner box and the analytics boxes that the count allows; callers
            ''' set their read-only state separately.
            ''' </summary>
            Private Sub UnchackPartnersAndAnalytics()
                CE_ShowPartners.IsChecked = False
                If mDataView.AnalyticsCount <> 0 Then
                    CE_ShowAnalytic1.IsChecked = False
                    If mDataView.AnalyticsCount = 2 Then CE_ShowAnalytic2.IsChecked = False
                End If
            End Sub

            ''' <summary>
            ''' Any partner or analytics change locks last level again while tree mode is on.
            ''' </summary>
            Private WithEvents CE_ShowPartners As CheckEditExt
            Private Sub CE_ShowPartners_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowPartners.EditValueChanged
                Define_CE_ShowLastLevel_IsReadonly()
            End Sub

            Private WithEvents CE_ShowAnalytic1 As CheckEditExt
            Private Sub CE_ShowAnalytic1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowAnalytic1.EditValueChanged
                Define_CE_ShowLastLevel_IsReadonly()
            End Sub

            Private WithEvents CE_ShowAnalytic2 As CheckEditExt
            Private Sub CE_ShowAnalytic2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowAnalytic2.EditValueChanged
                Define_CE_ShowLastLevel_IsReadonly()
            End Sub

            ''' <summary>
            ''' Only ever sets last level to read-only, and only when tree mode is checked;
            ''' unlocking it is left to the tree handler.
            ''' </summary>
            Private Sub Define_CE_ShowLastLevel_IsReadonly()
                Try
                    If mDataView._isFromDatabasesDataView Then
                        Exit Sub
                    End If
                    If CType(CE_ShowAsTree, CheckEdit).IsChecked.Value Then
                        CE_ShowLastLevel.IsReadOnly = True
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub
        End Class

#Region "Button Click Functions"

        ''' <summary>
        ''' Double-click or default action opens the T-account.
        ''' </summary>
        Protected Overrides Function GetDefaultFunction() As String
            Return "ShowTAccount"
        End Function

        ''' <summary>
        ''' Rebuilds the context actions for the current selection. Nothing is offered in
        ''' multi-database mode or when no row is focused. Each action is added only when
        ''' BOS.UserAccess grants its navigation command. With several rows the choice depends on
        ''' layout and currency type; with one row it depends on the kind of row.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()

            If CurrentViewPanel Is Nothing OrElse _isFromDatabasesDataView Then
                Exit Sub
            End If


            With CurrentViewPanel
                If IsNothing(.FocusedRow) Then
                    Exit Sub
                End If
                ' Several rows: T-account is always offered. Tree mode opens the partner T-account
                ' with showAsTree True, so partner rows are read with swapped codes, and adds
                ' analytics remains within the count. Flat mode adds only the partner T-account
                ' and partner remains.
                If .GetSelectedCount > 1 Then

                    If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.TAccount, True) Then
                        .AddContextFunction("ContextFunctions", "ShowTAccount", BusinessObjects.Resources.Resources.TAccount, AddressOf ShowTAccount, "", "", False, True)
                    End If
                    If ShowAsTree Then
                        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, True) Then
                            .AddContextFunction("ContextFunctions", "ShowPartTAccount", BusinessObjects.Resources.Resources.PartTAccount, Sub() FuncShowPartTAccount(True), "", "", False, True)
                        End If
                        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersRemains, True) Then
                            .AddContextFunction("ContextFunctions", "ShowPartnerRemains", BusinessObjects.Resources.Resources.OLAPPartRemains, AddressOf ShowPartnerRemains, "", "", False, True)
                        End If
                        If AnalyticsCount <> 0 Then
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.Analytic1Remains, True) Then
                                .AddContextFunction("ContextFunctions", "ShowAnalytic1Remains", BusinessObjects.Resources.Resources.Analytic1Remains, Sub() ShowAnalyticRemains(1), "", "", False, True)
                            End If
                            If AnalyticsCount = 2 Then
                                If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.Analytic2Remains, True) Then
                                    .AddContextFunction("ContextFunctions", "ShowAnalytic2Remains", BusinessObjects.Resources.Resources.Analytic2Remains, Sub() ShowAnalyticRemains(2), "", "", False, True)
                                End If
                            End If
                        End If
                    Else
                        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, True) Then
                            .AddContextFunction("ContextFunctions", "ShowPartTAccount", BusinessObjects.Resources.Resources.PartTAccount, Sub() FuncShowPartTAccount(False), "", "", False, True)
                        End If
                        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersRemains, True) Then
                            .AddContextFunction("ContextFunctions", "ShowPartnerRemains", BusinessObjects.Resources.Resources.OLAPPartRemains, AddressOf ShowPartnerRemains, "", "", False, True)
                        End If
                    End If
                    ' Group revaluation and account closing are offered only when currency amounts
                    ' are in the report (type not "1"). Partner revaluation and closing also need
                    ' tree mode, where partner rows appear, and partner revaluation reuses the
                    ' group revaluation command for its access check.
                    If ReportCurrTypes <> "1" Then
                        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.SyntAccGroupRevaluation, True) Then
                            .AddContextFunction("ContextFunctions", "CreateSyntAccRevaluation", BusinessObjects.Resources.Resources.SyntAccGroupRevaluation, AddressOf CreateSyntAccRevaluation, "", "", True, True)
                        End If
                        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.CloseAccountsBalances, True) Then
                            .AddContextFunction("ContextFunctions", "CloseSyntAccounts", BusinessObjects.Resources.Resources.CloseAccountsBalances, AddressOf CloseSyntAccounts, "", "", True, True)
                        End If
                        If ShowAsTree Then
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.SyntAccGroupRevaluation, True) Then
                                .AddContextFunction("ContextFunctions", "CreatePartnerRevaluation", BusinessObjects.Resources.Resources.PartnersGroupRevaluation, AddressOf CreatePartnerRevaluation, "", "", True, True)
                            End If
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.ClosingOfPartners, True) Then
                                .AddContextFunction("ContextFunctions", "ClosePartnerAccounts", BusinessObjects.Resources.Resources.ClosingOfPartners, AddressOf ClosePartnerAccounts, "", "", False, True)
                            End If
                        End If
                    End If

                Else
                    ' A single selected row takes precedence over the focused row; with nothing
                    ' selected the focused row is used.
                    Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
                    If .GetSelectedCount = 1 Then
                        row = .GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
                    Else
                        row = CType(.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                    End If
                    If IsNothing(row) Then
                        Exit Sub
                    End If

                    ' Account rows get: T-account; partner T-account when the row has a partner
                    ' code; partner remains for Ident accounts; analytics remains for non-leaf
                    ' rows or in tree mode; revaluation and closing when currency is reported and
                    ' access to this report passes with False; materials views for leaf accounts
                    ' without Ident.
                    If Not row.PartnerRow AndAlso Not row.Analytic1Row AndAlso Not row.Analytic2Row Then

                        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.TAccount, True) Then
                            .AddContextFunction("ContextFunctions", "ShowTAccount", BusinessObjects.Resources.Resources.TAccount, AddressOf ShowTAccount, "", "", False, True)
                        End If
                        If Not String.IsNullOrWhiteSpace(row.PartCode) Then
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, True) Then
                                .AddContextFunction("ContextFunctions", "ShowPartTAccount", BusinessObjects.Resources.Resources.PartTAccount, Sub() FuncShowPartTAccount(), "", "", False, True)
                            End If
                        End If
                        If row.Ident Then
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersRemains, True) Then
                                .AddContextFunction("ContextFunctions", "ShowPartnerRemains", BusinessObjects.Resources.Resources.OLAPPartRemains, AddressOf ShowPartnerRemains, "", "", False, True)
                            End If
                        End If
                        If (Not row.Leaf OrElse ShowAsTree) Then
                            If AnalyticsCount <> 0 Then
                                If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.Analytic1Remains, True) Then
                                    .AddContextFunction("ContextFunctions", "ShowAnalytic1Remains", BusinessObjects.Resources.Resources.Analytic1Remains, Sub() ShowAnalyticRemains(1), "", "", False, True)
                                End If
                                If AnalyticsCount = 2 Then
                                    If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.Analytic2Remains, True) Then
                                        .AddContextFunction("ContextFunctions", "ShowAnalytic2Remains", BusinessObjects.Resources.Resources.Analytic2Remains, Sub() ShowAnalyticRemains(2), "", "", False, True)
                                    End If
                                End If
                            End If
                        End If
                        If ReportCurrTypes <> "1" AndAlso BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.SyntheticAccountsRemains, False) Then
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.SyntAccRevaluation, True) Then
                                .AddContextFunction("ContextFunctions", "CreateSyntAccRevaluation", BusinessObjects.Resources.Resources.AccRevaluation, AddressOf CreateSyntAccRevaluation, "", "", True, True)
                            End If
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.CloseAccountsBalances, True) Then
                                .AddContextFunction("ContextFunctions", "CloseSyntAccounts", BusinessObjects.Resources.Resources.CloseAccountsBalances, AddressOf CloseSyntAccounts, "", "", True, True)
                            End If

                        End If
                        If row.Leaf AndAlso row.Ident = False Then
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTAvailability, True) Then
                                .AddContextFunction("ContextFunctions", "ShowMTTAvailability", BusinessObjects.Resources.Resources.MatRepAvail, AddressOf ShowMTAvailibility, "", "", False, True)
                            End If
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, True) Then
                                .AddContextFunction("ContextFunctions", "ShowMTTAccount", BusinessObjects.Resources.Resources.MaterialTAccount, AddressOf ShowMTTAccount, "", "", False, True)
                            End If
                        End If
                    ElseIf row.PartnerRow Then
                        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, True) Then
                            .AddContextFunction("ContextFunctions", "ShowPartTAccount", BusinessObjects.Resources.Resources.PartTAccount, Sub() FuncShowPartTAccount(True), "", "", False, True)
                        End If
                        If ReportCurrTypes <> "1" Then
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.SyntAccGroupRevaluation, True) Then
                                .AddContextFunction("ContextFunctions", "CreatePartnerRevaluation", BusinessObjects.Resources.Resources.PartnerRevaluation, AddressOf CreatePartnerRevaluation, "", "", True, True)
                            End If
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.ClosingOfPartners, True) Then
                                .AddContextFunction("ContextFunctions", "ClosePartnerAccounts", BusinessObjects.Resources.Resources.ClosingOfPartners, AddressOf ClosePartnerAccounts, "", "", False, True)
                            End If
                        End If
                    End If
                    ' The transactions journal is offered for every kind of single row, and the
                    ' lambda passes that row along.
                    If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.TransactionsJournal, False) Then
                        .AddContextFunction("ContextFunctions", "ShowTransactionsJournal", BusinessObjects.Resources.Resources.TransactionsJournal, Sub() ShowTransactionsJournal(row), "", "", False, True)
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' Opens the transactions journal filtered on one account on both the debit and the credit
        ''' side. For a partner row the account comes from PartCode and the partner from AccCode,
        ''' matching the swapped tree-mode layout. Partner columns are shown when the row's Ident
        ''' flag is set, and currency columns always.
        ''' </summary>
        Private Sub ShowTransactionsJournal(remainRow As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
            Dim _TransactionsJournalDataView As New TransactionsJournalDataView(False, False, True, True)
            _TransactionsJournalDataView.AllowOperation = BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.TransactionsJournal, False)
            If remainRow.PartnerRow Then
                _TransactionsJournalDataView.AccountCodeCr = remainRow.PartCode.Trim
                _TransactionsJournalDataView.AccountCodeDb = remainRow.PartCode.Trim
                _TransactionsJournalDataView.PartnerCodeCr = remainRow.AccCode.Trim
                _TransactionsJournalDataView.PartnerCodeDb = remainRow.AccCode.Trim
                _TransactionsJournalDataView.PartnerCodeSign = False
            Else
                _TransactionsJournalDataView.AccountCodeCr = remainRow.AccCode.Trim
                _TransactionsJournalDataView.AccountCodeDb = remainRow.AccCode.Trim
            End If
            _TransactionsJournalDataView.AccountCodeSign = False
            _TransactionsJournalDataView.ShowPartners = remainRow.Ident
            _TransactionsJournalDataView.ShowCurrencies = True
            _TransactionsJournalDataView.Show(True, False)
        End Sub

        ''' <summary>
        ''' Opens the partner T-account. showAsTree says how to read the codes: True means partner
        ''' rows with the partner in AccCode and the account in PartCode; False means flat rows with
        ''' the account in AccCode and the partner in PartCode.
        ''' </summary>
        Private Sub FuncShowPartTAccount(Optional showAsTree As Boolean = False)
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            Dim allowOperation As Boolean = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, False)

            If CurrentViewPanel.GetSelectedCount <= 1 Then

                Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
                If CurrentViewPanel.GetSelectedCount = 1 Then
                    row = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
                Else
                    row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                End If

                ' Single row: the codes go straight to the viewer together with the row's currency
                ' and the report's currency type, and ShowFromTurns is set.
                Dim v = New TAccountReportViewer(True)
                With v
                    .ShowFromTurns = True
                    If showAsTree Then
                        .AccountCode = row.PartCode
                        .PartnerCode = row.AccCode.Trim
                    Else
                        .AccountCode = row.AccCode.Trim
                        .PartnerCode = row.PartCode
                    End If
                    .CurrCode = row.CurrCode
                    .ReportCurrTypes = ReportCurrTypes
                    .AllowOperation = allowOperation
                    .Show(True, True)
                End With

            Else
                ' Several rows: only rows that carry a partner in the given layout are kept, and
                ' each partner code is turned into its PartID through the partner cache. The
                ' viewer is told whether the currency column is visible. Example in flat mode: of
                ' three selected rows, one with a blank PartCode, two entries are built.
                Dim selectedAccAndPartnerAndCurrCodeList = New List(Of ListOfSelectedSyntheticAccAndPartnerAndCurrCode)
                Dim selectedAccAndPartnerAndCurrCode As ListOfSelectedSyntheticAccAndPartnerAndCurrCode

                For Each r In CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)

                    If ((showAsTree AndAlso r.PartnerRow) OrElse (Not showAsTree AndAlso Not String.IsNullOrWhiteSpace(r.PartCode))) Then
                        selectedAccAndPartnerAndCurrCode = New ListOfSelectedSyntheticAccAndPartnerAndCurrCode
                        With selectedAccAndPartnerAndCurrCode
                            If showAsTree Then
                                .AccCode = r.PartCode
                                .PartID = BOS.Cache.Partners.GetPartnerByCode(r.AccCode, True).PartID
                            Else
                                .AccCode = r.AccCode.Trim
                                .PartID = BOS.Cache.Partners.GetPartnerByCode(r.PartCode, True).PartID
                            End If
                            .CurrCode = r.CurrCode
                        End With
                        selectedAccAndPartnerAndCurrCodeList.Add(selectedAccAndPartnerAndCurrCode)
                    End If
                Next

                Dim v = New TAccountReportViewer(True, True, CurrentViewPanel.ColumnVisible("CurrCode"), selectedAccAndPartnerAndCurrCodeList)
                With v
                    .ShowFromTurns = True
                    .ReportCurrTypes = ReportCurrTypes
                    .AllowOperation = allowOperation
                    .Show(True, True)
                End With
            End If
        End Sub

        ''' <summary>
        ''' Opens the T-account of the chosen account or accounts with the report's currency type;
        ''' the default context action.
        ''' </summary>
        Private Sub ShowTAccount()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            Dim allowOperation As Boolean = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.TAccount, False)

            If CurrentViewPanel.GetSelectedCount <= 1 Then

                Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
                If CurrentViewPanel.GetSelectedCount = 1 Then
                    row = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
                Else
                    row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                End If

                If IsNothing(row) Then
                    Exit Sub
                End If

                Dim v = New TAccountReportViewer
                With v
                    .AccountCode = row.AccCode.Trim
                    .CurrCode = row.CurrCode
                    .ReportCurrTypes = ReportCurrTypes
                    .AllowOperation = allowOperation
                    .Show(True, True)
                End With

            Else
                Dim selectedAccAndCurrCodeList = New List(Of ListOfSelectedSyntheticAccAndPartnerAndCurrCode)
                Dim selectedAccAndCurrCode As ListOfSelectedSyntheticAccAndPartnerAndCurrCode
                Dim ShowCurrCode As Boolean = CurrentViewPanel.ColumnVisible("CurrCode")

                ' Partner and analytics rows are skipped, and so are rows without a currency while
                ' the currency column is shown. In flat mode, entries are merged by trimmed
                ' account and currency: with partners shown, rows for account 2110 in EUR under
                ' two partners give one entry. In tree mode Added stays False, so every remaining
                ' row is added.
                Dim Added As Boolean = False
                For Each r In CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                    If r.PartnerRow OrElse r.Analytic1Row OrElse r.Analytic2Row OrElse (ShowCurrCode AndAlso String.IsNullOrWhiteSpace(r.CurrCode)) Then
                        Continue For
                    End If
                    If Not ShowAsTree Then
                        Added = False
                        For Each acc In selectedAccAndCurrCodeList
                            If acc.AccCode = r.AccCode.Trim AndAlso acc.CurrCode = r.CurrCode Then
                                Added = True
                                Exit For
                            End If
                        Next
                    End If
                    If Not Added Then
                        selectedAccAndCurrCode = New ListOfSelectedSyntheticAccAndPartnerAndCurrCode
                        selectedAccAndCurrCode.AccCode = r.AccCode.Trim
                        selectedAccAndCurrCode.CurrCode = r.CurrCode
                        selectedAccAndCurrCodeList.Add(selectedAccAndCurrCode)
                    End If
                Next

                Dim v = New TAccountReportViewer(False, True, ShowCurrCode, selectedAccAndCurrCodeList)
                With v
                    .ReportCurrTypes = ReportCurrTypes
                    .AllowOperation = allowOperation
                    .Show(True, True)
                End With
            End If
        End Sub

        ''' <summary>
        ''' Opens the partner remains report for the chosen account or accounts and carries over the
        ''' date, type codes, names and zero-row settings.
        ''' </summary>
        Private Sub ShowPartnerRemains()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If

            If CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
                If CurrentViewPanel.GetSelectedCount = 1 Then
                    row = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
                Else
                    row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                End If

                If IsNothing(row) Then
                    Exit Sub
                End If

                ' Single row: the account is looked up by its trimmed code and must exist. A leaf
                ' account without Ident has no partner breakdown and is rejected; non-leaf
                ' accounts pass.
                Dim acc = BOS.Cache.Accounts.GetAccountByCode(row.AccCode.Trim)
                If acc Is Nothing Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, row.AccCode.Trim))
                End If
                If Not acc.Ident AndAlso acc.Leaf Then
                    Throw New ASException(BusinessObjects.Resources.Resources.NotByPartAcc)
                End If

                Dim v = New PartnersRemainsDataView()
                With v
                    .ShowFromSyntAcc = True
                    .Date = [Date]
                    .AccountCode = acc.Acc
                    .CurrCode = row.CurrCode
                    .ReportCurrTypes = ReportCurrTypes
                    .SyntAccBalanceTypes = SyntAccBalanceTypes
                    .ShowNames = ShowNames
                    .ShowNullRows = ShowNullRows
                    .Show(True, True)
                End With
            Else
                ' Several rows: only leaf accounts with Ident are kept. Each entry carries its
                ' row's currency only when currency is reported; with type "1" the view's own
                ' CurrCode is passed to the child instead. If no row qualifies, NotValidSelection
                ' is raised.
                Dim selectedAccAndAnalyticsAndCurrCodeList = New List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
                Dim selectedAccAndAnalyticAndCurrCode As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
                For Each r In CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                    If Not (r.Leaf = True AndAlso r.Ident = True) Then
                        Continue For
                    End If

                    selectedAccAndAnalyticAndCurrCode = New ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
                    With selectedAccAndAnalyticAndCurrCode
                        .AccCode = r.AccCode.Trim
                        If ReportCurrTypes <> "1" Then
                            .CurrCode = r.CurrCode
                        End If
                    End With
                    selectedAccAndAnalyticsAndCurrCodeList.Add(selectedAccAndAnalyticAndCurrCode)
                Next
                If selectedAccAndAnalyticsAndCurrCodeList.Count = 0 Then
                    Throw New ASException(BusinessObjects.Resources.Resources.NotValidSelection)
                End If

                Dim v = New PartnersRemainsDataView(ReportCurrTypes <> "1", selectedAccAndAnalyticsAndCurrCodeList)
                With v
                    .ShowFromSyntAcc = True
                    .Date = [Date]
                    .ReportCurrTypes = ReportCurrTypes
                    .SyntAccBalanceTypes = SyntAccBalanceTypes
                    .ShowNames = ShowNames
                    .ShowNullRows = ShowNullRows
                    If ReportCurrTypes = "1" Then
                        .CurrCode = CurrCode
                    End If
                    .Show(True, True)
                End With
            End If
        End Sub

        ''' <summary>
        ''' Materials T-account works on one row only; a call with several selected rows does
        ''' nothing.
        ''' </summary>
        Private Sub ShowMTTAccount()
            If CurrentViewPanel Is Nothing OrElse CurrentViewPanel.GetSelectedCount > 1 Then
                Exit Sub
            End If

            Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
            If CurrentViewPanel.GetSelectedCount = 1 Then
                row = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
            Else
                row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
            End If

            If IsNothing(row) Then
                Exit Sub
            End If

            Dim v = New MTTAccountReportViewer()
            With v
                .AccountCode = row.AccCode.Trim
                .AllowOperation = BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, False)
                .Show(True, True)
            End With
        End Sub

        ''' <summary>
        ''' Materials availability works on one row only; a call with several selected rows does
        ''' nothing.
        ''' </summary>
        Private Sub ShowMTAvailibility()
            If CurrentViewPanel Is Nothing OrElse CurrentViewPanel.GetSelectedCount > 1 Then
                Exit Sub
            End If

            Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
            If CurrentViewPanel.GetSelectedCount = 1 Then
                row = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
            Else
                row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
            End If

            If IsNothing(row) Then
                Exit Sub
            End If

            Dim v = New MTAvailabilityDataView()
            With v
                .AllowOperation = BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTAvailability, False)
                .AccountCode = row.AccCode.Trim
                .Show(True, True)
            End With
        End Sub

        ''' <summary>
        ''' analyticNumber is 1 or 2 and selects the analytics group the child report shows.
        ''' </summary>
        Private Sub ShowAnalyticRemains(analyticNumber As Short)
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If

            If CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
                If CurrentViewPanel.GetSelectedCount = 1 Then
                    row = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
                Else
                    row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                End If

                If IsNothing(row) Then
                    Exit Sub
                End If

                Dim acc = BOS.Cache.Accounts.GetAccountByCode(row.AccCode.Trim)
                If acc Is Nothing Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, row.AccCode.Trim))
                End If
                ' A single account qualifies if it carries the requested analytics group or is not
                ' a leaf. For example, a leaf with Analytic1 but not Analytic2 passes for 1 and is
                ' rejected for 2 with the group-2 message.
                If (analyticNumber = 1 AndAlso acc.Analytic1) OrElse (analyticNumber = 2 AndAlso acc.Analytic2) OrElse Not acc.Leaf Then

                    Dim v = New AnalyticsRemainesDataView(analyticNumber)
                    With v
                        .ShowFromSyntAcc = True
                        .Date = [Date]
                        .SyntAcc = acc.Acc
                        .CurrCode = row.CurrCode
                        .ReportCurrTypes = ReportCurrTypes
                        .SyntAccBalanceTypes = SyntAccBalanceTypes
                        .ShowNames = ShowNames
                        .ShowNullRows = ShowNullRows
                        .Show(True, True)
                    End With
                Else
                    Throw New ASException(If(analyticNumber = 1, BusinessObjects.Resources.Resources.NotByAnalytic1Acc, BusinessObjects.Resources.Resources.NotByAnalytic2Acc))
                End If
            Else
                Dim selectedAccAndAnalyticsAndCurrCodeList = New List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
                Dim selectedAccAndAnalyticAndCurrCode As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
                For Each r In CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                    ' Unlike the single-row path, non-leaf rows are always skipped here.
                    If Not r.Leaf Then
                        Continue For
                    End If
                    ' The nested tests keep a row only when the requested group's flag is set. For
                    ' number 2 with Analytic2 True, the first test is True but the second is
                    ' False, so the row stays. For number 1 with Analytic1 False, the second test
                    ' is True, so the row is skipped.
                    If analyticNumber <> 1 OrElse Not r.Analytic1 Then
                        If analyticNumber <> 2 OrElse Not r.Analytic2 Then
                            Continue For
                        End If
                    End If

                    selectedAccAndAnalyticAndCurrCode = New ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
                    With selectedAccAndAnalyticAndCurrCode
                        .AccCode = r.AccCode.Trim
                        If ReportCurrTypes <> "1" Then
                            .CurrCode = r.CurrCode
                        End If
                    End With
                    selectedAccAndAnalyticsAndCurrCodeList.Add(selectedAccAndAnalyticAndCurrCode)
                Next
                If selectedAccAndAnalyticsAndCurrCodeList.Count = 0 Then
                    Throw New ASException(BusinessObjects.Resources.Resources.NotValidSelection)
                End If

                Dim v = New AnalyticsRemainesDataView(analyticNumber, ReportCurrTypes <> "1", selectedAccAndAnalyticsAndCurrCodeList)
                With v
                    .ShowFromSyntAcc = True
                    .Date = [Date]
                    .ReportCurrTypes = ReportCurrTypes
                    .SyntAccBalanceTypes = SyntAccBalanceTypes
                    .ShowNames = ShowNames
                    .ShowNullRows = ShowNullRows
                    If ReportCurrTypes = "1" Then
                        .CurrCode = CurrCode
                    End If
                    .Show(True, True)
                End With
            End If
        End Sub

        ''' <summary>
        ''' Creates a revaluation document for synthetic accounts, dated with the current date and
        ''' opened in a document window.
        ''' </summary>
        Private Sub CreateSyntAccRevaluation()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            If CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
                If CurrentViewPanel.GetSelectedCount = 1 Then
                    row = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
                Else
                    row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                End If

                If IsNothing(row) Then
                    Exit Sub
                End If

                ' Single row: revaluation needs a leaf account with no partner or analytics
                ' breakdown and a currency other than the national one. Each failed condition
                ' raises its own message.
                If Not row.Leaf Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ErrEntEnAccIsAccumulate, row.AccCode.Trim))
                End If

                If row.Ident Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.RemsexistWithPart, row.AccCode.Trim))
                End If
                If row.Analytic1 Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.RemsexistWithAnalytic1, row.AccCode.Trim))
                End If
                If row.Analytic2 Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.RemsexistWithAnalytic2, row.AccCode.Trim))
                End If
                If String.IsNullOrWhiteSpace(row.CurrCode.Trim) OrElse row.CurrCode = BOS.NCC Then
                    Throw New ASException(String.Format(Core.Resources.RvlAMDisntCurrency, BOS.NCC))
                End If


                Dim currentSyntAccRevaluation As New BusinessObjects.SyntAccRevaluation(BOS)
                With currentSyntAccRevaluation
                    .DocDate = Settings.HostingEnvironment.CurrentDate
                    .SyntAcc = row.AccCode.Trim
                    .CurrCode = row.CurrCode
                End With
                GetDocumentWindow(currentSyntAccRevaluation).Show(False)

            Else
                Dim selectedRows As List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow) = New List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                Dim deniedCount As Integer = 0

                ' Several rows: non-partner leaf rows not in the national currency are candidates,
                ' and those with Ident or analytics are counted as denied. No candidates gives the
                ' partner/analytics message if any row was denied, otherwise NotExistRev. Example:
                ' three EUR leaves, one of them Ident, give two candidates.
                For Each r In CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                    If Not r.PartnerRow AndAlso r.Leaf Then
                        If r.CurrCode <> BOS.NCC Then
                            If r.Ident OrElse r.Analytic1 OrElse r.Analytic2 Then
                                deniedCount += 1
                            Else
                                selectedRows.Add(r)
                            End If
                        End If
                    End If
                Next
                If selectedRows.Count = 0 Then
                    If deniedCount > 0 Then
                        Throw New ASException(BusinessObjects.Resources.Resources.ValidPartOrAnalyticsAccRevaluation)
                    Else
                        Throw New ASException(BusinessObjects.Resources.Resources.NotExistRev)
                    End If
                End If

                ' One candidate opens a single revaluation document; more open a group document
                ' with one specification row for each candidate.
                If selectedRows.Count = 1 Then
                    Dim currentSyntAccRevaluation As New BusinessObjects.SyntAccRevaluation(BOS)

                    With currentSyntAccRevaluation
                        .DocDate = Settings.HostingEnvironment.CurrentDate
                        .SyntAcc = selectedRows.Item(0).AccCode.Trim
                        .CurrCode = selectedRows.Item(0).CurrCode
                    End With
                    GetDocumentWindow(currentSyntAccRevaluation).Show(False)
                Else
                    Dim ParentRevaluation = New BusinessObjects.SyntAccPartGroupRevaluation(BOS)
                    With ParentRevaluation
                        .DocDate = Settings.HostingEnvironment.CurrentDate
                        .RevaluationList = New List(Of BusinessObjects.SyntAccPartGroupRevaluation.RevaluationSpecificationRow)
                        For Each selectedRow In selectedRows
                            .RevaluationList.Add(New BusinessObjects.SyntAccPartGroupRevaluation.RevaluationSpecificationRow(ParentRevaluation) With {.SyntAcc = selectedRow.AccCode.Trim, .CurrCode = selectedRow.CurrCode})
                        Next
                    End With
                    GetDocumentWindow(ParentRevaluation).Show(False)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Creates partner revaluation from tree-mode partner rows, taking the account from
        ''' PartCode and the partner from AccCode.
        ''' </summary>
        Private Sub CreatePartnerRevaluation()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            If CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
                If CurrentViewPanel.GetSelectedCount = 1 Then
                    row = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
                Else
                    row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                End If

                If IsNothing(row) Then
                    Exit Sub
                End If

                ' A single row in a blank or national currency is rejected.
                If String.IsNullOrWhiteSpace(row.CurrCode.Trim) OrElse row.CurrCode = BOS.NCC Then
                    Throw New ASException(String.Format(Core.Resources.RvlAMDisntCurrency, BOS.NCC))
                End If

                Dim currentPartnerRevaluation As New BusinessObjects.PartnerRevaluation(BOS)
                With currentPartnerRevaluation
                    .DocDate = Settings.HostingEnvironment.CurrentDate
                    .SyntAcc = row.PartCode
                    .PartnerCode = row.AccCode.Trim
                    .CurrCode = row.CurrCode.Trim
                End With
                GetDocumentWindow(currentPartnerRevaluation).Show(False)

            Else
                Dim selectedRows As List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow) = New List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)

                ' Several rows: partner rows not in the national currency are kept. One gives a
                ' single document; more give a group document whose rows also get a PartID when
                ' the partner cache finds the code.
                For Each r In CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                    If r.PartnerRow Then
                        If r.CurrCode <> BOS.NCC Then
                            selectedRows.Add(r)
                        End If
                    End If
                Next
                If selectedRows.Count = 0 Then
                    Throw New ASException(BusinessObjects.Resources.Resources.NotExistRev)
                End If

                If selectedRows.Count = 1 Then
                    Dim currentPartnerRevaluation As New BusinessObjects.PartnerRevaluation(BOS)
                    With currentPartnerRevaluation
                        .DocDate = Settings.HostingEnvironment.CurrentDate
                        .SyntAcc = selectedRows.Item(0).PartCode
                        .PartnerCode = selectedRows.Item(0).AccCode.Trim
                        .CurrCode = selectedRows.Item(0).CurrCode
                    End With
                    GetDocumentWindow(currentPartnerRevaluation).Show(False)
                Else

                    Dim ParentRevaluation = New BusinessObjects.SyntAccPartGroupRevaluation(BOS)
                    With ParentRevaluation
                        .DocDate = Settings.HostingEnvironment.CurrentDate
                        For Each selectedRow In selectedRows
                            Dim e As New BusinessObjects.SyntAccPartGroupRevaluation.RevaluationSpecificationRow(ParentRevaluation) With {.SyntAcc = selectedRow.PartCode, .PartCode = selectedRow.AccCode.Trim, .CurrCode = selectedRow.CurrCode}
                            Dim p As BusinessObjects.Directories.PartnersCacheRow
                            p = BOS.Cache.Partners.GetPartnerByCode(e.PartCode, True)
                            If Not p Is Nothing Then
                                e.PartID = p.PartID
                            End If
                            .RevaluationList.Add(e)
                        Next
                    End With
                    GetDocumentWindow(ParentRevaluation).Show(False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Collects account-level rows and passes them, with the report date and False, to
        ''' CreateMemOrderDocForClosingAccounts. Every entry has PartID -1 and no partner code.
        ''' </summary>
        Private Sub CloseSyntAccounts()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If

            Dim AccountsForClosing = New List(Of BusinessObjects.Reports.PartnersRemainsDataProvider.DataRow)

            If CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
                If CurrentViewPanel.GetSelectedCount = 1 Then
                    row = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
                Else
                    row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                End If
                If IsNothing(row) Then
                    Exit Sub
                End If

                If Not row.Leaf Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ErrEntEnAccIsAccumulate, row.AccCode.Trim))
                End If

                ' Ident accounts and analytics accounts cannot be closed here. The Ident check
                ' excludes analytics accounts, so an Ident account with Analytic1 gets the
                ' analytics message.
                If row.Ident AndAlso Not row.Analytic1 AndAlso Not row.Analytic2 Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidIdentAccRemClosing, row.AccCode.Trim))
                End If

                If row.Analytic1 OrElse row.Analytic2 Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidAnalyticAccRemClosing, row.AccCode.Trim))
                End If

                AccountsForClosing.Add(New BusinessObjects.Reports.PartnersRemainsDataProvider.DataRow(Nothing) With {.AccountCode = row.AccCode.Trim, .CurrCode = row.CurrCode, .PartID = -1})
            Else
                Dim deniedCount As Integer = 0
                ' Several rows: eligible non-partner leaf rows are collected. An error is raised
                ' only when every candidate was denied, so with no eligible and no denied rows the
                ' empty list is still passed on.
                For Each r In CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                    If Not r.PartnerRow AndAlso r.Leaf Then
                        If r.Ident OrElse r.Analytic1 OrElse r.Analytic2 Then
                            deniedCount += 1
                        Else
                            AccountsForClosing.Add(New BusinessObjects.Reports.PartnersRemainsDataProvider.DataRow(Nothing) With {.AccountCode = r.AccCode.Trim, .CurrCode = r.CurrCode, .PartID = -1})
                        End If
                    End If
                Next
                If deniedCount > 0 AndAlso AccountsForClosing.Count = 0 Then
                    Throw New ASException(BusinessObjects.Resources.Resources.ValidPartOrAnalyticsAccRemClosing)
                End If
            End If
            CreateMemOrderDocForClosingAccounts(AccountsForClosing, [Date], False)
        End Sub

        ''' <summary>
        ''' Closes partner balances from tree-mode partner rows. The account is PartCode and the
        ''' partner is AccCode, whose PartID comes from the partner cache. The last argument to
        ''' CreateMemOrderDocForClosingAccounts is True here.
        ''' </summary>
        Private Sub ClosePartnerAccounts()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If

            Dim AccountsForClosing = New List(Of BusinessObjects.Reports.PartnersRemainsDataProvider.DataRow)

            If CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim row As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow
                If CurrentViewPanel.GetSelectedCount = 1 Then
                    row = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)()(0)
                Else
                    row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                End If

                If IsNothing(row) Then
                    Exit Sub
                End If

                ' The single row is treated as a partner row; for one row, the context menu offers
                ' this action only when PartnerRow is set.
                AccountsForClosing.Add(New BusinessObjects.Reports.PartnersRemainsDataProvider.DataRow(Nothing) With {.AccountCode = row.PartCode.Trim, .CurrCode = row.CurrCode, .PartID = BOS.Cache.Partners.GetPartnerByCode(row.AccCode, True).PartID, .PartCode = row.AccCode.Trim})
            Else
                ' Several rows: only partner rows are collected; other selected rows are ignored
                ' without a message.
                For Each r In CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                    If r.PartnerRow Then
                        AccountsForClosing.Add(New BusinessObjects.Reports.PartnersRemainsDataProvider.DataRow(Nothing) With {.AccountCode = r.PartCode.Trim, .CurrCode = r.CurrCode, .PartID = BOS.Cache.Partners.GetPartnerByCode(r.AccCode, True).PartID, .PartCode = r.AccCode.Trim})
                    End If
                Next
            End If
            CreateMemOrderDocForClosingAccounts(AccountsForClosing, [Date], True)
        End Sub

#End Region

    End Class
End Namespace
