' Lists debit/credit account pairs found invalid, sorted by debit and then credit account. From a
' selected pair it can register that pair through the account-correspondence data provider, or
' open a transactions journal filtered to the pair. The constructor's period, draft, partner and
' currency settings do not affect the listing. They are used only to configure that journal. Each
' table row carries its pair object as row info, and both Add and myFuncDetails cast it back.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.Enums
Imports QuataVik.Accountant.BusinessObjects.Reports.StatisticReport
Imports QuataVik.Accountant.BusinessObjects.Common

Namespace Reports
    Public Class InValidAccCorrsReportViewer
        Inherits AsReport

        ''' <summary>
        ''' Pairs to display, in any order: BeforeShowReport sorts a copy and leaves this list as
        ''' given.
        ''' </summary>
        Private mInValidAccCorrsPairs As List(Of BusinessObjects.SyntAccountsCorrsChecker.InValidAccCorrsPairs)
        Private mByPartner As Boolean
        Private mDraftEntries As Boolean

        Private mDatePeriodBegin As Date
        Private mDatePeriodEnd As Date
        Private mShowCurrencies As Boolean
        ''' <summary>
        ''' Stays False whenever the report is by partner, because the constructor copies
        ''' ShowPartners only in the non-partner case.
        ''' </summary>
        Private mShowPartners As Boolean = False
        Public Sub New(ByVal InValidAccCorrsPairs As List(Of BusinessObjects.SyntAccountsCorrsChecker.InValidAccCorrsPairs), ByVal ByPartner As Boolean, ByVal DraftEntries As Boolean,
                       ByVal DatePeriodBegin As Date, ByVal DatePeriodEnd As Date, ByVal ShowCurrencies As Boolean, Optional ByVal ShowPartners As Boolean = False)
            mInValidAccCorrsPairs = InValidAccCorrsPairs
            mByPartner = ByPartner
            mDraftEntries = DraftEntries

            mDatePeriodBegin = DatePeriodBegin
            mDatePeriodEnd = DatePeriodEnd
            mShowCurrencies = ShowCurrencies
            If Not mByPartner Then mShowPartners = ShowPartners
        End Sub
        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.AccCorrsCheck
        End Function
        Public Overrides ReadOnly Property Name As String
            Get
                Return "InValidAccCorrsCheck"
            End Get
        End Property
        ''' <summary>
        ''' Rebuilds the panel from scratch on each call, so repeated calls do not duplicate rows.
        ''' It always returns True.
        ''' </summary>
        Public Overrides Function BeforeShowReport() As Boolean
            Dim lColumns As New List(Of AsRepColumn)
            Dim lRowValues As List(Of Object)
            Dim xColumnWidth As Double = 120.0R
            With ReportPanel
                .ClearAll()

                lColumns.Add(New AsRepColumn(BusinessObjects.Resources.Resources.ReportTAccTheAccountDb, xColumnWidth))
                lColumns.Add(New AsRepColumn(BusinessObjects.Resources.Resources.ReportTAccTheAccountCr, xColumnWidth))

                .AddString(BusinessObjects.Resources.Resources.InvalidEntries, AsRepRowStyle.TableColumnsHeader)

                .AddTableDefinition("InValidAccCorrsPair", lColumns)
                .AddTableColumnsHeader("InValidAccCorrsPair")

                Dim lInValidPairsSorted As New List(Of BusinessObjects.SyntAccountsCorrsChecker.InValidAccCorrsPairs)
                ' OrderBy followed by ThenBy sorts pairs by debit account, breaking ties by credit
                ' account. For example (611,401), (411,703), (411,501) become (411,501),
                ' (411,703), (611,401).
                lInValidPairsSorted.AddRange(mInValidAccCorrsPairs.OrderBy(Function(row) row.SyntAccountDb).ThenBy(Function(row) row.SyntAccountCr))

                For Each lInValidAccCorrsPair In lInValidPairsSorted
                    lRowValues = New List(Of Object)
                    lRowValues.Add(lInValidAccCorrsPair.SyntAccountDb)
                    lRowValues.Add(lInValidAccCorrsPair.SyntAccountCr)

                    ' The pair object is attached as row info, and Add and myFuncDetails later
                    ' receive it as RowInfo.
                    .AddTableRow("InValidAccCorrsPair", lRowValues, lInValidAccCorrsPair)
                Next

                .EvenOddStyle = True

            End With
            Return True
        End Function
        Public Overrides ReadOnly Property AllowAdd As Boolean
            Get
                Return AllowOperation
            End Get
        End Property
        ''' <summary>
        ''' Opens a new-mode dialog prefilled with the row's debit and credit accounts. Nothing is
        ''' saved here: the record is written in AddValidation when the dialog validates. Does
        ''' nothing when no row is selected.
        ''' </summary>
        Public Overrides Sub Add(ByVal RowInfo As Object)
            If RowInfo IsNot Nothing Then
                Dim lCurrentRecord As BusinessObjects.SyntAccountsCorrsChecker.InValidAccCorrsPairs = RowInfo
                ' The list offers leaf accounts only, and the same data view feeds both
                ' drop-downs.
                Dim lChartOfAccountsDV As New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf,
                                                                                     BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, "", "", False, True)
                Dim lSyntDialog As New UI.DialogWindow() With {.Caption = BusinessObjects.Resources.Resources.AccCorrs, .Mode = UI.DialogWindowMode.NewMode}

                lSyntDialog.AddDropDownControl("SyntAcc", Core.Resources.Debit, lChartOfAccountsDV).IsRequired = True
                lSyntDialog.AddDropDownControl("CorrSyntAcc", Core.Resources.Credit, lChartOfAccountsDV).IsRequired = True
                ' The description is optional (up to 4000 characters) and receives focus first,
                ' since both accounts are already filled in.
                lSyntDialog.SetFocusOnActivation = lSyntDialog.AddStringControl("Description", Core.Resources.Contents, 4000, False)

                lSyntDialog.Value("SyntAcc") = lCurrentRecord.SyntAccountDb
                lSyntDialog.Value("CorrSyntAcc") = lCurrentRecord.SyntAccountCr

                AddHandler lSyntDialog.WindowValidation, AddressOf AddValidation
                lSyntDialog.ShowDialog()
            End If
        End Sub
        ''' <summary>
        ''' Writes the new correspondence inside a transaction. On any exception it reports the
        ''' error, marks the dialog invalid so it stays open, and moves focus to the debit account
        ''' control.
        ''' </summary>
        Private Sub AddValidation(ByVal dialog As UI.DialogWindow, ByVal args As UI.DialogWindowValidationArgs)
            Try
                With dialog
                    BOS.BeginTrans()
                    BOS.Data.GetAccCorrsDataProvider.Add(dialog.Value("SyntAcc"), dialog.Value("CorrSyntAcc"), .Value("Description"))
                    BOS.CommitTrans()
                End With
            Catch ex As Exception
                UI.Settings.ErrorHandler(ex)

                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("SyntAcc")
            End Try
        End Sub
        ''' <summary>
        ''' Names the add function as this report's default function, matching the Add override.
        ''' </summary>
        Protected Overrides Function GetDefaultFunction() As String
            Return Core.Resources.NewAdd
        End Function
        Protected Overrides Sub FillContextMenu(RowInfo As Object)

            AddContextMenuFunction(Core.Resources.Details, New UI.ContextMenuFunction(AddressOf myFuncDetails))

        End Sub
        ''' <summary>
        ''' Opens a transactions journal for the stored period, showing only entries with the row's
        ''' debit and credit accounts. The right it checks depends on both flags: draft by partner
        ''' 302, draft otherwise 303, posted by partner 120, posted otherwise 108.
        ''' </summary>
        Private Sub myFuncDetails(ByVal RowInfo As Object)
            If RowInfo IsNot Nothing Then
                Dim lCurrentRecord As BusinessObjects.SyntAccountsCorrsChecker.InValidAccCorrsPairs = RowInfo
                Dim lDvTransactionsJournal As New TransactionsJournalDataView(mByPartner, mDraftEntries, False, True)
                lDvTransactionsJournal.DateBegin = mDatePeriodBegin
                lDvTransactionsJournal.DateEnd = mDatePeriodEnd
                lDvTransactionsJournal.ShowCurrencies = mShowCurrencies
                lDvTransactionsJournal.AccountCodeDb = lCurrentRecord.SyntAccountDb
                lDvTransactionsJournal.AccountCodeCr = lCurrentRecord.SyntAccountCr
                lDvTransactionsJournal.AccountCodeSign = True
                ' Same rule as in the constructor: the partner display setting applies only when
                ' the report is not by partner.
                If Not mByPartner Then lDvTransactionsJournal.ShowPartners = mShowPartners
                If mDraftEntries Then lDvTransactionsJournal.AllowOperation = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, If(mByPartner, 302, 303), False) Else lDvTransactionsJournal.AllowOperation = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, If(mByPartner, 120, 108), False)

                lDvTransactionsJournal.Show(False, True)
            End If
        End Sub

    End Class
End Namespace
