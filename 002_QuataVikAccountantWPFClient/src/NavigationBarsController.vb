Imports System.Windows
Imports DevExpress.Xpf.NavBar
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Navigation
Imports MessageBox = QuataVik.Core.UI.MessageBox

''' <summary>
''' The program's navigator: fills the navigator bar from UserAccessManager's tree (one group per
''' subsystem) and opens the window, journal, report or directory of a menu command. The navigator
''' tree, the subsystem pages (MetroNavigationPage), the wages assistant and Favourites all come
''' here with a NavigationCommand.
''' </summary>
Public Class NavigationBarsController
    Inherits NavigationBarsControllerBase

    ''' <summary>
    ''' One group per subsystem root, in the tree's order. The root's key is its subsystem number;
    ''' the administrator tools are built for administrators only, so they skip the access check.
    ''' </summary>
    Public Overrides Sub Fill(ByVal navBar As NavBarControl, ByVal userAccessManager As UserAccessManagerBase)
        ' Clearing first makes Fill repeatable: a second call rebuilds the bar from the current
        ' tree instead of adding a second copy of every group.
        navBar.Groups.Clear()
        ' AccessTree is walked as key–value pairs. Each key is a Short subsystem number, and each
        ' value is the root node whose Command, Header, Image and ChildrenList build one group.
        For Each root As KeyValuePair(Of Short, AsNavigationTreeNode) In userAccessManager.AccessTree
            ' Each root gets a fresh NavBarGroup. AddGroup puts it on the bar and returns the
            ' container that the root's children are added to.
            Dim group As New NavBarGroup
            ' The group's name is the root command turned into text; Header and Image give what
            ' the user sees.
            Dim tv = AddGroup(navBar, group, root.Value.Command.ToString, root.Value.Header, root.Value.Image)
            ' Only the root whose key equals SubSystemTypes.AdminTools takes the unchecked path.
            ' Every other root goes through AddSubTree.
            If root.Key = SubSystemTypes.AdminTools Then
                ' root.Key is passed down with the children, so the items below carry the
                ' subsystem of the root they sit under.
                AddSubTreeWithoutAccessCheck(tv, root.Value.ChildrenList, root.Key)
            Else
                ' The arguments are the same as in the admin branch; only the helper differs.
                AddSubTree(tv, root.Value.ChildrenList, root.Key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when the command is in the user's tree and the user may view it in its subsystem.
    ''' </summary>
    Public Overrides Function CheckUserAccess(ByVal command As Short) As Boolean
        ' subSystem starts at 0 and is handed to GetTreeNodeByCommand. Whatever value it holds
        ' after that call is the subsystem used for the rights check on the next lines.
        Dim subSystem As Short = 0
        ' A command that isn't a node of the user's tree is refused before any rights lookup, so a
        ' command outside the tree gives False here.
        If GetTreeNodeByCommand(command, Settings.HostingEnvironment.UserAccessManager, subSystem) Is Nothing Then Return False
        ' The True argument asks for the view right; ShowView asks the same method with False for
        ' the operation right.
        Return BOS.UserAccess(subSystem, command, True)
    End Function

    ''' <summary>
    ''' A command of the tree opens only when the user may view it; its view then allows operations
    ''' as the user's rights say. Commands outside the tree (the wages assistant's) are checked by
    ''' their page. Errors go to the error handler.
    ''' </summary>
    Public Overrides Sub ExecuteCommand(ByVal nc As NavigationCommand)
        ' Every step below, from the connection check to opening the window, shares this one
        ' handler. A failure at any step ends the command there and goes to Settings.ErrorHandler
        ' rather than to the caller.
        Try
            ' Both checks run before any rights lookup or window. If either throws, nothing is
            ' opened and the exception reaches the handler at the end.
            Settings.CheckConnectionState()
            BOS.CheckActiveTrans()
            ' The subsystem supplied by the caller takes precedence. The tree's subsystem is used
            ' only when the caller gave 0.
            Dim subSystem As Short = nc.Subsystem
            ' This receives the subsystem of the tree node when the command is found in the tree.
            Dim treeSubSystem As Short = 0
            ' Only commands found in the tree are checked here. Commands outside it, such as the
            ' wages assistant's, go straight to Execute with no rights check.
            If GetTreeNodeByCommand(nc.Command, Settings.HostingEnvironment.UserAccessManager, treeSubSystem) IsNot Nothing Then
                ' Example: a Favourites command arrives with Subsystem 0 and is found under
                ' subsystem 3, so it is checked and opened as subsystem 3. A command arriving with
                ' Subsystem 5 keeps 5 whatever the tree says.
                If subSystem = 0 Then subSystem = treeSubSystem
                If Not BOS.UserAccess(subSystem, nc.Command, True) Then
                    ' The denial shows a message with an empty caption, and Exit Sub returns
                    ' before Execute, so no view, document or dialog opens.
                    MessageBox.Show(Core.Resources.AccessDenied, "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If
            End If
            ' The Short command is cast to the enum. Execute's Select has no Case Else, so a value
            ' with no matching case does nothing and shows no message.
            Execute(CType(nc.Command, NavigationBarCommands), subSystem)
        Catch ex As Exception
            ' Errors from the checks, from building a view and from late-bound calls in ShowView
            ' all end up here.
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This maps each command to what it opens. Views go through ShowView, which sets their rights
    ''' from the command; documents, dialogs and the other windows are opened directly and get no
    ''' rights from here.
    ''' </summary>
    Private Sub Execute(ByVal command As NavigationBarCommands, ByVal subSystem As Short)
        ' The period is read once per command from the hosting environment. Only the analysis
        ' reports below are built with it.
        Dim dateBegin As Date = Settings.HostingEnvironment.DateBegin
        Dim dateEnd As Date = Settings.HostingEnvironment.DateEnd
        Select Case command
            ' Documents: a new document of the type, in its document window.
            Case NavigationBarCommands.MemorialOrder : NewDocument(DocumentType.MemOrderDoc)
            Case NavigationBarCommands.BoughtServices : NewDocument(DocumentType.ReceivedServiceDoc)
            Case NavigationBarCommands.PaymentOrder : NewDocument(DocumentType.PayOrdDoc)
            Case NavigationBarCommands.CashInputOrder : NewDocument(DocumentType.CashInDoc)
            Case NavigationBarCommands.CashOutputOrder : NewDocument(DocumentType.CashOutDoc)
            Case NavigationBarCommands.Invoice : NewDocument(DocumentType.MTInvoiceDoc)
            Case NavigationBarCommands.InvoiceRetail : NewDocument(DocumentType.MTInvoiceRetailDoc)
            Case NavigationBarCommands.InvoiceForPay : NewDocument(DocumentType.InvoiceForPayDoc)
            Case NavigationBarCommands.CurrencyConversion : NewDocument(DocumentType.CurrencyConversionDoc)
            Case NavigationBarCommands.ReconcilationStatementDoc : NewDocument(DocumentType.ReconciliationDoc)
            Case NavigationBarCommands.SyntAccRevaluation : NewDocument(DocumentType.SyntAccRevaluationDoc)
            Case NavigationBarCommands.PartnerRevaluation : NewDocument(DocumentType.PartnerRevaluationDoc)
            Case NavigationBarCommands.MTReturnFromCustomer : NewDocument(DocumentType.MTReturnFromCustomerDoc)
            Case NavigationBarCommands.MTIncome : NewDocument(DocumentType.MTIncomeDoc)
            Case NavigationBarCommands.MTOverheadExp : NewDocument(DocumentType.MTOverheadExpDoc)
            Case NavigationBarCommands.MTImportDeclaration : NewDocument(DocumentType.MTImportDeclarationDoc)
            Case NavigationBarCommands.MTReturnToSupplier : NewDocument(DocumentType.MTReturnToSupplierDoc)
            Case NavigationBarCommands.MTExpense : NewDocument(DocumentType.MTExpenseDoc)
            Case NavigationBarCommands.MTMove : NewDocument(DocumentType.MTMoveDoc)
            Case NavigationBarCommands.MTComplectation : NewDocument(DocumentType.MTComplectationDoc)
            Case NavigationBarCommands.MTDecomplectation : NewDocument(DocumentType.MTDeComplectationDoc)
            Case NavigationBarCommands.MTStockTaking : NewDocument(DocumentType.MTStockTakingDoc)
            Case NavigationBarCommands.MTRevaluation : NewDocument(DocumentType.MTRevaluationDoc)
            Case NavigationBarCommands.MTVATCorrectionDoc : NewDocument(DocumentType.MTVATCorrectionDoc)
            Case NavigationBarCommands.MTIncomeRem : NewDocument(DocumentType.MTIncomeRemDoc)
            Case NavigationBarCommands.QWIncome : NewDocument(DocumentType.QWIncomeDoc)
            Case NavigationBarCommands.QWExploit : NewDocument(DocumentType.QWExploitDoc)
            Case NavigationBarCommands.QWMove : NewDocument(DocumentType.QWMoveDoc)
            Case NavigationBarCommands.QWOff : NewDocument(DocumentType.QWOffDoc)
            Case NavigationBarCommands.QWIncomeRem : NewDocument(DocumentType.QWIncomeRemDoc)
            Case NavigationBarCommands.WG_ConstFeeHold : NewDocument(DocumentType.WG_ConstFeeHoldDoc)
            Case NavigationBarCommands.WG_AutoFeeHold : NewDocument(DocumentType.WG_AutoFeeHoldDoc)
            Case NavigationBarCommands.WG_InsBenefit : NewDocument(DocumentType.WG_SocBenefitCalcDoc)
            Case NavigationBarCommands.WG_Absences : NewDocument(DocumentType.WG_AbsencesDoc)
            Case NavigationBarCommands.WG_Payments : NewDocument(DocumentType.WG_PaymentDoc)
            Case NavigationBarCommands.WG_PaymentsFromAcc : NewDocument(DocumentType.WG_PaymentsFromAccDoc)
            Case NavigationBarCommands.WG_SyntEntries : NewDocument(DocumentType.WG_SyntEntriesDoc)
            Case NavigationBarCommands.HR_InOrder : NewDocument(DocumentType.HR_InOrderDoc)
            Case NavigationBarCommands.HR_TransferOrder : NewDocument(DocumentType.HR_TransferOrderDoc)
            Case NavigationBarCommands.HR_OffOrder : NewDocument(DocumentType.HR_OffOrderDoc)
            ' Two commands create the same document type, so both menu entries lead to the same
            ' kind of new document.
            Case NavigationBarCommands.WG_AffirmWages, NavigationBarCommands.WG_OperAffirmWages : NewDocument(DocumentType.WG_AffirmWages)
            Case NavigationBarCommands.FAPUR_Purchase : NewDocument(DocumentType.FAPUR_PurchaseDoc)
            Case NavigationBarCommands.FAPPP_PurchasePutting : NewDocument(DocumentType.FAPPP_PurchasePuttingDoc)
            Case NavigationBarCommands.FAPIO_PuttingIntoOperation : NewDocument(DocumentType.FAPIO_PuttingIntoOperationDoc)
            Case NavigationBarCommands.FAAMT_Amortisation : NewDocument(DocumentType.FAAMT_AmortisationDoc)
            Case NavigationBarCommands.FAMOV_Movement : NewDocument(DocumentType.FAMOV_MovementDoc)
            Case NavigationBarCommands.FATMP_TemporaryDemounting : NewDocument(DocumentType.FATMP_TemporaryDemountingDoc)
            Case NavigationBarCommands.FARIO_ReturnInOperation : NewDocument(DocumentType.FARIO_ReturnInOperationDoc)
            Case NavigationBarCommands.FAREC_Reconstruction : NewDocument(DocumentType.FAREC_ReconstructionDoc)
            Case NavigationBarCommands.FARVL_Revaluation : NewDocument(DocumentType.FARVL_RevaluationDoc)
            Case NavigationBarCommands.FAPRT_PartialLiquidation : NewDocument(DocumentType.FAPRT_PartialLiquidationDoc)
            Case NavigationBarCommands.FASTR_StartDate : NewDocument(DocumentType.FASTR_StartDateDoc)
            Case NavigationBarCommands.FAOFF_WriteOff : NewDocument(DocumentType.FAOFF_WriteOffDoc)
            Case NavigationBarCommands.FAStockTaking : NewDocument(DocumentType.FAStockTakingDoc)

            ' Group revaluations and closings start from the remains reports that hold their rows.
            Case NavigationBarCommands.SyntAccGroupRevaluation
                ' Both group revaluations open their remains report through a helper with a
                ' resource text instead of ShowView, so no AllowOperation is set from the user's
                ' rights on this path.
                ShowSyntheticAccountsRemains(BusinessObjects.Resources.Resources.RevAccFromRemains)
            Case NavigationBarCommands.PartnersGroupRevaluation
                ShowPartnersRemains(BusinessObjects.Resources.Resources.RevAccFromRemains)
            ' Two commands share one view. ShowView uses the command only for the rights check, so
            ' both entries open the same view but may allow different operations.
            Case NavigationBarCommands.AnalyticGroupRevaluation, NavigationBarCommands.ClosingOfAnalytics
                ShowView(New AccRemsByAnalyticsDataView(), subSystem, command)
            Case NavigationBarCommands.AccountsNetting
                ShowDialogForCreateMemOrderDocForAccountsNetting()
            Case NavigationBarCommands.CloseAccountsBalances
                ' This is the same view class as SyntheticAccountsRemains further down. Only the
                ' command passed to ShowView differs, and with it the rights.
                ShowView(New SyntheticAccountsRemainsDataView(), subSystem, command)
            Case NavigationBarCommands.ClosingOfPartners
                ShowView(New PartnersRemainsDataView(), subSystem, command)
            Case NavigationBarCommands.FAGroupPurchase
                ' All the window's properties are set before Show: the group-purchase flag, a new
                ' InvNum made with the program's BOS, and the inventory-number folder.
                Dim window As New InvNumDocumentWindow
                window.GroupPurchase = True
                window.PUR_InvNumDoc = New InvNum(BOS)
                window.Folder = InvNumDocumentWindow.CardFolder.FolderInvNum
                window.Show(False)

            ' RS.ge waybills and tax invoices.
            Case NavigationBarCommands.ImportTaxInvoice
                ' Each RS view gets its own RSIdentityProvider built over the hosting environment;
                ' no provider is shared between these views.
                ShowView(New GE.RSServiceSellerInvoicesDataView(New Core.UI.GE.GE.RSIdentityProvider(Settings.HostingEnvironment)), subSystem, command)
            Case NavigationBarCommands.ImportReceivedInvoices
                ShowView(New GE.RSServiceBuyerInvoicesDataView(New Core.UI.GE.GE.RSIdentityProvider(Settings.HostingEnvironment)), subSystem, command)
            Case NavigationBarCommands.ImportWayBills
                ShowView(New Core.UI.GE.GE.RSServiceWayBillsBaseDataView(New Core.UI.GE.GE.RSIdentityProvider(Settings.HostingEnvironment)), subSystem, command)
            Case NavigationBarCommands.ImportReceivedWayBills
                ShowView(New GE.RSServiceReceivedWayBillsDataView(New Core.UI.GE.GE.RSIdentityProvider(Settings.HostingEnvironment)), subSystem, command)

            ' Journals.
            Case NavigationBarCommands.Like4_1DocumentsJournal : ShowView(New DocumentsJournalDataView("DOCUMENT"), subSystem, command)
            ' The document journals share DocumentsJournalDataView and differ only by the string
            ' key passed to it. Another journal of this kind is a new case with its own key.
            Case NavigationBarCommands.WrittenOffInvoicesJournal : ShowView(New DocumentsJournalDataView("WRITEOFFTAXINVOICES"), subSystem, command)
            Case NavigationBarCommands.WrittenOffInvoicesForPay : ShowView(New DocumentsJournalDataView("SENTINVOICESFORPAYMENT"), subSystem, command)
            Case NavigationBarCommands.PurchaseDocumentsJournal : ShowView(New DocumentsJournalDataView("PURCHASEDOC"), subSystem, command)
            Case NavigationBarCommands.AllDocumentsJournal : ShowView(New DocumentsJournalDataView("ALLDOCUMENT"), subSystem, command)
            Case NavigationBarCommands.MTDocumentsJournal : ShowView(New DocumentsJournalDataView("MTDOCUMENT"), subSystem, command)
            Case NavigationBarCommands.TransportationDocumentsJournal : ShowView(New DocumentsJournalDataView("TRANSPORTATIONDOCS"), subSystem, command)
            Case NavigationBarCommands.QWDocumentsJournal : ShowView(New DocumentsJournalDataView("QWDOCUMENT"), subSystem, command)
            Case NavigationBarCommands.WGDocumentsJournal : ShowView(New DocumentsJournalDataView("WGDOCUMENT"), subSystem, command)
            Case NavigationBarCommands.WGHRDocumentsJournal : ShowView(New DocumentsJournalDataView("HRDOCUMENT"), subSystem, command)
            Case NavigationBarCommands.FADocumentsJournal : ShowView(New DocumentsJournalDataView("FADOCUMENT"), subSystem, command)
            Case NavigationBarCommands.DeletedDocumentsJournal : ShowView(New DocumentsJournalDataView("DELETEDDOCUMENT"), subSystem, command)
            ' Payment orders, payments from accounts and imported bank transactions each have
            ' their own journal class instead of a string key.
            Case NavigationBarCommands.PaymentOrdersJournal : ShowView(New PayOrdJournalDataView(), subSystem, command)
            Case NavigationBarCommands.WgOperPaymentsFromAccJournal : ShowView(New WgOperPaymentsFromAccDataView(), subSystem, command)
            Case NavigationBarCommands.IBImportedTransactions : ShowView(New BankTransactionsDataView(True), subSystem, command)

            ' Accounting reports.
            Case NavigationBarCommands.SyntheticAccountsRemains : ShowView(New SyntheticAccountsRemainsDataView(), subSystem, command)
            Case NavigationBarCommands.SyntheticAccountsTurnOvers : ShowView(New SyntheticAccountsTurnoversDataView(), subSystem, command)
            ' TAccountReportViewer is set up only through its constructor. This case passes no
            ' arguments, the partner case passes True, and the two analytic cases use the
            ' seven-argument form with one flag differing.
            Case NavigationBarCommands.TAccount : ShowView(New TAccountReportViewer(), subSystem, command)
            ' As the four journal cases show, the first flag is True for the partners' journals
            ' and the second is True for the draft-entries journals.
            Case NavigationBarCommands.TransactionsJournal : ShowView(New TransactionsJournalDataView(False, False), subSystem, command)
            Case NavigationBarCommands.DraftEntriesJournal : ShowView(New TransactionsJournalDataView(False, True), subSystem, command)
            Case NavigationBarCommands.PartnersRemains : ShowView(New PartnersRemainsDataView(), subSystem, command)
            Case NavigationBarCommands.PartnersTurnOvers : ShowView(New PartnersTurnOverDataView(), subSystem, command)
            Case NavigationBarCommands.PartnerTAccount : ShowView(New TAccountReportViewer(True), subSystem, command)
            Case NavigationBarCommands.PartnersTransactionsJournal : ShowView(New TransactionsJournalDataView(True, False), subSystem, command)
            Case NavigationBarCommands.PartnersDraftEntriesJournal : ShowView(New TransactionsJournalDataView(True, True), subSystem, command)
            Case NavigationBarCommands.Analytic1TAccount : ShowView(New TAccountReportViewer(False, False, False, Nothing, True, False, False), subSystem, command)
            Case NavigationBarCommands.Analytic2TAccount : ShowView(New TAccountReportViewer(False, False, False, Nothing, False, True, False), subSystem, command)
            ' The Short literal, 1S or 2S, picks the first or second analytic for both the remains
            ' views and the turnover views.
            Case NavigationBarCommands.Analytic1Remains : ShowView(New AnalyticsRemainesDataView(1S), subSystem, command)
            Case NavigationBarCommands.Analytic2Remains : ShowView(New AnalyticsRemainesDataView(2S), subSystem, command)
            Case NavigationBarCommands.Analytic1TurnOvers : ShowView(New AnalyticsTurnOverDataView(1S), subSystem, command)
            Case NavigationBarCommands.Analytic2TurnOvers : ShowView(New AnalyticsTurnOverDataView(2S), subSystem, command)
            Case NavigationBarCommands.SalesJournal : ShowView(New SalesJournalDataView(), subSystem, command)
            Case NavigationBarCommands.RecServOrMTIncomeJournal : ShowView(New ReceivedServicesJournalDataView(), subSystem, command)
            ' Four commands share one dialog, and the command's numeric value goes to Invoke, so
            ' the dialog tells the forms apart by that value. There is no ShowView here, so no
            ' rights are set.
            Case NavigationBarCommands.BalancePrintForm, NavigationBarCommands.FinForm02, NavigationBarCommands.FinForm03, NavigationBarCommands.FinForm04
                Dim dialog As New DialogForFinRepA1
                dialog.Invoke(CShort(command))
            Case NavigationBarCommands.DashBoardWindow1
                ' The dashboard is added straight to the document group and gets no rights from
                ' the command.
                Settings.HostingEnvironment.AddPanelToDocumentGroup(New DashBoardWindow())
            ' These four analysis reports take the period read at the top of Execute, fixed at the
            ' moment the command runs.
            Case NavigationBarCommands.SalesAnalysisReport1 : ShowView(New SalesAnalysisReport1(dateBegin, dateEnd), subSystem, command)
            Case NavigationBarCommands.SalesAnalysisBestSellersReport : ShowView(New BestSellers(dateBegin, dateEnd), subSystem, command)
            Case NavigationBarCommands.AnalysisDebtorsCreditorsRems : ShowView(New DebitorsCreditors(dateBegin, dateEnd), subSystem, command)
            Case NavigationBarCommands.CashBankAnalysisReport : ShowView(New CashBank(dateBegin, dateEnd), subSystem, command)
            Case NavigationBarCommands.OrganizationData : ShowView(New OrganizationDataReportViewer(), subSystem, command)
            ' The same directory class serves both initial-remains commands; the True argument is
            ' the only difference.
            Case NavigationBarCommands.SyntheticAccountsInitialRems : ShowView(New AccountsInitialRemsDataView(), subSystem, command)
            Case NavigationBarCommands.AnalyticsInitialRems : ShowView(New AccountsInitialRemsDataView(True), subSystem, command)

            ' Materials, short-life items, wages and fixed assets reports.
            Case NavigationBarCommands.MTAvailability : ShowView(New MTAvailabilityDataView(), subSystem, command)
            Case NavigationBarCommands.MTTurnOvers : ShowView(New MTTurnOversDataView(), subSystem, command)
            Case NavigationBarCommands.MTPriceList : ShowView(New PriceListDataView(), subSystem, command)
            Case NavigationBarCommands.MTTAccount : ShowView(New MTTAccountReportViewer(False), subSystem, command)
            Case NavigationBarCommands.MTOperationsJournal : ShowView(New MTOperationsJournalDataView(), subSystem, command)
            Case NavigationBarCommands.MTAnalyticSyntheticCheck : ShowView(New MTAnalyticSyntheticCheckDataView(False), subSystem, command)
            Case NavigationBarCommands.MTCostCalculation : ShowView(New MTCostCalculationDataView(), subSystem, command)
            Case NavigationBarCommands.MTStockTakingRep : ShowView(New MTStockTakingListDataView(), subSystem, command)
            Case NavigationBarCommands.QWAvailability : ShowView(New QWAvailabilityDataView(), subSystem, command)
            Case NavigationBarCommands.QWTurnOvers : ShowView(New QWTurnOversDataView(), subSystem, command)
            Case NavigationBarCommands.QWOperationsJournal : ShowView(New QWOperationsJournalDataView(), subSystem, command)
            ' Three commands open the same employee list. The command decides only the rights that
            ' ShowView passes on.
            Case NavigationBarCommands.WGEmployeeListOper, NavigationBarCommands.WG_CalcSalary, NavigationBarCommands.WG_CalcWGTaxByPayments
                ShowView(New WEmplListOperDataView(), subSystem, command)
            Case NavigationBarCommands.WG_CalcDate
                ' The calculation date is opened through its own method, not ShowView, so no
                ' rights are set from the command.
                Dim calcDate As New WGCalcDate
                calcDate.ShowWGCalcDate()
            Case NavigationBarCommands.WgRepEmployList : ShowView(New WRepEmplListDataView(), subSystem, command)
            Case NavigationBarCommands.WG_CalculationSheet : ShowView(New CalcSheetReportViewer(), subSystem, command)
            Case NavigationBarCommands.WG_TotalReport : ShowView(New WTotalReportViewer(), subSystem, command)
            Case NavigationBarCommands.WGChess : ShowView(New WChessDataView(), subSystem, command)
            Case NavigationBarCommands.WGEntries : ShowView(New WEntriesDataView(), subSystem, command)
            ' Call lets a method run on a new instance without a variable. Each run builds a fresh
            ' report object and keeps no reference to it.
            Case NavigationBarCommands.WgIncomeTax : Call New WExcelReports().WGIncomeTaxReport()
            Case NavigationBarCommands.WgSocialTax : Call New WExcelReports().WGSocialTaxReport()
            Case NavigationBarCommands.AveragWGReport : Call New WExcelReports().EmployeeTimeSheet()
            Case NavigationBarCommands.HR_OperationsJournal : ShowView(New HROperationsJournalDataView(), subSystem, command)
            Case NavigationBarCommands.EmployeePersonalPaper : Call New WWordReports().ShowEmployeePersonalPaper()
            ' The five fixed-assets folder commands pass different folder code strings to the same
            ' view, with the same False argument each time.
            Case NavigationBarCommands.FACardsFolderALL : ShowView(New FACardFoldersDataView("9", False), subSystem, command)
            Case NavigationBarCommands.FACardsFolderPUR : ShowView(New FACardFoldersDataView("1", False), subSystem, command)
            Case NavigationBarCommands.FACardsFolderPIO : ShowView(New FACardFoldersDataView("2", False), subSystem, command)
            Case NavigationBarCommands.FACardsFolderTMP : ShowView(New FACardFoldersDataView("3", False), subSystem, command)
            Case NavigationBarCommands.FACardsFolderOFF : ShowView(New FACardFoldersDataView("4", False), subSystem, command)
            Case NavigationBarCommands.FAReportCard : ShowView(New FACardReportDataView(True), subSystem, command)
            Case NavigationBarCommands.FATurnByOper : ShowView(New FATurnByOperReportDataView(), subSystem, command)
            Case NavigationBarCommands.FAAmortReport : ShowView(New FAAmortReportDataView(), subSystem, command)
            Case NavigationBarCommands.FAByDepAndResPersReport : ShowView(New FAByDepAndResPersReportDataView(), subSystem, command)
            Case NavigationBarCommands.FAByOperReport : ShowView(New FAByOperReportDataView(), subSystem, command)

            ' Directories.
            Case NavigationBarCommands.ChartOfAccounts : ShowView(New ChartOfAccountsDataView(False), subSystem, command)
            Case NavigationBarCommands.Partners : ShowView(New PartnersWithLogDataView(False), subSystem, command)
            Case NavigationBarCommands.PartGroups : ShowView(New PartnerGroupDataView(), subSystem, command)
            Case NavigationBarCommands.PartnerAccountsInBank : ShowView(New PartnerAccountsInBankDataView(), subSystem, command)
            Case NavigationBarCommands.AnalyticGroups1 : ShowView(New AnalyticGroup1DataView(), subSystem, command)
            Case NavigationBarCommands.AnalyticGroups2 : ShowView(New AnalyticGroup2DataView(), subSystem, command)
            Case NavigationBarCommands.Services : ShowView(New ServicesWithPricesDataView(True), subSystem, command)
            Case NavigationBarCommands.ServPriceList : ShowView(New PriceListsDataView(True), subSystem, command)
            Case NavigationBarCommands.QntUnits : ShowView(New QntUnitsDataView(), subSystem, command)
            Case NavigationBarCommands.Currencies : ShowView(New Core.UI.Directories.CurrencyDataView(False), subSystem, command)
            Case NavigationBarCommands.ExchangeRates : ShowView(New Directories.RatesOfExchangeDataView(True), subSystem, command)
            Case NavigationBarCommands.Banks : ShowView(New Core.UI.Directories.BanksDataView(), subSystem, command)
            Case NavigationBarCommands.AccountInBanks : ShowView(New AccountInBanksDataView(), subSystem, command)
            Case NavigationBarCommands.Cashes : ShowView(New CashesDataView(), subSystem, command)
            Case NavigationBarCommands.StandartComments : ShowView(New CodeCaptionPairsDataView("STDCOMM"), subSystem, command)
            Case NavigationBarCommands.Patterns : ShowView(New PatternsDataView(), subSystem, command)
            Case NavigationBarCommands.Formulas : ShowView(New FormulasDataView(), subSystem, command)
            Case NavigationBarCommands.AccCorrs : ShowView(New AccCorrsDataView(), subSystem, command)
            Case NavigationBarCommands.Materials : ShowView(New MaterialsWithPricesDataView(True, True), subSystem, command)
            Case NavigationBarCommands.MaterGrps : ShowView(New MTGroupDataView(), subSystem, command)
            ' The classifier is fixed here to CommonConstants.Classifiers.CNFEA; this command
            ' offers no other classifier.
            Case NavigationBarCommands.CPAClassifications : ShowView(New CPACodesDataView(CommonConstants.Classifiers.CNFEA), subSystem, command)
            Case NavigationBarCommands.PartnersMT : ShowView(New PartnersMTDataView(), subSystem, command)
            Case NavigationBarCommands.PriceList : ShowView(New PriceListsDataView(), subSystem, command)
            Case NavigationBarCommands.Complects : ShowView(New ComplectsDataView(), subSystem, command)
            Case NavigationBarCommands.MTComplectsParts : ShowView(New MTComplectsPartsDataView(), subSystem, command)
            Case NavigationBarCommands.Storages : ShowView(New StoragesDataView(), subSystem, command)
            Case NavigationBarCommands.FAStructDepartmentsQW : ShowView(New FADepartmentsDataView(True), subSystem, command)
            Case NavigationBarCommands.FAStructDepartments : ShowView(New FADepartmentsDataView(False), subSystem, command)
            Case NavigationBarCommands.Employees : ShowView(New EmployeesWithLogDataView(True), subSystem, command)
            Case NavigationBarCommands.WG_OrdersList : ShowView(New EmployeeOrdersDataView("ALLEMPLOYEES"), subSystem, command)
            Case NavigationBarCommands.Departments : ShowView(New CodeCaptionPairsDataView("DEPARTMENTS"), subSystem, command)
            Case NavigationBarCommands.Positions : ShowView(New CodeCaptionPairsDataView("POSITIONS"), subSystem, command)
            Case NavigationBarCommands.Professions : ShowView(New CodeCaptionPairsDataView("PROFESSIONS"), subSystem, command)
            ' Fees, holds and system entries share WFeesHoldsDataView and differ only by the code
            ' string. The wages assistant's cost step further down uses the same view with a code
            ' of its own.
            Case NavigationBarCommands.Fees : ShowView(New WFeesHoldsDataView("1"), subSystem, command)
            Case NavigationBarCommands.Holds : ShowView(New WFeesHoldsDataView("2"), subSystem, command)
            Case NavigationBarCommands.SysFeesHolds : ShowView(New WFeesHoldsDataView("9"), subSystem, command)
            Case NavigationBarCommands.Tabels : ShowView(New WTabelsDataView(), subSystem, command)
            Case NavigationBarCommands.FAFixedAssets : ShowView(New FAInvNumsDataView(False), subSystem, command)
            Case NavigationBarCommands.FATypes : ShowView(New FATypesDataView(), subSystem, command)

            ' Bank.
            Case NavigationBarCommands.IBImportTransactions
                ' The dialog's result isn't read, so all of its work happens inside the dialog.
                Dim dialog As New InternetBank.ImportTransactionsDialog
                dialog.ShowDialog()
            Case NavigationBarCommands.ImportTransactionsFromFile
                ' The file import runs through a shared method and opens no view from here.
                GE.BankTransactions.Import()
            Case NavigationBarCommands.CBAImportExchangeRates
                Dim dialog As New InternetBank.cba.ImportExchangeRatesDialog
                dialog.ShowDialog()

            ' Administrator tools.
            Case NavigationBarCommands.Users : ShowView(New UsersDataView(), subSystem, command)
            ' The database log view gets new Databases and Users views of its own, separate from
            ' any opened by the neighbouring commands.
            Case NavigationBarCommands.DatabaseLog : ShowView(New Core.UI.Reports.DatabaseLogDataView(New DatabasesDataView(), New UsersDataView()), subSystem, command)
            Case NavigationBarCommands.Databases : ShowView(New DatabasesDataView(), subSystem, command)
            Case NavigationBarCommands.Backups : ShowView(New BackupsDataView(), subSystem, command)
            Case NavigationBarCommands.DatabaseConnections : ShowView(New Core.UI.Reports.DatabaseConnectionsDataView(), subSystem, command)
            Case NavigationBarCommands.CheckIntegrity
                Dim window As New Integrity.CheckIntegrityWindow
                window.ShowDialog()
            Case NavigationBarCommands.Archive
                Dim window As New DatabaseArchivationWindow
                window.ShowDialog()
            Case NavigationBarCommands.Templates : ShowView(New Core.UI.Directories.TemplatesDataView(0), subSystem, command)
            Case NavigationBarCommands.RSUsersManagment
                ' The RS master login comes first. ShowDialog returns a nullable Boolean, and VB's
                ' If treats Nothing like False, so the users view opens only on a confirmed login,
                ' with the name and password typed into it.
                Dim login As New Core.UI.GE.GE.RSMasterLoginWindow(Settings.HostingEnvironment)
                If login.ShowDialog() Then
                    ShowView(New Core.UI.GE.GE.RSServiceUsersManagmentDataView(login.DlgLoginName, login.DlgPassword), subSystem, command)
                End If
            Case NavigationBarCommands.ImportData
                ' The import window is given the program's BOS directly rather than reaching it
                ' through Settings.
                Dim window As New ImportWindow(BOS)
                window.ShowDialog()
            Case NavigationBarCommands.ImportDataFromAstrade
                ' headers and rows start empty and are handed to the import, which fills them, and
                ' isDirectory is set by the same call. The report opens only when the import
                ' returns True, with the three values it produced.
                Dim headers As New List(Of String)
                Dim rows As New List(Of BusinessObjects.CommonServices.ImportFromOldTradeRepRow)
                Dim isDirectory As Boolean
                If ImportDataFromASTrade6(headers, rows, isDirectory) Then
                    ShowView(New ImportFromOldTradeReportViewer(headers, rows, isDirectory, True), subSystem, command)
                End If
            Case NavigationBarCommands.ExportData
                Dim window As New ExportData.ExportDataWindow
                window.ShowDialog()
            Case NavigationBarCommands.DocLogs : ShowView(New DocLogsDataView(), subSystem, command)
            Case NavigationBarCommands.ImportExtensions
                ' An empty or whitespace file name, as when the browse is cancelled, skips both
                ' the import and the message.
                Dim fileName As String = BrowseXmlFile()
                If Not String.IsNullOrWhiteSpace(fileName) Then
                    ' The extensions are loaded with a new environment from BOS and then stored
                    ' through BOS. The success message follows only when both steps finish,
                    ' because an exception jumps to ExecuteCommand's handler.
                    Core.MetaData.ExtensionsProcessor.Load(fileName, BOS.CreateEnvironment()).Store(BOS)
                    MessageBox.Show(Core.Resources.ImportExtensions, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            Case NavigationBarCommands.MakeAssemblyFromExtensions
                ' The compile dialog runs through Invoke and opens no view from here.
                Dim compileDialog As New Core.UI.CSharpCompileDialog()
                compileDialog.Invoke()
            Case NavigationBarCommands.DataViewsExtensions : ShowView(New Core.UI.MetaData.DataViewsExtensionsDataView(), subSystem, command)
            Case NavigationBarCommands.DocumentsExtensions : ShowView(New Core.UI.MetaData.DocumentsExtensionsDataView(), subSystem, command)
            Case NavigationBarCommands.TreesDefinitions : ShowView(New Core.UI.MetaData.TreeDefinitionsDataView(), subSystem, command)
            Case NavigationBarCommands.UserScriptsDefinitions : ShowView(New Core.UI.MetaData.UserScriptsDefinitionsDataView(), subSystem, command)

            ' The wages assistant's steps.
            Case NavigationBarCommands.WgAssistCost : ShowView(New WFeesHoldsDataView("3"), subSystem, command)
            ' These assistant steps are commands outside the navigator tree, so ExecuteCommand
            ' checks no rights for them. They run helpers directly instead of going through
            ' ShowView.
            Case NavigationBarCommands.WGAssistant_ExportToInternetBank : ShowPayOrdersForCalcMonth()
            Case NavigationBarCommands.WGAssistant_CashOut : CreateCashOutDocGeneral()
            Case NavigationBarCommands.WGAssistant_CashOutDocsByEmployees : CreateCashOutDocsByEmployees()
            Case NavigationBarCommands.WGAssistant_PayOrdersByEmployees : CreatePaymentOrdersByEmployees()
        End Select
    End Sub

    ''' <summary>
    ''' This is Shared and reads no instance state. Every document case passes through here to
    ''' ShowDocument with its type, so a change to how new documents open is made in one place.
    ''' </summary>
    Private Shared Sub NewDocument(ByVal docType As DocumentType)
        ShowDocument(Guid.Empty, docType)
    End Sub

    ''' <summary>
    ''' Opens a journal, report or directory view; it allows operations as the user's rights on the
    ''' command say.
    ''' </summary>
    Private Shared Sub ShowView(ByVal view As Object, ByVal subSystem As Short, ByVal command As NavigationBarCommands)
        ' view is typed Object, so AllowOperation and Show are bound late, at run time. A view
        ' without either member throws, and ExecuteCommand's handler receives the exception. False
        ' asks UserAccess for the operation right, unlike the view right checked before Execute.
        view.AllowOperation = BOS.UserAccess(subSystem, CShort(command), False)
        ' The rights are set before Show, so the view is already limited when it appears.
        view.Show()
    End Sub

End Class
