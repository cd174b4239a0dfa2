' Shows imported bank transactions as a filterable grid and lets the user link each transaction to
' an accounting document. The constructor registers the DateBegin, DateEnd, Account and Curr
' parameters and the grid columns. ShowDialog edits those parameters, and
' ApplyParametersToDataProvider copies them into the BankTransactionsDataProvider before data
' loads. InitContextFunctions offers row actions based on access rights and on whether the focused
' row already has a MatchedDocument. Each action takes the selected rows, or the focused row when
' nothing is selected, from Main.CurrentViewPanel, records links through
' BankTransaction.UpdateMatched, and refreshes the affected rows by Id.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.BankTransactions
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.WPFClient.Converters
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.InternetBank
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports DevExpress.Xpf.LayoutControl

Public Class BankTransactionsDataView
    Inherits DataView(Of BankTransactionReportRow, BusinessObjectsServer)

    ''' <summary>
    ''' Passed as the owner of the parameter dialog in ShowDialog. This class never assigns it, so
    ''' it stays Nothing there.
    ''' </summary>
    Private mDialogOwnerWindow As Windows.Window = Nothing
    ''' <summary>
    ''' When False, the first (non-refresh) load skips the parameter dialog and uses the parameter
    ''' values as they stand. Refreshes always show the dialog.
    ''' </summary>
    Private ShowIntialDialog As Boolean
    Public Sub New(ShowIntialDialog As Boolean)
        ' The provider is cast back to BankTransactionsDataProvider in
        ' ApplyParametersToDataProvider, so it must stay that type.
        DataProvider = Main.BOS.Data.GetBankTransactionsDataProvider()
        ' The period defaults come from the hosting environment. The parameter names given here
        ' are the keys the typed properties below read and write.
        AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment().DateBegin, "dd/MM/yy")
        AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment().DateEnd, "dd/MM/yy")
        ' Account and Curr start as empty strings. They are passed to the provider unchanged, so
        ' an empty value is what the provider receives when no filter is chosen.
        AddParameter("Account", Core.Resources.Account, "")
        AddParameter("Curr", Core.Resources.Currency, "")
        Me.ShowIntialDialog = ShowIntialDialog
        With Columns
            .Add("Date", Core.Resources.DateWord)
            .Add("Account", Core.Resources.SettlementAccount)
            .Add("MatchedDocDescription", Core.Resources.Matched)
            .Add("MatchedDocState", Core.Resources.State)
            ' MatchedDocEntryState is not shown as text. EntriesExistToImage turns it into an
            ' image, and the "Image" format tells the column to render it that way.
            Dim EntryColumn = .Add("MatchedDocEntryState", BusinessObjects.Resources.Resources.Entry)
            EntryColumn.Converter = New EntriesExistToImage
            EntryColumn.Format = "Image"
            .Add("Curr", Core.Resources.CurrShort)
            ' PaidIn is labelled Debit and PaidOut Credit. Both columns get footer totals over the
            ' loaded rows.
            .Add("PaidIn", Core.Resources.Debit).FooterSum = True
            .Add("PaidOut", Core.Resources.Credit).FooterSum = True
            .Add("Comment", Core.Resources.Comment)
            .Add("DocumentNumber", Core.Resources.DocNumber)
            .Add("CorrespondentAccount", Core.Resources.CorrAcc)
            .Add("CorrespondentName", Core.Resources.CorrName)
            .Add("CorrespondentTaxCode", BusinessObjects.Resources.Resources.CorrTaxCode)
            .Add("CorrespondentBank", BusinessObjects.Resources.Resources.CorrBank)
            .Add("CorrespondentBankName", BusinessObjects.Resources.Resources.CorrBankName)
            .Add("AdditionalInfo", Core.Resources.AdditionalInfo)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.IBImportedTransactions
    End Function
    ''' <summary>
    ''' Also used as the Name of the parameter dialog in ShowDialog.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "BankTransactionJournal"
        End Get
    End Property
    ''' <summary>
    ''' Also passed as the HelpId of the parameter dialog.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Bank_Journals_ImportedEntries"
        End Get
    End Property
    Public Overrides ReadOnly Property LoadingIndication As LoadIndication
        Get
            Return LoadIndication.Allways
        End Get
    End Property
    ''' <summary>
    ''' Typed wrapper over the "DateBegin" entry in Parameters. The key must match the name used in
    ''' AddParameter, or the lookup misses. The other three properties follow the same pattern.
    ''' </summary>
    Public Property DateBegin() As Date
        Get
            Return Parameters("DateBegin").Value
        End Get
        Set(ByVal Value As Date)
            Parameters("DateBegin").Value = Value
        End Set
    End Property

    Public Property DateEnd() As Date
        Get
            Return Parameters("DateEnd").Value
        End Get
        Set(ByVal Value As Date)
            Parameters("DateEnd").Value = Value
        End Set
    End Property

    Public Property Account() As String
        Get
            Return Parameters("Account").Value
        End Get
        Set(ByVal Value As String)
            Parameters("Account").Value = Value
        End Set
    End Property

    Public Property Curr() As String
        Get
            Return Parameters("Curr").Value
        End Get
        Set(ByVal Value As String)
            Parameters("Curr").Value = Value
        End Set
    End Property
    Public Overrides ReadOnly Property DialogSupported As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Returns True to go on loading and False when the user cancels. Outside refresh mode with
    ''' ShowIntialDialog False, it returns True at once, so loading uses the current parameters.
    ''' UseParamValues picks the current parameter values as the initial control values; otherwise
    ''' the dates fall back to the hosting environment defaults and the account and currency to
    ''' empty.
    ''' </summary>
    Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
        If Not IsRefreshMode AndAlso Not ShowIntialDialog Then Return True
        Dim win = New DialogWindow(mDialogOwnerWindow)
        win.Caption = Core.Resources.IBImportedTransactions
        win.Name = Name
        win.HelpId = HelpID
        Dim g0 = win.AddHorizontalLayoutGroup()
        ' The store-values button is added only on the first, non-refresh showing.
        If Not IsRefreshMode Then
            win.AddStoreValuesButton(g0)
        End If
        Dim e1 = win.AddDateControl(g0, "DateBegin", Core.Resources.DatePeriod)
        e1.EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment().DateBegin)
        Dim e2 = win.AddDateControl(g0, "DateEnd")
        e2.EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment().DateEnd)
        ' The account picker allows several selections. Its SelectedString is read back into
        ' Account as a single string.
        win.AddMultiSelectDropDownControl("Account", Core.Resources.SettlementAccount, New AccountInBanksDataView("", "")).SelectedString = If(UseParamValues, Account, String.Empty)
        ' The currency control is keyed "CurrCode" in the dialog but stored in the Curr parameter,
        ' so the read-back below must use the dialog key.
        win.AddDropDownControl("CurrCode", Core.Resources.Currency, New CurrencyDataView(True), CodeLength:=-1).Code = If(UseParamValues, Curr, String.Empty)
        ' Validation runs through ParametersDialogValidation, which checks the chosen period
        ' before the dialog can be accepted.
        AddHandler win.WindowValidation, AddressOf ParametersDialogValidation
        If win.ShowDialog() Then
            DateBegin = win.Value("DateBegin")
            DateEnd = win.Value("DateEnd")
            Account = win.Value("Account")
            Curr = win.Value("CurrCode")
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Hands the two dialog dates to Settings.ValidateWrongPeriod. Whatever that call does for a
    ''' bad period, such as DateEnd before DateBegin, decides whether the dialog closes.
    ''' </summary>
    Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
        Settings.ValidateWrongPeriod(dialog.Value("DateBegin"), dialog.Value("DateEnd"))
    End Sub
    ''' <summary>
    ''' Called before data is fetched. It copies the four parameters onto the provider, relying on
    ''' the constructor having set DataProvider to a BankTransactionsDataProvider.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        Dim DataProvider As BankTransactionsDataProvider = Me.DataProvider
        DataProvider.DateBegin = DateBegin
        DataProvider.DateEnd = DateEnd
        DataProvider.Account = Account
        DataProvider.Curr = Curr
    End Sub
    ''' <summary>
    ''' Builds the context menu from the focused row and the current selection. With no current view
    ''' panel, no functions are added.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If Main.CurrentViewPanel Is Nothing Then Return
        With Main.CurrentViewPanel
            Dim CurRow As BankTransactionReportRow = .FocusedRow
            ' True when operations are allowed and the user is admin, or when
            ' Main.BOS.CS.CanAccessDB(6) grants access. Every menu item below requires it.
            Dim HasWriteDocAccessAndIsAdmin As Boolean = ((AllowOperation AndAlso Main.BOS.IsAdmin) OrElse (Main.BOS.CS.CanAccessDB(6)))

            ' The linking and document-creating actions appear when the focused row has no
            ' MatchedDocument, or when any rows are selected. A selection can include already
            ' matched rows, which the actions themselves reject.
            If HasWriteDocAccessAndIsAdmin AndAlso ((CurRow IsNot Nothing AndAlso (Not CurRow.MatchedDocument.HasValue)) OrElse .GetSelectedAny()) Then
                .AddContextFunction("ContextFunctions", "EstablishCorrespondence", Core.Resources.EstablishCorrespondenceToExistingDoc, Sub() EstablishCorrespondence())
            End If

            If HasWriteDocAccessAndIsAdmin AndAlso ((CurRow IsNot Nothing AndAlso (Not CurRow.MatchedDocument.HasValue)) OrElse .GetSelectedAny()) Then
                .AddContextFunction("ContextFunctions", "MatchPayOrderAutomatically", BusinessObjects.Resources.Resources.MatchPayOrderAutomatically, Sub() MatchPayOrderAutomatically())
            End If

            If HasWriteDocAccessAndIsAdmin AndAlso ((CurRow IsNot Nothing AndAlso (Not CurRow.MatchedDocument.HasValue)) OrElse .GetSelectedAny()) Then
                .AddContextFunction("ContextFunctions", "CreateMemOrdDoc", BusinessObjects.Resources.Resources.CreateDocForCorrespondence, Sub() CreateMemOrdDoc())
            End If

            If HasWriteDocAccessAndIsAdmin AndAlso ((CurRow IsNot Nothing AndAlso (Not CurRow.MatchedDocument.HasValue)) OrElse .GetSelectedAny()) Then
                .AddContextFunction("ContextFunctions", "CreateConversionDoc", BusinessObjects.Resources.Resources.CreateConversionDoc, Sub() CreateConversionDoc())
            End If

            ' Unlinking appears for a matched focused row or for any selection.
            If HasWriteDocAccessAndIsAdmin AndAlso ((CurRow IsNot Nothing AndAlso (CurRow.MatchedDocument.HasValue)) OrElse .GetSelectedAny()) Then
                .AddContextFunction("ContextFunctions", "BreakCorrespondence", Core.Resources.BreakCorrespondenceToDoc, Sub() BreakCorrespondence())
            End If

            ' Opening the linked document depends only on the focused row, since it acts on one
            ' document.
            If HasWriteDocAccessAndIsAdmin AndAlso (CurRow IsNot Nothing AndAlso (CurRow.MatchedDocument.HasValue)) Then
                .AddContextFunction("ContextFunctions", "OpenCorrespondentDoc", Core.Resources.OpenCorrespondentDoc, Sub() OpenCorrespondentDoc())
            End If

            ' Creating a partner needs a focused row with at least a correspondent account or a
            ' correspondent name to copy.
            If HasWriteDocAccessAndIsAdmin AndAlso (CurRow IsNot Nothing AndAlso (Not String.IsNullOrWhiteSpace(CurRow.CorrespondentAccount) OrElse Not String.IsNullOrWhiteSpace(CurRow.CorrespondentName))) Then
                .AddContextFunction("ContextFunctions", "AddPartner", Core.Resources.AddPartner, Sub() CreatePartner())
            End If
        End With
    End Sub

    ''' <summary>
    ''' Links the chosen rows to one existing document picked by the user. The search dialog is
    ''' prefilled with the earliest and latest row dates; for rows dated 3rd, 1st and 5th, it opens
    ''' with the 1st to the 5th. Any row that already has a MatchedDocument aborts the whole action
    ''' with an ASException before anything is written.
    ''' </summary>
    Private Sub EstablishCorrespondence()
        If Main.CurrentViewPanel Is Nothing Then Return
        Dim SelectedRows As New List(Of BankTransactionReportRow)
        With Main.CurrentViewPanel
            If .GetSelectedAny() = False Then
                Dim CurrentRow As BankTransactionReportRow = .FocusedRow
                If CurrentRow IsNot Nothing Then
                    SelectedRows.Add(CurrentRow)
                End If
            Else
                SelectedRows = Main.CurrentViewPanel.GetSelectedRows(Of BankTransactionReportRow)
            End If
        End With
        ' Both bounds start at the first row's date and widen in the loop.
        Dim NewDocDateBegin As Date = SelectedRows(0).Date
        Dim NewDocDateEnd As Date = SelectedRows(0).Date
        For Each Row In SelectedRows
            If Row.Date < NewDocDateBegin Then
                NewDocDateBegin = Row.Date
            End If
            If Row.Date > NewDocDateEnd Then
                NewDocDateEnd = Row.Date
            End If
            If (Row.MatchedDocument IsNot Nothing AndAlso Row.MatchedDocument.HasValue) Then
                Throw New ASException(Core.Resources.IBSelectedLinesHaveCorrespondent)
            End If
        Next
        'Диалог для установки параметров поиска
        Dim DialogWindow = New DialogWindow(Nothing)
        DialogWindow.Caption = Core.Resources.SpecifyCorrespondentDocumentAttributes
        Dim lg1 = DialogWindow.AddHorizontalLayoutGroup()
        Dim e1 = DialogWindow.AddDateControl(lg1, "DateBegin", Caption:=Core.Resources.DatePeriod)
        e1.EditValue = NewDocDateBegin
        Dim e2 = DialogWindow.AddDateControl(lg1, "DateEnd")
        e2.EditValue = NewDocDateEnd
        ' The document type list is opened in the "IBCORRECPONDENT" mode and starts with no types
        ' selected.
        DialogWindow.AddMultiSelectDropDownControl("DocTypes", Core.Resources.TypeWord, New DirectoriesInner.DocumentTypesDataView(False, "IBCORRECPONDENT", False, False)).SelectedString = String.Empty
        DialogWindow.AddDropDownControl("PartnerCode", Core.Resources.Partner, New PartnersDataView(ShowPartnersModeType.CodeCaption, True))
        If DialogWindow.ShowDialog() Then
            'Поиск документов и установка коррепондентости
            Dim CorrespondentDocDataView = New CorrespondentDocumentDataView
            CorrespondentDocDataView.DateBegin = DialogWindow.Value("DateBegin")
            CorrespondentDocDataView.DateEnd = DialogWindow.Value("DateEnd")
            CorrespondentDocDataView.DocType = DialogWindow.Value("DocTypes")
            CorrespondentDocDataView.PartnerCode = DialogWindow.Value("PartnerCode")
            Dim Browser = New ModalBrowser(CorrespondentDocDataView, False)
            Browser.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            Browser.Owner = Settings.HostingEnvironment()
            If Browser.Show() Then
                ' The picked row of the browser's data view supplies the ISN that every selected
                ' transaction is linked to.
                Dim CorrespondentISN As Guid = CorrespondentDocDataView.Row(Browser.SelectedRowIndex).ISN
                ' All links are written in one Main.BOS transaction. Each row is refreshed inside
                ' it, and again after the commit.
                Main.BOS.BeginTrans()
                For Each Row In SelectedRows
                    BusinessObjects.BankTransactions.BankTransaction.UpdateMatched(Main.BOS, Row.Id, CorrespondentISN)
                    Main.CurrentViewPanel.Update(Row.Id)
                Next
                Main.BOS.CommitTrans()
                For Each Row In SelectedRows
                    Main.CurrentViewPanel.Update(Row.Id)
                Next
            End If
        End If
    End Sub
    
    ''' <summary>
    ''' Tries to link each chosen row to an existing payment order found by
    ''' Main.BOS.CS.GetPayOrderByDate. Unlike the other actions, this one opens no transaction, so
    ''' each row is linked and refreshed on its own.
    ''' </summary>
    Private Sub MatchPayOrderAutomatically()
        If Main.CurrentViewPanel Is Nothing Then Return
        Dim SelectedRows = New List(Of BankTransactionReportRow)()
        With Main.CurrentViewPanel
            If .GetSelectedAny() = False Then
                Dim CurrentRow = .FocusedRow
                If CurrentRow IsNot Nothing Then
                    SelectedRows.Add(CurrentRow)
                End If
            Else
                SelectedRows = Main.CurrentViewPanel.GetSelectedRows(Of BankTransactionReportRow)
            End If
        End With
        For i As Integer = 0 To SelectedRows.Count - 1
            Dim Row = SelectedRows(i)
            ' A row is tried only if it has no MatchedDocument, its own Account is a known bank
            ' account, and its CorrespondentAccount is not one. Transfers between two known
            ' accounts are therefore left alone.
            If Row.MatchedDocument Is Nothing AndAlso Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(Row.Account) IsNot Nothing AndAlso Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(Row.CorrespondentAccount) Is Nothing Then
                ' The search uses the row's date, currency, PaidOut amount, both accounts and tax
                ' code, with 0D as the last argument.
                Dim payOrdId = Main.BOS.CS.GetPayOrderByDate(Row.Date, Row.Curr, Row.PaidOut, Row.Account, Row.CorrespondentAccount, Row.CorrespondentTaxCode, 0D)
                ' Guid.Empty means no order was found, and the row is left unmatched without any
                ' message.
                If Not payOrdId = Guid.Empty Then
                    ' The order is loaded into a PayOrd, and its ISN is what gets stored as the
                    ' match.
                    Dim payOrd As New PayOrd(Main.BOS, payOrdId)
                    BusinessObjects.BankTransactions.BankTransaction.UpdateMatched(Main.BOS, Row.Id, payOrd.ISN)
                    Main.CurrentViewPanel.Update(Row.Id)
                End If
            End If
        Next
    End Sub
    
    ''' <summary>
    ''' Builds one MemOrder with one entry per chosen row, links all the rows to it, and opens it in
    ''' a MemOrderWindow for the user to finish. The first row sets the common date, settlement
    ''' account, currency and exchange rate. The loop rejects rows that differ in date or account,
    ''' or that are already matched.
    ''' </summary>
    Private Sub CreateMemOrdDoc()
        If Main.CurrentViewPanel Is Nothing Then Return
        Dim SelectedRows = New List(Of BankTransactionReportRow)()
        Dim EntriesRows = New List(Of EntriesRow)
        Dim MemOrderDoc = New MemOrder(Main.BOS)
        With Main.CurrentViewPanel
            If .GetSelectedAny() = False Then
                Dim CurrentRow = .FocusedRow
                If CurrentRow IsNot Nothing Then
                    SelectedRows.Add(CurrentRow)
                End If
            Else
                SelectedRows = Main.CurrentViewPanel.GetSelectedRows(Of BankTransactionReportRow)
            End If
        End With

        ' With nothing focused or selected, it returns before any lookup.
        If SelectedRows.Count = 0 Then Exit Sub

        Dim docDateCommon = SelectedRows(0).Date
        Dim NewDocCommentCommon As String = SelectedRows(0).AdditionalInfo
        ' The first row's account must exist as a bank account in that row's currency. Its SyntAcc
        ' becomes the bank side of every entry.
        Dim settlementAccount = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(SelectedRows(0).Account, SelectedRows(0).Curr)
        If settlementAccount Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.SettlementAccountNotExist, SelectedRows(0).Account))
        Dim NewDocCurr As String = SelectedRows(0).Curr
        ' Rate and base start at 1, so for the Main.BOS.NCC() currency the amounts pass through
        ' unchanged. GetExchangeRates is called only for other currencies, once for the first
        ' row's date.
        Dim NewDocExChngRate As Decimal = 1
        Dim NewDocExChngBase As Decimal = 1
        If NewDocCurr <> Main.BOS.NCC() Then
            Main.BOS.CS().GetExchangeRates(NewDocCurr, docDateCommon, NewDocExChngRate, NewDocExChngBase)
        End If
        For i As Integer = 0 To SelectedRows.Count - 1
            Dim Row = SelectedRows(i)
            Dim PartnerCodeBySettlementAccount As String
            ' Builds a dashed form of the correspondent account: the first five characters, a
            ' dash, then the rest. For example, "1234567890" becomes "12345-67890". Each lookup
            ' below tries the raw account first and then this form.
            PartnerCodeBySettlementAccount = Left(Row.CorrespondentAccount, 5) + "-" + Mid(Row.CorrespondentAccount, 6)
            If Row.Date <> docDateCommon Then
                Throw New ASException(Core.Resources.IBSelectedLinesHaveDifferentDates)
            End If
            If Row.Account <> settlementAccount.SettlAccount Then
                Throw New ASException(Core.Resources.IBSelectedLinesHaveDifferentSettlementAccounts)
            End If
            If Not Row.MatchedDocument Is Nothing Then
                Throw New ASException(Core.Resources.IBSelectedLinesHaveCorrespondent)
            End If
            ' If any row's AdditionalInfo differs from the first row's, the document comment falls
            ' back to the generic processing text.
            If Row.AdditionalInfo <> NewDocCommentCommon Then
                NewDocCommentCommon = Core.Resources.IBImportedTransactionProcessing
            End If
            Dim er As New EntriesRow(MemOrderDoc)
            ' The entry comment is "<DocNumberShort> <number>, <info>". The number part is dropped
            ' when DocumentNumber is blank, and the comma when AdditionalInfo is blank.
            er.Comment = (If(String.IsNullOrWhiteSpace(Row.DocumentNumber), "", Core.Resources.DocNumberShort + " " + Row.DocumentNumber + If(String.IsNullOrWhiteSpace(Row.AdditionalInfo), "", ", ")) + Row.AdditionalInfo)
            ' A row with PaidOut of 0 is treated as incoming money. The bank account is debited,
            ' and the correspondent side is credited.
            If Row.PaidOut = 0 Then
                er.SyntAccountCodeDb = settlementAccount.SyntAcc
                er.CurrCodeDb = NewDocCurr
                er.SummCurr = Row.PaidIn
                ' Converted amount is the currency amount times rate over base, passed through
                ' RoundAs(2). For example, 100 at rate 41.5 per base 10 gives 415.
                er.SummNCC = If(NewDocCurr = Main.BOS.NCC(), Row.PaidIn, (Row.PaidIn * NewDocExChngRate / NewDocExChngBase).RoundAs(2)) 'round
                Dim corrSyntAcc = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(Row.CorrespondentAccount, Row.Curr)
                If corrSyntAcc Is Nothing Then
                    corrSyntAcc = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(PartnerCodeBySettlementAccount, Row.Curr)
                End If
                ' When the correspondent is itself a known bank account, the credit goes to its
                ' SyntAcc and currency. Otherwise, the credit goes to
                ' Main.BOS.Params.IBCreditAccount, with the partner code found by either form of
                ' the account when one exists.
                If Not corrSyntAcc Is Nothing Then
                    er.SyntAccountCodeCr = corrSyntAcc.SyntAcc
                    er.CurrCodeCr = corrSyntAcc.Curr
                Else
                    Dim partnerCodeBySettlementAccount_ = Main.BOS.CS.GetPartnerCodeBySettlementAccount(Row.CorrespondentAccount)
                    If partnerCodeBySettlementAccount_ Is Nothing Then
                        partnerCodeBySettlementAccount_ = Main.BOS.CS.GetPartnerCodeBySettlementAccount(PartnerCodeBySettlementAccount)
                    End If
                    If Not partnerCodeBySettlementAccount_ Is Nothing Then
                        er.PartCodeCr = partnerCodeBySettlementAccount_
                    End If
                    er.CurrCodeCr = NewDocCurr
                    er.SyntAccountCodeCr = Main.BOS.Params.IBCreditAccount
                End If
            Else
                er.SyntAccountCodeCr = settlementAccount.SyntAcc
                er.CurrCodeCr = NewDocCurr
                er.SummCurr = Row.PaidOut
                er.SummNCC = If(NewDocCurr = Main.BOS.NCC(), Row.PaidOut, (Row.PaidOut * NewDocExChngRate / NewDocExChngBase).RoundAs(2)) 'round
                Dim AccountInBank__ = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(Row.CorrespondentAccount, Row.Curr)
                If AccountInBank__ Is Nothing Then
                    AccountInBank__ = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(PartnerCodeBySettlementAccount, Row.Curr)
                End If
                If Not AccountInBank__ Is Nothing Then
                    er.SyntAccountCodeDb = AccountInBank__.SyntAcc
                    er.CurrCodeDb = AccountInBank__.Curr
                Else
                    Dim partnerCodeBySettlementAccount_ = Main.BOS.CS.GetPartnerCodeBySettlementAccount(Row.CorrespondentAccount)
                    If partnerCodeBySettlementAccount_ Is Nothing Then
                        partnerCodeBySettlementAccount_ = Main.BOS.CS.GetPartnerCodeBySettlementAccount(PartnerCodeBySettlementAccount)
                    End If
                    If Not partnerCodeBySettlementAccount_ Is Nothing Then
                        er.PartCodeDb = partnerCodeBySettlementAccount_
                    End If
                    er.CurrCodeDb = NewDocCurr
                    er.SyntAccountCodeDb = Main.BOS.Params.IBDebetAccount
                End If
            End If
            EntriesRows.Add(er)
        Next

        With MemOrderDoc
            .DocDate = docDateCommon
            .Comment = If(String.IsNullOrWhiteSpace(NewDocCommentCommon), Core.Resources.IBImportedTransactionProcessing, NewDocCommentCommon)
            .CurrCode = NewDocCurr
            .CurrExChngRate = NewDocExChngRate
            .CurrExChngBase = NewDocExChngBase

            ' The entry list is reset before the built entries are added, so the document holds
            ' exactly one entry per selected row.
            .SetNewEntryList()
            For Each er In EntriesRows
                .AddNewEntry(er)
            Next

        End With

        ' The rows are linked to the new document's ISN in one transaction before the window
        ' opens.
        Main.BOS.BeginTrans()
        For Each Row In SelectedRows
            BusinessObjects.BankTransactions.BankTransaction.UpdateMatched(Main.BOS, Row.Id, MemOrderDoc.ISN)
        Next
        Main.BOS.CommitTrans()

        Dim dw = New MemOrderWindow()
        dw.IsSetCurrentDateWhenNewCreating = False
        dw.Doc = MemOrderDoc
        dw.dvpID = Main.CurrentViewPanel.Id
        ' The window receives the Ids of the linked rows through ImpTransIDUpdateList.
        dw.ImpTransIDUpdateList = New List(Of Object)()
        For Each Row In SelectedRows
            dw.ImpTransIDUpdateList.Add(Row.Id)
        Next
        dw.Show()
    End Sub

    ''' <summary>
    ''' Builds a CurrencyConversion from exactly two transactions that form one exchange: same date
    ''' and document number, different currencies, neither already matched, both on known bank
    ''' accounts. The document is prefilled, linked to both rows, and opened in a
    ''' CurrencyConversionWindow.
    ''' </summary>
    Private Sub CreateConversionDoc()
        If Main.CurrentViewPanel Is Nothing Then Return
        Dim SelectedRows = New List(Of BankTransactionReportRow)()
        With Main.CurrentViewPanel
            If .GetSelectedAny() = False Then
                Dim CurrentRow = .FocusedRow
                If CurrentRow IsNot Nothing Then
                    SelectedRows.Add(CurrentRow)
                End If
            Else
                SelectedRows = Main.CurrentViewPanel.GetSelectedRows(Of BankTransactionReportRow)
            End If
        End With
        If SelectedRows.Count <> 2 Then
            Throw New ASException(BusinessObjects.Resources.Resources.IBTwoRowsMustBeSelected)
        End If
        ' And binds tighter than OrElse here, so this reads as "row 0 is matched, or row 1 is
        ' matched".
        If SelectedRows(0).MatchedDocument IsNot Nothing AndAlso SelectedRows(0).MatchedDocument.HasValue OrElse SelectedRows(1).MatchedDocument IsNot Nothing AndAlso SelectedRows(1).MatchedDocument.HasValue Then
            Throw New ASException(Core.Resources.IBSelectedLinesHaveCorrespondent)
        End If
        If SelectedRows(0).Date <> SelectedRows(1).Date Then
            Throw New ASException(Core.Resources.IBSelectedLinesHaveDifferentDates)
        End If
        If SelectedRows(0).DocumentNumber <> SelectedRows(1).DocumentNumber Then
            Throw New ASException(BusinessObjects.Resources.Resources.IBSelectedLinesHaveDifferentDocNums)
        End If
        If SelectedRows(0).Curr = SelectedRows(1).Curr Then
            Throw New ASException(BusinessObjects.Resources.Resources.IBSelectedLinesMustHaveDifferentCurr)
        End If
        ' These two lookups only verify that both accounts exist. The same lookups are repeated
        ' below to fill the document's sides.
        Dim settlementAccount As AccountInBanksRow
        settlementAccount = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(SelectedRows(0).Account, SelectedRows(0).Curr)
        If settlementAccount Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.SettlementAccountNotExist, SelectedRows(0).Account))
        settlementAccount = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(SelectedRows(1).Account, SelectedRows(1).Curr)
        If settlementAccount Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.SettlementAccountNotExist, SelectedRows(1).Account))
        Dim ConversionDoc As New CurrencyConversion(Main.BOS)
        With ConversionDoc
            .DocDate = SelectedRows(0).Date
            ' The comment comes from the first row only, or the generic processing text when that
            ' row's comment is blank.
            .Comment = If(String.IsNullOrWhiteSpace(SelectedRows(0).Comment), Core.Resources.IBImportedTransactionProcessing, SelectedRows(0).Comment)
            ' The row with a non-zero PaidIn supplies the debit side, and the other row supplies
            ' the credit side with its PaidOut. For example, row 0 receiving 100 USD and row 1
            ' paying 92 EUR gives Db USD 100 and Cr EUR 92. If row 0 has no PaidIn, the roles
            ' swap.
            If SelectedRows(0).PaidIn <> 0 Then
                .DbCurrCode = SelectedRows(0).Curr
                settlementAccount = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(SelectedRows(0).Account, SelectedRows(0).Curr)
                .DbSyntAcc = If(settlementAccount Is Nothing, "", settlementAccount.SyntAcc)   'empty string to force terminal entries skip
                .DbSumm = SelectedRows(0).PaidIn
                .CrCurrCode = SelectedRows(1).Curr
                settlementAccount = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(SelectedRows(1).Account, SelectedRows(1).Curr)
                .CrSyntAcc = If(settlementAccount Is Nothing, "", settlementAccount.SyntAcc)   'empty string to force terminal entries skip
                .CrSumm = SelectedRows(1).PaidOut
            Else
                .DbCurrCode = SelectedRows(1).Curr
                settlementAccount = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(SelectedRows(1).Account, SelectedRows(1).Curr)
                .DbSyntAcc = If(settlementAccount Is Nothing, "", settlementAccount.SyntAcc)   'empty string to force terminal entries skip
                .DbSumm = SelectedRows(1).PaidIn
                .CrCurrCode = SelectedRows(0).Curr
                settlementAccount = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(SelectedRows(0).Account, SelectedRows(0).Curr)
                .CrSyntAcc = If(settlementAccount Is Nothing, "", settlementAccount.SyntAcc)   'empty string to force terminal entries skip
                .CrSumm = SelectedRows(0).PaidOut
            End If
            ' Rates are requested only for sides not in the Main.BOS.NCC() currency. Any exception
            ' here is caught and ignored, so the document keeps whatever rate fields it already
            ' had.
            Try
                If .CrCurrCode <> Main.BOS.NCC() Then
                    Main.BOS.CS.GetExchangeRates(.CrCurrCode, .DocDate, .CrCurrRateValue, .CrCurrRateCount)
                End If
                If .DbCurrCode <> Main.BOS.NCC() Then
                    Main.BOS.CS.GetExchangeRates(.DbCurrCode, .DocDate, .DbCurrRateValue, .DbCurrRateCount)
                End If
            Catch ex As Exception

            End Try
        End With


        ' Both rows are linked to the conversion document's ISN in one transaction before the
        ' window is shown.
        Main.BOS.BeginTrans()
        For Each Row In SelectedRows
            BusinessObjects.BankTransactions.BankTransaction.UpdateMatched(Main.BOS, Row.Id, ConversionDoc.ISN)
        Next
        Main.BOS.CommitTrans()


        Dim dw = New CurrencyConversionWindow()
        dw.IsSetCurrentDateWhenNewCreating = False
        dw.Doc = ConversionDoc
        dw.dvpID = Main.CurrentViewPanel.Id
        dw.ImpTransIDUpdateList = New List(Of Object)
        For Each currentRow In SelectedRows
            dw.ImpTransIDUpdateList.Add(currentRow.Id)
        Next
        dw.Show()
    End Sub

    ''' <summary>
    ''' Clears the link of the focused row or of all selected rows by writing Guid.Empty through
    ''' UpdateMatched. Each confirmation defaults to No, and answering No exits before anything
    ''' changes.
    ''' </summary>
    Private Sub BreakCorrespondence()
        Dim SelectedRows = New List(Of BankTransactionReportRow)()
        If Main.CurrentViewPanel.GetSelectedAny() = False Then
            If MessageBox.Show(Core.Resources.ConfBreakCorrespondence, "", Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question, Windows.MessageBoxResult.No) = Windows.MessageBoxResult.No Then Exit Sub
            Dim currRow As BankTransactionReportRow = Main.CurrentViewPanel.FocusedRow()
            If currRow IsNot Nothing Then
                SelectedRows.Add(currRow)
            End If
        Else
            If MessageBox.Show(Core.Resources.ConfBreakCorrespondenceSel, "", Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question, Windows.MessageBoxResult.No) = Windows.MessageBoxResult.No Then Exit Sub
            SelectedRows = Main.CurrentViewPanel.GetSelectedRows(Of BankTransactionReportRow)()
        End If

        ' All rows are unlinked in one transaction and refreshed both inside it and after the
        ' commit.
        Main.BOS.BeginTrans()
        For Each curRow In SelectedRows
            BusinessObjects.BankTransactions.BankTransaction.UpdateMatched(Main.BOS, curRow.Id, Guid.Empty)
            Main.CurrentViewPanel.Update(curRow.Id)
        Next
        Main.BOS.CommitTrans()

        For Each curRow In SelectedRows
            Main.CurrentViewPanel.Update(curRow.Id)
        Next

    End Sub

    ''' <summary>
    ''' Opens the focused row's linked document. With access to the all-documents journal, the
    ''' document is loaded and shown in the window for its type, with the row's Id passed in
    ''' ImpTransIDUpdateList. Types without a dedicated window go to modDocumentWindow.ShowDocument.
    ''' </summary>
    Private Sub OpenCorrespondentDoc()
        Dim CurRow As BankTransactionReportRow = Main.CurrentViewPanel.FocusedRow
        If CurRow IsNot Nothing Then
            If CurRow.MatchedDocument.HasValue Then
                If Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, False) Then
                    Dim CorrsepondentDocument As Document = Main.BOS.CS.LoadDocument(CurRow.MatchedDocument.Value)
                    Select Case CorrsepondentDocument.DocType
                        Case DocumentType.MemOrderDoc
                            Dim dw = New MemOrderWindow()
                            dw.Doc = CorrsepondentDocument
                            dw.dvpID = Main.CurrentViewPanel.Id
                            dw.ImpTransIDUpdateList = New List(Of Object)()
                            dw.ImpTransIDUpdateList.Add(CurRow.Id)
                            dw.Show()
                        Case DocumentType.PayOrdDoc
                            Dim dw = New PayOrdWindow()
                            dw.Doc = CorrsepondentDocument
                            dw.dvpID = Main.CurrentViewPanel.Id
                            dw.ImpTransIDUpdateList = New List(Of Object)()
                            dw.ImpTransIDUpdateList.Add(CurRow.Id)
                            dw.Show()
                        Case DocumentType.CashInDoc
                            Dim dw = New CashInWindow()
                            dw.Doc = CorrsepondentDocument
                            dw.dvpID = Main.CurrentViewPanel.Id
                            dw.ImpTransIDUpdateList = New List(Of Object)()
                            dw.ImpTransIDUpdateList.Add(CurRow.Id)
                            dw.Show()
                        Case DocumentType.CashOutDoc
                            Dim dw = New CashOutWindow()
                            dw.Doc = CorrsepondentDocument
                            dw.dvpID = Main.CurrentViewPanel.Id
                            dw.ImpTransIDUpdateList = New List(Of Object)()
                            dw.ImpTransIDUpdateList.Add(CurRow.Id)
                            dw.Show()
                        Case DocumentType.CurrencyConversionDoc
                            Dim dw = New CurrencyConversionWindow()
                            dw.Doc = CorrsepondentDocument
                            dw.dvpID = Main.CurrentViewPanel.Id
                            dw.ImpTransIDUpdateList = New List(Of Object)()
                            dw.ImpTransIDUpdateList.Add(CurRow.Id)
                            dw.Show()
                        Case Else
                            modDocumentWindow.ShowDocument(CurRow.MatchedDocument.Value, Nothing, False, False, -1)
                    End Select
                Else
                    ' Without that access, the document is shown by Guid through ShowDocument.
                    ' This call differs from the one above only in its third argument.
                    modDocumentWindow.ShowDocument(CurRow.MatchedDocument.Value, Nothing, True, False, -1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prefills a new Partner from the focused row and shows it in a modal PartnerDocumentWindow.
    ''' The bank caption, partner caption, tax code and a single default settlement account come
    ''' from the row.
    ''' </summary>
    Private Sub CreatePartner()
        Dim CurRow As BankTransactionReportRow = Main.CurrentViewPanel.FocusedRow
        If (CurRow IsNot Nothing) Then
            With CurRow
                Dim dw = New PartnerDocumentWindow()
                Dim Partner = New Partner(Main.BOS)
                Dim BankCaption As String = String.Empty
                ' When the row's own Account starts with "9", the bank caption is looked up by the
                ' correspondent account. The partner caption is taken from CorrespondentName
                ' instead of the row's bank name.
                If Not String.IsNullOrWhiteSpace(CurRow.Account) AndAlso CurRow.Account.Left(1) = "9" Then
                    If (Not String.IsNullOrWhiteSpace(.CorrespondentAccount)) Then
                        Dim bankCaption_ As String = Main.BOS.CS.GetBankCaptionBySettlementAccount(.CorrespondentAccount)
                        If Not String.IsNullOrWhiteSpace(bankCaption_) Then
                            BankCaption = bankCaption_
                        End If
                    End If
                    ' Only the text before the first "2/" is kept, then split on "1/". Each
                    ' trimmed piece is appended to the caption. For example, "A 1/B 2/C" appends
                    ' "A" and then "B".
                    Dim parts = Split(.CorrespondentName, "2/")
                    If (parts.Length > 0) Then
                        parts = Split(parts(0), "1/")
                        For i As Integer = 0 To parts.Length - 1
                            Partner.Caption += parts(i).Trim()
                        Next
                    End If
                Else
                    BankCaption = CurRow.CorrespondentBankName
                    Partner.Caption = .CorrespondentName
                End If
                Partner.FullCaption = Partner.Caption
                Partner.TaxCode = .CorrespondentTaxCode
                ' The correspondent account becomes the partner's only settlement account, marked
                ' as default.
                Partner.SettlementAccounts.Add(New Partner.PartnerSettlementAccount() With {.SettlAccount = CurRow.CorrespondentAccount, .Caption = BankCaption, .IsDefault = True})
                dw.Doc = Partner
                dw.ShowDialog()
            End With
        End If
    End Sub

End Class
