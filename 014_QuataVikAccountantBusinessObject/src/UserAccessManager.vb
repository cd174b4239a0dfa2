' Builds the navigation trees for a session when the object is constructed. There is one root node
' for each subsystem: accounting, materials, short-life items, salary, fixed assets and bank.
' Admin sessions also get an administrator-tools root. Each root is registered in the inherited
' SubSystemRoots under its own root command. The constructor copies the analytics count and the
' HR-system flag from BOS.Params() and picks icon file names by culture, and only then calls
' BuildAccessTree, because every builder reads those fields. Each builder nests folder nodes and
' command leaves through AddChild, casting NavigationBarCommands or SubSystemTypes values to
' Short. GetCommandName turns such a Short back into a NavigationBarCommands name.
Option Strict On
Option Explicit On

Imports QuataVik.Core

''' <summary>
''' All trees are built inside the constructor and nothing here rebuilds them. The settings that
''' shape them are copied into ReadOnly fields, so a change to BOS.Params() after construction does
''' not alter the trees of an existing instance.
''' </summary>
Public Class UserAccessManager
    Inherits UserAccessManagerBase
    Private ReadOnly CalendarUri As String = "calendar_16.png"
    ''' <summary>
    ''' These icon file names are set in the constructor, once per branch of the culture test. Being
    ''' ReadOnly, they can only be assigned there, and they must be assigned before BuildAccessTree
    ''' runs, since the builders pass some of them straight into node constructors.
    ''' </summary>
    Private ReadOnly WhatsNewReportUri As String
    Private ReadOnly WhatsNewFolderUri As String
    Private ReadOnly WhatsNewDocUri As String
    Private ReadOnly WhatsNewJournalUri As String
    Private ReadOnly WhatsNewOthersUri As String
    Private ReadOnly WhatsNewExcelUri As String
    ''' <summary>
    ''' Number of analytics, copied from BOS.Params(). The builders test it three ways: &lt;&gt; 0
    ''' adds first-analytic items, = 2 also adds second-analytic items, and = 0 changes one label.
    ''' With 1 the tree has only the Analytic1 entries. With 2 it has both sets. A value such as 3
    ''' passes &lt;&gt; 0 but fails = 2, so it builds the same tree as 1.
    ''' </summary>
    Private ReadOnly ParamsAnalyticsCount As Integer
    ''' <summary>
    ''' Chooses between two salary layouts. When True, the salary tree gets HR document, journal and
    ''' report entries, and wage affirmation moves into the HR documents folder. When False, wage
    ''' affirmation appears as a separate operation command instead.
    ''' </summary>
    Private ReadOnly ParamsUseHRSystem As Boolean
    Private ReadOnly WhatsNewCloudRedUri As String

    ''' <summary>
    ''' Order matters: the base constructor runs first, then the two settings and the icon names are
    ''' filled in, and the trees are built last. If BuildAccessTree ran earlier, it would read zero,
    ''' False and Nothing from the unset fields.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)
        ' Params() is called once for each value, and each result is copied into a field. An
        ' Integer and a Boolean are value types, so later changes to the settings object are not
        ' seen here.
        ParamsAnalyticsCount = BOS.Params().AnalyticsCount
        ParamsUseHRSystem = BOS.Params().WgUseHRSystem

        ' The culture name is upper-cased before an exact comparison. So "hy-AM" or "hy-am" pick
        ' the first icon set, while any other name picks the _en set. That includes a neutral "hy"
        ' and an empty string.
        If SettingsHelper.GetCurrentCultureName(False).ToUpper() = "HY-AM" Then

            WhatsNewReportUri = "report_16_new.png"
            WhatsNewFolderUri = "table_16_new.png"
            WhatsNewDocUri = "doc_new_16_new.png"
            WhatsNewJournalUri = "journal_16_new.png"
            WhatsNewOthersUri = "action_16_new.png"
            ' The Excel icon name is the same in both branches. Only the other names differ by
            ' culture.
            WhatsNewExcelUri = "doc_export_excel_16.png"
            WhatsNewCloudRedUri = "cloud_16_new.png"
        Else
            ' For every culture other than HY-AM, the same base names are used with an _en suffix.
            ' For example, report_16_new.png becomes report_16_new_en.png.
            WhatsNewReportUri = "report_16_new_en.png"
            WhatsNewFolderUri = "table_16_new_en.png"
            WhatsNewDocUri = "doc_new_16_new_en.png"
            WhatsNewJournalUri = "journal_16_new_en.png"
            WhatsNewOthersUri = "action_16_new_en.png"
            WhatsNewExcelUri = "doc_export_excel_16.png"
            WhatsNewCloudRedUri = "cloud_16_new_en.png"
        End If

        ' Building the trees is the last step, so every field the builders read is already set.
        ' Each builder adds one entry to SubSystemRoots, so one constructor call adds each
        ' subsystem key a single time.
        BuildAccessTree()
    End Sub

    ''' <summary>
    ''' Fixes the order in which the roots are built and registered: accounting, materials,
    ''' short-life items, salary, fixed assets, bank, then optionally admin tools. Any code that
    ''' walks SubSystemRoots in insertion order sees the subsystems in this sequence. Each builder
    ''' is self-contained and shares only the ReadOnly fields, so reordering the calls only changes
    ''' that insertion order.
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
        ' up Common.SubSystemTypes.AdminTools in SubSystemRoots must allow for it being
        ' absent.
        If BOS.IsAdmin Then
            FillAdminToolsTree()
        End If
    End Sub

    ''' <summary>
    ''' The override body is empty. For this manager, nothing is written to writer and
    ''' stringResourcesDictionary is left as it was received.
    ''' </summary>
    Public Overrides Sub ExportAPWsMetadata(ByVal writer As System.Xml.XmlWriter, ByVal stringResourcesDictionary As Dictionary(Of String, String))
    End Sub

    ''' <summary>
    ''' Reverses the Short casts used when the trees are built. A command value is cast back to
    ''' NavigationBarCommands and the enum's text form is returned. For example, the Short that
    ''' NavigationBarCommands.Invoice produced comes back as "Invoice".
    ''' </summary>
    Public Overrides Function GetCommandName(ByVal command As Short) As String
        ' The cast does not reject a Short that matches no member of NavigationBarCommands. In
        ' that case ToString yields text based on the number rather than a member name. Root
        ' commands come from SubSystemTypes, so passing one here is read through
        ' NavigationBarCommands and may not give the subsystem's name.
        Return CType(command, NavigationBarCommands).ToString()
    End Function

    ''' <summary>
    ''' Builds the accounting root with five folders in a fixed order: documents, operations,
    ''' journals, reports and directories. Several entries depend on ParamsAnalyticsCount: a
    ''' revaluation, a closing operation, a whole analytic-reports subfolder, the analytic group
    ''' directories, and one initial-remains label.
    ''' </summary>
    Private Sub BuildAccountingTree()
        ' The root's command is a SubSystemTypes value, not a NavigationBarCommands value. It is
        ' the same value used as the SubSystemRoots key at the end of this method. Folder nodes
        ' here pass False as the first flag, while command leaves pass True.
        Dim SubSysRoot = New AsNavigationTreeNode(CType(Common.SubSystemTypes.AccountantSS, Short), Resources.Resources.Accounting, "accounting_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            ' AddChild's return value is kept and filled as the folder. The last flag is True on
            ' this Documents folder and also on the Operations and Journals folders. It is False
            ' on Reports and Directories.
            Dim DocumentsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccDocuments, Short), Core.Resources.Documents, "doc_new_16.png", False, False, True, "", 0, "", True))
            With DocumentsFolder
                ' The shortcut text is only appended to the resource label. Nothing in this class
                ' binds the key, so changing the real shortcut elsewhere means editing this string
                ' by hand.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MemorialOrder, Short), Resources.Resources.MemorialOrder & " (Ctrl+Shift+M)", "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BoughtServices, Short), Core.Resources.BoughtServices, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PaymentOrder, Short), Core.Resources.PaymentOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CashInputOrder, Short), Core.Resources.CashInputOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CashOutputOrder, Short), Core.Resources.CashOutputOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                ' The same Invoice command, with the same label and icon, is also added under the
                ' materials documents folder. The command value alone therefore does not identify
                ' a single node across the roots.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Invoice, Short), Resources.Resources.MatOperRealization, "invoice_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.InvoiceForPay, Short), Core.Resources.InvoiceForPay, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CurrencyConversion, Short), Resources.Resources.Conversion, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ReconcilationStatementDoc, Short), Core.Resources.ReconciliationStatement, "doc_new_16.png", True, False, True, "", 0, "", False))
                ' This nested revaluations folder passes False for the third flag, unlike the
                ' top-level folders above it. The other nested report and document subfolders in
                ' the accounting and materials trees follow the same pattern.
                Dim DocRevaluation = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccDocRevaluations, Short), Core.Resources.Revaluations, "doc_new_16.png", False, False, False, "", 0, "", False))
                With DocRevaluation
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SyntAccRevaluation, Short), Resources.Resources.AccRevaluation, "doc_new_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnerRevaluation, Short), Resources.Resources.PartnerRevaluation, "doc_new_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SyntAccGroupRevaluation, Short), Resources.Resources.SyntAccGroupRevaluation, "doc_new_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnersGroupRevaluation, Short), Resources.Resources.PartnersGroupRevaluation, "doc_new_16.png", True, False, True, "", 0, "", False))
                    ' Group revaluation by analytic is added only when at least one analytic
                    ' exists. With a count of 0 this folder holds four entries; with 1 or 2 it
                    ' holds five.
                    If ParamsAnalyticsCount <> 0 Then .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AnalyticGroupRevaluation, Short), Resources.Resources.AnalyticGroupRevaluation, "doc_new_16.png", True, False, True, "", 0, "", False))
                End With
            End With
            ' The operations folder mixes closing operations built from Resources.Resources labels
            ' with the two import commands, whose labels come from Core.GE.Resources.
            Dim DocOperations = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccOperations, Short), Core.Resources.Operations, "action_16.png", False, False, True, "", 0, "", True))
            With DocOperations
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccountsNetting, Short), Resources.Resources.AccountsNetting, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CloseAccountsBalances, Short), Resources.Resources.CloseAccountsBalances, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ClosingOfPartners, Short), Resources.Resources.ClosingOfPartners, "action_16.png", True, False, True, "", 0, "", False))
                ' Closing of analytics follows the same <> 0 test. It sits between
                ' ClosingOfPartners and ImportTaxInvoice, and the two import entries come after it
                ' either way.
                If ParamsAnalyticsCount <> 0 Then .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ClosingOfAnalytics, Short), Resources.Resources.ClosingOfAnalytics, "action_16.png", True, False, True, "", 0, "", False))
                ' ImportTaxInvoice and ImportReceivedInvoices are added again under the materials
                ' operations folder with the same labels, so each of these commands has one node
                ' in each of the two roots.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportTaxInvoice, Short), Core.GE.Resources.ImportInvoices, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportReceivedInvoices, Short), Core.GE.Resources.ImportReceivedInvoices, "action_16.png", True, False, True, "", 0, "", False))
            End With

            ' Journal leaves pass True for the second flag, as the directory leaves and most
            ' report leaves do. Document and operation leaves pass False there.
            Dim Journals = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccJournals, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True))
            With Journals
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Like4_1DocumentsJournal, Short), Core.Resources.DocumentsJournal & " (Ctrl+J)", "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WrittenOffInvoicesJournal, Short), Resources.Resources.WriteOffTaxInvoicesJournal, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WrittenOffInvoicesForPay, Short), Core.Resources.SentInvoicesForPayment, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PurchaseDocumentsJournal, Short), Resources.Resources.PurchaseDocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AllDocumentsJournal, Short), Resources.Resources.AllDocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
            End With

            ' Inside the reports folder, plain report leaves, subfolders and more leaves are
            ' interleaved. The order of the AddChild calls below is the order in which children
            ' are added.
            Dim Reports = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccReports, Short), Core.Resources.Reports, "report_16.png", False, False, True, "", 0, "", False))
            With Reports
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SyntheticAccountsRemains, Short), Resources.Resources.Balance, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SyntheticAccountsTurnOvers, Short), Core.Resources.TurnOver, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.TAccount, Short), Resources.Resources.TAccount & " (Ctrl+T)", "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.TransactionsJournal, Short), Resources.Resources.TransactionsJournal, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DraftEntriesJournal, Short), Resources.Resources.DraftEntriesJournal, "report_16.png", True, True, True, "", 0, "", False))
                ' Partner reports are always present, whatever the analytics count. The turnover
                ' entry is the only leaf here that passes False as the second flag.
                Dim RepBal = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccPartnersReports, Short), Core.Resources.PartnersReports, "report_16.png", False, False, False, "", 0, "", False))
                With RepBal
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnersRemains, Short), Resources.Resources.OLAPPartRemains, "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnersTurnOvers, Short), Resources.Resources.OLAPPartTurnOver, "report_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnerTAccount, Short), Resources.Resources.PartTAccount & " (Ctrl+B)", "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnersTransactionsJournal, Short), Resources.Resources.OLAPPartEntries, "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnersDraftEntriesJournal, Short), Resources.Resources.DraftEntriesJournalPart, "report_16.png", True, True, True, "", 0, "", False))
                End With
                ' Worked example: with ParamsAnalyticsCount = 1, this subfolder gets
                ' Analytic1TAccount, Analytic1Remains and Analytic1TurnOvers. With 2, the three
                ' Analytic2 entries follow them, giving six. With 0, the subfolder is not created,
                ' and SalesJournal comes right after the partner reports.
                If ParamsAnalyticsCount <> 0 Then
                    Dim RepAnalytic = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccAnalyticsReports, Short), Resources.Resources.AnalyticReports, "report_16.png", False, False, False, "", 0, "", False))
                    With RepAnalytic
                        ' The T-account entries use the culture-chosen WhatsNewReportUri instead
                        ' of the literal report_16.png used by their siblings. Their icon
                        ' therefore depends on the culture test in the constructor.
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic1TAccount, Short), Resources.Resources.Analytic1TAccount, WhatsNewReportUri, True, True, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic1Remains, Short), Resources.Resources.Analytic1Remains, "report_16.png", True, True, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic1TurnOvers, Short), Resources.Resources.Analytic1TurnOvers, "report_16.png", True, False, True, "", 0, "", False))
                        ' This branch is nested inside the <> 0 test, so the second-analytic
                        ' entries need both a nonzero count and a count of exactly 2.
                        If ParamsAnalyticsCount = 2 Then
                            .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic2TAccount, Short), Resources.Resources.Analytic2TAccount, WhatsNewReportUri, True, True, True, "", 0, "", False))
                            .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic2Remains, Short), Resources.Resources.Analytic2Remains, "report_16.png", True, True, True, "", 0, "", False))
                            .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Analytic2TurnOvers, Short), Resources.Resources.Analytic2TurnOvers, "report_16.png", True, True, True, "", 0, "", False))
                        End If
                    End With
                End If
                ' SalesJournal, with the same label, is also added under the materials reports
                ' folder.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SalesJournal, Short), Resources.Resources.SalesJournal, "report_16.png", True, True, True, "", 0, "", False))
                ' This journal also takes the culture-chosen report icon instead of report_16.png.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.RecServOrMTIncomeJournal, Short), Resources.Resources.RecServOrMTIncJournal, WhatsNewReportUri, True, True, True, "", 0, "", False))
                ' The four financial form entries use the literal Excel icon name rather than the
                ' WhatsNewExcelUri field. Both currently hold the same file name, but changing the
                ' field would not affect these nodes.
                Dim ReportFinance = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FinacialReports, Short), Resources.Resources.FinacialReports, "report_16.png", False, False, False, "", 0, "", False))
                With ReportFinance
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BalancePrintForm, Short), Resources.Resources.FinacialReport1, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FinForm02, Short), Resources.Resources.Form02, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FinForm03, Short), Resources.Resources.Form03, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FinForm04, Short), Resources.Resources.Form04, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                End With
                ' The first analysis entry uses its own Analysis_16.png icon. The other four use
                ' the plain report icon.
                Dim ReportAnalytic2 = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AnalysisReports, Short), Core.Resources.AnalysisCaption, "report_16.png", False, False, False, "", 0, "", False))
                With ReportAnalytic2
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DashBoardWindow1, Short), Core.Resources.DashBoardWnd1, "Analysis_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SalesAnalysisReport1, Short), Core.Resources.Sales, "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SalesAnalysisBestSellersReport, Short), Resources.Resources.BestSellers, "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AnalysisDebtorsCreditorsRems, Short), Core.Resources.DbCrRems, "report_16.png", True, True, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CashBankAnalysisReport, Short), Core.Resources.CashBankReport, "report_16.png", True, True, True, "", 0, "", False))
                End With
                ' Organization data is a leaf placed directly in the reports folder, between the
                ' analysis subfolder and the install-time subfolder.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.OrganizationData, Short), Core.Resources.OrganizationData, "report_16.png", True, True, True, "", 0, "", False))
                ' This subfolder holds the two initial-remains entries. The second entry keeps the
                ' same command whatever the analytics count; only its label changes.
                Dim ReportEnterBal = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccInstallTime, Short), Resources.Resources.InstallTime, "report_16.png", False, False, False, "", 0, "", False))
                With ReportEnterBal
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SyntheticAccountsInitialRems, Short), Resources.Resources.InitialRems, "report_16.png", True, True, True, "", 0, "", False))
                    ' Only the label is chosen here. With a count of 0 the AnalyticsInitialRems
                    ' command shows the partner initial remains text; with 1 or 2 it shows the
                    ' analytics initial remains text. Code that dispatches on the command sees the
                    ' same value in both cases.
                    If ParamsAnalyticsCount = 0 Then
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AnalyticsInitialRems, Short), Resources.Resources.PartnerInitialRems, "report_16.png", True, True, True, "", 0, "", False))
                    Else
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AnalyticsInitialRems, Short), Resources.Resources.AnalyticsInitialRems, "report_16.png", True, True, True, "", 0, "", False))
                    End If
                End With
            End With

            ' Directory leaves pass True for both of the first two flags, as the journal leaves
            ' do. Most of them carry no condition.
            Dim Directories = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccDirectories, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False))
            With Directories
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ChartOfAccounts, Short), Resources.Resources.ChartOfAccount, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Partners, Short), Core.Resources.Partners & " (Ctrl+Shift+B)", "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartGroups, Short), Core.Resources.PartnersGroups, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnerAccountsInBank, Short), Resources.Resources.PartnersAccountsInBank, "table_16.png", True, True, True, "", 0, "", False))
                ' The first analytic group directory needs a nonzero count, and the second one
                ' also needs exactly 2. With 1, only AnalyticGroups1 is added between
                ' PartnerAccountsInBank and Services.
                If ParamsAnalyticsCount <> 0 Then
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AnalyticGroups1, Short), Resources.Resources.AnalyticGroup1, "table_16.png", True, True, True, "", 0, "", False))
                    If ParamsAnalyticsCount = 2 Then
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AnalyticGroups2, Short), Resources.Resources.AnalyticGroup2, "table_16.png", True, True, True, "", 0, "", False))
                    End If
                End If
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Services, Short), Core.Resources.Services, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ServPriceList, Short), Resources.Resources.ServPrices, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QntUnits, Short), Core.Resources.MeasureUnits, "table_16.png", True, True, True, "", 0, "", False))
                ' Currencies, ExchangeRates, Banks and AccountInBanks are added again, with the
                ' same labels, under the bank directories. QntUnits is also repeated in the
                ' materials directories.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Currencies, Short), Core.Resources.Currencies, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ExchangeRates, Short), Core.Resources.ExchangeRates, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Banks, Short), Core.Resources.Banks, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccountInBanks, Short), Core.Resources.AccountInBank, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Cashes, Short), Core.Resources.Cashes, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.StandartComments, Short), Core.Resources.StandartComments, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Patterns, Short), Resources.Resources.Patterns, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Formulas, Short), Core.Resources.Formulas, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccCorrs, Short), Resources.Resources.AccCorrs, "table_16.png", True, True, True, "", 0, "", False))
            End With
        End With
        ' The key equals the root node's own command, SubSystemTypes.AccountantSS. Keep the two in step
        ' when renaming.
        SubSystemRoots.Add(CType(Common.SubSystemTypes.AccountantSS, Short), SubSysRoot)
    End Sub

    ''' <summary>
    ''' Builds the materials root with documents (including a subdocuments folder), operations,
    ''' journals, reports and directories. No setting or condition changes this tree, so it is
    ''' identical for every instance.
    ''' </summary>
    Private Sub BuildMaterialsTree()
        Dim SubSysRoot As New AsNavigationTreeNode(CType(Common.SubSystemTypes.MaterialsSS, Short), Core.Resources.Storage, "Materials_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim DocumentsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTDocuments, Short), Core.Resources.Documents, "doc_new_16.png", False, False, True, "", 0, "", True))
            With DocumentsFolder
                ' Invoice and InvoiceForPay are the same commands that appear in the accounting
                ' documents folder.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Invoice, Short), Resources.Resources.MatOperRealization, "invoice_new_16.png", True, False, True, "", 0, "", False))
                ' As elsewhere, the "(F12)" shortcut is only text in the label.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.InvoiceRetail, Short), Core.Resources.DocInvoiceRetail & " (F12)", "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.InvoiceForPay, Short), Core.Resources.InvoiceForPay, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTReturnFromCustomer, Short), Resources.Resources.DocMTReturnFromCustomer, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTIncome, Short), Core.Resources.DocMTIncome, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTOverheadExp, Short), Core.Resources.DocMTOverheadExpenses, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTImportDeclaration, Short), Resources.Resources.DocMTImportDeclaration, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTReturnToSupplier, Short), Resources.Resources.DocMTReturnToSupplier, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTExpense, Short), Core.Resources.DocMTExpense, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTMove, Short), Resources.Resources.DocMTMoveShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTComplectation, Short), Resources.Resources.DocMTComplectationShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTDecomplectation, Short), Resources.Resources.DocMTDeComplectationShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTStockTaking, Short), Resources.Resources.DocMTStockTakingShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                ' This subfolder passes False for the third flag, like the nested subfolders in
                ' the accounting tree. The VAT correction entry inside it takes the culture-chosen
                ' WhatsNewDocUri icon.
                Dim DocSubFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTSubDocuments, Short), Resources.Resources.SubDocuments, "doc_new_16.png", False, False, False, "", 0, "", False))
                With DocSubFolder
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTRevaluation, Short), Resources.Resources.DocMTRevalShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTVATCorrectionDoc, Short), Resources.Resources.MTVATCorrectionDoc, WhatsNewDocUri, True, False, True, "", 0, "", False))
                    ' QWExploit, with the same label, is also the second entry in the short-life
                    ' items documents folder.
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWExploit, Short), Resources.Resources.DocQWExploit, "doc_new_16.png", True, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTIncomeRem, Short), Resources.Resources.DocMTIncomeRem, "doc_new_16.png", True, False, True, "", 0, "", False))
                End With
            End With
            ' Inside the With block, SubSysRoot.AddChild targets the same object as .AddChild, so
            ' this folder is still a direct child of the materials root.
            Dim OperationsFolder = SubSysRoot.AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTOperations, Short), Core.Resources.Operations, "action_16.png", False, False, True, "", 0, "", True))
            With OperationsFolder
                ' The two waybill imports exist only in this tree. The two invoice imports that
                ' follow repeat the accounting operations entries.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportWayBills, Short), Core.GE.Resources.ImportWayBills, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportReceivedWayBills, Short), Core.GE.Resources.ImportReceivedWayBills, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportTaxInvoice, Short), Core.GE.Resources.ImportInvoices, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportReceivedInvoices, Short), Core.GE.Resources.ImportReceivedInvoices, "action_16.png", True, False, True, "", 0, "", False))
            End With

            ' WrittenOffInvoicesJournal is shared with the accounting journals folder, while the
            ' other two journals appear only here.
            Dim JournalsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTJournals, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True))
            With JournalsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTDocumentsJournal, Short), Resources.Resources.MTDocumentsJournalShort, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.TransportationDocumentsJournal, Short), Core.Resources.TransportationDocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WrittenOffInvoicesJournal, Short), Resources.Resources.WriteOffTaxInvoicesJournal, "journal_16.png", True, True, True, "", 0, "", False))
            End With

            Dim ReportsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTReports, Short), Core.Resources.Reports, "report_16.png", False, False, True, "", 0, "", False))
            With ReportsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTAvailability, Short), Resources.Resources.MatRepAvail, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTTurnOvers, Short), Resources.Resources.MatRepTurnOver, "report_16.png", True, False, True, "", 0, "", False))
                ' The price list report takes the culture-chosen WhatsNewReportUri icon. The
                ' "(Ctrl+L)" text on the next entry is only part of its label.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTPriceList, Short), Resources.Resources.MTPriceListShort, WhatsNewReportUri, True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTTAccount, Short), Resources.Resources.MaterialTAccount & " (Ctrl+L)", "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTOperationsJournal, Short), Resources.Resources.MTOperationsJournal, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SalesJournal, Short), Resources.Resources.SalesJournal, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTAnalyticSyntheticCheck, Short), Resources.Resources.MTAnalyticSyntheticCheck, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTCostCalculation, Short), Resources.Resources.MTCostCalculation, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTStockTakingRep, Short), Resources.Resources.MTStockTakingRep, "report_16.png", True, False, True, "", 0, "", False))
            End With

            ' Complects is the only directory leaf here that passes False as the second flag.
            Dim DirectoriesFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTDirectories, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False))
            With DirectoriesFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Materials, Short), Resources.Resources.Materials & " (Ctrl+Shift+L)", "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MaterGrps, Short), Resources.Resources.MaterGrpsShort, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CPAClassifications, Short), Resources.Resources.CNFEAClassifiers, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PartnersMT, Short), Resources.Resources.PartnersMTDirectory, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PriceList, Short), Resources.Resources.MTPricesShort, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Complects, Short), Core.Resources.Complects, "table_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MTComplectsParts, Short), Resources.Resources.MTComplectsParts, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Storages, Short), Core.Resources.Storages, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QntUnits, Short), Core.Resources.MeasureUnits, "table_16.png", True, True, True, "", 0, "", False))
            End With
        End With
        ' The key equals the root node's command, SubSystemTypes.MaterialsSS.
        SubSystemRoots.Add(CType(Common.SubSystemTypes.MaterialsSS, Short), SubSysRoot)
    End Sub

    ''' <summary>
    ''' Builds the short-life items root with four folders. Two of them are created and filled in a
    ''' single chained expression.
    ''' </summary>
    Private Sub BuildShortLifeItemsTree()
        Dim SubSysRoot As New AsNavigationTreeNode(CType(Common.SubSystemTypes.ShortLifeItemsSS, Short), Resources.Resources.ShortLifeItems, "short life items_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim DocumentsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWDocuments, Short), Core.Resources.Documents, "doc_new_16.png", False, False, True, "", 0, "", True))
            With DocumentsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWIncome, Short), Resources.Resources.DOcQWIncome, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWExploit, Short), Resources.Resources.DocQWExploit, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWMove, Short), Resources.Resources.DocQWMove, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWOff, Short), Resources.Resources.DocQWOff, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWIncomeRem, Short), Resources.Resources.DocQWIncomeRem, "doc_new_16.png", True, False, True, "", 0, "", False))
            End With

            ' AddChild returns the node that then receives the next AddChild, so this one
            ' statement creates the journals folder and its only entry, a documents journal. The
            ' folder is not kept in a variable, so adding a second journal means splitting the
            ' chain into a With block.
            .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWJournals, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True)).AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWDocumentsJournal, Short), Resources.Resources.QWDocumentsJournalShort, "journal_16.png", True, True, True, "", 0, "", False))

            Dim ReportsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWReports, Short), Core.Resources.Reports, "report_16.png", False, False, True, "", 0, "", False))
            With ReportsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWAvailability, Short), Resources.Resources.QWRepAvailability, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWTurnOvers, Short), Resources.Resources.QWRepTurnOver, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWOperationsJournal, Short), Resources.Resources.QWRepOperJournal, "report_16.png", True, True, True, "", 0, "", False))
            End With

            ' Same chained pattern for the directories folder. Its only entry uses
            ' FAStructDepartmentsQW, but it reuses the label of the fixed assets
            ' FAStructDepartments entry, so the two nodes look alike while carrying different
            ' commands.
            .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.QWDirectories, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False)).AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAStructDepartmentsQW, Short), Resources.Resources.FAStructDepartments, "table_16.png", True, True, True, "", 0, "", False))
        End With
        ' The key equals the root node's command, SubSystemTypes.ShortLifeItemsSS.
        SubSystemRoots.Add(CType(Common.SubSystemTypes.ShortLifeItemsSS, Short), SubSysRoot)
    End Sub

    ''' <summary>
    ''' Builds the salary root. ParamsUseHRSystem decides four things: whether HR document and
    ''' report subfolders exist, whether an HR journal is added, and which of two commands carries
    ''' wage affirmation.
    ''' </summary>
    Private Sub BuildSalaryTree()
        Dim SubSysRoot As New AsNavigationTreeNode(CType(Common.SubSystemTypes.SalarySS, Short), Resources.Resources.Salary, "salary_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim DocumentsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGDocuments, Short), Core.Resources.Documents, "doc_new_16.png", False, False, True, "", 0, "", True))
            With DocumentsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_ConstFeeHold, Short), Resources.Resources.WgOperConstFees, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_AutoFeeHold, Short), Resources.Resources.WgOperAutoFees, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_InsBenefit, Short), Resources.Resources.WgOperInsBenefitCalc, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_Absences, Short), Resources.Resources.Absences, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_Payments, Short), Resources.Resources.WgOperPayments, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_PaymentsFromAcc, Short), Resources.Resources.WgOperPaymentsFromAcc, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_SyntEntries, Short), Resources.Resources.WgEntriesCaption, "doc_new_16.png", True, False, True, "", 0, "", False))
                ' Worked example: with HR on, the documents folder has seven wage documents plus
                ' this subfolder of four entries. With HR off, it has only the seven.
                If ParamsUseHRSystem Then
                    Dim HRDocuments = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGHRDocuments, Short), Resources.Resources.HRDocuments, "doc_new_16.png", False, False, True, "", 0, "", False))
                    With HRDocuments
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.HR_InOrder, Short), Resources.Resources.HRInOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.HR_TransferOrder, Short), Resources.Resources.HRTransferOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.HR_OffOrder, Short), Resources.Resources.HROffOrder, "doc_new_16.png", True, False, True, "", 0, "", False))
                        ' With HR on, wage affirmation is the WG_AffirmWages command inside the HR
                        ' documents subfolder. With HR off, the WG_OperAffirmWages operation is
                        ' added instead. The label is the same, but the command differs, so
                        ' handlers keyed by command must cover both values.
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_AffirmWages, Short), Resources.Resources.WgOperAffirmWages, "doc_new_16.png", True, False, True, "", 0, "", False))
                    End With
                End If
            End With
            ' Unlike the operations folders of the other subsystems, this one passes False as the
            ' last flag.
            Dim DocOperations = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGOperations, Short), Core.Resources.Operations, "action_16.png", False, False, True, "", 0, "", False))
            With DocOperations
                ' This entry exists only when the HR system is off, which makes it the counterpart
                ' of WG_AffirmWages in the HR documents subfolder. With HR on, this folder holds
                ' three entries instead of four.
                If Not ParamsUseHRSystem Then .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_OperAffirmWages, Short), Resources.Resources.WgOperAffirmWages, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_CalcSalary, Short), Resources.Resources.WgOperCalcSalary, "action_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_CalcWGTaxByPayments, Short), Resources.Resources.WgOperCalcTaxesByPayments, "action_16.png", True, False, True, "", 0, "", False))
                ' The "(Ctrl+W)" text is only part of the label.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_CalcDate, Short), Resources.Resources.CalcDate & " (Ctrl+W)", "action_16.png", True, False, True, "", 0, "", False))
            End With
            Dim JournalsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGJournals, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True))
            With JournalsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGDocumentsJournal, Short), Resources.Resources.WGDocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
                ' The HR documents journal sits between the wage documents journal and the
                ' employee list only when the HR system is on. Otherwise the folder has two
                ' entries.
                If ParamsUseHRSystem Then .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGHRDocumentsJournal, Short), Resources.Resources.HRDocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGEmployeeListOper, Short), Resources.Resources.WgOperEmployeeList, "journal_16.png", True, True, True, "", 0, "", False))
            End With
            Dim ReportsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGReports, Short), Core.Resources.Reports, "report_16.png", False, False, True, "", 0, "", False))
            With ReportsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgRepEmployList, Short), Resources.Resources.WgRepEmployList, "report_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_CalculationSheet, Short), Resources.Resources.WgRepRList, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_TotalReport, Short), Resources.Resources.WgRepItogi, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGChess, Short), Resources.Resources.WgRepChess, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGEntries, Short), Resources.Resources.WgRepEntries, "report_16.png", True, True, True, "", 0, "", False))
                ' The income-tax and average-wage reports use the literal Excel icon, while the
                ' social-tax report between them takes WhatsNewExcelUri. Today both names are the
                ' same file.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgIncomeTax, Short), Resources.Resources.WgIncomeTaxReport, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgSocialTax, Short), Resources.Resources.WGSocTaxReport, WhatsNewExcelUri, True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AveragWGReport, Short), Resources.Resources.ShowTemplatesCaption5, "doc_export_excel_16.png", True, False, True, "", 0, "", False))
                ' The HR reports subfolder is the last child of the reports folder and is added
                ' only when the HR system is on.
                If ParamsUseHRSystem Then
                    Dim HRReports = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.HRReports, Short), Resources.Resources.HRReports, "report_16.png", False, False, True, "", 0, "", False))
                    With HRReports
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.HR_OperationsJournal, Short), Resources.Resources.HROperationsJournal, "report_16.png", True, False, True, "", 0, "", False))
                        ' This entry is the only one in this class that uses the Word export icon.
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.EmployeePersonalPaper, Short), Resources.Resources.EmplPersonalPaper, "doc_export_word_16.png", True, False, True, "", 0, "", False))
                    End With
                End If
            End With

            ' Employees and Departments are added again, with the same labels, under the fixed
            ' assets directories. No directory entry here depends on the HR flag.
            Dim DirectoriesFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WGDirectories, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False))
            With DirectoriesFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Employees, Short), Core.Resources.Employees, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WG_OrdersList, Short), Resources.Resources.WOrdersList, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Departments, Short), Resources.Resources.Departments, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Positions, Short), Core.Resources.Positions, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Professions, Short), Resources.Resources.Professions, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Fees, Short), Resources.Resources.Fees, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Holds, Short), Resources.Resources.Holds, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.SysFeesHolds, Short), Resources.Resources.SysFeesHolds, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Tabels, Short), Resources.Resources.Tabels, "table_16.png", True, True, True, "", 0, "", False))
            End With
        End With
        ' The key equals the root node's command, SubSystemTypes.SalarySS.
        SubSystemRoots.Add(CType(Common.SubSystemTypes.SalarySS, Short), SubSysRoot)
    End Sub

    ''' <summary>
    ''' Builds the fixed assets root. Its folder variables are declared explicitly As
    ''' AsNavigationTreeNode, which confirms the type AddChild returns. No entry in this tree
    ''' depends on a setting.
    ''' </summary>
    Private Sub BuildFixedAssetsTree()

        Dim SubSysRoot As New AsNavigationTreeNode(CType(Common.SubSystemTypes.FixedAssetsSS, Short), Resources.Resources.FixedAssets, "fixed assets_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            ' The documents folder follows the operation order used for a fixed asset's life, from
            ' purchase through to write-off and stock-taking. The order of the AddChild calls is
            ' the order in which the entries are added.
            Dim DocumentsFolder As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FADocuments, Short), Core.Resources.Documents, "doc_new_16.png", False, False, True, "", 0, "", True))
            With DocumentsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAPUR_Purchase, Short), Resources.Resources.FAPUROp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAPPP_PurchasePutting, Short), Resources.Resources.FAPPPOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAPIO_PuttingIntoOperation, Short), Resources.Resources.FAPIOOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAAMT_Amortisation, Short), Resources.Resources.FAAMTOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAMOV_Movement, Short), Resources.Resources.FAMOVOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FATMP_TemporaryDemounting, Short), Resources.Resources.FATMPOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FARIO_ReturnInOperation, Short), Resources.Resources.FARIOOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAREC_Reconstruction, Short), Resources.Resources.FARECOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FARVL_Revaluation, Short), Resources.Resources.FARVLOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAPRT_PartialLiquidation, Short), Resources.Resources.FAPRTOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FASTR_StartDate, Short), Resources.Resources.FASTROpShort, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAOFF_WriteOff, Short), Resources.Resources.FAOFFOp, "doc_new_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAStockTaking, Short), Resources.Resources.FAStockTaking, "doc_new_16.png", True, False, True, "", 0, "", False))
            End With

            ' The operations folder has a single entry, but it still passes True as the last flag,
            ' like the other operations folders apart from salary's.
            Dim OperationsFolder As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAOperations, Short), Core.Resources.Operations, "action_16.png", False, False, True, "", 0, "", True))
            With OperationsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAGroupPurchase, Short), Resources.Resources.FAGroupPurchase, "action_16.png", True, False, True, "", 0, "", False))
            End With

            ' Besides the documents journal, this folder holds five card-folder journals, each
            ' with its own command and label.
            Dim JournalsFolder As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAJournals, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True))
            With JournalsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FADocumentsJournal, Short), Resources.Resources.FADocumentsJournal, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FACardsFolderALL, Short), Resources.Resources.FACardsFolderALL, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FACardsFolderPUR, Short), Resources.Resources.FACardsFolderPUR, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FACardsFolderPIO, Short), Resources.Resources.FACardsFolderPIO, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FACardsFolderTMP, Short), Resources.Resources.FACardsFolderTMP, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FACardsFolderOFF, Short), Resources.Resources.FACardsFolderOFF, "journal_16.png", True, True, True, "", 0, "", False))
            End With

            ' The five fixed asset reports all pass False as the second flag, unlike the journal
            ' and directory leaves of this tree.
            Dim ReportsFolder As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAReports, Short), Core.Resources.Reports, "report_16.png", False, False, True, "", 0, "", False))
            With ReportsFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAReportCard, Short), Resources.Resources.FAReportCard, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FATurnByOper, Short), Resources.Resources.FAReportTurnByOper, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAAmortReport, Short), Resources.Resources.FAReportAmort, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAByDepAndResPersReport, Short), Resources.Resources.FAReportByDepAndResPers, "report_16.png", True, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAByOperReport, Short), Resources.Resources.FAReportByOper, "report_16.png", True, False, True, "", 0, "", False))
            End With

            Dim DirectoriesFolder As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FADirectories, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False))
            With DirectoriesFolder
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAFixedAssets, Short), Resources.Resources.FAFixedAssets, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FATypes, Short), Resources.Resources.FATypes, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.FAStructDepartments, Short), Resources.Resources.FAStructDepartments, "table_16.png", True, True, True, "", 0, "", False))
                ' Employees and Departments are the same commands with the same labels as in the
                ' salary directories, so they have one node in each of the two roots.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Employees, Short), Core.Resources.Employees, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Departments, Short), Resources.Resources.Departments, "table_16.png", True, True, True, "", 0, "", False))
            End With
        End With
        ' The key equals the root node's command, SubSystemTypes.FixedAssetsSS.
        SubSystemRoots.Add(CType(Common.SubSystemTypes.FixedAssetsSS, Short), SubSysRoot)
    End Sub


    ''' <summary>
    ''' Builds the bank root with three folders: operations, journals and directories. There is no
    ''' documents or reports folder, and no entry depends on a setting.
    ''' </summary>
    Private Sub BuildBankTree()

        Dim SubSysRoot As New AsNavigationTreeNode(CType(Common.SubSystemTypes.BankSS, Short), Core.Resources.Bank, "bank_32.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim Operations = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BankOperations, Short), Core.Resources.Operations, "action_16.png", False, False, True, "", 0, "", True))
            With Operations
                ' Unlike operation leaves in the other subsystems, these three pass True as the
                ' second flag.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.IBImportTransactions, Short), Resources.Resources.ImportTransactionsFromTBC, "action_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportTransactionsFromFile, Short), Resources.Resources.ImportTransactionsFromFile, "action_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CBAImportExchangeRates, Short), Resources.Resources.ImportExchangeRates, "action_16.png", True, True, True, "", 0, "", False))
            End With

            Dim Journals = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BankJournals, Short), Core.Resources.Journals, "journal_16.png", False, False, True, "", 0, "", True))
            With Journals
                ' The payment orders journal uses a Core.Resources label, while the other two
                ' journals use Resources.Resources labels.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.PaymentOrdersJournal, Short), Core.Resources.PaymentOrders, "journal_16.png", True, True, True, "", 0, "", False))
                ' The label resource is the same as the payroll document's, but the command is
                ' the bank-specific WgOperPaymentsFromAccJournal.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.WgOperPaymentsFromAccJournal, Short), Resources.Resources.WgOperPaymentsFromAcc, "journal_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.IBImportedTransactions, Short), Resources.Resources.ImportedTransactions, "journal_16.png", True, True, True, "", 0, "", False))
            End With

            ' All four directory entries duplicate accounting directory entries, with the same
            ' commands, labels and icons.
            Dim Directories As AsNavigationTreeNode = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.BankDirectories, Short), Core.Resources.Directories, "table_16.png", False, False, True, "", 0, "", False))
            With Directories
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Currencies, Short), Core.Resources.Currencies, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ExchangeRates, Short), Core.Resources.ExchangeRates, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Banks, Short), Core.Resources.Banks, "table_16.png", True, True, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.AccountInBanks, Short), Core.Resources.AccountInBank, "table_16.png", True, True, True, "", 0, "", False))
            End With
        End With

        ' The key equals the root node's command, SubSystemTypes.BankSS.
        SubSystemRoots.Add(CType(Common.SubSystemTypes.BankSS, Short), SubSysRoot)
    End Sub
    ''' <summary>
    ''' Runs only when BuildAccessTree sees an admin session. The root holds one folder, and every
    ''' tool node hangs under that folder, not under the root. Unlike the subsystem trees, every
    ''' leaf here passes False as the first flag.
    ''' </summary>
    Private Sub FillAdminToolsTree()
        ' The root and its single folder share label, icon and command. The
        ' root's command, SubSystemTypes.AdminTools, is also the key in SubSystemRoots.
        Dim SubSysRoot = New AsNavigationTreeNode(CType(Common.SubSystemTypes.AdminTools, Short), Core.Resources.AdministrativeTools, "admin tools_24.png", False, False, True, "", 0, "", False)
        With SubSysRoot
            Dim AdminToolsFolder = .AddChild(New AsNavigationTreeNode(CType(Common.SubSystemTypes.AdminTools, Short), Core.Resources.AdministrativeTools, "admin tools_24.png", False, False, True, "", 0, "", False))
            With AdminToolsFolder
                ' EmergencyMode is tested twice around the two database entries. Worked example:
                ' in emergency mode the folder gets only Databases and Backups. Otherwise it gets
                ' Users and DatabaseLog first, then those two, then twelve more entries including
                ' the Extensions subfolder, for fifteen children in all.
                If Not BOS.EmergencyMode Then
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Users, Short), Core.Resources.Users, "users_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DatabaseLog, Short), Core.Resources.DatabaseLog, "login_history_16.png", False, False, True, "", 0, "", False))
                End If
                ' Databases and Backups are the only tools added whether or not emergency mode is
                ' on, and they sit between the two conditional blocks.
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Databases, Short), Core.Resources.Databases, "databases_16.png", False, False, True, "", 0, "", False))
                .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Backups, Short), Core.Resources.Backups, "database_save_16.png", False, False, True, "", 0, "", False))
                ' Everything from DatabaseConnections down, including the Extensions subfolder,
                ' exists only outside emergency mode.
                If Not BOS.EmergencyMode Then
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DatabaseConnections, Short), Core.Resources.DatabaseConnections, "database_connect_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.CheckIntegrity, Short), Core.Resources.DataIntegrityChecking, "database_error_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Archive, Short), Resources.Resources.Archive, "database_lightning_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Templates, Short), Core.Resources.PrintTemplates, "doc_edit_16.png", False, False, True, "", 0, "", False))
                    ' This entry takes its label from Core.GE.Resources, and the import entry two
                    ' lines below takes its label from Resources.Resources. The rest of the admin
                    ' labels come from Core.Resources.
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.RSUsersManagment, Short), Core.GE.Resources.RSUsersManagment, "RS_Logo_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportData, Short), Core.Resources.ImportData, "Import_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportDataFromAstrade, Short), Resources.Resources.ImportDataFromASTrade, "Import_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ExportData, Short), Core.Resources.ExportData, "export_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DeletedDocumentsJournal, Short), Core.Resources.DeletedDocumentsJournal, "journal_16.png", False, False, True, "", 0, "", False))
                    .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocLogs, Short), Core.Resources.DocumentsLog, "journal_16.png", False, False, True, "", 0, "", False))
                    ' One icon name is shared by the Extensions folder and all six of its entries,
                    ' so changing this single assignment changes all seven nodes.
                    Dim iconName As String
                    iconName = "file_xml.png"

                    ' The Extensions subfolder is the last child of the admin tools folder. Its
                    ' six entries cover importing extensions, assembling them, data view and
                    ' document extensions, tree definitions and user script definitions.
                    Dim ExtensionsFolder = .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.Extensions, Short), Core.Resources.Extensions, iconName, False, False, True, "", 0, "", False))
                    With ExtensionsFolder
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.ImportExtensions, Short), Core.Resources.ImportExtensions, iconName, False, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.MakeAssemblyFromExtensions, Short), Core.Resources.MakeAssemblyFromExtensions, iconName, False, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DataViewsExtensions, Short), Core.Resources.DataViewsExtensions, iconName, False, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.DocumentsExtensions, Short), Core.Resources.DocumentsExtensions, iconName, False, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.TreesDefinitions, Short), Core.Resources.TreeDefs, iconName, False, False, True, "", 0, "", False))
                        .AddChild(New AsNavigationTreeNode(CType(NavigationBarCommands.UserScriptsDefinitions, Short), Core.Resources.UserScriptsDefinitions, iconName, False, False, True, "", 0, "", False))

                    End With

                End If
            End With
        End With
        ' The key equals the root node's command, SubSystemTypes.AdminTools.
        SubSystemRoots.Add(CType(Common.SubSystemTypes.AdminTools, Short), SubSysRoot)
    End Sub

End Class
