' Drives the editing window for a reconciliation statement with a partner. The header holds
' number, date, partner, currency, period and comment. One grid lists the reconciled accounts with
' their closing remainders, and another lists posting rows with opening, closing and variance
' totals. ConstructUI builds every control; the overrides OnNew, OnEdit or OnView then fill them.
' LoadDataToControls copies the document's lists into the window's binding lists, and FillDocument
' copies them back before storing. Remainders come from BOS.CS().GetRemByPartner and posting rows
' from GetEntriesList, both keyed by the partner's PartID, the currency code and the period dates.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports System.ComponentModel
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Data.Extensions
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports Resources = QuataVik.Core.Resources
Imports MessageBox = QuataVik.Core.UI.MessageBox

''' <summary>
''' Edits the Reconciliation held in the inherited Doc; every transfer between Doc and the controls
''' goes through LoadDataToControls and FillDocument.
''' </summary>
Public Class ReconciliationStatementWindow
    Inherits PODocumentWindow(Of Reconciliation)

    Public Sub New()

        MyBase.New()

    End Sub

    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_Partner As DropDownControl
    Private WithEvents DD_CurrCode As DropDownControl
    Private WithEvents DC_PeriodStart As DateEditControl
    Private WithEvents DC_PeriodEnd As DateEditControl
    Private CB_Comment As ComboBoxEditExt
    Private WithEvents BE_RefreshRems As System.Windows.Controls.Button
    Private WithEvents CEC_Exclude As CheckEditExt
    Private WithEvents AccountsGrid As DocumentGridControl
    Private WithEvents AccountsTableView As TableView
    ''' <summary>
    ''' Working copy of the document's reconciled accounts, bound to AccountsGrid; ConstructUI
    ''' creates it only in the branch that builds the accounts tab, so it stays Nothing when
    ''' bForB2BDocLoad is True.
    ''' </summary>
    Private AccountsList As BindingList(Of Reconciliation.ReconcilationAccountSpecificationRow)

    ''' <summary>
    ''' AccountCol is compared by reference in AccountsTableView_CellValueChanged to tell
    ''' account-code edits from edits in other columns.
    ''' </summary>
    Private AccountCol As DocumentGridColumn
    Private AccountCaptionCol As DocumentGridColumn
    Private AccTypeCol As DocumentGridColumn
    Private DBRemCol As DocumentGridColumn
    Private CRRemCol As DocumentGridColumn

    Private WithEvents BE_LoadOurRows As System.Windows.Controls.Button

    Private WithEvents OurCalcsGrid As DocumentGridControl
    Private WithEvents OurCalcsTableView As TableView
    ''' <summary>
    ''' Working copy of the posting rows; FillDocument replaces the document's OurCalcsList with its
    ''' contents when the document is stored.
    ''' </summary>
    Private OurCalcsList As BindingList(Of Reconciliation.ReconcilationSpecificationRow)
    Private OurDateCol As DocumentGridColumn
    Private OurBaseDocDescrCol As DocumentGridColumn
    Private OurTrasactionCommentCol As DocumentGridColumn
    Private OurDBSummCol As DocumentGridColumn
    Private OurCRSummCol As DocumentGridColumn

    ''' <summary>
    ''' Read-only footer totals under the posting grid; BE_LoadOurRows_Click writes the opening and
    ''' closing remainders, and FillDocument stores all three on the document.
    ''' </summary>
    Private CE_OurStartRem As PopupCalcEditExt
    Private CE_OurEndRem As PopupCalcEditExt
    Private CE_OurVarianceSumm As PopupCalcEditExt

    Private WithEvents BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem 'Переход к этому документу в журнале документов
    Private Tabs As DevExpress.Xpf.Core.DXTabControl
    ''' <summary>
    ''' Switches the window to a reduced layout without the accounts tab. ConstructUI reads it, so
    ''' it has to be set before the UI is built. LoadDataToControls, FillDocument, OnView and the
    ''' partner and period-end handlers check it before touching the accounts controls.
    ''' </summary>
    Public bForB2BDocLoad As Boolean = False

