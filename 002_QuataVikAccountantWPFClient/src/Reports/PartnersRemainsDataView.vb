' Builds the partner-remains report view: it declares the report parameters and grid columns, and
' it picks one of two data providers depending on whether a database list was supplied. The nested
' dialog fills the parameters from user input through ApplyParams. ApplyParametersToDataProvider
' then copies them to the provider, and BeforeLoadData sets column visibility, footers, subtotals
' and sorting from them. Context functions read the focused or selected DataRow of the current
' view panel to open T-account reports or prefilled payment, cash-out, revaluation and closing
' documents. The constructor flags _isSelectedRows, _remRepCurr and _isFromDatabasesDataView
' decide which parameters, dialog controls and context functions take part.
Imports System.Linq
Imports System.Windows.Media
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Reports.PartnersRemainsDataProvider
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports DevExpress.Data
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports Resources = QuataVik.Core.Resources
Imports Accounting = QuataVik.Accountant.BusinessObjects.Resources

Namespace Reports

    ''' <summary>
    ''' Each grid row is a DataRow produced by the provider. Name, HelpID, the columns, the dialog
    ''' layout and whether any context functions exist all change with whether the view was built
    ''' from a database list.
    ''' </summary>
    Public Class PartnersRemainsDataView
        Inherits DataView(Of DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' Passed to the provider unchanged. Combined with _isSelectedRows, it decides whether the
        ''' currency parameter and its dialog control are shown.
        ''' </summary>
        Private ReadOnly _remRepCurr As Boolean
        ''' <summary>
        ''' The caller's preselected rows, passed unchanged to the provider. When this is non-null,
        ''' the dialog leaves out the account and balance-type controls.
        ''' </summary>
        Private ReadOnly _selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
        ''' <summary>
        ''' Only nullness counts, so an empty list still marks the view as having selected rows.
        ''' </summary>
        Private ReadOnly _isSelectedRows As Boolean
        ''' <summary>
        ''' The same instance backs the ReportCurrTypes parameter and the dialog's report-currency
        ''' drop-down, so both use one lookup list.
        ''' </summary>
        Private ReadOnly _reportCurrsDataView As ReportCurrsDataView
        ''' <summary>
        ''' The same instance backs the SyntAccBalanceTypes parameter and its dialog drop-down.
        ''' </summary>
        Private ReadOnly _syntheticAccountsBalanceTypesDataView As SyntheticAccountsBalanceTypesDataView
        ''' <summary>
        ''' Set only through the write-only ShowFromSyntAcc property. Only the dialog reads it, and
        ''' it passes the negation as a flag to the date, account, currency, report-currency and
        ''' balance-type controls.
        ''' </summary>
        Private isShowFromSyntAcc As Boolean = False
        ''' <summary>
        ''' Set through ShowForReval. The dialog appends "Reval" to its Name when this is True, and
        ''' passes the negation as a flag to the report-currency, balance-type and by-date controls.
        ''' </summary>
        Private isShowForReval As Boolean = False
        ''' <summary>
        ''' The columns offered to the user. For the single-database provider this is the base
        ''' columns plus partner columns from the cache; otherwise it is only the base columns.
        ''' </summary>
        Private ReadOnly _potentiallyColumns As List(Of DataViewColumn)
        ''' <summary>
        ''' True whenever a database list was given, even an empty one. It selects the by-databases
        ''' provider, adds the DatabaseName column, changes Name and HelpID, and drops the general
        ''' tab, the column-selection tab and every context function.
        ''' </summary>
        Private ReadOnly _isFromDatabasesDataView As Boolean

        ''' <summary>
        ''' The constructor creates the provider first, then the parameters, then the columns.
        ''' _potentiallyColumns copies Columns.ViewList only after all base columns exist, so a
        ''' column added later is not offered unless it is also appended there.
        ''' </summary>
        Public Sub New(Optional remRepCurr As Boolean = False,
                       Optional selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = Nothing,
                       Optional listOfDatabases As List(Of DatabasesRow) = Nothing)
            _remRepCurr = remRepCurr
            _selectedRows = selectedRows
            _isSelectedRows = _selectedRows IsNot Nothing
            _reportCurrsDataView = New ReportCurrsDataView
            _syntheticAccountsBalanceTypesDataView = New SyntheticAccountsBalanceTypesDataView
            _syntheticAccountsBalanceTypesDataView.GetRowByValue("1")

            _isFromDatabasesDataView = listOfDatabases IsNot Nothing

            ' Only nullness of listOfDatabases matters here: an empty list still leads to
            ' PartnersRemainsByDatabasesDataProvider.
            If _isFromDatabasesDataView Then
                DataProvider = New PartnersRemainsByDatabasesDataProvider(Main.BOS, _remRepCurr, _selectedRows,
                                                                          listOfDatabases)
            Else
                DataProvider = New PartnersRemainsDataProvider(Main.BOS, _remRepCurr, _selectedRows)
            End If

            ' Each AddParameter call gives a key, caption, default, format, a flag and an optional
            ' lookup view. The typed properties below read and write the same keys, so renaming a
            ' key means changing both places.
            AddParameter("Date", Resources.DateWord, Settings.HostingEnvironment.CurrentDate, "dd/MM/yy", True, Nothing)
            AddParameter("PartnerGroup", Resources.PartnersGroup, String.Empty, "", True, Nothing)
            AddParameter("PartnerCode", Resources.Partner, String.Empty, "", True, Nothing)
            ' The flag is False when preselected rows were supplied, which matches the dialog
            ' leaving out the account control in that case.
            AddParameter("AccountCode", Resources.Account, String.Empty, "", Not _isSelectedRows, Nothing)
            ' Worked case: with selectedRows given and remRepCurr True, Not True OrElse Not True
            ' gives False. Every other combination gives True, and the dialog's currency control
            ' uses the same condition.
            AddParameter("CurrCode", Resources.Curr, String.Empty, "", Not _isSelectedRows OrElse Not _remRepCurr, Nothing)
            ' The lookup view supplies the codes this parameter may take. BeforeLoadData and the
            ' context menu compare them against "1" and "2".
            AddParameter("ReportCurrTypes", Resources.ReportCurr, String.Empty, "", True, _reportCurrsDataView)
            ' Like AccountCode, this parameter's flag is cleared when preselected rows were
            ' supplied.
            AddParameter("SyntAccBalanceTypes", Accounting.Resources.AccTypeBalance, String.Empty, "", Not _isSelectedRows,
                         _syntheticAccountsBalanceTypesDataView)
            ' These Boolean parameters start as False. The dialog's own defaults differ for
            ' ShowNames, which it checks by default.
            AddParameter("ShowNames", Resources.ShowNames, False, "", True, Nothing)
            AddParameter("ShowNullRows", Resources.ShowZeroRows, False, "", True, Nothing)
            AddParameter("ShowExpByDate", Accounting.Resources.ShowDetailByDate, False, "", True, Nothing)
            ' An empty string means no subtotals (see BeforeLoadData).
            AddParameter("SubTotalType", Resources.ShowSubTotals, String.Empty, "", True, Nothing)
            AddParameter("OldVersion", Accounting.Resources.OldVersion, False, "", True, Nothing)

            With Columns
                ' The single-line If puts DatabaseName first only for the by-databases view.
                If _isFromDatabasesDataView Then .Add("DatabaseName", Resources.Database).isSystem = True
                ' Most columns are marked isSystem. AccountCode and OffBalance are the ones left
                ' unmarked.
                .Add("Date", Resources.DateWord).isSystem = True
                .Add("PartCode", Resources.Partner).isSystem = True
                .Add("PartCaption", Resources.Name).isSystem = True
                .Add("AccountCode", Resources.Account)
                .Add("CurrCode", Resources.Curr).isSystem = True
                .Add("RemDbCurr", Resources.CurrDb).isSystem = True
                .Add("RemCrCurr", Resources.CurrCr).isSystem = True
                ' The two RemDb/RemCr NCC columns always total in the footer. The currency
                ' remainder columns get footer sums only at load time, and only when a currency
                ' code is set.
                Dim remDbNcc = .Add("RemDbNCC", Accounting.Resources.DebitNC)
                remDbNcc.isSystem = True
                remDbNcc.FooterSum = True
                Dim remCrNcc = .Add("RemCrNCC", Accounting.Resources.CreditNC)
                remCrNcc.FooterSum = True
                remCrNcc.isSystem = True
                ' Visible only when SyntAccBalanceTypes is "3" (see BeforeLoadData).
                .Add("OffBalance", Accounting.Resources.AccOffBalanceShort)

                ' Copies the base column list at this point; the partner columns below are added
                ' only to this copy.
                _potentiallyColumns = New List(Of DataViewColumn)
                _potentiallyColumns.AddRange(.ViewList)

                If Not _isFromDatabasesDataView Then
                    ' Partner directory columns are wrapped as new DataViewColumn objects with
                    ' True as the second argument. The by-databases view skips them.
                    For Each c In Main.BOS.Cache.Partners().GetDataViewColumns(Resources.Partner, String.Empty, String.Empty, False, False, True, True)
                        _potentiallyColumns.Add(New DataViewColumn(c, True))
                    Next
                End If
            End With

        End Sub


        ''' <summary>
        ''' Returns the field itself, so callers share and can change the same List instance.
        ''' </summary>
        Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
            Get
                Return _potentiallyColumns
            End Get
        End Property

        ''' <summary>
        ''' BeforeLoadData applies its own sort order when the panel is unsorted; this reports that
        ''' the user may not change sorting.
        ''' </summary>
        Public Overrides ReadOnly Property AllowChangeSorting() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Grouping is driven by SubTotalType in BeforeLoadData, and this reports that the user may
        ''' not change it.
        ''' </summary>
        Public Overrides ReadOnly Property AllowChangeGrouping() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Write-only. It must be set before the dialog's Prepare runs to affect the controls.
        ''' </summary>
        Public WriteOnly Property ShowFromSyntAcc() As Boolean
            Set(value As Boolean)
                isShowFromSyntAcc = value
            End Set
        End Property

        ''' <summary>
        ''' Write-only. Set it before the dialog is prepared so the Name suffix and control flags
        ''' take effect.
        ''' </summary>
        Public WriteOnly Property ShowForReval() As Boolean
            Set(value As Boolean)
                isShowForReval = value
            End Set
        End Property

        ''' <summary>Дата на остатките</summary>
        Public Property [Date]() As Date
            Get
                ' The value is converted on each read, so a parameter holding a value that is not
                ' a date fails here rather than when it was assigned.
                Return CDate(Parameters("Date").Value)
            End Get
            Set(value As Date)
                Parameters("Date").Value = value
            End Set
        End Property

        ''' <summary>Избор на група партньори - един партньор или всички партньори</summary>
        Public Property PartnerGroup As String
            Get
                Return CStr(Parameters("PartnerGroup").Value)
            End Get
            Set(value As String)
                Parameters("PartnerGroup").Value = value
            End Set
        End Property

        ''' <summary>Партньор</summary>
        Public Property PartnerCode As String
            Get
                Return CStr(Parameters("PartnerCode").Value)
            End Get
            Set(value As String)
                Parameters("PartnerCode").Value = value
            End Set
        End Property

        ''' <summary>Сметки</summary>
        Public Property AccountCode As String
            Get
                Return CStr(Parameters("AccountCode").Value)
            End Get
            Set(value As String)
                Parameters("AccountCode").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Read only when a currency control exists in the dialog. A non-empty value also turns on
        ''' the currency footer sums in BeforeLoadData.
        ''' </summary>
        Public Property CurrCode As String
            Get
                Return CStr(Parameters("CurrCode").Value)
            End Get
            Set(value As String)
                Parameters("CurrCode").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Compared against "1" and "2" in BeforeLoadData, CaptionToolTip, InitContextFunctions and
        ''' myFuncShowPartTAccount to decide which amount columns and actions apply.
        ''' </summary>
        Public Property ReportCurrTypes As String
            Get
                Return CStr(Parameters("ReportCurrTypes").Value)
            End Get
            Set(value As String)
                Parameters("ReportCurrTypes").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Only the value "3" makes the OffBalance column visible.
        ''' </summary>
        Public Property SyntAccBalanceTypes As String
            Get
                Return CStr(Parameters("SyntAccBalanceTypes").Value)
            End Get
            Set(value As String)
                Parameters("SyntAccBalanceTypes").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Used only in BeforeLoadData, to show or hide PartCaption. It is not passed to the
        ''' provider.
        ''' </summary>
        Public Property ShowNames As Boolean
            Get
                Return CBool(Parameters("ShowNames").Value)
            End Get
            Set(value As Boolean)
                Parameters("ShowNames").Value = value
            End Set
        End Property

        ''' <summary>
        ''' The dialog rejects this together with ShowExpByDate (see ParametersDialogValidation).
        ''' </summary>
        Public Property ShowNullRows As Boolean
            Get
                Return CBool(Parameters("ShowNullRows").Value)
            End Get
            Set(value As Boolean)
                Parameters("ShowNullRows").Value = value
            End Set
        End Property

        ''' <summary>
        ''' When True, the Date column shows, CurrCode stays visible, and both are added to the
        ''' default sort.
        ''' </summary>
        Public Property ShowExpByDate As Boolean
            Get
                Return CBool(Parameters("ShowExpByDate").Value)
            End Get
            Set(value As Boolean)
                Parameters("ShowExpByDate").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Empty means no subtotals. "1" groups by partner and "2" by account. Any other non-empty
        ''' value adds group sums without grouping.
        ''' </summary>
        Public Property SubTotalType As String
            Get
                Return CStr(Parameters("SubTotalType").Value)
            End Get
            Set(value As String)
                Parameters("SubTotalType").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Passed to the provider only; the view itself does not read it.
        ''' </summary>
        Public Property OldVersion As Boolean
            Get
                Return CBool(Parameters("OldVersion").Value)
            End Get
            Set(value As Boolean)
                Parameters("OldVersion").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Both variants share one DataViewGroup but keep separate names, and the dialog builds its
        ''' own Name from this one.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                If _isFromDatabasesDataView Then
                    Return "PartnersRemainsByDatabases"
                Else
                    Return "PartnersRemains"
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup As String
            Get
                Return "PartnersRemains"
            End Get
        End Property

        ''' <summary>
        ''' Each variant has its own help topic, and the dialog copies it as its HelpId.
        ''' </summary>
        Public Overrides ReadOnly Property HelpID() As String
            Get
                If _isFromDatabasesDataView Then
                    Return "Accounting_Reports_PartnerReports_Remains_By_Databases"
                Else
                    Return "Accounting_Reports_PartnerReports_Remains"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Without a schema extension name, the caption is the fixed report title; otherwise it
        ''' comes from the provider schema. In both cases it ends with the remains date in dd/MM/yy
        ''' form.
        ''' </summary>
        Public Overrides Function Caption() As String
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return Accounting.Resources.OLAPPartRemains & " " & Resources.At & " " & [Date].FormatDDMMYY
            Else
                Return DataProvider.Schema.Caption & " " & Resources.At & " " & [Date].FormatDDMMYY
            End If
        End Function

        ''' <summary>
        ''' The currency is appended only when ReportCurrTypes is "1" and a currency is set. For
        ''' example, CurrCode "USD " adds " - (USD)".
        ''' </summary>
        Public Overrides Function CaptionToolTip() As String
            Return String.Format(Accounting.Resources.PartRemforDate, [Date].FormatDDMMYY) &
                   (If(Not String.IsNullOrWhiteSpace(CurrCode) AndAlso ReportCurrTypes = "1",
                       " - (" & CurrCode.Trim & ")",
                       ""))
        End Function

        ''' <summary>
        ''' Uses the same test as Caption: without a schema extension name the indicator is always
        ''' shown, and otherwise the base behaviour applies.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                    Return LoadIndication.Allways
                Else
                    Return MyBase.LoadingIndication
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A new PartRemDialog is built on every call, so its controls reflect the current
        ''' parameter values when useParamValues is True.
        ''' </summary>
        Protected Overrides Function ShowDialog(useParamValues As Boolean, isRefreshMode As Boolean) As Boolean
            Return (New PartRemDialog(Me)).ShowDialog(useParamValues, isRefreshMode)
        End Function

        ''' <summary>
        ''' Copies the parameters onto the provider before loading. ShowNames and SubTotalType are
        ''' not copied; only BeforeLoadData uses them.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With DirectCast(DataProvider, PartnersRemainsDataProvider)
                .Date = [Date]

                .PartnerGroup = PartnerGroup
                .PartnerCode = PartnerCode

                .AccountCode = AccountCode
                .CurrCode = CurrCode
                .ReportCurrTypes = ReportCurrTypes
                .SyntAccBalanceTypes = SyntAccBalanceTypes
                .ShowNullRows = ShowNullRows
                .ShowExpByDate = ShowExpByDate
                .OldVersion = OldVersion
            End With
        End Sub


        ''' <summary>
        ''' Runs on the panel before data loads and turns the parameter values into grid layout.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            MyBase.BeforeLoadData(dvp)

            With dvp
                ' Removes existing grouping first, so a previous subtotal choice does not carry
                ' over when SubTotalType changes between loads.
                .RemoveGrouping()

                .ColumnVisible("Date") = ShowExpByDate
                ' With ReportCurrTypes "1", f is False, so the currency amount columns are hidden
                ' and only the NCC pair shows. With "2", o is False and the NCC pair is hidden.
                ' Any other value shows both pairs.
                Dim f As Boolean = ReportCurrTypes <> "1"
                Dim o As Boolean = ReportCurrTypes <> "2"
                ' CurrCode stays visible under by-date detail even when f is False.
                .ColumnVisible("CurrCode") = f OrElse ShowExpByDate
                .ColumnVisible("RemDbCurr") = f
                .ColumnVisible("RemCrCurr") = f
                .ColumnVisible("RemDbNCC") = o
                .ColumnVisible("RemCrNCC") = o
                .ColumnVisible("PartCaption") = ShowNames
                .ColumnVisible("OffBalance") = SyntAccBalanceTypes = "3"

                ' Currency amounts total in the footer only when a currency code is set, so no
                ' total mixes different currencies.
                Dim isDrawiiSum As Boolean = Not String.IsNullOrWhiteSpace(CurrCode)

                .ColumnFooterSum("RemDbCurr") = isDrawiiSum
                .ColumnFooterSum("RemCrCurr") = isDrawiiSum

                ' Any non-empty SubTotalType adds group sums to all four amount columns. Only "1"
                ' and "2" also set a grouping column.
                If Not String.IsNullOrWhiteSpace(SubTotalType) Then
                    .ColumnGroupSummary("RemDbCurr") = SummaryItemType.Sum
                    .ColumnGroupSummary("RemCrCurr") = SummaryItemType.Sum
                    .ColumnGroupSummary("RemDbNCC") = SummaryItemType.Sum
                    .ColumnGroupSummary("RemCrNCC") = SummaryItemType.Sum

                    Select Case SubTotalType
                        Case "1"
                            .GroupByColumns("PartCode")
                        Case "2"
                            .GroupByColumns("AccountCode")
                    End Select
                End If

                ' The default sort applies only when the panel has no sort yet, so an existing
                ' order is kept on reload. CurrCode joins the sort under the same condition that
                ' keeps it visible.
                If Not .IsSorted Then
                    .ColumnSortOrder("PartCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("AccountCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    If ShowExpByDate OrElse f Then
                        .ColumnSortOrder("CurrCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    End If
                    If ShowExpByDate Then
                        .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' Matches the key registered for the T-account entry in InitContextFunctions.
        ''' </summary>
        Protected Overrides Function GetDefaultFunction() As String
            Return "ShowPartTAccount"
        End Function

        ''' <summary>
        ''' Rebuilds the row context menu from the current panel. Nothing is added for the
        ''' by-databases view or when no row has focus, and each entry also needs the user-access
        ''' check around it.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Main.CurrentViewPanel IsNot Nothing AndAlso Not _isFromDatabasesDataView Then
                With Main.CurrentViewPanel

                    If IsNothing(.FocusedRow) Then Exit Sub

                    If Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, True) Then
                        .AddContextFunction("ContextFunctions", "ShowPartTAccount", Accounting.Resources.PartTAccount,
                                            AddressOf myFuncShowPartTAccount, "", "", False, True)
                    End If

                    ' Every entry below needs ReportCurrTypes other than "1", that is, a layout in
                    ' which the currency amount columns are visible.
                    If ReportCurrTypes <> "1" Then

                        ' Payment and cash-out entries appear only when the focused row's credit
                        ' remainder in currency is non-zero, because both documents take their
                        ' amount from RemCrCurr.
                        If CType(.FocusedRow, DataRow).RemCrCurr <> 0D Then

                            If Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PaymentOrder, True) Then
                                .AddContextFunction("ContextFunctions", "CreatePayOrder", Resources.PaymentOrder,
                                                    AddressOf myFuncCreatePaymentOrder, "", "", False, True)
                            End If

                            If Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.CashOutputOrder, True) Then
                                .AddContextFunction("ContextFunctions", "CreateCashOut", Resources.DocCashOutShort,
                                                    AddressOf myFuncCreateCashOut, "", "", False, True)
                            End If

                        End If

                        ' Both branches register the same key and handler. Only the caption
                        ' changes, with the selection count deciding between single and group
                        ' revaluation.
                        If Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersRemains, False) Then
                            If .GetSelectedCount <= 1 Then
                                If Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerRevaluation, True) Then
                                    .AddContextFunction("ContextFunctions", "CreatePartnerRevaluation",
                                                    Accounting.Resources.PartnerRevaluation,
                                                    AddressOf myFuncCreatePartnerRevaluation, "", "", False, True)
                                End If
                            Else
                                If Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersGroupRevaluation, True) Then
                                    .AddContextFunction("ContextFunctions", "CreatePartnerRevaluation",
                                                        Accounting.Resources.PartnersGroupRevaluation,
                                                        AddressOf myFuncCreatePartnerRevaluation, "", "", False, True)
                                End If
                            End If

                            ' Closing is offered whenever permitted, whatever the selection count.
                            If Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.ClosingOfPartners, True) Then
                                .AddContextFunction("ContextFunctions", "ClosePartnerAccounts",
                                                Accounting.Resources.ClosingOfPartners,
                                                AddressOf myFuncClosePartnerAccounts, "", "", False, True)
                            End If
                        End If
                    End If

                End With
            End If
        End Sub

        ''' <summary>
        ''' Prefills a payment order from the focused row and opens it non-modally. Any exception
        ''' goes to Settings.ErrorHandler instead of leaving the menu handler.
        ''' </summary>
        Private Sub myFuncCreatePaymentOrder()
            Try

                If Main.CurrentViewPanel Is Nothing Then Exit Sub

                Dim dataRow = CType(Main.CurrentViewPanel.FocusedRow(), DataRow)
                If dataRow Is Nothing Then Exit Sub

                Dim order As New PayOrd(Main.BOS)
                With order
                    .DocDate = Settings.HostingEnvironment.CurrentDate
                    .PayerName = Main.BOS.CoreParams().CompanyName
                    ' The tax code is the area code and the tax code joined with no separator.
                    .PayerTaxCode = Main.BOS.Params.TaxAreaCode & Main.BOS.Params.TaxCode
                    .PartnerCode = dataRow.PartCode
                    ' Receiver details are filled only when the row has a partner code.
                    ' FullCaption is used when present, otherwise Caption.
                    If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                        Dim partner = New Partner(Main.BOS, .PartnerCode, True)
                        .ReceiverName = If(String.IsNullOrWhiteSpace(partner.FullCaption), partner.Caption,
                                           partner.FullCaption)
                        .ReceiverSettlAcc = partner.DefaultSettlementAccount
                        .ReceiverTaxCode = partner.TaxCode
                    End If
                    .CorrSyntAcc = dataRow.AccountCode

                    ' The payer account comes from the bank account matching the default
                    ' settlement account and the row's currency. If no match is found,
                    ' PayerSettlAcc is left unset.
                    Dim accountInBankRow = Main.BOS.Cache.AccountInBanks().GetAccountInBankBySettlementAccount(GetDefaultSettlementAccount(""), dataRow.CurrCode)
                    If accountInBankRow IsNot Nothing Then
                        .PayerSettlAcc = accountInBankRow.SettlAccount
                    End If

                    .CurrCode = dataRow.CurrCode
                    .Summ = dataRow.RemCrCurr
                    ' Worked example of the conversion: Summ 100, nccRate 1.95583 and cur_Rate 1
                    ' give 195.583, which RoundAs(2) turns into 195.58. In the NCC currency
                    ' itself, the amount is copied unchanged.
                    If .CurrCode = Main.BOS.NCC Then
                        .SummNCC = .Summ
                    Else
                        Dim nccRate As Decimal
                        Dim cur_Rate As Decimal
                        Dim rateDate As Date = Date.MinValue
                        Main.BOS.CS.GetExchangeRates(.CurrCode, .DocDate, nccRate, cur_Rate, rateDate)
                        .SummNCC = ((.Summ * nccRate) / cur_Rate).RoundAs(2)
                    End If

                    .PaymentAim = dataRow.Partner.MainAIM

                End With

                Dim payOrdWin As PayOrdWindow = GetDocumentWindow(order)
                ' Set on the window that receives the payer account chosen above.
                payOrdWin.AssignDefaultSettlAccount = False
                payOrdWin.Show(False)
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Prefills a cash-out document from the focused row in the same way as the payment order,
        ''' with the same error handling and currency conversion.
        ''' </summary>
        Private Sub myFuncCreateCashOut()
            Try

                If Main.CurrentViewPanel Is Nothing Then
                    Exit Sub
                End If

                Dim dataRow = CType(Main.CurrentViewPanel.FocusedRow(), DataRow)
                If dataRow Is Nothing Then Exit Sub

                Dim cashOut As New CashOut(Main.BOS)
                With cashOut
                    .DocDate = Settings.HostingEnvironment.CurrentDate
                    .CorrSyntAcc = dataRow.AccountCode
                    .CurrCode = dataRow.CurrCode
                    ' The default cash desk is looked up for the row's currency. The CashDesk
                    ' field stays unset when none is found.
                    Dim cashDeskRow = GetDefaultCashDeskRow(.CurrCode)
                    If cashDeskRow IsNot Nothing Then
                        .CashDesk = cashDeskRow.Code
                    End If
                    .PartnerCode = dataRow.PartCode
                    If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                        Dim partner = New Partner(Main.BOS, .PartnerCode, True)
                        .ReceiverName = If(String.IsNullOrWhiteSpace(partner.FullCaption), partner.Caption,
                                           partner.FullCaption)
                    End If
                    .Summ = dataRow.RemCrCurr

                    If .CurrCode = Main.BOS.NCC Then
                        .SummNCC = .Summ
                    Else
                        Dim nccRate As Decimal
                        Dim cur_Rate As Decimal
                        Dim rateDate As Date = Date.MinValue
                        Main.BOS.CS.GetExchangeRates(.CurrCode, .DocDate, nccRate, cur_Rate, rateDate)
                        .SummNCC = ((.Summ * nccRate) / cur_Rate).RoundAs(2)
                    End If
                End With


                Dim cashOutWin As CashOutWindow = GetDocumentWindow(cashOut)
                cashOutWin.Show(False)
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub


        ''' <summary>
        ''' With at most one row selected, opens one T-account report for the selected row, or for
        ''' the focused row if none is selected. With several rows, passes their account, currency
        ''' and partner-ID triples plus whether CurrCode is visible.
        ''' </summary>
        Private Sub myFuncShowPartTAccount()
            If Main.CurrentViewPanel IsNot Nothing Then
                ' The access result is handed to the report as AllowOperation.
                Dim r As Boolean = Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, False)
                If Main.CurrentViewPanel.GetSelectedCount <= 1 Then
                    Dim dataRow As DataRow = Nothing
                    If Main.CurrentViewPanel.GetSelectedCount = 1 Then
                        dataRow = Main.CurrentViewPanel.GetSelectedRows(Of DataRow)()(0)
                    Else
                        dataRow = CType(Main.CurrentViewPanel.FocusedRow(), DataRow)
                    End If
                    If dataRow IsNot Nothing Then

                        Dim tr As New TAccountReportViewer(True, False, False, Nothing, False, False, False)

                        tr.AccountCode = dataRow.AccountCode
                        tr.CurrCode = dataRow.CurrCode
                        tr.PartnerCode = dataRow.PartCode
                        ' An NCC or empty currency forces ReportCurrTypes "1"; any other currency
                        ' inherits the view's setting.
                        If dataRow.CurrCode = Main.BOS.NCC OrElse String.IsNullOrWhiteSpace(dataRow.CurrCode) Then
                            tr.ReportCurrTypes = "1"
                        Else
                            tr.ReportCurrTypes = ReportCurrTypes
                        End If
                        tr.AllowOperation = r
                        tr.Show(True, True)
                    End If
                Else
                    Dim selRows As New List(Of ListOfSelectedSyntheticAccAndPartnerAndCurrCode)
                    For Each dataRow In Main.CurrentViewPanel.GetSelectedRows(Of DataRow)()
                        Dim sitem = New ListOfSelectedSyntheticAccAndPartnerAndCurrCode
                        sitem.AccCode = dataRow.AccountCode
                        sitem.CurrCode = dataRow.CurrCode
                        sitem.PartID = dataRow.PartID
                        selRows.Add(sitem)
                    Next
                    Dim tr As New TAccountReportViewer(True, True, Main.CurrentViewPanel.ColumnVisible("CurrCode"),
                                                           selRows, False, False, False)
                    tr.ReportCurrTypes = ReportCurrTypes
                    tr.AllowOperation = r
                    tr.Show(True, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' A single row opens one partner revaluation and refuses an empty or NCC currency. Several
        ''' rows are filtered and deduplicated, then open either a single or a group revaluation
        ''' depending on how many distinct rows remain.
        ''' </summary>
        Private Sub myFuncCreatePartnerRevaluation()
            If Main.CurrentViewPanel IsNot Nothing Then
                If Main.CurrentViewPanel.GetSelectedCount <= 1 Then
                    'Revaluation
                    Dim dataRow As DataRow = Nothing
                    If Main.CurrentViewPanel.GetSelectedCount = 1 Then
                        dataRow = Main.CurrentViewPanel.GetSelectedRows(Of DataRow)()(0)
                    Else
                        dataRow = CType(Main.CurrentViewPanel.FocusedRow(), DataRow)
                    End If
                    If dataRow IsNot Nothing Then
                        ' Throws an ASException naming the NCC code, which the caller has to
                        ' handle.
                        If String.IsNullOrWhiteSpace(dataRow.CurrCode.Trim) OrElse dataRow.CurrCode = Main.BOS.NCC Then
                            Throw New ASException(String.Format(Resources.RvlAMDisntCurrency, Main.BOS.NCC))
                        Else
                            Dim revdoc As New PartnerRevaluation(Main.BOS)
                            revdoc.DocDate = Settings.HostingEnvironment.CurrentDate
                            revdoc.SyntAcc = dataRow.AccountCode
                            revdoc.PartnerCode = dataRow.PartCode
                            revdoc.CurrCode = dataRow.CurrCode
                            GetDocumentWindow(revdoc).Show(False)
                        End If
                    End If
                Else
                    'Доп. проверка партиды да не са No currency и никаква аналитична сметка да нямат аналитика
                    Dim lstData As New List(Of DataRow)
                    For Each row In Main.CurrentViewPanel.GetSelectedRows(Of DataRow)
                        ' Keeps only non-NCC rows whose account exists in the cache and has
                        ' neither Analytic1 nor Analytic2.
                        If row.CurrCode <> Main.BOS.NCC Then
                            Dim pAccount = Main.BOS.Cache.Accounts().GetAccountByCode(row.AccountCode, True)
                            If pAccount IsNot Nothing AndAlso Not pAccount.Analytic1 AndAlso Not pAccount.Analytic2 Then
                                lstData.Add(row)
                            End If
                        End If
                    Next

                    ' Keeps the first row of each CurrCode, PartID and account combination. For
                    ' example, three rows where two share all three values give two entries.
                    Dim distLst = (From item In lstData
                                   Group item By item.CurrCode, item.PartID, Acc = item.AccountCode Into Group
                                   Select Group.First()).ToList()

                    ' Zero remaining rows throws. Exactly one opens the same single document as
                    ' the one-row path; more build a group revaluation.
                    If distLst.Count = 0 Then
                        Throw New ASException(Accounting.Resources.NotExistRev)
                    Else
                        If distLst.Count = 1 Then
                            Dim revdoc As New PartnerRevaluation(Main.BOS)
                            revdoc.DocDate = Settings.HostingEnvironment.CurrentDate
                            revdoc.SyntAcc = distLst(0).AccountCode
                            revdoc.PartnerCode = distLst(0).PartCode
                            revdoc.CurrCode = distLst(0).CurrCode
                            GetDocumentWindow(revdoc).Show(False)
                        Else
                            Dim revdoc As New SyntAccPartGroupRevaluation(Main.BOS)
                            revdoc.DocDate = Settings.HostingEnvironment.CurrentDate
                            ' Adds one specification row per distinct DataRow, copying partner and
                            ' analytic codes and names.
                            revdoc.RevaluationList = New List(Of SyntAccPartGroupRevaluation.RevaluationSpecificationRow)
                            For Each rRow As DataRow In distLst
                                revdoc.RevaluationList.Add(
                                    New SyntAccPartGroupRevaluation.RevaluationSpecificationRow(revdoc) With {
                                        .SyntAcc = rRow.AccountCode,
                                        .CurrCode = rRow.CurrCode,
                                        .PartCode = rRow.PartCode,
                                        .PartName = rRow.PartCaption,
                                        .PartID = rRow.PartID,
                                        .Analytic1Code = rRow.Analytic1Code,
                                        .Analytic1Name = rRow.Analytic1Caption,
                                        .Analytic2Code = rRow.Analytic2Code,
                                        .Analytic2Name = rRow.Analytic2Caption
                                    })
                            Next
                            GetDocumentWindow(revdoc).Show(False)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Uses the selected rows, or the focused row alone when nothing is selected. Duplicates by
        ''' currency, partner ID and account are removed before the rows go out with the report
        ''' date.
        ''' </summary>
        Private Sub myFuncClosePartnerAccounts()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim selectedRows As New List(Of DataRow)
                If Not Main.CurrentViewPanel.GetSelectedAny Then
                    Dim dataRow = CType(Main.CurrentViewPanel.FocusedRow(), DataRow)
                    If dataRow IsNot Nothing Then
                        selectedRows.Add(dataRow)
                    End If
                Else
                    selectedRows = Main.CurrentViewPanel.GetSelectedRows(Of DataRow)
                End If
                ' Same deduplication as the revaluation path; the final True is passed to
                ' CreateMemOrderDocForClosingAccounts.
                Dim distLst As List(Of DataRow) = (From item In selectedRows
                                                   Group item By item.CurrCode, item.PartID, item.AccountCode Into Group
                                                   Select Group.First()).ToList()
                CreateMemOrderDocForClosingAccounts(distLst, [Date], True)
            End If
        End Sub

        ''' <summary>
        ''' A nested class, so it reads the outer view's private flags and lookup views directly.
        ''' </summary>
        Private Class PartRemDialog
            Inherits DataViewParametersDialogWindow

            Private ReadOnly _dataView As PartnersRemainsDataView

            Public Sub New(dataView As PartnersRemainsDataView)
                MyBase.New(dataView, Nothing)
                _dataView = dataView
            End Sub

            ''' <summary>
            ''' When useParamValues is False, each control gets a default instead of the stored
            ''' value. Those defaults are the current date, empty codes, "1" for both type
            ''' drop-downs, ShowNames checked, and the other booleans unchecked.
            ''' </summary>
            Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)

                Caption = Accounting.Resources.OLAPPartRemains
                ' Adds a "Reval" suffix when isShowForReval is set, which gives that use its own
                ' dialog Name.
                Name = _dataView.Name & If(_dataView.isShowForReval, "Reval", String.Empty)
                HelpId = _dataView.HelpID

                Dim lg As LayoutGroup = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")

                ' The store-values button is added only outside refresh mode.
                If Not isRefreshMode Then
                    AddStoreValuesButton(lg)
                End If


                Dim dateControl As DateEditControl = AddDateControl(lg, "Date", Core.Resources.DateWord, False,
                                                                    True,
                                                                    Not _dataView.isShowFromSyntAcc)
                dateControl.EditValue = If(useParamValues, _dataView.Date, Settings.HostingEnvironment.CurrentDate)
                AddSpecialDateButton(lg, dateControl, Nothing)

                ' These stay Nothing for the by-databases view, and the controls below are then
                ' added with a Nothing parent group.
                Dim tabc As DXTabControl = Nothing
                Dim tabg As LayoutGroup = Nothing

                If Not _dataView._isFromDatabasesDataView Then
                    'Tabpage General
                    tabc = AddTabControl(Nothing)
                    tabg = AddTabedGroup(tabc, Core.Resources.General)
                End If
                Dim partnerGroupCtrl = AddDropDownControl(tabg, "PartnerGroup", Core.Resources.PartnersGroup,
                                                          New Directories.PartnerGroupDataView("", True),
                                                          False, False, True, True, -1)
                partnerGroupCtrl.Code = If(useParamValues, _dataView.PartnerGroup, String.Empty)

                'Partner
                Dim partnerCtrl = AddDropDownControl(tabg, "PartnerCode", Core.Resources.Partner,
                                                     New Directories.PartnersDataView(
                                                         Directories.ShowPartnersModeType.CodeCaption, True),
                                                     False, False, True, True, -1)
                partnerCtrl.Code = If(useParamValues, _dataView.PartnerCode, String.Empty)


                ' Mirrors the AccountCode parameter flag. When this control is absent, ApplyParams
                ' leaves AccountCode unchanged.
                If Not _dataView._isSelectedRows Then
                    'Account
                    Dim accountCtrl = AddDropDownControl(tabg, "AccountCode", Core.Resources.Account,
                                                         New Directories.ChartOfAccountsListDataView(
                                                             True,
                                                             BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf,
                                                             BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All,
                                                             "", "", False, True),
                                                         False, False, Not _dataView.isShowFromSyntAcc, True, -1)
                    accountCtrl.Code = If(useParamValues, _dataView.AccountCode, String.Empty)
                End If

                ' Same condition as the CurrCode parameter flag. ApplyParams checks for the
                ' control before reading it.
                If Not _dataView._isSelectedRows OrElse Not _dataView._remRepCurr Then
                    'Currency
                    Dim currencyCtrl = AddDropDownControl(tabg, "CurrCode", Core.Resources.Curr,
                                                          New UI.Directories.CurrencyDataView(True, False, ""),
                                                          False, False, Not _dataView.isShowFromSyntAcc, True, -1)
                    currencyCtrl.Code = If(useParamValues, _dataView.CurrCode, String.Empty)
                End If


                'ReportCurrTypes
                Dim reportCurrTypesCtrl = AddDropDownControl(tabg, "ReportCurrTypes", Core.Resources.ReportCurr,
                                                             _dataView._reportCurrsDataView, True, False,
                                                             Not _dataView.isShowFromSyntAcc AndAlso
                                                             Not _dataView.isShowForReval, True, -1)
                reportCurrTypesCtrl.Code = If(useParamValues, _dataView.ReportCurrTypes, "1")

                ' Left out when preselected rows exist, like the account control.
                If Not _dataView._isSelectedRows Then
                    'SyntAccBalanceTypes
                    Dim syntAccBalanceTypesCtrl = AddDropDownControl(tabg, "SyntAccBalanceTypes",
                                                                     Accounting.Resources.AccTypeBalance,
                                                                     _dataView._syntheticAccountsBalanceTypesDataView,
                                                                     True, False,
                                                                     Not _dataView.isShowFromSyntAcc AndAlso
                                                                     Not _dataView.isShowForReval, True, -1)
                    syntAccBalanceTypesCtrl.Code = If(useParamValues, _dataView.SyntAccBalanceTypes, "1")
                End If


                AddLine(tabg)

                Dim showNamesCtrl = AddBooleanControl(tabg, "ShowNames", Core.Resources.ShowNames, True, False)
                showNamesCtrl.IsChecked = If(useParamValues, _dataView.ShowNames, True)

                Dim showNullRowsCtrl = AddBooleanControl(tabg, "ShowNullRows", Core.Resources.ShowZeroRows, True, False)
                showNullRowsCtrl.IsChecked = If(useParamValues, _dataView.ShowNullRows, False)

                ' The flag is cleared in the revaluation use.
                Dim showExpByDateCtrl = AddBooleanControl(tabg, "ShowExpByDate", Accounting.Resources.ShowDetailByDate,
                                                          Not _dataView.isShowForReval, False)
                showExpByDateCtrl.IsChecked = If(useParamValues, _dataView.ShowExpByDate, False)

                AddLine(tabg)

                'SubTotalType
                Dim subTotalTypeCtrl = AddDropDownControl(tabg, "SubTotalType", Core.Resources.ShowSubTotals,
                                                          New DirectoriesInner.PartnerSubTotalsTypesDataView,
                                                          False, False, True, True, -1)
                subTotalTypeCtrl.Code = If(useParamValues, _dataView.SubTotalType, String.Empty)

                AddLine(tabg)
                'OldVersion
                Dim oldVersion = AddLayoutItem(tabg, Accounting.Resources.OldVersion)
                oldVersion.Foreground = Brushes.Red
                Dim oldVersionCtrl =
                    New CheckEditExt With {
                                              .Name = "OldVersion".ToUpper,
                                              .Focusable = True,
                                              .IsChecked = False,
                                              .IsThreeState = False
                                          }
                CommonEventHandlers.AddIsReadonlyBinding(oldVersionCtrl, oldVersion)
                oldVersion.Content = oldVersionCtrl
                oldVersionCtrl.IsChecked = If(useParamValues, _dataView.OldVersion, False)
                AddInCollections(oldVersionCtrl, oldVersion, True)

                ' The column-selection tab is added only outside refresh mode and only for the
                ' single-database view, which is the one with a tab control.
                If Not isRefreshMode AndAlso Not _dataView._isFromDatabasesDataView Then
                    AddColumnsSelectionTab(tabc, tabg, tabg)
                End If
            End Sub

            ''' <summary>
            ''' The base method runs first, then the control values are copied back onto the view's
            ''' parameters. Optional controls are read only if GetUIElement finds them.
            ''' </summary>
            Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
                MyBase.ApplyParams(useParamValues, isRefreshMode)
                With _dataView
                    .Date = CDate(Me.Value("Date"))

                    .PartnerGroup = DirectCast(Me.Value("PartnerGroup"), String)
                    .PartnerCode = DirectCast(Me.Value("PartnerCode"), String)

                    If GetUIElement("AccountCode") IsNot Nothing Then .AccountCode = DirectCast(Me.Value("AccountCode"), String)
                    If GetUIElement("CurrCode") IsNot Nothing Then .CurrCode = DirectCast(Me.Value("CurrCode"), String)
                    .ReportCurrTypes = DirectCast(Me.Value("ReportCurrTypes"), String)
                    If GetUIElement("SyntAccBalanceTypes") IsNot Nothing Then _
                        .SyntAccBalanceTypes = DirectCast(Me.Value("SyntAccBalanceTypes"), String)
                    .ShowNames = DirectCast(Me.Value("ShowNames"), Boolean)
                    .ShowNullRows = DirectCast(Me.Value("ShowNullRows"), Boolean)
                    .ShowExpByDate = DirectCast(Me.Value("ShowExpByDate"), Boolean)
                    .SubTotalType = DirectCast(Me.Value("SubTotalType"), String)
                    .OldVersion = DirectCast(Me.Value("OldVersion"), Boolean)
                End With
            End Sub

            ''' <summary>
            ''' Worked case: when ShowExpByDate and ShowNullRows are both checked, ShowNullRows is
            ''' reset to False and then an ASException rejects the dialog, so resubmitting passes.
            ''' </summary>
            Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
                If DirectCast(dialog.Value("ShowExpByDate"), Boolean) AndAlso
                   DirectCast(dialog.Value("ShowNullRows"), Boolean) Then

                    dialog.Value("ShowNullRows") = False

                    Throw New ASException(Accounting.Resources.ByDateWithoutNullRows)
                End If
            End Sub

        End Class

    End Class

End Namespace
