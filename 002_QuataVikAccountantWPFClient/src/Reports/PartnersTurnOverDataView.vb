' Builds a partner turnover report: it gathers a period, partner, account, currency and display
' options, passes them to a data provider and shapes the grid before each load. The constructor
' picks one of two providers, depending on whether a database list is supplied, and registers
' every parameter and column. The nested dialog edits the parameters and writes them back through
' the typed properties, which read and write the Parameters collection by key.
' ApplyParametersToDataProvider copies these values into the provider. BeforeLoadData uses the
' same values to set column visibility, totals, grouping and sorting. A context function opens a
' T-account viewer for the selected or focused rows.
Imports System.Windows.Media
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports DevExpress.Data
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors

Namespace Reports

Public Class PartnersTurnOverDataView
    Inherits QuataVik.Core.UI.DataView(Of PartnersTurnOverDataProvider.DataRow, BusinessObjectsServer)


    ''' <summary>
    ''' Passed unchanged to the provider; together with _isSelectedRows it decides whether the
    ''' currency parameter and its dialog control exist.
    ''' </summary>
    Private ReadOnly _remRepCurr As Boolean
    ''' <summary>
    ''' Row filter handed to the provider; when present, the account and balance-type inputs are not
    ''' offered.
    ''' </summary>
    Private ReadOnly _selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
    ''' <summary>
    ''' True whenever a list was passed, even an empty one, because only Nothing is tested.
    ''' </summary>
    Private ReadOnly _isSelectedRows As Boolean

    ''' <summary>
    ''' Dropdown sources held as fields so that the parameter registration and the dialog share the
    ''' same instances.
    ''' </summary>
    Private ReadOnly _reportCurrsDataView As New ReportCurrsDataView
    Private ReadOnly _syntheticAccountsBalanceTypesDataView As New SyntheticAccountsBalanceTypesDataView

    ''' <summary>
    ''' Set when a database list is given; it switches the provider, Name, HelpID, the dialog layout
    ''' and the context functions to the by-databases mode.
    ''' </summary>
    Private ReadOnly _isFromDatabasesDataView As Boolean


    Public Sub New(Optional remRepCurr As Boolean = False, Optional selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = Nothing, Optional listOfDatabases As List(Of DatabasesRow) = Nothing)
        _remRepCurr = remRepCurr
        _selectedRows = selectedRows
        _isSelectedRows = _selectedRows IsNot Nothing
        _syntheticAccountsBalanceTypesDataView.GetRowByValue("1")

        ' Any non-Nothing list, even an empty one, selects the by-databases provider.
        _isFromDatabasesDataView = listOfDatabases IsNot Nothing
        If _isFromDatabasesDataView Then
            DataProvider = New PartnersTurnOverByDatabasesDataProvider(Main.BOS, _remRepCurr, _selectedRows, listOfDatabases)
        Else
            DataProvider = New PartnersTurnOverDataProvider(Main.BOS, _remRepCurr, _selectedRows)
        End If

        ' Parameter keys registered here must match the strings used by the typed properties, the
        ' dialog control names and the Value lookups in ApplyParams. The dates default to the
        ' hosting environment's period.
        AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment().DateBegin, "dd/MM/yy", True, Nothing)
        AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment().DateEnd, "dd/MM/yy", True, Nothing)
        AddParameter("PartnerGroup", Core.Resources.PartnersGroup, String.Empty, "", True, Nothing)
        AddParameter("PartnerCode", Core.Resources.Partner, String.Empty, "", True, Nothing)
        ' The flag argument follows the same condition that decides whether the dialog adds the
        ' AccountCode control.
        AddParameter("AccountCode", Core.Resources.Account, String.Empty, "", Not _isSelectedRows, Nothing)
        ' False only when selected rows were given and remRepCurr is set, which is also the only
        ' case in which the dialog omits the CurrCode control.
        AddParameter("CurrCode", Core.Resources.Curr, String.Empty, "", Not _isSelectedRows OrElse Not _remRepCurr, Nothing)
        AddParameter("ReportCurrTypes", Core.Resources.ReportCurr, String.Empty, "", True, _reportCurrsDataView)
        ' The balance-type parameter and its dialog dropdown are both dropped when selected rows
        ' are supplied.
        AddParameter("SyntAccBalanceTypes", BusinessObjects.Resources.Resources.AccTypeBalance, String.Empty, "", Not _isSelectedRows, _syntheticAccountsBalanceTypesDataView)
        AddParameter("ShowNames", Core.Resources.ShowNames, False, "", True, Nothing)
        AddParameter("ShowNullRows", Core.Resources.ShowZeroRows, False, "", True, Nothing)
        AddParameter("SubTotalType", Core.Resources.ShowSubTotals, String.Empty, "", True, Nothing)
        AddParameter("OldVersion", BusinessObjects.Resources.Resources.OldVersion, False, "", True, Nothing)
        ' Columns for national-currency amounts get footer sums here. BeforeLoadData switches
        ' footer sums for the currency-amount columns on each load.
        With Columns

            If _isFromDatabasesDataView Then
                ' The database column is added only in the by-databases mode, so it appears first
                ' there.
                .Add("DatabaseName", Core.Resources.Database).isSystem = True
            End If

            .Add("PartCode", Core.Resources.Partner).isSystem = True
            .Add("PartCaption", Core.Resources.Name).isSystem = True
            .Add("AccountCode", Core.Resources.Account)
            .Add("CurrCode", Core.Resources.Curr).isSystem = True
            .Add("StartRemDbCurr", BusinessObjects.Resources.Resources.TurnStartRemDBCur).isSystem = True
            .Add("StartRemCrCurr", BusinessObjects.Resources.Resources.TurnStartRemCRCur).isSystem = True
            With .Add("StartRemDbNCC", BusinessObjects.Resources.Resources.InitRemDbNC)
                .FooterSum = True
                .isSystem = True
            End With
            With .Add("StartRemCrNCC", BusinessObjects.Resources.Resources.InitRemCrNC)
                .FooterSum = True
                .isSystem = True
            End With
            .Add("TurnOverDbCurr", BusinessObjects.Resources.Resources.TurnOverDBCur).isSystem = True
            .Add("TurnOverCrCurr", BusinessObjects.Resources.Resources.TurnOverCRCur).isSystem = True
            With .Add("TurnOverDbNCC", BusinessObjects.Resources.Resources.TurnOverDBAmd)
                .FooterSum = True
                .isSystem = True
            End With
            With .Add("TurnOverCrNCC", BusinessObjects.Resources.Resources.TurnOverCRAmd)
                .FooterSum = True
                .isSystem = True
            End With
            .Add("EndRemDbCurr", BusinessObjects.Resources.Resources.TurnEndRemDBCur).isSystem = True
            .Add("EndRemCrCurr", BusinessObjects.Resources.Resources.TurnEndRemCRCur).isSystem = True
            With .Add("EndRemDbNCC", BusinessObjects.Resources.Resources.TurnEndRemDBAmd)
                .FooterSum = True
                .isSystem = True
            End With
            With .Add("EndRemCrNCC", BusinessObjects.Resources.Resources.TurnEndRemCRAmd)
                .FooterSum = True
                .isSystem = True
            End With
            .Add("OffBalance", BusinessObjects.Resources.Resources.AccOffBalanceShort)

            ' Takes a snapshot of the columns registered so far. Outside the by-databases mode it
            ' also appends the partner directory's own columns, which gives the full list offered
            ' for column selection.
            _potentiallyColumns = New List(Of DataViewColumn)()
            _potentiallyColumns.AddRange(.ViewList)
            If Not _isFromDatabasesDataView Then
                For Each column As DataColumn In Main.BOS.Cache.Partners().GetDataViewColumns(Core.Resources.Partner, String.Empty, String.Empty, False, False, True, False)
                    _potentiallyColumns.Add(New DataViewColumn(column, True))
                Next
            End If

        End With
    End Sub


    Private ReadOnly _potentiallyColumns As List(Of DataViewColumn)
    ''' <summary>
    ''' Returns the list built in the constructor. Columns added to Columns later are not reflected
    ''' in it.
    ''' </summary>
    Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
        Get
            Return _potentiallyColumns
        End Get
    End Property

    ''' <summary>
    ''' Grouping and sorting are driven by BeforeLoadData from SubTotalType and the default sort, so
    ''' user changes are not allowed.
    ''' </summary>
    Public Overrides ReadOnly Property AllowChangeGrouping As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property AllowChangeSorting As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Write-only flag. Its negation is passed to the date, account, currency, report-currency and
    ''' balance-type controls when the dialog is built.
    ''' </summary>
    Private isShowFromSyntAcc As Boolean = False
    Public WriteOnly Property ShowFromSyntAcc As Boolean
        Set(value As Boolean)
            isShowFromSyntAcc = value
        End Set
    End Property

    ''' <summary>
    ''' Each typed property is a thin view over Parameters under the matching key. The getters rely
    ''' on implicit conversion of Value to the property type.
    ''' </summary>
    Public Property DateBegin As Date
        Get
            Return Parameters("DateBegin").Value
        End Get
        Set
            Parameters("DateBegin").Value = Value
        End Set
    End Property

    Public Property DateEnd As Date
        Get
            Return Parameters("DateEnd").Value
        End Get
        Set
            Parameters("DateEnd").Value = Value
        End Set
    End Property

    Public Property PartnerGroup As String
        Get
            Return Parameters("PartnerGroup").Value
        End Get
        Set
            Parameters("PartnerGroup").Value = Value
        End Set
    End Property

    Public Property PartnerCode As String
        Get
            Return Parameters("PartnerCode").Value
        End Get
        Set
            Parameters("PartnerCode").Value = Value
        End Set
    End Property

    Public Property AccountCode As String
        Get
            Return Parameters("AccountCode").Value
        End Get
        Set
            Parameters("AccountCode").Value = Value
        End Set
    End Property

    Public Property CurrCode As String
        Get
            Return Parameters("CurrCode").Value
        End Get
        Set
            Parameters("CurrCode").Value = Value
        End Set
    End Property

    Public Property ReportCurrTypes As String
        Get
            Return Parameters("ReportCurrTypes").Value
        End Get
        Set
            Parameters("ReportCurrTypes").Value = Value
        End Set
    End Property

    Public Property SyntAccBalanceTypes As String
        Get
            Return Parameters("SyntAccBalanceTypes").Value
        End Get
        Set
            Parameters("SyntAccBalanceTypes").Value = Value
        End Set
    End Property

    Public Property ShowNames As Boolean
        Get
            Return Parameters("ShowNames").Value
        End Get
        Set
            Parameters("ShowNames").Value = Value
        End Set
    End Property

    Public Property ShowNullRows As Boolean
        Get
            Return Parameters("ShowNullRows").Value
        End Get
        Set
            Parameters("ShowNullRows").Value = Value
        End Set
    End Property

    Public Property SubTotalType As String
        Get
            Return Parameters("SubTotalType").Value
        End Get
        Set
            Parameters("SubTotalType").Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other Boolean properties, this one converts explicitly with CBool.
    ''' </summary>
    Public Property OldVersion As Boolean
        Get
            Return CBool(Parameters("OldVersion").Value)
        End Get
        Set
            Parameters("OldVersion").Value = Value
        End Set
    End Property

    ''' <summary>
    ''' The two modes get different names while sharing one DataViewGroup.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            If _isFromDatabasesDataView Then
                Return "PartnersTurnOversByDatabases"
            Else
                Return "PartnersTurnOvers"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DataViewGroup As String
        Get
            Return "PartnersTurnOvers"
        End Get
    End Property


    Public Overrides ReadOnly Property HelpID As String
        Get
            If _isFromDatabasesDataView Then
                Return "Accounting_Reports_PartnerReports_TurnOver_By_Databases"
            Else
                Return "Accounting_Reports_PartnerReports_TurnOver"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Without a data-view extension name, the resource title is used; otherwise the schema's
    ''' caption is used. Either title is followed by the formatted period, as in "title 01/01/24 -
    ''' 31/01/24".
    ''' </summary>
    Public Overrides Function Caption() As String

        If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
            Return String.Join("", BusinessObjects.Resources.Resources.OLAPPartTurnOver, " ", DateBegin.FormatDDMMYY(), " - ", DateEnd.FormatDDMMYY())
        Else
            Return String.Join("", DataProvider.Schema.Caption, " ", DateBegin.FormatDDMMYY(), " - ", DateEnd.FormatDDMMYY())
        End If

    End Function

    Public Overrides Function CaptionToolTip() As String
        Dim toolTip As String = String.Format(BusinessObjects.Resources.Resources.PartnerTurnOverForDate, DateBegin.FormatDDMMYY(), DateEnd.FormatDDMMYY())
        ' The currency is appended only when report currency type is "1" and a currency is set.
        ' For example, CurrCode "USD " adds " - (USD)" after trimming.
        toolTip = toolTip + If(Not String.IsNullOrWhiteSpace(CurrCode) AndAlso ReportCurrTypes = "1", " - (" + CurrCode.Trim + ")", String.Empty)

        Return toolTip
    End Function

    Public Overrides ReadOnly Property LoadingIndication As LoadIndication
        Get

            ' With no extension name, loading indication is forced to Allways; otherwise the base
            ' behaviour applies.
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return LoadIndication.Allways
            Else
                Return MyBase.LoadingIndication
            End If

        End Get
    End Property

    Public Overrides ReadOnly Property DialogSupported As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A new dialog is built on each call, so Prepare always lays out its controls from scratch.
    ''' </summary>
    Protected Overrides Function ShowDialog(useParamValues As Boolean, isRefreshMode As Boolean) As Boolean
        Dim paramDialog As New PartTurnOverDialog(Me)
        Return paramDialog.ShowDialog(useParamValues, isRefreshMode)
    End Function

    ''' <summary>
    ''' Parameter window for this report. Each control is named after a parameter key so that
    ''' ApplyParams and the validation handler can read it back through Value.
    ''' </summary>
    Private Class PartTurnOverDialog
        Inherits DataViewParametersDialogWindow

        Private ReadOnly _dataView As PartnersTurnOverDataView

        Public Sub New(dataView As PartnersTurnOverDataView)
            MyBase.New(dataView, Nothing)
            _dataView = dataView
        End Sub

        ''' <summary>
        ''' useParamValues chooses between the view's current parameter values and the defaults
        ''' given here. isRefreshMode suppresses the store-values button and the columns tab.
        ''' </summary>
        Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)

            Caption = BusinessObjects.Resources.Resources.OLAPPartTurnOver
            Name = _dataView.Name
            HelpId = _dataView.HelpID

            Dim dateGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")

            If Not isRefreshMode Then
                AddStoreValuesButton(dateGroup)
            End If

            Dim beginDate As DateEditControl = AddDateControl(dateGroup, "DateBegin", Core.Resources.DatePeriod, False, True, Not _dataView.isShowFromSyntAcc)
            ' The hosting environment's period is used as the default when current values are not
            ' reused.
            beginDate.EditValue = If(useParamValues, _dataView.DateBegin, Settings.HostingEnvironment().DateBegin)
            Dim endDate As DateEditControl = AddDateControl(dateGroup, "DateEnd", String.Empty, False, True, Not _dataView.isShowFromSyntAcc)
            endDate.EditValue = If(useParamValues, _dataView.DateEnd, Settings.HostingEnvironment().DateEnd)

            AddSpecialDateButton(dateGroup, beginDate, endDate)

            Dim tabControl As DevExpress.Xpf.Core.DXTabControl = Nothing
            Dim generalGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing
            ' A tab control and general tab exist only outside the by-databases mode. In that mode
            ' generalGroup stays Nothing and is passed as the parent to the helpers below.
            If Not _dataView._isFromDatabasesDataView Then
                tabControl = AddTabControl(Nothing)
                generalGroup = AddTabedGroup(tabControl, Core.Resources.General)
            End If

            AddDropDownControl(generalGroup, "PartnerGroup", Core.Resources.PartnersGroup, New PartnerGroupDataView("", True), False, False, True, True, -1).Code = If(useParamValues, _dataView.PartnerGroup, String.Empty)
            AddDropDownControl(generalGroup, "PartnerCode", Core.Resources.Partner, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), False, False, True, True, -1).Code = If(useParamValues, _dataView.PartnerCode, String.Empty)
            ' Skipped with selected rows, so no AccountCode element exists and ApplyParams leaves
            ' AccountCode unchanged.
            If Not _dataView._isSelectedRows Then
                AddDropDownControl(generalGroup, "AccountCode", Core.Resources.Account, New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.PartnerIdent, "", "", False, True), False, False, Not _dataView.isShowFromSyntAcc, True, -1).Code = If(useParamValues, _dataView.AccountCode, String.Empty)
            End If
            ' The same condition as the CurrCode parameter registration in the constructor.
            If Not _dataView._isSelectedRows OrElse Not _dataView._remRepCurr Then
                AddDropDownControl(generalGroup, "CurrCode", Core.Resources.Curr, New CurrencyDataView(True, False, ""), False, False, Not _dataView.isShowFromSyntAcc, True, -1).Code = If(useParamValues, _dataView.CurrCode, String.Empty)
            End If
            ' Both report currency and balance type default to "1" when current values are not
            ' reused.
            AddDropDownControl(generalGroup, "ReportCurrTypes", Core.Resources.ReportCurr, _dataView._reportCurrsDataView, True, False, Not _dataView.isShowFromSyntAcc, True, -1).Code = If(useParamValues, _dataView.ReportCurrTypes, "1")
            If Not _dataView._isSelectedRows Then
                AddDropDownControl(generalGroup, "SyntAccBalanceTypes", BusinessObjects.Resources.Resources.AccTypeBalance, _dataView._syntheticAccountsBalanceTypesDataView, True, False, Not _dataView.isShowFromSyntAcc, True, -1).Code = If(useParamValues, _dataView.SyntAccBalanceTypes, "1")

            End If
            AddLine(generalGroup)
            ' The dialog defaults ShowNames to True, while the registered parameter default is
            ' False.
            CType(AddBooleanControl(generalGroup, "ShowNames", Core.Resources.ShowNames, True, False), CheckEdit).IsChecked = If(useParamValues, _dataView.ShowNames, True)
            CType(AddBooleanControl(generalGroup, "ShowNullRows", Core.Resources.ShowZeroRows, True, False), CheckEdit).IsChecked = If(useParamValues, _dataView.ShowNullRows, False)

            AddLine(generalGroup)
            AddDropDownControl(generalGroup, "SubTotalType", Core.Resources.ShowSubTotals, New PartnerSubTotalsTypesDataView(), False, False, True, True, -1).Code = If(useParamValues, _dataView.SubTotalType, String.Empty)
            AddLine(generalGroup)
            ' OldVersion is built by hand rather than through a helper, so it can have a red
            ' label. Its control name is the upper-cased key.
            Dim oldVersionItem As LayoutItemWithRequired = AddLayoutItem(generalGroup, BusinessObjects.Resources.Resources.OldVersion)
            oldVersionItem.Foreground = Brushes.Red
            Dim oldVersionControl As CheckEditExt = New CheckEditExt() With {
                .Name = "OldVersion".ToUpper(),
                .Focusable = True,
                .IsChecked = False,
                .IsThreeState = False
                }
            CommonEventHandlers.AddIsReadonlyBinding(oldVersionControl, oldVersionItem)
            oldVersionItem.Content = oldVersionControl
            oldVersionControl.IsChecked = If(useParamValues, _dataView.OldVersion, False)
            ' Registering the control in the collections is what lets ApplyParams read it through
            ' Value("OldVersion").
            AddInCollections(oldVersionControl, oldVersionItem, True)
            ' The columns tab needs tabControl, which exists only outside the by-databases mode,
            ' and it is not offered when refreshing.
            If Not isRefreshMode AndAlso Not _dataView._isFromDatabasesDataView Then
                AddColumnsSelectionTab(tabControl, generalGroup, generalGroup)
            End If
        End Sub

        ''' <summary>
        ''' The base call runs first, then control values are copied into the view's parameters. The
        ''' optional controls are read only when they exist, so hidden inputs keep their previous
        ''' parameter values.
        ''' </summary>
        Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
            MyBase.ApplyParams(useParamValues, isRefreshMode)
            With _dataView
                .DateBegin = DirectCast(Value("DateBegin"), Date)
                .DateEnd = DirectCast(Value("DateEnd"), Date)
                .PartnerGroup = DirectCast(Value("PartnerGroup"), String)
                .PartnerCode = DirectCast(Value("PartnerCode"), String)
                If GetUIElement("AccountCode") IsNot Nothing Then .AccountCode = DirectCast(Value("AccountCode"), String)
                If GetUIElement("CurrCode") IsNot Nothing Then .CurrCode = DirectCast(Value("CurrCode"), String)
                .ReportCurrTypes = DirectCast(Value("ReportCurrTypes"), String)
                If GetUIElement("SyntAccBalanceTypes") IsNot Nothing Then .SyntAccBalanceTypes = DirectCast(Value("SyntAccBalanceTypes"), String)
                .ShowNames = DirectCast(Value("ShowNames"), Boolean)
                .ShowNullRows = DirectCast(Value("ShowNullRows"), Boolean)
                .SubTotalType = DirectCast(Value("SubTotalType"), String)
                .OldVersion = DirectCast(Value("OldVersion"), Boolean)
            End With
        End Sub

        ''' <summary>
        ''' Runs on dialog validation and checks the begin and end dates through the shared period
        ''' validator.
        ''' </summary>
        Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
            Settings.ValidateWrongPeriod(DirectCast(dialog.Value("DateBegin"), Date), DirectCast(dialog.Value("DateEnd"), Date), True)
        End Sub

    End Class

    ''' <summary>
    ''' Matches the context function registered below, so the default action opens the partner
    ''' T-account.
    ''' </summary>
    Protected Overrides Function GetDefaultFunction() As String
        Return "ShowPartTAccount"
    End Function

    Protected Overrides Sub InitContextFunctions()
        ' No context function is offered in the by-databases mode. Otherwise one is offered only
        ' with a focused row and the PartnerTAccount access right.
        If Main.CurrentViewPanel IsNot Nothing AndAlso Not _isFromDatabasesDataView Then
            With Main.CurrentViewPanel
                If Not IsNothing(.FocusedRow) AndAlso Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, True) Then
                    .AddContextFunction("ContextFunctions", "ShowPartTAccount", BusinessObjects.Resources.Resources.PartTAccount, AddressOf ShowPartTAccount, "", "", False, True)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' With zero or one selected row, it opens a single-row T-account for the selected row, or for
    ''' the focused row if none is selected. With several selected rows, it opens one viewer over
    ''' all of them.
    ''' </summary>
    Private Sub ShowPartTAccount()

        If Main.CurrentViewPanel IsNot Nothing Then

            ' The access check is repeated here, and its result is passed to the viewer as
            ' AllowOperation.
            Dim allowOperation As Boolean = Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, False)

            If Main.CurrentViewPanel.GetSelectedCount() <= 1 Then
                Dim selectedRow As PartnersTurnOverDataProvider.DataRow
                If Main.CurrentViewPanel.GetSelectedCount() = 1 Then
                    selectedRow = Main.CurrentViewPanel.GetSelectedRows(Of PartnersTurnOverDataProvider.DataRow)()(0)
                Else
                    selectedRow = Main.CurrentViewPanel.FocusedRow()
                End If

                If selectedRow IsNot Nothing Then
                    Dim dataView = New TAccountReportViewer(True, False, False, Nothing, False, False, False) With {
                        .ShowFromTurns = True,
                        .DateBegin = DateBegin,
                        .DateEnd = DateEnd,
                        .AccountCode = selectedRow.AccountCode,
                        .CurrCode = selectedRow.CurrCode,
                        .PartnerCode = selectedRow.PartCode
                        }
                    ' A row in the national currency, or with no currency, is shown with report
                    ' currency type "1". Other rows inherit this report's ReportCurrTypes.
                    If selectedRow.CurrCode = Main.BOS.NCC() OrElse String.IsNullOrWhiteSpace(selectedRow.CurrCode) Then
                        dataView.ReportCurrTypes = "1"
                    Else
                        dataView.ReportCurrTypes = ReportCurrTypes
                    End If
                    dataView.AllowOperation = allowOperation
                    dataView.Show(True, True)
                End If
            Else
                ' Each selected row contributes its account, currency and PartID. The single-row
                ' path passes PartCode instead.
                Dim selectedRows As New List(Of ListOfSelectedSyntheticAccAndPartnerAndCurrCode)
                For Each row As PartnersTurnOverDataProvider.DataRow In Main.CurrentViewPanel.GetSelectedRows(Of PartnersTurnOverDataProvider.DataRow)()
                    selectedRows.Add(New ListOfSelectedSyntheticAccAndPartnerAndCurrCode With {.AccCode = row.AccountCode, .CurrCode = row.CurrCode, .PartID = row.PartID})
                Next
                ' The third argument passes whether the CurrCode column is currently visible in
                ' the panel.
                Dim dataView = New TAccountReportViewer(True, True, Main.CurrentViewPanel.ColumnVisible("CurrCode"), selectedRows, False, False, False) With {
                    .ShowFromTurns = True,
                    .DateBegin = DateBegin,
                    .DateEnd = DateEnd,
                        .ReportCurrTypes = ReportCurrTypes,
                        .AllowOperation = allowOperation
                        }
                dataView.Show(True, True)
            End If

        End If
    End Sub

    ''' <summary>
    ''' The provider is cast to PartnersTurnOverDataProvider in both modes. ShowNames and
    ''' SubTotalType are not passed, because they only affect the grid layout in BeforeLoadData.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()

        With CType(DataProvider, PartnersTurnOverDataProvider)
            .DateBegin = DateBegin
            .DateEnd = DateEnd
            .PartnerGroup = PartnerGroup
            .PartnerCode = PartnerCode
            .AccountCode = AccountCode
            .CurrCode = CurrCode
            .ReportCurrTypes = ReportCurrTypes
            .SyntAccBalanceTypes = SyntAccBalanceTypes
            .ShowNullRows = ShowNullRows
            .OldVersion = OldVersion
        End With
    End Sub

    ''' <summary>
    ''' Resets and rebuilds the grid layout from the current parameters before each load.
    ''' RemoveGrouping clears grouping from the previous run before any new subtotal grouping is
    ''' applied.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        MyBase.BeforeLoadData(dvp)
        With dvp
            ' Type "1" hides the currency columns and "2" hides the national-currency columns; any
            ' other value shows both. For example, "1" leaves only the NCC amounts visible.
            Dim isVisibleCurr As Boolean = ReportCurrTypes <> "1"
            Dim isVisibleNCC As Boolean = ReportCurrTypes <> "2"

            .RemoveGrouping()

            .ColumnVisible("CurrCode") = isVisibleCurr
            .ColumnVisible("StartRemDbCurr") = isVisibleCurr
            .ColumnVisible("StartRemCrCurr") = isVisibleCurr
            .ColumnVisible("TurnOverDbCurr") = isVisibleCurr
            .ColumnVisible("TurnOverCrCurr") = isVisibleCurr
            .ColumnVisible("EndRemDbCurr") = isVisibleCurr
            .ColumnVisible("EndRemCrCurr") = isVisibleCurr

            .ColumnVisible("StartRemDbNCC") = isVisibleNCC
            .ColumnVisible("StartRemCrNCC") = isVisibleNCC
            .ColumnVisible("TurnOverDbNCC") = isVisibleNCC
            .ColumnVisible("TurnOverCrNCC") = isVisibleNCC
            .ColumnVisible("EndRemDbNCC") = isVisibleNCC
            .ColumnVisible("EndRemCrNCC") = isVisibleNCC

            .ColumnVisible("PartCaption") = ShowNames
            ' The off-balance column is shown only when balance type "3" is chosen.
            .ColumnVisible("OffBalance") = (SyntAccBalanceTypes = "3")

            ' Footer totals on the currency-amount columns are shown only when a currency filter
            ' is set, so rows in different currencies are not added together.
            Dim isCurrencySelected As Boolean = Not String.IsNullOrWhiteSpace(CurrCode)

            .ColumnFooterSum("StartRemDbCurr") = isCurrencySelected
            .ColumnFooterSum("StartRemCrCurr") = isCurrencySelected
            .ColumnFooterSum("TurnOverDbCurr") = isCurrencySelected
            .ColumnFooterSum("TurnOverCrCurr") = isCurrencySelected
            .ColumnFooterSum("EndRemDbCurr") = isCurrencySelected
            .ColumnFooterSum("EndRemCrCurr") = isCurrencySelected

            ' Any non-blank subtotal type adds group sums to all twelve amount columns. Type "1"
            ' groups by partner and "2" by account. Any other non-blank value adds the summaries
            ' without grouping.
            If Not String.IsNullOrWhiteSpace(SubTotalType) Then
                .ColumnGroupSummary("StartRemDbCurr") = SummaryItemType.Sum
                .ColumnGroupSummary("StartRemCrCurr") = SummaryItemType.Sum
                .ColumnGroupSummary("TurnOverDbCurr") = SummaryItemType.Sum
                .ColumnGroupSummary("TurnOverCrCurr") = SummaryItemType.Sum
                .ColumnGroupSummary("EndRemDbCurr") = SummaryItemType.Sum
                .ColumnGroupSummary("EndRemCrCurr") = SummaryItemType.Sum

                .ColumnGroupSummary("StartRemDbNCC") = SummaryItemType.Sum
                .ColumnGroupSummary("StartRemCrNCC") = SummaryItemType.Sum
                .ColumnGroupSummary("TurnOverDbNCC") = SummaryItemType.Sum
                .ColumnGroupSummary("TurnOverCrNCC") = SummaryItemType.Sum
                .ColumnGroupSummary("EndRemDbNCC") = SummaryItemType.Sum
                .ColumnGroupSummary("EndRemCrNCC") = SummaryItemType.Sum


                Select Case SubTotalType
                    Case "1"
                        .GroupByColumns("PartCode")
                    Case "2"
                        .GroupByColumns("AccountCode")
                End Select
            End If

            ' A default sort is applied only if the panel has none: partner, then account, then
            ' currency when currency columns are visible.
            If Not .IsSorted Then
                .ColumnSortOrder("PartCode") = DevExpress.Data.ColumnSortOrder.Ascending
                .ColumnSortOrder("AccountCode") = DevExpress.Data.ColumnSortOrder.Ascending
                If isVisibleCurr Then .ColumnSortOrder("CurrCode") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub

End Class

End Namespace