#Region "Screen construct"
    Protected Overrides ReadOnly Property Caption As String
        Get
            Return Core.Resources.ReconciliationStatement
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Accounting_Documents_ReconciliationStatement"
        End Get
    End Property

    ''' <summary>
    ''' Builds the controls in a fixed order: ribbon items first, then header fields, the tab
    ''' control, both grids and the footer, and finally size and saved settings.
    ''' </summary>
    Protected Overrides Sub ConstructUI()

        MyBase.ConstructUI()

        'команды
        AddItemsToRibbon()

        ' A document not yet stored in the database has no journal entry to jump to; AfterStore
        ' enables the button once the document is saved.
        If Not Doc.StoredInDb Then
            BarButtonJumpTo.IsEnabled = False
        End If

        'данные документа

        Dim DateAndNumberGroup As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")
        DC_Date = AddDateControl(DateAndNumberGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        ' Length is capped at CommonConst.gLenDocNum, the same width AfterStore passes to
        ' NextDocNum when it advances the counter.
        BE_DocNum = AddButtonEditControl(DateAndNumberGroup, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        ' The magic button raises MagicClick, handled by BE_DocNum_MagicClick, which fills in the
        ' next number from BOS.Params.
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers


        DD_Partner = AddDropDownControl(Nothing, Core.Resources.Partner, True, New Accountant.WPFClient.Directories.PartnersDataView(Accountant.WPFClient.Directories.ShowPartnersModeType.CodeCaption, True), True, HorizontalAlignment.Stretch)
        DD_CurrCode = AddDropDownControl(Nothing, Core.Resources.Curr, True, New QuataVik.Core.UI.Directories.CurrencyDataView(True, False, ""), False, HorizontalAlignment.Stretch)

        Dim PeriodGroup As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")
        DC_PeriodStart = AddDateControl(PeriodGroup, Core.Resources.DatePeriod, True, False, HorizontalAlignment.Left)
        DC_PeriodStart.Margin = New Thickness(0, 0, 10, 0)
        DC_PeriodEnd = AddDateControl(PeriodGroup, "", True, False, HorizontalAlignment.Left)

        DC_PeriodEnd.Margin = New Thickness(0, 0, 10, 0)

        ' Offers the captions of the STDCOMM code-caption list as suggestions but still accepts
        ' free text up to 255 characters.
        CB_Comment = AddComboBoxControl(Nothing, Core.Resources.Comment, 255, False, BOS.Cache.CodeCaptionCache("STDCOMM").GetList().Select(Function(row) row.Caption), HorizontalAlignment.Stretch)

        Tabs = AddTabControl(Nothing)

        ' In B2B load mode the accounts tab, the exclude check box, the accounts grid and
        ' AccountsList are not created, and the remaining tab is titled as the partner's
        ' calculations instead of ours.
        If Not bForB2BDocLoad Then
            'Сверяемые счета
            Dim AccountsTab As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.ReconciliationAccounts, "")

            ' When checked, AddRowToOurCalcsList skips postings whose debit and credit accounts
            ' are both in the reconciled list.
            CEC_Exclude = AddBooleanControl(AccountsTab, Core.Resources.Exclude, HorizontalAlignment.Left, False)
            AccountsGrid = AddGrid(AccountsTab, Core.Resources.DeedsList, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)
            AccountsGrid.IsRequired = True
            AccountsTableView = AccountsGrid.View
            AccountsGrid.ToolTip = Core.Resources.DeedsList
            ' Recomputes every row's closing remainder through RefreshAccRems.
            BE_RefreshRems = AccountsGrid.AddButton("refresh_32.png", Core.Resources.Refresh, Core.Resources.Refresh)
            BE_RefreshRems.IsTabStop = True

            AccountCol = AccountsGrid.AddDropDownColumn("Account", Core.Resources.Account, New Accountant.WPFClient.Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf), False, False)
            AccountCaptionCol = AccountsGrid.AddStringColumn("AccountCaption", Core.Resources.Name, 50, True)
            AccTypeCol = AccountsGrid.AddDropDownColumn("AccType", Core.Resources.TypeWord, New Accountant.WPFClient.DirectoriesInner.ReconciliationAccTypesDataView, False, False)
            AccTypeCol.Width = 55
            ' Remainders are read-only because RefreshAccRems and the cell handler compute them;
            ' each row carries only one of DBRem or CRRem, and the other is zero.
            DBRemCol = AccountsGrid.AddNumberColumn("DBRem", Core.Resources.DBRem, 16, 2, False, True, True, False)
            DBRemCol.ReadOnly = True
            CRRemCol = AccountsGrid.AddNumberColumn("CRRem", Core.Resources.CRRem, 16, 2, False, True, True, False)
            CRRemCol.ReadOnly = True

            AccountsList = New BindingList(Of Reconciliation.ReconcilationAccountSpecificationRow)
        End If

        'наши расчеты
        Dim OurLinesFolder As LayoutGroup = AddTabedGroup(Tabs, If(bForB2BDocLoad, Core.Resources.PartnerCalculations, Core.Resources.OurCalculations), "")
        OurCalcsGrid = AddGrid(OurLinesFolder, Core.Resources.DeedsList, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)
        ' Fills the posting grid from the ledger through BE_LoadOurRows_Click.
        BE_LoadOurRows = OurCalcsGrid.AddButton("", Core.Resources.ButtonLoad, Core.Resources.ButtonLoad)
        BE_LoadOurRows.IsTabStop = True
        OurCalcsTableView = OurCalcsGrid.View
        OurCalcsGrid.ToolTip = Core.Resources.DeedsList
        OurDateCol = OurCalcsGrid.AddDateColumn("Date", Core.Resources.DateShort, False)
        OurDateCol.ReadOnly = True
        OurBaseDocDescrCol = OurCalcsGrid.AddStringColumn("BaseDocDescr", Core.Resources.BaseDoc, 50, False)
        OurBaseDocDescrCol.ReadOnly = True
        OurTrasactionCommentCol = OurCalcsGrid.AddStringColumn("TransactionComment", Core.Resources.Comment, 50, False)
        OurDBSummCol = OurCalcsGrid.AddNumberColumn("DBSumm", Core.Resources.Debit, 16, 2, False, True, True, False)
        OurDBSummCol.ReadOnly = True
        OurCRSummCol = OurCalcsGrid.AddNumberColumn("CRSumm", Core.Resources.Credit, 16, 2, False, True, True, False)
        OurCRSummCol.ReadOnly = True
        OurCalcsList = New BindingList(Of Reconciliation.ReconcilationSpecificationRow)
        ' Posting rows come only from loading ledger entries, so adding, deleting and duplicating
        ' by hand are switched off here, even in edit mode.
        OurCalcsGrid.AllowAdd = False
        OurCalcsGrid.AllowDelete = False
        OurCalcsGrid.AllowDublicate = False

        Dim OurLineFooter As LayoutGroup = AddLayoutGroup(OurLinesFolder, LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")
        CE_OurStartRem = AddNumericControl(OurLineFooter, Core.Resources.InitRem, False, 16, 2, True, True, HorizontalAlignment.Right)
        CE_OurStartRem.IsReadOnly = True
        CE_OurEndRem = AddNumericControl(OurLineFooter, Core.Resources.EndRem, False, 16, 2, True, True, HorizontalAlignment.Right)
        CE_OurEndRem.IsReadOnly = True
        CE_OurVarianceSumm = AddNumericControl(OurLineFooter, Core.Resources.VarianceQty, False, 16, 2, True, True, HorizontalAlignment.Right)
        CE_OurVarianceSumm.IsReadOnly = True

        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)

        ' RegistryKey is set before RestoreSettings so the window settings are read under the
        ' reconciliation document type's key.
        RegistryKey = DocumentType.ReconciliationDoc.ToString

        RestoreSettings(1090, 500)
    End Sub

    ''' <summary>
    ''' Prepares a blank document. It loads the empty fields into the controls and seeds the
    ''' accounts grid with default accounts from BOS.Params when the grid is empty. It then sets the
    ''' period, the next number and today's date.
    ''' </summary>
    Protected Overrides Sub OnNew()

        MyBase.OnNew()
        LoadDataToControls()

        ' Each block below repeats one pattern. It builds a row with an account type and a
        ' parameter account, stores the code in mAccount for FindAccInList, and adds the row only
        ' if that code is not already listed. Two parameters holding the same account therefore
        ' give a single row. Type 1 is used for three accounts, type 2 for two, type 3 for two and
        ' type 4 for one.
        If AccountsList.Count = 0 Then
            Dim ReconcilationRow As Reconciliation.ReconcilationAccountSpecificationRow

            Dim AccountRow As AccountsCacheRow

            ReconcilationRow = New Reconciliation.ReconcilationAccountSpecificationRow(Doc)

            ReconcilationRow.AccType = 1
            ReconcilationRow.Account = BOS.Params.CreditForMTAcc
            ' FindAccInList reads this field, so it must be set before every FindIndex call below.
            mAccount = ReconcilationRow.Account

            If AccountsList.ToList().FindIndex(AddressOf FindAccInList) < 0 Then
                ' A code missing from the accounts cache still gets a row, with an empty caption.
                AccountRow = BOS.Cache.Accounts().GetAccountByCode(ReconcilationRow.Account, True)

                If AccountRow IsNot Nothing Then
                    ReconcilationRow.AccountCaption = AccountRow.Caption
                Else
                    ReconcilationRow.AccountCaption = ""
                End If
                AccountsList.Add(ReconcilationRow)
            End If

            ReconcilationRow = New Reconciliation.ReconcilationAccountSpecificationRow(Doc)

            ReconcilationRow.AccType = 1
            ReconcilationRow.Account = BOS.Params.CreditForServAcc
            mAccount = ReconcilationRow.Account
            If AccountsList.ToList().FindIndex(AddressOf FindAccInList) < 0 Then
                AccountRow = BOS.Cache.Accounts().GetAccountByCode(ReconcilationRow.Account, True)

                If AccountRow IsNot Nothing Then
                    ReconcilationRow.AccountCaption = AccountRow.Caption
                Else
                    ReconcilationRow.AccountCaption = ""
                End If
                AccountsList.Add(ReconcilationRow)
            End If

            ReconcilationRow = New Reconciliation.ReconcilationAccountSpecificationRow(Doc)

            ReconcilationRow.AccType = 1
            ReconcilationRow.Account = BOS.Params.FAPartnerAccPur
            mAccount = ReconcilationRow.Account
            If AccountsList.ToList().FindIndex(AddressOf FindAccInList) < 0 Then
                AccountRow = BOS.Cache.Accounts().GetAccountByCode(ReconcilationRow.Account, True)

                If AccountRow IsNot Nothing Then
                    ReconcilationRow.AccountCaption = AccountRow.Caption
                Else
                    ReconcilationRow.AccountCaption = ""
                End If
                AccountsList.Add(ReconcilationRow)
            End If

            ReconcilationRow = New Reconciliation.ReconcilationAccountSpecificationRow(Doc)

            ReconcilationRow.AccType = 2
            ReconcilationRow.Account = BOS.Params.DepositMTAcc
            mAccount = ReconcilationRow.Account
            If AccountsList.ToList().FindIndex(AddressOf FindAccInList) < 0 Then
                AccountRow = BOS.Cache.Accounts().GetAccountByCode(ReconcilationRow.Account, True)

                If AccountRow IsNot Nothing Then
                    ReconcilationRow.AccountCaption = AccountRow.Caption
                Else
                    ReconcilationRow.AccountCaption = ""
                End If
                AccountsList.Add(ReconcilationRow)
            End If

            ReconcilationRow = New Reconciliation.ReconcilationAccountSpecificationRow(Doc)

            ReconcilationRow.AccType = 2
            ReconcilationRow.Account = BOS.Params.DepositServAcc
            mAccount = ReconcilationRow.Account
            If AccountsList.ToList().FindIndex(AddressOf FindAccInList) < 0 Then
                AccountRow = BOS.Cache.Accounts().GetAccountByCode(ReconcilationRow.Account, True)

                If AccountRow IsNot Nothing Then
                    ReconcilationRow.AccountCaption = AccountRow.Caption
                Else
                    ReconcilationRow.AccountCaption = ""
                End If
                AccountsList.Add(ReconcilationRow)
            End If

            ReconcilationRow = New Reconciliation.ReconcilationAccountSpecificationRow(Doc)

            ReconcilationRow.AccType = 3
            ReconcilationRow.Account = BOS.Params.SaleDbAccount
            mAccount = ReconcilationRow.Account
            If AccountsList.ToList().FindIndex(AddressOf FindAccInList) < 0 Then
                AccountRow = BOS.Cache.Accounts().GetAccountByCode(ReconcilationRow.Account, True)

                If AccountRow IsNot Nothing Then
                    ReconcilationRow.AccountCaption = AccountRow.Caption
                Else
                    ReconcilationRow.AccountCaption = ""
                End If
                AccountsList.Add(ReconcilationRow)
            End If

            ReconcilationRow = New Reconciliation.ReconcilationAccountSpecificationRow(Doc)

            ReconcilationRow.AccType = 3
            ReconcilationRow.Account = BOS.Params.RetailSaleDbAcc
            mAccount = ReconcilationRow.Account
            If AccountsList.ToList().FindIndex(AddressOf FindAccInList) < 0 Then
                AccountRow = BOS.Cache.Accounts().GetAccountByCode(ReconcilationRow.Account, True)

                If AccountRow IsNot Nothing Then
                    ReconcilationRow.AccountCaption = AccountRow.Caption
                Else
                    ReconcilationRow.AccountCaption = ""
                End If
                AccountsList.Add(ReconcilationRow)
            End If

            ReconcilationRow = New Reconciliation.ReconcilationAccountSpecificationRow(Doc)

            ReconcilationRow.AccType = 4
            ReconcilationRow.Account = BOS.Params.GetDepositAcc
            mAccount = ReconcilationRow.Account
            If AccountsList.ToList().FindIndex(AddressOf FindAccInList) < 0 Then
                AccountRow = BOS.Cache.Accounts().GetAccountByCode(ReconcilationRow.Account, True)

                If AccountRow IsNot Nothing Then
                    ReconcilationRow.AccountCaption = AccountRow.Caption
                Else
                    ReconcilationRow.AccountCaption = ""
                End If
                AccountsList.Add(ReconcilationRow)
            End If

            ' Binding after the loop makes the grid show the seeded rows; LoadDataToControls had
            ' already bound the same list while it was still empty.
            AccountsGrid.ItemsSource = AccountsList

        End If

        ' The period defaults to the environment's working range. Setting it here does not call
        ' RefreshAccRems, because the period-end handler is only attached further down.
        DC_PeriodStart.EditValue = Settings.HostingEnvironment.DateBegin
        DC_PeriodEnd.EditValue = Settings.HostingEnvironment.DateEnd

        SetNextDocumentNumber()
        DC_Date.EditValue = Settings.HostingEnvironment().CurrentDate

        ' The handler is attached here, not with Handles, so it is wired only when OnNew runs;
        ' edit and view windows do not refresh remainders when the period end changes.
        AddHandler DC_PeriodEnd.EditValueChanged, AddressOf DC_PeriodEnd_EditValueChanged

    End Sub

    ''' <summary>
    ''' Starts a fresh document after a save. It replaces Doc, lets the base class reset, takes the
    ''' next number, and clears the posting rows, footer totals and partner. AccountsList is not
    ''' cleared, so the reconciled accounts carry over and FillDocument copies them into the new
    ''' document.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()

        Doc = New Reconciliation(BOS)

        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        OurCalcsList.Clear()
        CE_OurStartRem.EditValue = 0D
        CE_OurEndRem.EditValue = 0D
        CE_OurVarianceSumm.EditValue = 0D
        DD_Partner.Code = String.Empty
        BarButtonJumpTo.IsEnabled = False
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()

        DD_CurrCode.Code = BOS.NCC

        LoadDataToControls()
        WriteDocItemInHistory(Doc)
    End Sub

    ''' <summary>
    ''' Loads the document and then locks every header field, both grids and the footer totals; the
    ''' accounts controls are touched only when the accounts tab exists.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()

        LoadDataToControls()

        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DD_Partner.IsReadOnly = True
        DD_CurrCode.IsReadOnly = True
        DC_PeriodStart.IsReadOnly = True
        DC_PeriodEnd.IsReadOnly = True
        CB_Comment.IsReadOnly = True
        If Not bForB2BDocLoad Then
            CEC_Exclude.IsReadOnly = True
            AccountsGrid.IsReadOnly = True
            AccountsGrid.AllowAdd = False
            AccountsGrid.AllowDelete = False
            AccountsGrid.AllowDublicate = False
        End If

        OurCalcsGrid.IsReadOnly = True
        OurCalcsGrid.AllowAdd = False
        OurCalcsGrid.AllowDelete = False
        OurCalcsGrid.AllowDublicate = False

        CE_OurStartRem.IsReadOnly = True
        CE_OurEndRem.IsReadOnly = True
        CE_OurVarianceSumm.IsReadOnly = True

    End Sub

    ''' <summary>
    ''' Copies the document into the controls. The lists are cleared and refilled, not replaced, so
    ''' the grids stay bound to the same BindingList objects that the handlers and FillDocument use.
    ''' </summary>
    Private Sub LoadDataToControls()

        With Doc

            BE_DocNum.Text = .DocNum
            DC_Date.EditValue = .DocDate

            DD_CurrCode.Code = .CurrCode

            DC_PeriodStart.EditValue = .PeriodStart
            DC_PeriodEnd.EditValue = .PeriodEnd

            DD_Partner.Code = .PartnerCode
            CB_Comment.Text = .Comment

            If Not bForB2BDocLoad Then
                CEC_Exclude.IsChecked = .Exclude
                AccountsList.Clear()
                For Each row In .ReconcilationAccountsList
                    AccountsList.Add(row)
                Next
                AccountsGrid.ItemsSource = AccountsList
            End If

            OurCalcsList.Clear()
            For Each row As Reconciliation.ReconcilationSpecificationRow In .OurCalcsList
                OurCalcsList.Add(row)
            Next
            OurCalcsGrid.ItemsSource = OurCalcsList
            CE_OurStartRem.Value = .OurStartRem
            CE_OurEndRem.Value = .OurEndRem
            CE_OurVarianceSumm.Value = .OurVarianceSumm

        End With

    End Sub

#End Region

#Region "Control Events"

    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged

    End Sub

    ''' <summary>
    ''' Selecting the text after filling in the number lets the user type over it at once.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick

        SetNextDocumentNumber()

        BE_DocNum.SelectAll()

    End Sub

    ''' <summary>
    ''' Only reads the stored next number. The counter in BOS.Params is advanced in AfterStore, so
    ''' an unsaved document leaves it unchanged.
    ''' </summary>
    Private Sub SetNextDocumentNumber()

        BE_DocNum.EditValue = BOS.Params.ReconcilationStatementNumber

    End Sub

    ''' <summary>
    ''' A valid partner choice recomputes the accounts' closing remainders, which depend on the
    ''' partner; a blank code, failed validation or B2B mode skips the refresh.
    ''' </summary>
    Private Sub DD_Buyer_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Partner.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_Partner.Code) AndAlso DD_Partner.DoValidate AndAlso Not bForB2BDocLoad Then
            RefreshAccRems()
        End If
    End Sub

    'Наши расчеты
    Private Sub OurCalcsGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles OurCalcsGrid.AddingRow
        ' A new posting row takes its date from the document date, so the date must validate
        ' first. The exception is raised before any row is added.
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        ' Type 1 and the document date are the only values set on a hand-added row; e.rowNumber
        ' reports its index at the end of OurCalcsList.
        Dim RC As New Reconciliation.ReconcilationSpecificationRow(Doc) With {.Type = 1, .Date = DC_Date.EditValue}

        OurCalcsList.Add(RC)
        e.rowNumber = OurCalcsList.Count - 1
    End Sub
    ''' <summary>
    ''' Fills a new row for the same document from the row at e.rowHandle through Clone and appends
    ''' it. e.newRowNumber is its index at the end of OurCalcsList, and a handle with no row adds
    ''' nothing.
    ''' </summary>
    Private Sub OurCalcsGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles OurCalcsGrid.DublicatingRow
        Dim RC As Reconciliation.ReconcilationSpecificationRow

        RC = OurCalcsGrid.Grid.GetRow(e.rowHandle)

        If RC IsNot Nothing Then

            Dim newRC As New Reconciliation.ReconcilationSpecificationRow(Doc)

            RC.Clone(newRC)
            OurCalcsList.Add(newRC)
            e.newRowNumber = OurCalcsList.Count - 1
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the posting grid from the ledger for the chosen partner, currency and period. It
    ''' also computes the opening and closing remainders shown in the footer.
    ''' </summary>
    Private Sub BE_LoadOurRows_Click(sender As Object, e As RoutedEventArgs) Handles BE_LoadOurRows.Click
        Dim TransactionsList As New List(Of BusinessObjects.Reports.TransactionsJournalShortRow)
        Dim ParntCode_ As Integer
        Dim ReconcileRem As Decimal = 0, ReconcileDTurn As Decimal = 0, ReconcileCTurn As Decimal = 0, TurnSumm As Decimal = 0, AccList As String = "", RowTurnSumm As Decimal
        Dim AccList_ As List(Of String)

        Try

            ' Checks run in a fixed order: period start, period end, currency, partner, then the
            ' accounts list. The first failure moves focus to its field and throws, and the Catch
            ' reports it before any rows change.
            If Not DC_PeriodStart.DoValidate Then
                SetFocus(DC_PeriodStart, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If

            If Not DC_PeriodEnd.DoValidate Then
                SetFocus(DC_PeriodEnd, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If

            If String.IsNullOrWhiteSpace(DD_CurrCode.Code) Then
                SetFocus(DD_CurrCode, True)
                Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Curr))
            End If
            If Not String.IsNullOrWhiteSpace(DD_Partner.Code) Then
                ParntCode_ = (New Partner(BOS, DD_Partner.Code, True).PartID)
            Else
                SetFocus(DD_Partner, True)
                Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Partner))
            End If
            If AccountsList.Count = 0 Then Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, Core.Resources.ReconciliationAccounts))

            ' Existing rows are replaced only after confirmation. The dialog defaults to No, and
            ' No leaves the grid and totals as they were.
            If OurCalcsList.Count > 0 Then
                If MessageBox.Show(Core.Resources.RefreshCalcGrid, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return
                OurCalcsList.Clear()
            End If
            AccList = ""
            AccList_ = New List(Of String)
            ' Each account's remainder is taken at the day before PeriodStart, which gives the
            ' opening balance of the period; only the debit output ReconcileDTurn is summed. For
            ' example, two accounts returning 100 and -40 give ReconcileRem 60.
            For iRow = 0 To AccountsList.Count - 1
                ' AccList gathers the codes, each with a leading space (for two accounts A and B
                ' it becomes " A B"); AccList_ keeps the same codes for exact membership tests.
                AccList += " " & AccountsList(iRow).Account
                AccList_.Add(AccountsList(iRow).Account)
                BOS.CS().GetRemByPartner(AccountsList(iRow).Account, ParntCode_, DD_CurrCode.Code, DC_PeriodStart.EditValue.Value.AddDays(-1), ReconcileDTurn, ReconcileCTurn)
                ReconcileRem += ReconcileDTurn
            Next

            If Not String.IsNullOrWhiteSpace(AccList) Then
                ' Mid from position 2 drops the leading space, giving the space-separated list
                ' that GetEntriesList receives, for example "A B".
                AccList = Mid(AccList, 2)
                TransactionsList = BOS.CS().GetEntriesList(DC_PeriodStart.EditValue, DC_PeriodEnd.EditValue, AccList, ParntCode_, DD_CurrCode.Code)
                ' AddRowToOurCalcsList sets RowTurnSumm only when it adds a row, and TurnSumm
                ' grows only then, so skipped postings add nothing.
                RowTurnSumm = 0
                For Each iTransaction As BusinessObjects.Reports.TransactionsJournalShortRow In TransactionsList
                    If AddRowToOurCalcsList(iTransaction, AccList_, RowTurnSumm) Then
                        TurnSumm += RowTurnSumm
                    End If
                Next
            End If

            ' The closing remainder is the opening remainder plus the net turnover. With
            ' ReconcileRem 60 and row turnovers of +30 and -10, TurnSumm is 20 and the closing
            ' remainder is 80.
            CE_OurStartRem.Value = ReconcileRem
            CE_OurEndRem.Value = ReconcileRem + TurnSumm

        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try

    End Sub

#End Region

#Region "Accounts Events"
    ''' <summary>
    ''' A new account row starts empty, and date and currency must be valid first; the account code,
    ''' caption and remainders are filled later in AccountsTableView_CellValueChanged.
    ''' </summary>
    Private Sub AccountsGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles AccountsGrid.AddingRow
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If
        If Not DD_CurrCode.DoValidate Then
            SetFocus(DD_CurrCode, True)
            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Curr))
        End If

        Dim RC As New Reconciliation.ReconcilationAccountSpecificationRow(Doc)
        AccountsList.Add(RC)
        e.rowNumber = AccountsList.Count - 1
    End Sub
    ''' <summary>
    ''' Same duplicate pattern as the posting grid, applied to account rows and AccountsList.
    ''' </summary>
    Private Sub AccountsGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles AccountsGrid.DublicatingRow
        Dim RC As Reconciliation.ReconcilationAccountSpecificationRow

        RC = AccountsGrid.Grid.GetRow(e.rowHandle)

        If RC IsNot Nothing Then

            Dim newRC As New Reconciliation.ReconcilationAccountSpecificationRow(Doc)

            RC.Clone(newRC)
            AccountsList.Add(newRC)
            e.newRowNumber = AccountsList.Count - 1
        End If

    End Sub
#End Region

#Region "Daily Functions"
    ''' <summary>
    ''' Turns one ledger posting into a posting row and returns True when the row is added.
    ''' RowTurnSumm receives the row's signed turnover, debit minus credit, for the caller's total.
    ''' </summary>
    Private Function AddRowToOurCalcsList(transactionRow As BusinessObjects.Reports.TransactionsJournalShortRow, accList As List(Of String), ByRef RowTurnSumm As Decimal) As Boolean
        AddRowToOurCalcsList = True
        ' With Exclude checked, a posting between two reconciled accounts is skipped, and
        ' RowTurnSumm is then left unchanged.
        If CEC_Exclude.IsChecked Then
            If accList.Contains(transactionRow.AccountCodeDb) AndAlso accList.Contains(transactionRow.AccountCodeCr) Then AddRowToOurCalcsList = False
        End If
        If AddRowToOurCalcsList Then
            Dim RC As New Reconciliation.ReconcilationSpecificationRow(Doc) With {.Type = 1, .Date = transactionRow.Date, .BaseDocISN = transactionRow.Base, .TransactionComment = transactionRow.Comment, .BaseDocDescr = BOS.CS().GetDocumentDescription(transactionRow.Base, DocumentDescriptionMode.TypeNum)}

            With RC
                ' The two If blocks set the sums first from the debit account and then from the
                ' credit account. For an amount of 50: debit in the list and credit outside gives
                ' DBSumm 50, CRSumm 0, turnover +50. Debit outside and credit in the list gives
                ' DBSumm 0, CRSumm 50, turnover -50. Both in the list, or neither, ends with both
                ' sums at 50 and turnover 0.
                If accList.Contains(transactionRow.AccountCodeDb) Then
                    .DBSumm = transactionRow.CurrSumm
                    .CRSumm = 0
                Else
                    .DBSumm = 0
                    .CRSumm = transactionRow.CurrSumm
                End If
                If Not accList.Contains(transactionRow.AccountCodeCr) Then
                    .DBSumm = transactionRow.CurrSumm
                Else
                    .CRSumm = transactionRow.CurrSumm
                End If
                RowTurnSumm = .DBSumm - .CRSumm
            End With

            OurCalcsList.Add(RC)

            ' After each addition the grid row at the new list index is refreshed and the grid
            ' buttons are reconfigured.
            Dim newRowHandle = OurCalcsGrid.Grid.GetRowHandleByListIndex(OurCalcsList.Count - 1)
            OurCalcsGrid.Grid.RefreshRow(newRowHandle)
            OurCalcsGrid.ConfigureButtons()

        End If
    End Function
#End Region

#Region "Ribbon Items"

    ''' <summary>
    ''' BarButtonJumpTo is created before the permission check. ConstructUI, OnNewAfterSave and
    ''' AfterStore can therefore set IsEnabled on it even when the user may not open the documents
    ''' journal and the button is never shown.
    ''' </summary>
    Private Sub AddItemsToRibbon()

        BarButtonJumpTo = New DevExpress.Xpf.Bars.BarButtonItem

        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then

            AddRibbonPageGroupActions()

            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With

            ' The same button gets two links, one in the actions group and one in the ribbon
            ' toolbar.
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)

        End If

    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Passes the document's date as both ends of the journal range, along with its ISN.
        JumpToDocInJournal(Doc.ISN, DocumentType.ReconciliationDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

#Region "Save_Delete"

    ''' <summary>
    ''' Copies the controls into Doc before it is stored. Empty date editors store Nothing. The
    ''' document's lists are cleared and refilled from the window lists, so rows removed from a grid
    ''' are removed from the document too. The accounts list and the Exclude flag are written only
    ''' when the accounts tab exists.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As StoreRequest)
        With Doc

            .DocNum = BE_DocNum.Text

            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue
            Else
                .DocDate = Nothing
            End If

            .PartnerCode = DD_Partner.Code

            .CurrCode = DD_CurrCode.Code

            If DC_PeriodStart.EditValue IsNot Nothing Then
                .PeriodStart = DC_PeriodStart.EditValue
            Else
                .PeriodStart = Nothing
            End If

            If DC_PeriodEnd.EditValue IsNot Nothing Then
                .PeriodEnd = DC_PeriodEnd.EditValue
            Else
                .PeriodEnd = Nothing
            End If

            .Comment = CB_Comment.Text

            .OurCalcsList.Clear()

            For Each Row As Reconciliation.ReconcilationSpecificationRow In OurCalcsList
                .OurCalcsList.Add(Row)
            Next

            If Not bForB2BDocLoad Then
                .Exclude = CEC_Exclude.IsChecked
                .ReconcilationAccountsList.Clear()
                For Each Row In AccountsList
                    .ReconcilationAccountsList.Add(Row)
                Next
            End If

            .OurStartRem = CE_OurStartRem.Value
            .OurEndRem = CE_OurEndRem.Value
            .OurVarianceSumm = CE_OurVarianceSumm.Value
        End With
    End Sub

    ''' <summary>
    ''' Runs after a store. The shared counter advances only if the saved number, trimmed, equals
    ''' the one in BOS.Params. If the counter holds "15" and the user saved "15 ", the two match and
    ''' the counter moves on; a saved "20" leaves it at "15".
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)

        With Doc

            If BOS.Params.ReconcilationStatementNumber.Trim = .DocNum.Trim Then BOS.Params.ReconcilationStatementNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)

            WriteDocItemInHistory(Doc)

            'Обновляем журнал документов
            Dim dv As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            ' When the documents journal panel is open, it is asked to update this document's
            ' entry by ISN.
            If dv IsNot Nothing Then dv.Update(.ISN, True)

        End With

        ' The document now exists in the database, so the jump button becomes usable.
        BarButtonJumpTo.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Performs the same journal update as AfterStore for the current Doc.ISN, and does nothing
    ''' when the panel is not open.
    ''' </summary>
    Private Sub UpdateDataViewPanel()
        'Обновляем журнал документов
        Dim dv As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
        If dv IsNot Nothing Then dv.Update(Doc.ISN, True)
    End Sub

#End Region

    ''' <summary>
    ''' Maps the names Date, Partner and OurCalcsList to their controls; any other name returns
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "Partner"
                Return DD_Partner
            Case "OurCalcsList"
                Return OurCalcsGrid
            Case Else
                Return Nothing
        End Select
    End Function

    Protected Overrides Sub onPrintPreview(ByVal template As QuataVik.Core.Directories.PrintTemplate, ByVal mode As PrintMode)
        ' For a document not stored in the database, or one marked draft or deleted, PartnerID on
        ' Doc is set to -1 before the preview is built.
        If Not Doc.StoredInDb OrElse Doc.IsDraftOrDeleted Then
            Doc.PartnerID = -1
        End If


        PrintPreview(Doc, template, mode)
    End Sub

    ''' <summary>
    ''' Printing is allowed in every mode, and AllowPrintOnNew below allows it for a new unsaved
    ''' document as well.
    ''' </summary>
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As System.Collections.Generic.List(Of QuataVik.Core.Directories.PrintTemplate)
        ' Templates come from the "D" template cache, filtered by the reconciliation document
        ' type.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.ReconciliationDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.ReconciliationDoc, "")
    End Function

    ''' <summary>
    ''' Reacts to edits in the accounts grid. The partner check runs before the column check, so
    ''' editing any column while no partner is chosen throws. The Catch then clears the row's
    ''' account, caption and both remainders before reporting the error.
    ''' </summary>
    Private Sub AccountsTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles AccountsTableView.CellValueChanged
        Dim AccountNumber As String, RowA As Reconciliation.ReconcilationAccountSpecificationRow, ParntCode_ As Integer, AccountRow As AccountsCacheRow, RemDeb As Decimal, RemCre As Decimal

        RowA = CType(AccountsGrid.Grid.GetRow(e.RowHandle), Reconciliation.ReconcilationAccountSpecificationRow)
        If RowA IsNot Nothing Then
            Try
                If Not String.IsNullOrWhiteSpace(DD_Partner.Code) Then
                    ParntCode_ = New Partner(BOS, DD_Partner.Code, True).PartID
                Else
                    SetFocus(DD_Partner, True)
                    Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Partner))
                End If
                If e.Column Is AccountCol Then
                    ' Clearing the account cell also clears the caption and both remainders.
                    If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                        RowA.Account = ""
                        RowA.AccountCaption = ""
                        RowA.DBRem = 0
                        RowA.CRRem = 0
                    Else
                        ' Retyping the same code, ignoring surrounding spaces, changes nothing.
                        If e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                            AccountNumber = e.Value.ToString
                            ' A duplicate code is kept only with the user's consent. The first
                            ' other row with the same code triggers a question that defaults to
                            ' Yes. No blanks this row and refreshes the grid; Yes continues with
                            ' the lookup.
                            For Each RowB In AccountsList
                                If RowA IsNot RowB Then
                                    If AccountNumber = RowB.Account Then
                                        If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, AccountNumber), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                            RowA.Account = ""
                                            RowA.AccountCaption = ""
                                            RowA.DBRem = 0
                                            RowA.CRRem = 0
                                            AccountsGrid.Grid.RefreshData()
                                            Return
                                        End If
                                        Exit For
                                    End If
                                End If
                            Next
                            AccountRow = BOS.Cache.Accounts().GetAccountByCode(AccountNumber, True)
                            RowA.Account = AccountNumber
                            If AccountRow IsNot Nothing Then
                                RowA.AccountCaption = AccountRow.Caption
                            Else
                                RowA.AccountCaption = ""
                            End If
                            RemCre = 0 : RemDeb = 0
                            ' Remainders here are taken at PeriodEnd, as in RefreshAccRems, unlike
                            ' the opening balance in BE_LoadOurRows_Click.
                            BOS.CS().GetRemByPartner(AccountNumber, ParntCode_, DD_CurrCode.Code, DC_PeriodEnd.EditValue, RemDeb, RemCre)
                            ' The sign of RemDeb picks the column: 120 gives DBRem 120 and CRRem
                            ' 0, -120 gives DBRem 0 and CRRem 120, and 0 gives zero in both.
                            If RemDeb > 0 Then
                                RowA.DBRem = RemDeb
                                RowA.CRRem = 0
                            Else
                                RowA.DBRem = 0
                                RowA.CRRem = Math.Abs(RemDeb)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                RowA.Account = ""
                RowA.AccountCaption = ""
                RowA.DBRem = 0
                RowA.CRRem = 0
                Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Attached only in OnNew. Recomputes remainders when a valid, non-empty end date is entered
    ''' and the accounts tab exists.
    ''' </summary>
    Private Sub DC_PeriodEnd_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        If DC_PeriodEnd.DoValidate Then
            If DC_PeriodEnd.EditValue IsNot Nothing AndAlso Not bForB2BDocLoad Then
                RefreshAccRems()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recomputes DBRem and CRRem for every listed account at the period end, for the chosen
    ''' partner and currency. Rows whose code is not found in the accounts cache keep their previous
    ''' values. A missing partner or an invalid end date throws before any row changes, and the
    ''' Catch reports it.
    ''' </summary>
    Private Sub RefreshAccRems()
        Dim RemDeb As Decimal = 0, RemCre As Decimal = 0, ParntCode_ As Integer = 0, cacheAccount As AccountsCacheRow
        Try
            If Not String.IsNullOrWhiteSpace(DD_Partner.Code) Then
                ParntCode_ = New Partner(BOS, DD_Partner.Code, True).PartID
            Else
                SetFocus(DD_Partner, True)
                Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Partner))
            End If
            If Not DC_PeriodEnd.DoValidate Then
                SetFocus(DC_PeriodEnd, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If
            For Each RowA In AccountsList
                cacheAccount = BOS.Cache.Accounts().GetAccountByCode(RowA.Account, True)
                If cacheAccount IsNot Nothing Then
                    BOS.CS().GetRemByPartner(RowA.Account, ParntCode_, DD_CurrCode.Code, DC_PeriodEnd.EditValue, RemDeb, RemCre)
                    ' Same sign rule as the cell handler: a positive RemDeb goes to DBRem, and
                    ' otherwise its absolute value goes to CRRem.
                    If RemDeb > 0 Then
                        RowA.DBRem = RemDeb
                        RowA.CRRem = 0
                    Else
                        RowA.DBRem = 0
                        RowA.CRRem = Math.Abs(RemDeb)
                    End If
                End If
            Next
            ' The rows are changed in place, so the grid is refreshed explicitly to show the new
            ' values.
            AccountsGrid.Grid.RefreshData()
            AccountsGrid.ConfigureButtons()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BE_RefreshRems_Click(sender As Object, e As RoutedEventArgs) Handles BE_RefreshRems.Click
        RefreshAccRems()
    End Sub

    ''' <summary>
    ''' Holds the code that FindAccInList looks for. The predicate takes only the row, so the target
    ''' is passed through this field, and OnNew sets it before each FindIndex call.
    ''' </summary>
    Dim mAccount As String
    Private Function FindAccInList(xRow As Reconciliation.ReconcilationAccountSpecificationRow) As Boolean
        Return xRow.Account = mAccount
    End Function

End Class
