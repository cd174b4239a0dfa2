Option Strict On
Option Explicit On

Imports QuataVik.Core

''' <summary>
''' Builds the whole navigation tree once, in the constructor. Each subsystem root goes into
''' SubSystemRoots keyed by its own NavigationBarCommands value. A node's label and icon are
''' fixed when the instance is built, so a later change to the culture or to the parameters only
''' shows up in a new instance.
''' </summary>
Public Class UserAccessManager
    Inherits UserAccessManagerBase
    Private ReadOnly CalendarUri As String = "calendar_16.png"
    ''' <summary>
    ''' The "what's new" icon names are ReadOnly, so only the constructor can assign them. Each
    ''' one must be set before BuildAccessTree runs, because the builders read them.
    ''' </summary>
    Private ReadOnly WhatsNewReportUri As String
    Private ReadOnly WhatsNewFolderUri As String
    Private ReadOnly WhatsNewDocUri As String
    Private ReadOnly WhatsNewJournalUri As String
    Private ReadOnly WhatsNewOthersUri As String
    Private ReadOnly WhatsNewExcelUri As String
    ''' <summary>
    ''' Controls which analytic items appear. 0 shows none. 2 shows both analytic groups. Any
    ''' other non-zero value, such as 1 or 3, shows only the first group.
    ''' </summary>
    Private ReadOnly ParamsAnalyticsCount As Integer
    ''' <summary>
    ''' When True, the HR folders and journals are added, and wage affirmation moves from
    ''' Operations into the HR documents folder.
    ''' </summary>
    Private ReadOnly ParamsUseHRSystem As Boolean
    Private ReadOnly WhatsNewCloudRedUri As String

    ''' <summary>
    ''' The order here matters. The parameters and icon names must be assigned before
    ''' BuildAccessTree, or the builders would see 0, False and Nothing.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)
        ' The values are copied once. Later changes to BOS.Params() do not reshape a tree that
        ' is already built.
        ParamsAnalyticsCount = BOS.Params().AnalyticsCount
        ParamsUseHRSystem = BOS.Params().WgUseHRSystem

        ' The culture name is upper-cased and compared with "HY-AM", so the match ignores
        ' case, e.g. "hy-AM" matches. Every other culture, including an empty name, falls
        ' through to the "_en" icon set.
        If SettingsHelper.GetCurrentCultureName(False).ToUpper() = "HY-AM" Then

            WhatsNewReportUri = "report_16_new.png"
            WhatsNewFolderUri = "table_16_new.png"
            WhatsNewDocUri = "doc_new_16_new.png"
            WhatsNewJournalUri = "journal_16_new.png"
            WhatsNewOthersUri = "action_16_new.png"
            ' The Excel icon name is the same in both branches. Only the other icons differ by
            ' culture.
            WhatsNewExcelUri = "doc_export_excel_16.png"
            WhatsNewCloudRedUri = "cloud_16_new.png"
        Else
            WhatsNewReportUri = "report_16_new_en.png"
            WhatsNewFolderUri = "table_16_new_en.png"
            WhatsNewDocUri = "doc_new_16_new_en.png"
            WhatsNewJournalUri = "journal_16_new_en.png"
            WhatsNewOthersUri = "action_16_new_en.png"
            WhatsNewExcelUri = "doc_export_excel_16.png"
            WhatsNewCloudRedUri = "cloud_16_new_en.png"
        End If

        ' Runs last, after every ReadOnly field it depends on has been set.
        BuildAccessTree()
    End Sub

    ''' <summary>
    ''' Each builder registers one subsystem root under a different key. A new subsystem needs
    ''' its own root command value, or it would share a key with an existing root.
    ''' </summary>
    Private Sub BuildAccessTree()
        '** Hanrayin hashvapahum
        BuildAccountingTree()
        '** Navarkeri ashxatanq
        BuildMaterialsTree()
        '** Panakireri ashxatanq
        BuildShortLifeItemsTree()
        '** Virtvamiabaknutyun
        BuildSalaryTree()
        '** Meghavor aktivner
        BuildFixedAssetsTree()
        '** Bank
        BuildBankTree()
        ' The administrator tools root is registered only for admin sessions. Code that looks
        ' up NavigationBarCommands.AdminTools in SubSystemRoots must allow for it being
        ' absent.
        If BOS.IsAdmin Then
            FillAdminToolsTree()
        End If
    End Sub

    Public Overrides Sub ExportAPWsMetadata(ByVal writer As System.Xml.XmlWriter, ByVal stringResourcesDictionary As Dictionary(Of String, String))
    End Sub

    ''' <summary>
    ''' Maps a command number back to its enum member name. A number with no member gives its
    ''' decimal digits, e.g. a value of 32000 that no member holds returns "32000". When two
    ''' members share a value, the name returned is not tied to either one.
    ''' </summary>
    Public Overrides Function GetCommandName(ByVal command As Short) As String
        Return CType(command, NavigationBarCommands).ToString()
    End Function

    ''' <summary>
    ''' General ledger subsystem. The root is filled completely before it is added to
    ''' SubSystemRoots at the end.
    ''' </summary>
    Private Sub BuildAccountingTree()
        ' Every NavigationBarCommands value cast to Short here must fit in -32768..32767.
        ' Option Strict On makes the conversion explicit, and GetCommandName relies on the
        ' same Short value.
        Dim SubSysRoot = New AsNavigationTreeNode(CType(NavigationBarCommands.Accounting_SE_ID, Short), Resources.Resources.Accounting, "accounting_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim DocumentsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Documents_ElementID, Short), Core.Resources.Documents, "doc_new_16.png", False, False, True, "", 0, "", True))
            With DocumentsFolder
                ' The shortcut is only part of the label text. Nothing in this class binds the
                ' key.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MemorialOrderDocID, Short), Resources.Resources.MemorialOrder & " (Ctrl+Shift+M)", "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BoughtServicesDocID, Short), Core.Resources.BoughtServices, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocPayID, Short), Core.Resources.PaymentOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocCashIncomeID, Short), Core.Resources.CashInputOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocCashExpenseID, Short), Core.Resources.CashOutputOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                ' This command also appears in the inventory documents folder. Each node
                ' carries its own label and icon, so a change here does not reach the other
                ' copy.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperRealizationDocID, Short), Resources.Resources.MatOperRealization, "invoice_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.InvoiceForPayID, Short), Core.Resources.InvoiceForPay, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ConversionID, Short), Resources.Resources.Conversion, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocFactEquation, Short), Core.Resources.ReconciliationStatement, "doc_new_16.png", True, False, True, "", 0, "", False))
                ' The Revaluations subfolder passes False in the sixth argument, unlike its
                ' sibling folders. Keep that argument when moving or copying the folder.
                Dim DocRevaluation = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Revaluations, Short), Core.Resources.Revaluations, "doc_new_16.png", False, False, False, "", 0, "", False))
                With DocRevaluation
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocAccRevalID, Short), Resources.Resources.AccRevaluation, "doc_new_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocBalRevalID, Short), Resources.Resources.PartnerRevaluation, "doc_new_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocSyntAccGroupRevaluationID, Short), Resources.Resources.SyntAccGroupRevaluation, "doc_new_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocBalGroupRevaluationID, Short), Resources.Resources.PartnersGroupRevaluation, "doc_new_16.png", True, False, True, "", 0, "", False))
                    ' Hidden when no analytics are configured. The other four revaluations
                    ' always appear.
                    If ParamsAnalyticsCount <> 0 Then .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocAnalyticGroupRevaluationID, Short), Resources.Resources.AnalyticGroupRevaluation, "doc_new_16.png", True, False, True, "", 0, "", False))
                End With
            End With
            Dim DocOperations = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Operations, Short), Core.Resources.Operations, "action_16.png", False, False, True, "", 0, "", True))
            With DocOperations
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccountsNetting, Short), Resources.Resources.AccountsNetting, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CloseAccountsBalances, Short), Resources.Resources.CloseAccountsBalances, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CloseBalPartners, Short), Resources.Resources.ClosingOfPartners, "action_16.png", True, False, True, "", 0, "", False))
                ' Closing of analytics is offered only when ParamsAnalyticsCount is non-zero,
                ' the same rule as the analytic revaluation above.
                If ParamsAnalyticsCount <> 0 Then .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CloseAnalyticsID, Short), Resources.Resources.ClosingOfAnalytics, "action_16.png", True, False, True, "", 0, "", False))
                ' The invoice import commands are repeated in the inventory Operations folder.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportInvoices, Short), Core.GE.Resources.ImportInvoices, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportReceivedInvoices, Short), Core.GE.Resources.ImportReceivedInvoices, "action_16.png", True, False, True, "", 0, "", False))
            End With

            Dim Journals = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Journals_ElementID, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True))
            With Journals
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.GeneralJournalID, Short), Core.Resources.DocumentsJournal & " (Ctrl+J)", "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DiscardDocumentsJournalId, Short), Resources.Resources.WriteOffTaxInvoicesJournal, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SentInvoicesForPaymentJournal, Short), Core.Resources.SentInvoicesForPayment, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PurchaseDocumentsJournal, Short), Resources.Resources.PurchaseDocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AllDocumentsJournal, Short), Resources.Resources.AllDocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
            End With

            Dim Reports = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Reports_ElementID, Short), Core.Resources.Reports, "report_16.png", False, False, True, "", 0, "", False))
            With Reports
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BalReportID, Short), Resources.Resources.Balance, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.TurnoverReportID, Short), Core.Resources.TurnOver, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccTAccountReportID, Short), Resources.Resources.TAccount & " (Ctrl+T)", "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccTransactionsJournalID, Short), Resources.Resources.TransactionsJournal, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Journal, Short), Resources.Resources.DraftEntriesJournal, "report_16.png", True, True, True, "", 0, "", False))
                ' A subfolder inside Reports. Its items are fixed and do not depend on the
                ' analytics setting.
                Dim RepBal = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BalPartReportID, Short), Core.Resources.PartnersReports, "report_16.png", False, False, False, "", 0, "", False))
                With RepBal
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.OLAPPartRemainsID, Short), Resources.Resources.OLAPPartRemains, "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.OLAPPartTurnOverID, Short), Resources.Resources.OLAPPartTurnOver, "report_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.TAccPartReportID, Short), Resources.Resources.PartTAccount & " (Ctrl+B)", "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.OLAPPartEntriesID, Short), Resources.Resources.OLAPPartEntries, "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.JournalPart, Short), Resources.Resources.DraftEntriesJournalPart, "report_16.png", True, True, True, "", 0, "", False))
                End With
                ' The whole analytic reports folder, not just its items, is skipped when
                ' ParamsAnalyticsCount is 0, so no empty folder is shown.
                If ParamsAnalyticsCount <> 0 Then
                    Dim RepAnalytic = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocsAnalytic1ID, Short), Resources.Resources.AnalyticReports, "report_16.png", False, False, False, "", 0, "", False))
                    With RepAnalytic
                        ' Uses the culture-dependent icon chosen in the constructor, not a
                        ' fixed file name.
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic1TAccountID, Short), Resources.Resources.Analytic1TAccount, WhatsNewReportUri, True, True, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic1RemainsID, Short), Resources.Resources.Analytic1Remains, "report_16.png", True, True, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic1TurnOversID, Short), Resources.Resources.Analytic1TurnOvers, "report_16.png", True, False, True, "", 0, "", False))
                        ' Only exactly 2 adds the second analytic group. A value of 3 shows
                        ' the same items as 1.
                        If ParamsAnalyticsCount = 2 Then
                            .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic2TAccountID, Short), Resources.Resources.Analytic2TAccount, WhatsNewReportUri, True, True, True, "", 0, "", False))
                            .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic2RemainsID, Short), Resources.Resources.Analytic2Remains, "report_16.png", True, True, True, "", 0, "", False))
                            .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic2TurnOversID, Short), Resources.Resources.Analytic2TurnOvers, "report_16.png", True, True, True, "", 0, "", False))
                        End If
                    End With
                End If
                ' SalesJournal is also listed under the inventory reports.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SalesJournal, Short), Resources.Resources.SalesJournal, "report_16.png", True, True, True, "", 0, "", False))
                ' Uses the culture-dependent report icon, like the first analytic T-account.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ServOrMatIncRep, Short), Resources.Resources.RecServOrMTIncJournal, WhatsNewReportUri, True, True, True, "", 0, "", False))
                Dim ReportFinance = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FinacialReportsID, Short), Resources.Resources.FinacialReports, "report_16.png", False, False, False, "", 0, "", False))
                With ReportFinance
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FinacialReport1ID, Short), Resources.Resources.FinacialReport1, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Form02ID, Short), Resources.Resources.Form02, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Form03ID, Short), Resources.Resources.Form03, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Form04ID, Short), Resources.Resources.Form04, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                End With
                Dim ReportAnalytic2 = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AnalyticreportsID, Short), Core.Resources.AnalysisCaption, "report_16.png", False, False, False, "", 0, "", False))
                With ReportAnalytic2
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DashBoardView, Short), Core.Resources.DashBoardWnd1, "Analysis_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SalesView, Short), Core.Resources.Sales, "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BestSellersView, Short), Resources.Resources.BestSellers, "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DbCrRemsView, Short), Core.Resources.DbCrRems, "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CashBankReportView, Short), Core.Resources.CashBankReport, "report_16.png", True, True, True, "", 0, "", False))
                End With
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocOrgData, Short), Core.Resources.OrganizationData, "report_16.png", True, True, True, "", 0, "", False))
                ' Initial balances folder. It always has two entries, and only the second
                ' entry's label changes with the analytics setting.
                Dim ReportEnterBal = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.InitialRems, Short), Resources.Resources.InstallTime, "report_16.png", False, False, False, "", 0, "", False))
                With ReportEnterBal
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccInitialRems, Short), Resources.Resources.InitialRems, "report_16.png", True, True, True, "", 0, "", False))
                    ' Both branches use the same PartInitialRems command and differ only in
                    ' label. With 0 analytics it reads as partners, otherwise as analytics.
                    If ParamsAnalyticsCount = 0 Then
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartInitialRems, Short), Resources.Resources.PartnerInitialRems, "report_16.png", True, True, True, "", 0, "", False))
                    Else
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartInitialRems, Short), Resources.Resources.AnalyticsInitialRems, "report_16.png", True, True, True, "", 0, "", False))
                    End If
                End With
            End With

            Dim Directories = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Directories_ElementID, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False))
            With Directories
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccountsDirectoryID, Short), Resources.Resources.ChartOfAccount, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnersDirectoryID, Short), Core.Resources.Partners & " (Ctrl+Shift+B)", "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnersGroups, Short), Core.Resources.PartnersGroups, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnersAccountsInBankDir, Short), Resources.Resources.PartnersAccountsInBank, "table_16.png", True, True, True, "", 0, "", False))
                ' The analytic directories follow the same rule as the reports: the first
                ' group when the count is non-zero, the second only when it equals 2.
                If ParamsAnalyticsCount <> 0 Then
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic1Directory, Short), Resources.Resources.AnalyticGroup1, "table_16.png", True, True, True, "", 0, "", False))
                    If ParamsAnalyticsCount = 2 Then
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic2Directory, Short), Resources.Resources.AnalyticGroup2, "table_16.png", True, True, True, "", 0, "", False))
                    End If
                End If
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ServicesDirectoryID, Short), Core.Resources.Services, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ServPricesDirectoryID, Short), Resources.Resources.ServPrices, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MeasureDirectoryID, Short), Core.Resources.MeasureUnits, "table_16.png", True, True, True, "", 0, "", False))
                ' Currencies, exchange rates, banks and bank accounts are repeated in the Bank
                ' directories folder with the same commands.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CurrenciesDirectoryID, Short), Core.Resources.Currencies, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ExchangeRateDirectoryID, Short), Core.Resources.ExchangeRates, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BanksDirectoryID, Short), Core.Resources.Banks, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccountInBankDirectoryID, Short), Core.Resources.AccountInBank, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CashesDirectoryID, Short), Core.Resources.Cashes, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.StandartCommentsDirectoryID, Short), Core.Resources.StandartComments, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocPatterns, Short), Resources.Resources.Patterns, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocFormulas, Short), Core.Resources.Formulas, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccountCorrespondences, Short), Resources.Resources.AccCorrs, "table_16.png", True, True, True, "", 0, "", False))
            End With
        End With
        ' The key equals the root node's own command, Accounting_SE_ID. Keep the two in step
        ' when renaming.
        SubSystemRoots.Add(CType(NavigationBarCommands.Accounting_SE_ID, Short), SubSysRoot)
    End Sub

    ''' <summary>
    ''' Inventory subsystem. Several commands are shared with general ledger and must keep the
    ''' same NavigationBarCommands value in both places.
    ''' </summary>
    Private Sub BuildMaterialsTree()
        Dim SubSysRoot As New AsNavigationTreeNode(CType(NavigationBarCommands.MatsSubSystem_Element_ID, Short), Core.Resources.Storage, "Materials_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim DocumentsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatsDocuments_FolderID, Short), Core.Resources.Documents, "doc_new_16.png", False, False, True, "", 0, "", True))
            With DocumentsFolder
                ' The same command as in the accounting documents folder, with the same label
                ' and icon set separately here.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperRealizationDocID, Short), Resources.Resources.MatOperRealization, "invoice_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocInvoiceRetail, Short), Core.Resources.DocInvoiceRetail & " (F12)", "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.InvoiceForPayID, Short), Core.Resources.InvoiceForPay, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperReturnFromCustomerDocID, Short), Resources.Resources.DocMTReturnFromCustomer, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperInID, Short), Core.Resources.DocMTIncome, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperOverheadExpensesDocID, Short), Core.Resources.DocMTOverheadExpenses, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocMTImportDeclaration, Short), Resources.Resources.DocMTImportDeclaration, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperReturnToSuplierDocID, Short), Resources.Resources.DocMTReturnToSupplier, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperRealizationWithCostDocID, Short), Core.Resources.DocMTExpense, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperMoveDocID, Short), Resources.Resources.DocMTMoveShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperComplectationDocID, Short), Resources.Resources.DocMTComplectationShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperDeComplectationDocID, Short), Resources.Resources.DocMTDeComplectationShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperStockTakingDocID, Short), Resources.Resources.DocMTStockTakingShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                ' Secondary documents are grouped in a subfolder that passes False in the
                ' sixth argument, like the accounting Revaluations folder.
                Dim DocSubFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SubDocuments, Short), Resources.Resources.SubDocuments, "doc_new_16.png", False, False, False, "", 0, "", False))
                With DocSubFolder
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperRevalDocID, Short), Resources.Resources.DocMTRevalShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                    ' The VAT correction document uses the culture-dependent document icon.
                    ' Its siblings use the fixed one.
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CorrectionVATDocID, Short), Resources.Resources.MTVATCorrectionDoc, WhatsNewDocUri, True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperQWExploitationAmortID, Short), Resources.Resources.DocQWExploit, "doc_new_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatOperInRemID, Short), Resources.Resources.DocMTIncomeRem, "doc_new_16.png", True, False, True, "", 0, "", False))
                End With
            End With
            ' Adding explicitly to SubSysRoot has the same effect as the leading-dot form used
            ' for the other folders inside this With block.
            Dim OperationsFolder = SubSysRoot.AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatsOperations_FolderID, Short), Core.Resources.Operations, "action_16.png", False, False, True, "", 0, "", True))
            With OperationsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportWayBills, Short), Core.GE.Resources.ImportWayBills, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportReceivedWayBills, Short), Core.GE.Resources.ImportReceivedWayBills, "action_16.png", True, False, True, "", 0, "", False))
                ' These two invoice imports repeat the commands in the accounting Operations
                ' folder.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportInvoices, Short), Core.GE.Resources.ImportInvoices, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportReceivedInvoices, Short), Core.GE.Resources.ImportReceivedInvoices, "action_16.png", True, False, True, "", 0, "", False))
            End With

            Dim JournalsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatsJournals_FolderID, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True))
            With JournalsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatsDocsFolderDocs, Short), Resources.Resources.MTDocumentsJournalShort, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.TransportationDocsFolderDocs, Short), Core.Resources.TransportationDocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
                ' The write-off tax invoices journal is also in the accounting journals
                ' folder.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DiscardDocumentsJournalId, Short), Resources.Resources.WriteOffTaxInvoicesJournal, "journal_16.png", True, True, True, "", 0, "", False))
            End With

            Dim ReportsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatsReports_FolderID, Short), Core.Resources.Reports, "report_16.png", False, False, True, "", 0, "", False))
            With ReportsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatRepAvail, Short), Resources.Resources.MatRepAvail, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatRepTurnover, Short), Resources.Resources.MatRepTurnOver, "report_16.png", True, False, True, "", 0, "", False))
                ' The price list report uses the culture-dependent report icon.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.OLAPMaterialPriceList, Short), Resources.Resources.MTPriceListShort, WhatsNewReportUri, True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.TAccMaterialsReportID, Short), Resources.Resources.MaterialTAccount & " (Ctrl+L)", "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.OLAPMaterialEntries, Short), Resources.Resources.MTOperationsJournal, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SalesJournal, Short), Resources.Resources.SalesJournal, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatRepAnalytSintCheck, Short), Resources.Resources.MTAnalyticSyntheticCheck, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTCostCalculationRepID, Short), Resources.Resources.MTCostCalculation, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.StockTakingRep, Short), Resources.Resources.MTStockTakingRep, "report_16.png", True, False, True, "", 0, "", False))
            End With

            Dim DirectoriesFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MatsDirectories_FolderID, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False))
            With DirectoriesFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MaterialsDirectoryID, Short), Resources.Resources.Materials & " (Ctrl+Shift+L)", "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DirMaterialGroupID, Short), Resources.Resources.MaterGrpsShort, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CommodityClassifier, Short), Resources.Resources.CNFEAClassifiers, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTAccountsPartDirID, Short), Resources.Resources.PartnersMTDirectory, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MaterialPricesDirectoryID, Short), Resources.Resources.MTPricesShort, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DirectoriesComplectsID, Short), Core.Resources.Complects, "table_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ComplectsPartsID, Short), Resources.Resources.MTComplectsParts, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.StoragesDirectoryID, Short), Core.Resources.Storages, "table_16.png", True, True, True, "", 0, "", False))
                ' Measure units are shared with the accounting directories.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MeasureDirectoryID, Short), Core.Resources.MeasureUnits, "table_16.png", True, True, True, "", 0, "", False))
            End With
        End With
        ' The key equals the root node's command, MatsSubSystem_Element_ID.
        SubSystemRoots.Add(CType(NavigationBarCommands.MatsSubSystem_Element_ID, Short), SubSysRoot)
    End Sub

    ''' <summary>
    ''' Low-value items subsystem. The journals and directories folders each have a single
    ''' entry, so they are built inline.
    ''' </summary>
    Private Sub BuildShortLifeItemsTree()
        Dim SubSysRoot As New AsNavigationTreeNode(CType(NavigationBarCommands.QWSubSystem_Element_ID, Short), Resources.Resources.ShortLifeItems, "short life items_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim DocumentsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWDocuments_FolderID, Short), Core.Resources.Documents, "doc_new_16.png", False, False, True, "", 0, "", True))
            With DocumentsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWOperationInDocID, Short), Resources.Resources.DOcQWIncome, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWOperationExpensesDocID, Short), Resources.Resources.DocQWExploit, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWOperationMoveDocID, Short), Resources.Resources.DocQWMove, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWOperationOutDocID, Short), Resources.Resources.DocQWOff, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWOperationInRemDocID, Short), Resources.Resources.DocQWIncomeRem, "doc_new_16.png", True, False, True, "", 0, "", False))
            End With

            ' The second AddChild is called on the node the first one returns, which puts the
            ' documents journal inside the Journals folder. This relies on AddChild returning
            ' the node it added.
            .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.JournalsFolder_ElementID, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True)).AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocsFolderDocs, Short), Resources.Resources.QWDocumentsJournalShort, "journal_16.png", True, True, True, "", 0, "", False))

            Dim ReportsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ReportsFolder_ElementID, Short), Core.Resources.Reports, "report_16.png", False, False, True, "", 0, "", False))
            With ReportsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWRepAvail, Short), Resources.Resources.QWRepAvailability, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWRepTurnover, Short), Resources.Resources.QWRepTurnOver, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.OLAPServicesReportID, Short), Resources.Resources.QWRepOperJournal, "report_16.png", True, True, True, "", 0, "", False))
            End With

            ' Same chained form. The directories folder holds only the departments directory.
            .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWDirectories_FolderID, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False)).AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWDirDepartmentsID, Short), Resources.Resources.FAStructDepartments, "table_16.png", True, True, True, "", 0, "", False))
        End With
        ' The key equals the root node's command, QWSubSystem_Element_ID.
        SubSystemRoots.Add(CType(NavigationBarCommands.QWSubSystem_Element_ID, Short), SubSysRoot)
    End Sub

    ''' <summary>
    ''' Payroll subsystem. The HR parts are added only when ParamsUseHRSystem is True, and wage
    ''' affirmation appears in exactly one place either way.
    ''' </summary>
    Private Sub BuildSalaryTree()
        Dim SubSysRoot As New AsNavigationTreeNode(CType(NavigationBarCommands.WGSubSystem_Element_ID, Short), Resources.Resources.Salary, "salary_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim DocumentsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGDocuments_FolderID, Short), Core.Resources.Documents, "doc_new_16.png", False, False, True, "", 0, "", True))
            With DocumentsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGOperConstFees, Short), Resources.Resources.WgOperConstFees, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGOperAutoFees, Short), Resources.Resources.WgOperAutoFees, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGOperInsBenefitCalc, Short), Resources.Resources.WgOperInsBenefitCalc, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGOperAbsences, Short), Resources.Resources.Absences, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGOperPayments, Short), Resources.Resources.WgOperPayments, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGOperPaymentsFromAcc, Short), Resources.Resources.WgOperPaymentsFromAcc, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGDocsEntries, Short), Resources.Resources.WgEntriesCaption, "doc_new_16.png", True, False, True, "", 0, "", False))
                ' With HR enabled, the HR documents form a subfolder at the end of the payroll
                ' documents.
                If ParamsUseHRSystem Then
                    Dim HRDocuments = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.HRDocuments_ElementID, Short), Resources.Resources.HRDocuments, "doc_new_16.png", False, False, True, "", 0, "", False))
                    With HRDocuments
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocHRInOrderID, Short), Resources.Resources.HRInOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocHRTransferOrderID, Short), Resources.Resources.HRTransferOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocHROffOrderID, Short), Resources.Resources.HROffOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                        ' This is the HR form of wage affirmation. It replaces the
                        ' WgOperAffirmWages operation that is skipped below when HR is on.
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocHRAffirmWagesID, Short), Resources.Resources.WgOperAffirmWages, "doc_new_16.png", True, False, True, "", 0, "", False))
                    End With
                End If
            End With
            Dim DocOperations = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGOperations_FolderID, Short), Core.Resources.Operations, "action_16.png", False, False, True, "", 0, "", False))
            With DocOperations
                ' The other half of the HR rule. Without HR, wage affirmation is an operation.
                ' Removing either condition would show it twice or not at all.
                If Not ParamsUseHRSystem Then .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgOperAffirmWages, Short), Resources.Resources.WgOperAffirmWages, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGOperCalcSalary, Short), Resources.Resources.WgOperCalcSalary, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgOperCalcTaxesByPayments, Short), Resources.Resources.WgOperCalcTaxesByPayments, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgCalcDate, Short), Resources.Resources.CalcDate & " (Ctrl+W)", "action_16.png", True, False, True, "", 0, "", False))
            End With
            Dim JournalsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGJournals_FolderID, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True))
            With JournalsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGJournalCaption, Short), Resources.Resources.WGDocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
                ' The HR journal sits between the payroll journal and the employee list, and
                ' only when HR is enabled.
                If ParamsUseHRSystem Then .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.HRJournalID, Short), Resources.Resources.HRDocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgOperEmployeeList, Short), Resources.Resources.WgOperEmployeeList, "journal_16.png", True, True, True, "", 0, "", False))
            End With
            Dim ReportsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGReports_FolderID, Short), Core.Resources.Reports, "report_16.png", False, False, True, "", 0, "", False))
            With ReportsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgRepEmployList, Short), Resources.Resources.WgRepEmployList, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgRepRList, Short), Resources.Resources.WgRepRList, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgRepItogi, Short), Resources.Resources.WgRepItogi, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgRepChess, Short), Resources.Resources.WgRepChess, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgRepEntries, Short), Resources.Resources.WgRepEntries, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgRepIncomeTax, Short), Resources.Resources.WgIncomeTaxReport, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                ' Uses WhatsNewExcelUri, which has the same value for every culture.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGSocTaxRep, Short), Resources.Resources.WGSocTaxReport, WhatsNewExcelUri, True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgTax102Report, Short), Resources.Resources.ShowTemplatesCaption5, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                ' The HR reports subfolder is added after all payroll reports, only when HR is
                ' enabled.
                If ParamsUseHRSystem Then
                    Dim HRReports = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.HRReports_FolderID, Short), Resources.Resources.HRReports, "report_16.png", False, False, True, "", 0, "", False))
                    With HRReports
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.RepHROperationsID, Short), Resources.Resources.HROperationsJournal, "report_16.png", True, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.RepEmplPersonalPaper, Short), Resources.Resources.EmplPersonalPaper, "doc_export_word_16.png", True, False, True, "", 0, "", False))
                    End With
                End If
            End With

            Dim DirectoriesFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGDirectories_FolderID, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False))
            With DirectoriesFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DirEmployeeID, Short), Core.Resources.Employees, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WOrdersDirID, Short), Resources.Resources.WOrdersList, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgDirDepartments, Short), Resources.Resources.Departments, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DirMainPositionsID, Short), Core.Resources.Positions, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DirProfessions, Short), Resources.Resources.Professions, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgDirFees, Short), Resources.Resources.Fees, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgDirHolds, Short), Resources.Resources.Holds, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgDirFeesHolds, Short), Resources.Resources.SysFeesHolds, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgDirTabels, Short), Resources.Resources.Tabels, "table_16.png", True, True, True, "", 0, "", False))
            End With
        End With
        ' The key equals the root node's command, WGSubSystem_Element_ID.
        SubSystemRoots.Add(CType(NavigationBarCommands.WGSubSystem_Element_ID, Short), SubSysRoot)
    End Sub

    ''' <summary>
    ''' Fixed assets subsystem. No item depends on the analytics or HR settings.
    ''' </summary>
    Private Sub BuildFixedAssetsTree()

        Dim SubSysRoot As New AsNavigationTreeNode(CType(NavigationBarCommands.FASubSystem_Element_ID, Short), Resources.Resources.FixedAssets, "fixed assets_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim DocumentsFolder As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FADocuments_FolderID, Short), Core.Resources.Documents, "doc_new_16.png", False, False, True, "", 0, "", True))
            With DocumentsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAPurOpID, Short), Resources.Resources.FAPUROp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAPPPOp, Short), Resources.Resources.FAPPPOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAPIOOp, Short), Resources.Resources.FAPIOOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAAMTOp, Short), Resources.Resources.FAAMTOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAMOVOp, Short), Resources.Resources.FAMOVOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FATMPOp, Short), Resources.Resources.FATMPOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FARIOOp, Short), Resources.Resources.FARIOOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FARECOp, Short), Resources.Resources.FARECOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FARVLOp, Short), Resources.Resources.FARVLOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAPRTOp, Short), Resources.Resources.FAPRTOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FASTROp, Short), Resources.Resources.FASTROpShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAOFFOp, Short), Resources.Resources.FAOFFOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAStockTaking, Short), Resources.Resources.FAStockTaking, "doc_new_16.png", True, False, True, "", 0, "", False))
            End With

            Dim OperationsFolder As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAOperations_FolderID, Short), Core.Resources.Operations, "action_16.png", False, False, True, "", 0, "", True))
            With OperationsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAGroupPurchase, Short), Resources.Resources.FAGroupPurchase, "action_16.png", True, False, True, "", 0, "", False))
            End With

            Dim JournalsFolder As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAJournals_FolderID, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True))
            With JournalsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAJournalCaption, Short), Resources.Resources.FADocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FACardsFolderALL, Short), Resources.Resources.FACardsFolderALL, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FACardsFolderPUR, Short), Resources.Resources.FACardsFolderPUR, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FACardsFolderPIO, Short), Resources.Resources.FACardsFolderPIO, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FACardsFolderTMP, Short), Resources.Resources.FACardsFolderTMP, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FACardsFolderOFF, Short), Resources.Resources.FACardsFolderOFF, "journal_16.png", True, True, True, "", 0, "", False))
            End With

            Dim ReportsFolder As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAReports_FolderID, Short), Core.Resources.Reports, "report_16.png", False, False, True, "", 0, "", False))
            With ReportsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAReportCard, Short), Resources.Resources.FAReportCard, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAReportTurnOverByOper, Short), Resources.Resources.FAReportTurnByOper, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.RepFixedAssetAmort, Short), Resources.Resources.FAReportAmort, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.RepFixedAssetByDepAndResPers, Short), Resources.Resources.FAReportByDepAndResPers, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.RepFixedAssetByOper, Short), Resources.Resources.FAReportByOper, "report_16.png", True, False, True, "", 0, "", False))
            End With

            Dim DirectoriesFolder As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FADirectories_FolderID, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False))
            With DirectoriesFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DirFixedAssetsID, Short), Resources.Resources.FAFixedAssets, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DirFATypesID, Short), Resources.Resources.FATypes, "table_16.png", True, True, True, "", 0, "", False))
                ' The structural departments directory uses a different command,
                ' DirMainDepartmentsID, from the low-value items one, QWDirDepartmentsID,
                ' although they share a label.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DirMainDepartmentsID, Short), Resources.Resources.FAStructDepartments, "table_16.png", True, True, True, "", 0, "", False))
                ' Employees and departments here reuse the payroll directory commands,
                ' DirEmployeeID and WgDirDepartments.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DirEmployeeID, Short), Core.Resources.Employees, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgDirDepartments, Short), Resources.Resources.Departments, "table_16.png", True, True, True, "", 0, "", False))
            End With
        End With
        ' The key equals the root node's command, FASubSystem_Element_ID.
        SubSystemRoots.Add(CType(NavigationBarCommands.FASubSystem_Element_ID, Short), SubSysRoot)
    End Sub


    ''' <summary>
    ''' Bank subsystem. It has no documents or reports folder, only operations, journals and
    ''' directories.
    ''' </summary>
    Private Sub BuildBankTree()

        Dim SubSysRoot As New AsNavigationTreeNode(CType(NavigationBarCommands.BankSE_ID, Short), Core.Resources.Bank, "bank_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim Operations = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Bank_Operartions, Short), Core.Resources.Operations, "action_16.png", False, False, True, "", 0, "", True))
            With Operations
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportTransactionsFromTBC_ID, Short), Resources.Resources.ImportTransactionsFromTBC, "action_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportTransactionsFromFile_ID, Short), Resources.Resources.ImportTransactionsFromFile, "action_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportExchangeRate_ID, Short), Resources.Resources.ImportExchangeRates, "action_16.png", True, True, True, "", 0, "", False))
            End With

            Dim Journals = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Bank_Journals, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True))
            With Journals
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Bank_PaymentOrder, Short), Core.Resources.PaymentOrders, "journal_16.png", True, True, True, "", 0, "", False))
                ' The label resource is the same as the payroll document's, but the command is
                ' the bank-specific Bank_WgOperPaymentsFromAcc.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Bank_WgOperPaymentsFromAcc, Short), Resources.Resources.WgOperPaymentsFromAcc, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Bank_ImportedTransactions, Short), Resources.Resources.ImportedTransactions, "journal_16.png", True, True, True, "", 0, "", False))
            End With

            Dim Directories As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Bank_Directories, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False))
            With Directories
                ' The same four directory commands as in the accounting directories.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CurrenciesDirectoryID, Short), Core.Resources.Currencies, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ExchangeRateDirectoryID, Short), Core.Resources.ExchangeRates, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BanksDirectoryID, Short), Core.Resources.Banks, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccountInBankDirectoryID, Short), Core.Resources.AccountInBank, "table_16.png", True, True, True, "", 0, "", False))
            End With
        End With

        ' The key equals the root node's command, BankSE_ID.
        SubSystemRoots.Add(CType(NavigationBarCommands.BankSE_ID, Short), SubSysRoot)
    End Sub
    ''' <summary>
    ''' Called only for admin sessions, see BuildAccessTree.
    ''' </summary>
    Private Sub FillAdminToolsTree()
        ' The root and its single folder share label and icon but use different commands. The
        ' root's command, AdminTools, is also the key in SubSystemRoots.
        Dim SubSysRoot = New AsNavigationTreeNode(CType(NavigationBarCommands.AdminTools, Short), Core.Resources.AdministrativeTools, "admin tools_24.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim AdminToolsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AdminTools_Element_ID, Short), Core.Resources.AdministrativeTools, "admin tools_24.png", False, False, True, "", 0, "", False))
            With AdminToolsFolder
                ' In emergency mode the folder keeps only Databases and Backups. Every other
                ' tool is inside one of the two EmergencyMode blocks.
                If Not BOS.EmergencyMode Then
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.UsersID, Short), Core.Resources.Users, "users_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.LogHistoryID, Short), Core.Resources.DatabaseLog, "login_history_16.png", False, False, True, "", 0, "", False))
                End If
                ' These two are added in both modes. When not in emergency mode they come
                ' after Users and the database log.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DatabasesID, Short), Core.Resources.Databases, "databases_16.png", False, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BackupsID, Short), Core.Resources.Backups, "database_save_16.png", False, False, True, "", 0, "", False))
                ' The remaining tools, including the whole Extensions subfolder, are left out
                ' in emergency mode.
                If Not BOS.EmergencyMode Then
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ActiveConnections, Short), Core.Resources.DatabaseConnections, "database_connect_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.IntegrityCheck, Short), Core.Resources.DataIntegrityChecking, "database_error_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ArchiveID, Short), Resources.Resources.Archive, "database_lightning_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PrintTemplatesID, Short), Core.Resources.PrintTemplates, "doc_edit_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.RSUSers, Short), Core.GE.Resources.RSUsersManagment, "RS_Logo_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportData, Short), Core.Resources.ImportData, "Import_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportDataFromAstrade, Short), Resources.Resources.ImportDataFromASTrade, "Import_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ExportData, Short), Core.Resources.ExportData, "export_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DeletedDocumentsJournal, Short), Core.Resources.DeletedDocumentsJournal, "journal_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocumentsLog, Short), Core.Resources.DocumentsLog, "journal_16.png", False, False, True, "", 0, "", False))
                    ' One icon name serves the Extensions folder and all six of its items.
                    Dim iconName As String
                    iconName = "file_xml.png"

                    Dim ExtensionsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Extensions, Short), Core.Resources.Extensions, iconName, False, False, True, "", 0, "", False))
                    With ExtensionsFolder
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportExtensions, Short), Core.Resources.ImportExtensions, iconName, False, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MakeAssemblyFromExtensions, Short), Core.Resources.MakeAssemblyFromExtensions, iconName, False, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DataViewsExtensions, Short), Core.Resources.DataViewsExtensions, iconName, False, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocumentExtensions, Short), Core.Resources.DocumentsExtensions, iconName, False, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.TreeDefinitions, Short), Core.Resources.TreeDefs, iconName, False, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.UserScriptsDefinitions, Short), Core.Resources.UserScriptsDefinitions, iconName, False, False, True, "", 0, "", False))

                    End With

                End If
            End With
        End With
        ' The key equals the root node's command, AdminTools.
        SubSystemRoots.Add(CType(NavigationBarCommands.AdminTools, Short), SubSysRoot)
    End Sub

End Class
