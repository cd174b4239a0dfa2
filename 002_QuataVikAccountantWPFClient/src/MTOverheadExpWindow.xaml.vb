' Edits an overhead-expense document, letting the user pick a base income document, spread an
' overhead sum over that document's material rows, work out VAT and review or hand-edit the
' accounting entries. Picking a base document, through the BaseISN property, rebuilds
' MTOverheadExpsList, the list shown in the grid, from the base document's rows, with their sums
' converted by the base document's exchange rate. CE_SummValueChanged then splits the overhead sum
' over the included rows, and CalcSummVAT refreshes the VAT field. FillDocument copies every
' control and the grid list back into Doc before storing. ConstructUI must run before OnNew,
' OnEdit or OnView, because those use the controls it creates. IsProcessingLoadDataToControls is
' raised during loading so that a failed exchange-rate lookup is not shown to the user.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Ribbon

''' <summary>
''' Doc, BarManager, Ribbon, StatusBarCurrentRow and the Add*Control helpers used below come from
''' the generic base window, which is typed to MTOverheadExp.
''' </summary>
Public Class MTOverheadExpWindow
    Inherits POEntriesDocumentWindow(Of MTOverheadExp)

    ''' <summary>
    ''' Fields declared WithEvents have handlers below that are bound through Handles clauses; the
    ''' fields without WithEvents are only read or set.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DDC_BaseDocument As DropDownCommentControl
    Private WithEvents DD_CurrCode As DropDownControl
    Private WithEvents DD_CurrExChngRate As ExchangeRateControl
    Private WithEvents DD_SupplierCode As DropDownControl
    Private DD_SupplierSyntAcc As DropDownControl
    Private DD_PrePaymentSyntAcc As DropDownControl
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private DD_VATSyntAcc As DropDownControl
    Private TE_InvoiceNumber As TextEditExt
    Private DC_InvoiceDate As DateEditControl
    Private CB_Comment As ComboBoxEditExt
    Private WithEvents GLE_Entries As EntriesControl
    ''' <summary>
    ''' Parameters passed to the entries control. The date, currency, rate and analytics handlers
    ''' below keep them in step with the header controls.
    ''' </summary>
    Private DocParams As PatternParams
    Private WithEvents DD_OverheadExpType As DropDownControl
    Private WithEvents DD_VATType As DropDownControl
    Private CEC_IncludeVATInCost As CheckEditExt
    Private WithEvents DD_DistrType As DropDownControl
    ''' <summary>
    ''' Has no WithEvents; its change handler is attached by AddHandler in LoadDataToControls.
    ''' </summary>
    Private DD_DistrSumBy As DropDownControl
    Private WithEvents CE_Summ As PopupCalcEditExt
    Private WithEvents CHK_AllowMTListEdit As CheckEditExt
    Private WithEvents MTOverheadExpGrid As DocumentGridControl
    Private WithEvents MTOverheadExpTableView As TableView
    ''' <summary>
    ''' Rows bound to the grid. The BaseISN setter rebuilds them, LoadDataToControls refreshes them,
    ''' and FillDocument copies them into Doc.MTList.
    ''' </summary>
    Private MTOverheadExpsList As BindingList(Of MTOverheadExp.MTOverheadExpSpecificationRow)
    ''' <summary>
    ''' The column objects are kept so that grid event handlers can compare e.Column by reference
    ''' and toggle editing or visibility.
    ''' </summary>
    Private IncludeCol As DocumentGridColumn
    Private CoeffCol As DocumentGridColumn
    Private SummaCol As DocumentGridColumn
    Private DistrSummaCol As DocumentGridColumn
    Private DD_Storage As DropDownControl
    Private CE_SummVAT As PopupCalcEditExt
    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonMTOperJournal As BarButtonItem
    Private WithEvents BarButtonCreateBasedOnDoc As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return Core.Resources.DocMTOverheadExpenses
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Warehouse_Documents_OverheadExpenses"
        End Get
    End Property

#Region " UI Construction "

    ''' <summary>
    ''' MyBase.ConstructUI runs first because the ribbon groups and the layout host that the helpers
    ''' below add to come from the base window.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        ' Construct Toolbar
        AddItemsToRibbon()
        ' A document that has not been stored has no journal entries to show or jump to;
        ' AfterStore enables both buttons once the document is saved.
        If Not Doc.StoredInDb Then
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        ' One chart-of-accounts view is shared by the supplier, prepayment and VAT account lists.
        ' BindSupplierSyntAccDataView later gives the supplier and prepayment lists a view
        ' filtered by currency and partner.
        Dim ChartOfAccountsDataView As New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True)
        ' Construct Common Fields
        Dim LayoutGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal, "")
        DC_Date = AddDateControl(LayoutGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(LayoutGroup, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        ' The base-document picker lists journal documents of the MTBASEDOCS kind that are either
        ' drafts or processed.
        Dim BaseDocsDataView As New Reports.DocumentsJournalDataView("MTBASEDOCS", "", CommonConst.TaxInvoiceTypes.ReturnBase, False)
        BaseDocsDataView.DocState = DocumentStates.DraftOrProcessedState
        DDC_BaseDocument = AddDropDownCommentControl(Nothing, Core.Resources.BaseDoc, True, BaseDocsDataView, 50, HorizontalAlignment.Stretch)
        DDC_BaseDocument.ShowClearButton = True
        DDC_BaseDocument.ShowSearchButton = True
        ' The text cannot be typed. It is filled only by the BaseMTIncomeDoc setter, which shows
        ' the description of the chosen document.
        DDC_BaseDocument.IsTextEditable = False

        ' Construct Tab Control
        Dim TabControl = AddTabControl(Nothing)

        ' Construct General Tab
        Dim GeneralTab As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(TabControl, Core.Resources.General, "Tab_General")

        ' Construct Operation Fields
        DD_CurrCode = AddDropDownControl(GeneralTab, Core.Resources.Curr, True, New Core.UI.Directories.CurrencyDataView(True, False, ""), False, HorizontalAlignment.Stretch)
        DD_CurrExChngRate = AddExchangeRateControl(GeneralTab, Core.Resources.ExchangeRate, True, HorizontalAlignment.Left)
        DD_SupplierCode = AddDropDownControl(GeneralTab, Core.Resources.Supplier, False, New Directories.PartnersDataView(Directories.ShowPartnersModeType.CodeCaption, True), True, HorizontalAlignment.Stretch)
        DD_SupplierSyntAcc = AddDropDownControl(GeneralTab, BusinessObjects.Resources.Resources.MatakararAccount, False, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
        DD_PrePaymentSyntAcc = AddDropDownControl(GeneralTab, BusinessObjects.Resources.Resources.GivedPrePayment, False, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
        DD_VATSyntAcc = AddDropDownControl(GeneralTab, BusinessObjects.Resources.Resources.VATAcc, False, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
        ' The analytic dropdowns exist only when the document uses analytics, and the second one
        ' only when there are exactly two. Every later access repeats this guard, because
        ' otherwise the fields stay Nothing.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(GeneralTab, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New Directories.AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Left)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(GeneralTab, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New Directories.AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Left)
            End If
        End If
        LayoutGroup = AddLayoutGroup(GeneralTab, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal, "")
        TE_InvoiceNumber = AddStringControl(LayoutGroup, BusinessObjects.Resources.Resources.InvoiceNumber, False, 20, HorizontalAlignment.Left)
        DC_InvoiceDate = AddDateControl(LayoutGroup, Core.Resources.DateShort, False, False, HorizontalAlignment.Left)
        ' The comment box suggests the captions cached under the STDCOMM code list, but it still
        ' accepts any text of up to 255 characters.
        Dim CommCodes = Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList()
        CB_Comment = AddComboBoxControl(GeneralTab, Core.Resources.Comment, 255, False,
                                       (From row In CommCodes
                                        Select row.Caption), HorizontalAlignment.Stretch)
        Dim MTIncomeTypesDataView = New DirectoriesInner.MTIncomeTypesDataView(ReceivedTypeCaption.OverheadExpType, False)

        ' Construct MTList Tab
        Dim SpecificationTab As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(TabControl, BusinessObjects.Resources.Resources.MTLIST, "Tab_Materials_list")
        LayoutGroup = AddLayoutGroup(SpecificationTab, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal, "")
        Dim OverheadExpGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(LayoutGroup, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Vertical, "")
        Dim OverheadDistGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(LayoutGroup, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Vertical, "")
        OverheadDistGroup.HorizontalAlignment = HorizontalAlignment.Left
        DD_OverheadExpType = AddDropDownControl(OverheadExpGroup, Core.Resources.OverheadExpType, True, MTIncomeTypesDataView, False, HorizontalAlignment.Left)
        DD_OverheadExpType.MinWidth = 300
        DD_VATType = AddDropDownControl(OverheadExpGroup, Core.Resources.AAH, True, New DirectoriesInner.VATShortTypesDataView(False), False, HorizontalAlignment.Left)
        CEC_IncludeVATInCost = AddBooleanControl(OverheadExpGroup, BusinessObjects.Resources.Resources.IncludeVATInCost, HorizontalAlignment.Left, False)
        DD_Storage = AddDropDownControl(OverheadExpGroup, Core.Resources.Storage, False, New Directories.StoragesDataView, False, HorizontalAlignment.Left)
        ' Storage is never chosen here. It is copied from the base document by the BaseISN setter
        ' or by LoadDataToControls.
        DD_Storage.IsReadOnly = True
        DD_DistrType = AddDropDownControl(OverheadDistGroup, BusinessObjects.Resources.Resources.DistributionType, True, New DirectoriesInner.MTOverheadExpDistributionTypesDataView, False, HorizontalAlignment.Left)
        DD_DistrSumBy = AddDropDownControl(OverheadDistGroup, Core.Resources.DistributionBase, True, New DirectoriesInner.MTRvlDistributionBasesDataView(True), False, HorizontalAlignment.Left)
        CE_Summ = AddNumericControl(OverheadDistGroup, Core.Resources.Summa, True, 16, 2, False, True, HorizontalAlignment.Left)

        CHK_AllowMTListEdit = AddBooleanControl(SpecificationTab, Core.Resources.AllowListEdit, HorizontalAlignment.Left, False)
        MTOverheadExpGrid = AddGrid(SpecificationTab, BusinessObjects.Resources.Resources.MTLIST, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
        ' Rows cannot be added, deleted or duplicated, because every row comes from the base
        ' document. Only the Include and distributed-sum cells can ever become editable.
        With MTOverheadExpGrid
            MTOverheadExpTableView = .View
            .IsRequired = True
            .AllowAdd = False
            .AllowDelete = False
            .AllowDublicate = False
            .ShowButtons = False
            IncludeCol = .AddBooleanColumn("Include", "")
            IncludeCol.Width = 20
            IncludeCol.AllowEditing = DefaultBoolean.False
            IncludeCol.AllowSorting = DefaultBoolean.True
            Dim MTCodeCol As DocumentGridColumn = .AddDropDownColumn("MTCode", Core.Resources.Code, New Directories.MaterialsDataView(False, True, True), True, False)
            MTCodeCol.Width = 125
            MTCodeCol.AllowEditing = DefaultBoolean.False
            Dim MTNameCol As DocumentGridColumn = .AddStringColumn("MTName", Core.Resources.Name, 200, True)
            MTNameCol.AllowEditing = DefaultBoolean.False
            MTNameCol.Width = 225
            .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True).AllowEditing = DefaultBoolean.False
            .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, False, True, False).AllowEditing = DefaultBoolean.False
            ' The coefficient column stays hidden until the distribution base "3" is chosen, the
            ' only base that weighs rows by Quantity × Coeff.
            CoeffCol = .AddNumberColumn("Coeff", Core.Resources.OverHeadExpCoeff, 8, 4, False, False, True, False)
            CoeffCol.AllowEditing = DefaultBoolean.False
            CoeffCol.Visible = False
            CoeffCol.ShowInColumnChooser = False
            SummaCol = .AddNumberColumn("Summa", BusinessObjects.Resources.Resources.MTIncomeSumm, 16, 2, False, True, True, False)
            SummaCol.AllowEditing = DefaultBoolean.False
            DistrSummaCol = .AddNumberColumn("DistributedSumma", BusinessObjects.Resources.Resources.DistributedSumm, 16, 2, False, True, True, False)
            DistrSummaCol.AllowEditing = DefaultBoolean.False
            ' The account column uses its own view. It hides partner-identified accounts unless
            ' the ShowPartIdentAccounts parameter is set.
            ChartOfAccountsDataView = New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, If(Main.BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True)
            .AddDropDownColumn("SyntAcc", Core.Resources.Account, ChartOfAccountsDataView, False, False).AllowEditing = DefaultBoolean.False
            MTOverheadExpsList = New BindingList(Of MTOverheadExp.MTOverheadExpSpecificationRow)
        End With
        CE_SummVAT = AddNumericControl(SpecificationTab, Core.Resources.SummaVAT, False, 16, 2, False, True, HorizontalAlignment.Right)

        ' Setting the default VAT type here already fires DD_VATType_EditValueChanged. That
        ' unlocks the VAT sum and the include-in-cost box before any document is loaded.
        DD_VATType.Code = "1"

        ' Construct Transactions Tab
        Dim EntriesTab As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(TabControl, BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        GLE_Entries = AddEntriesControl(EntriesTab, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)
        'Tune DocParams
        DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate, Main.BOS.NCC)
        GLE_Entries.DocParams = DocParams

        MinWidth = SizeCalculator.Width(720)
        MinHeight = SizeCalculator.Height(250)
        ' RegistryKey must be set before RestoreSettings so that the saved window layout is looked
        ' up under this document type.
        RegistryKey = DocumentType.MTOverheadExpDoc.ToString
        RestoreSettings(1110, 440)
    End Sub

#End Region

#Region " Fill Controls "

    ''' <summary>
    ''' Sets up a fresh document: empty entries, control values loaded from the new Doc, today's
    ''' date and the next number from the parameters.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        ' Clear the Entries Screen
        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)

        LoadDataToControls()
        DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
        SetNextDocumentNumber()

        ' An empty row list means no base document has been applied yet. Only then are the default
        ' VAT account, invoice date and supplier and prepayment accounts filled, so that values
        ' brought in from a base document are not overwritten.
        If MTOverheadExpsList.Count = 0 Then
            DD_VATSyntAcc.Code = Main.BOS.Params.DbVATAccount
            DC_InvoiceDate.EditValue = Settings.HostingEnvironment.CurrentDate

            ' Default Accounts (если еще ничего внесено в документ)
            Dim s As String = Main.BOS.Params.CreditForServAcc
            If Not String.IsNullOrWhiteSpace(s) Then
                DD_SupplierSyntAcc.Code = s
            End If
            s = Main.BOS.Params.DepositServAcc
            If Not String.IsNullOrWhiteSpace(s) Then
                DD_PrePaymentSyntAcc.Code = s
            End If
        End If

        ' Re-reads the exchange rate for today. The flag keeps a failed rate lookup silent while
        ' the new form is still being set up.
        If Doc.DocDate = Settings.HostingEnvironment.CurrentDate Then
            IsProcessingLoadDataToControls = True
            DD_CurrCodeValueChanged()
            IsProcessingLoadDataToControls = False
        End If
    End Sub

    ''' <summary>
    ''' Runs after a save when the user asks for a new document. A new MTOverheadExp is created
    ''' before MyBase.OnNewAfterSave so that the base logic works on the new object.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New MTOverheadExp(Main.BOS)
        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()
        DDC_BaseDocument.Text = ""
        ' The BaseISN setter only clears the list when the value changes or the document is a
        ' draft, so the list is also cleared directly on the next line.
        BaseISN = Guid.Empty
        MTOverheadExpsList.Clear()
        CE_Summ.EditValue = 0D
        CE_SummVAT.EditValue = 0D
        SetReadOnlyOnEditOnNewAfterSave(False)
        ' The rate can be edited only for a currency other than the Main.BOS.NCC code, which
        ' matches the rule in DD_CurrCode_EditValueChanged.
        DD_CurrExChngRate.IsReadOnly = (DD_CurrCode.Code = Main.BOS.NCC())

        ' Clear the Entries Screen
        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)
        GLE_Entries.cmbPatterns.Code = ""

        BarButtonMTOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        ' LoadDataToControls replaces this currency with the document's own a moment later, so the
        ' currency handler runs once for each value.
        DD_CurrCode.Code = Main.BOS.NCC()

        LoadDataToControls()
        ' A stored document that is neither draft nor deleted opens with its key fields locked.
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub

    ''' <summary>
    ''' Read-only view: every editor is loaded and then locked, including the analytic dropdowns
    ''' when they exist.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DDC_BaseDocument.IsReadOnly = True
        DD_CurrCode.IsReadOnly = True
        DD_CurrExChngRate.IsReadOnly = True
        DD_SupplierCode.IsReadOnly = True
        DD_SupplierSyntAcc.IsReadOnly = True
        DD_PrePaymentSyntAcc.IsReadOnly = True
        DD_VATSyntAcc.IsReadOnly = True
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        TE_InvoiceNumber.IsReadOnly = True
        DC_InvoiceDate.IsReadOnly = True
        CB_Comment.IsReadOnly = True
        DD_OverheadExpType.IsReadOnly = True
        DD_VATType.IsReadOnly = True
        CEC_IncludeVATInCost.IsReadOnly = True
        DD_DistrType.IsReadOnly = True
        DD_DistrSumBy.IsReadOnly = True
        CE_Summ.IsReadOnly = True
        MTOverheadExpGrid.IsReadOnly = True
        CE_SummVAT.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' True while controls are being filled from Doc. DD_CurrCodeValueChanged reads it to swallow
    ''' rate-lookup errors, and OnNew raises it around its own rate refresh.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False

    ''' <summary>
    ''' Moves Doc into the controls. A draft rebuilds its rows from the base document and then
    ''' reapplies what was stored; any other document shows the stored rows and VAT unchanged.
    ''' </summary>
    Private Sub LoadDataToControls()
        IsProcessingLoadDataToControls = True
        With Doc
            ' Initially fill MTOverheadExpList and BaseMTIncomeDoc
            mBaseISN = .BaseISN
            If mBaseISN = Guid.Empty Then
                BaseMTIncomeDoc = Nothing
            Else
                BaseMTIncomeDoc = DirectCast(Main.BOS.CS().LoadDocument(mBaseISN, False), MTIncomeGE)
                ' An older document without a storage code takes the storage from its base
                ' document.
                If String.IsNullOrWhiteSpace(.Storage) AndAlso BaseMTIncomeDoc IsNot Nothing Then .Storage = BaseMTIncomeDoc.Storage
            End If

            ' Controls
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_Storage.Code = .Storage
            DD_CurrCode.Code = .CurrCode
            DD_CurrExChngRate.Rate = .CurrExChngRate
            DD_CurrExChngRate.Base = .CurrExChngBase
            DD_SupplierCode.Code = .SupplierCode
            DD_SupplierSyntAcc.Code = .SupplierSyntAcc
            DD_PrePaymentSyntAcc.Code = .PrePaymentSyntAcc
            If Doc.ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            TE_InvoiceNumber.EditValue = .InvoiceNumber
            DC_InvoiceDate.EditValue = .InvoiceDate
            CB_Comment.EditValue = .Comment
            DD_OverheadExpType.Code = .OverheadExpType
            DD_VATType.Code = .VATType
            CEC_IncludeVATInCost.IsChecked = .IncludeVATInCost
            DD_VATSyntAcc.Code = .VATSyntAcc
            DD_DistrType.Code = .DistrType
            DD_DistrSumBy.Code = .DistrSumBy
            ' Attached only after DD_DistrSumBy.Code has been set, so loading the stored value
            ' does not start a redistribution.
            AddHandler DD_DistrSumBy.EditValueChanged, AddressOf DD_DistrSumBy_EditValueChanged
            If DD_DistrSumBy.Code = "3" Then
                MTOverheadExpGrid.Grid.Columns("Coeff").Visible = True
                MTOverheadExpGrid.Grid.Columns("Coeff").ShowInColumnChooser = True
            End If
            CE_Summ.EditValue = .Summ
            CHK_AllowMTListEdit.IsChecked = .AllowMTListEdit

            ' Grid
            If .IsDraftOrDeleted Then
                BaseISN = .BaseISN
                ' When list editing was allowed, the stored choices are laid over the fresh rows,
                ' matched by RowID and MTID. A base row that has no stored match is excluded and
                ' its distributed sum set to zero.
                If CHK_AllowMTListEdit.IsChecked Then
                    Dim FoundRow As MTOverheadExp.MTOverheadExpSpecificationRow
                    For Each Row In MTOverheadExpsList
                        mPartyRow = Row.RowID
                        mMTID = Row.MTID
                        FoundRow = .MTList.Find(AddressOf FindRowInList)
                        If FoundRow IsNot Nothing Then
                            Row.Include = FoundRow.Include
                            ' Under distribution type "2" the distributed sums were typed by hand,
                            ' so they are restored as well; under other types they are
                            ' recalculated.
                            If .DistrType = "2" Then
                                Row.DistributedSumma = FoundRow.DistributedSumma
                            End If
                        Else
                            Row.Include = False
                            Row.DistributedSumma = 0D
                        End If
                    Next
                    ' Under distribution type "1" a nonzero sum is spread again. Otherwise only
                    ' the VAT is refreshed, and the hand-typed sums are kept.
                    If DD_DistrType.Code = "1" Then
                        If Not CE_Summ.Value = 0 Then
                            CE_SummValueChanged()
                        End If
                    Else
                        CalcSummVAT()
                        MTOverheadExpGrid.Grid.RefreshData()
                    End If
                End If
            Else
                ' Fill MTOverheadExpList by rows from .MTList
                MTOverheadExpsList.Clear()
                For Each Row In .MTList
                    MTOverheadExpsList.Add(Row)
                Next
                ' Processed documents keep the stored VAT rather than recalculating it.
                CE_SummVAT.EditValue = .SummVAT
            End If
            MTOverheadExpGrid.ItemsSource = MTOverheadExpsList

            ' Entries
            Dim EntriesRows As New List(Of EntriesEngine.EntriesRow)
            ' Each stored entry row is passed through Clone(Doc) before it is given to the
            ' control; RefreshEntriesControlFromDocument hands over the stored list directly.
            For Each tmpRow As EntriesEngine.EntriesRow In .GetStoredEntriesList
                EntriesRows.Add(tmpRow.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = EntriesRows
        End With
        IsProcessingLoadDataToControls = False
    End Sub

    ''' <summary>
    ''' Match keys for FindRowInList. List.Find takes a one-argument predicate, so the row key is
    ''' placed in these fields before each call.
    ''' </summary>
    Private mPartyRow As Integer
    Private mMTID As Integer
    ''' <summary>
    ''' A stored row matches a fresh one only when both its RowID and its MTID are equal.
    ''' </summary>
    Private Function FindRowInList(xRow As MTOverheadExp.MTOverheadExpSpecificationRow) As Boolean
        Return xRow.RowID = mPartyRow AndAlso xRow.MTID = mMTID
    End Function

    ''' <summary>
    ''' True locks the editable header fields and the grid, and false unlocks them. The VAT controls
    ''' and the list-edit box follow their own rules.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_CurrCode.IsReadOnly = OnEdit

        DD_OverheadExpType.IsReadOnly = OnEdit
        ' VAT type is editable only for overhead type "1". The include-VAT-in-cost box also needs
        ' VAT type "1" to be unlocked.
        If DD_OverheadExpType.Code = "1" Then
            DD_VATType.IsReadOnly = OnEdit
            If OnEdit Then
                CEC_IncludeVATInCost.IsReadOnly = True
            Else
                CEC_IncludeVATInCost.IsReadOnly = (DD_VATType.Code <> "1")
            End If
        Else
            DD_VATType.IsReadOnly = True
            CEC_IncludeVATInCost.IsReadOnly = True
        End If
        CE_SummVAT.IsReadOnly = OnEdit
        DDC_BaseDocument.IsReadOnly = OnEdit
        DD_DistrType.IsReadOnly = OnEdit
        DD_DistrSumBy.IsReadOnly = OnEdit
        CE_Summ.IsReadOnly = OnEdit

        CHK_AllowMTListEdit.IsReadOnly = OnEdit
        ' Distribution type "2" forces list editing on, so the box stays locked whatever OnEdit
        ' is.
        If DD_DistrType.Code = "2" Then
            CHK_AllowMTListEdit.IsReadOnly = True
        Else
            CHK_AllowMTListEdit.IsReadOnly = OnEdit
        End If
        IncludeCol.AllowEditing = If(OnEdit, DefaultBoolean.False, DefaultBoolean.True)
        ' Sets the grid-level ReadOnly flag on every column. The per-column AllowEditing settings
        ' still decide which cells can be edited when the grid is unlocked.
        For Each Col In MTOverheadExpGrid.Grid.Columns
            Col.ReadOnly = OnEdit
        Next
    End Sub

#End Region

#Region " UI Control Events "

#Region "General Tab Controls"

    ''' <summary>
    ''' A valid new date refreshes the exchange rate for that date and moves the date into the entry
    ''' parameters.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate Then
            If DC_Date.EditValue IsNot Nothing Then
                DD_CurrCodeValueChanged()
                DocParams.ParamDate = DC_Date.EditValue.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty, national (Main.BOS.NCC) or invalid currency fixes the rate at 1/1 and locks it.
    ''' Any other currency unlocks the rate, except on a stored document that is not a draft, and
    ''' fetches that currency's rate.
    ''' </summary>
    Private Sub DD_CurrCode_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse DD_CurrCode.Code = Main.BOS.NCC OrElse Not DD_CurrCode.DoValidate Then
            DD_CurrExChngRate.IsReadOnly = True
            ControlCaption(CE_Summ) = Core.Resources.Summa
            DD_CurrExChngRate.Rate = 1
            DD_CurrExChngRate.Base = 1
        Else
            DD_CurrExChngRate.IsReadOnly = Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted
            ControlCaption(CE_Summ) = BusinessObjects.Resources.Resources.CurrencySumma

            DD_CurrCodeValueChanged()
        End If
        DD_CurrExChngRate.DoValidate()

        ' The supplier and prepayment account lists are filtered by currency, so they are rebound
        ' whenever the currency changes.
        BindSupplierSyntAccDataView()

        If Not CE_Summ.Value = 0 Then
            CE_SummValueChanged()
        End If
        ' An empty or invalid currency is passed to the entry patterns as the Main.BOS.NCC code.
        DocParams.ParamCURCode = If(String.IsNullOrWhiteSpace(CStr(DD_CurrCode.InnerCodeEdit.EditValue)) OrElse Not DD_CurrCode.DoValidate, Main.BOS.NCC, CStr(DD_CurrCode.InnerCodeEdit.EditValue))
    End Sub

    Private Sub DD_CurrExChngRate_EditValueChanged(sender As Object, isRateChanged As Boolean, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrExChngRate.EditValueChanged
        If DD_CurrExChngRate.DoValidate Then
            ' The entry parameters take the rate per unit, e.g. rate 450 with base 100 gives 4.5.
            DocParams.ParamCourse = DD_CurrExChngRate.Rate / DD_CurrExChngRate.Base
            If Not CE_Summ.Value = 0 Then
                CE_SummValueChanged()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fetches a rate only for a valid foreign currency with a valid date while the rate control is
    ''' editable. A locked rate on a processed document therefore keeps its stored value.
    ''' </summary>
    Private Sub DD_CurrCodeValueChanged()
        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso DD_CurrCode.Code <> Main.BOS.NCC AndAlso DC_Date.DoValidate AndAlso DD_CurrCode.DoValidate AndAlso Not DD_CurrExChngRate.IsReadOnly Then
            Dim Rate, Base As Decimal
            Try
                Main.BOS.CS().GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value, Rate, Base)
                DD_CurrExChngRate.Rate = Rate
                DD_CurrExChngRate.Base = Base
            Catch ex As Exception
                ' Lookup errors are reported only outside of loading, so opening a document with
                ' no rate for its date stays quiet.
                If Not IsProcessingLoadDataToControls Then Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Proposes the number held in the parameters; AfterStore moves it on once a document is saved
    ''' under that number.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = Main.BOS.Params.MTOvExpNumber
    End Sub

    Private Sub DD_SupplierCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_SupplierCode.EditValueChanged
        ' While the VAT type is editable, a supplier who pays VAT sets type "1". A supplier who
        ' does not pay VAT changes a current "1" to "3" and leaves any other type as it is.
        If Not DD_VATType.IsReadOnly AndAlso Not String.IsNullOrWhiteSpace(DD_SupplierCode.Code) Then
            Dim Row = Main.BOS.Cache.Partners.GetPartnerByCode(DD_SupplierCode.Code, True)
            If Row IsNot Nothing Then
                If Row.VATPayer Then
                    DD_VATType.Code = "1"
                ElseIf DD_VATType.Code = "1" Then
                    DD_VATType.Code = "3"
                End If
            End If
        End If
        BindSupplierSyntAccDataView()
    End Sub

    ''' <summary>
    ''' With no supplier, every account is offered; with a supplier, only partner-identified ones
    ''' are. Both lists are filtered by the current currency, and revalidation flags codes that the
    ''' new view no longer contains.
    ''' </summary>
    Private Sub BindSupplierSyntAccDataView()
        If String.IsNullOrWhiteSpace(DD_SupplierCode.Code) Then
            DD_SupplierSyntAcc.DataView = New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", DD_CurrCode.Code, False, True)
        Else
            DD_SupplierSyntAcc.DataView = New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.PartnerIdent, "", DD_CurrCode.Code, False, True)
        End If
        DD_PrePaymentSyntAcc.DataView = DD_SupplierSyntAcc.DataView
        DD_SupplierSyntAcc.DoValidate()
        DD_PrePaymentSyntAcc.DoValidate()
    End Sub

    ''' <summary>
    ''' Only overhead type "1" carries VAT. Any other type clears and locks the VAT type, and the
    ''' VAT type handler then zeroes the VAT and unticks include-in-cost.
    ''' </summary>
    Private Sub DD_OverheadExpType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_OverheadExpType.EditValueChanged
        If DD_OverheadExpType.Code = "1" Then
            DD_VATType.IsRequired = True
            DD_VATType.IsReadOnly = False
            If String.IsNullOrWhiteSpace(DD_VATType.Code) Then
                DD_VATType.Code = "1"
            End If
        Else
            DD_VATType.IsRequired = False
            DD_VATType.IsReadOnly = True
            DD_VATType.Code = ""
        End If
        DD_VATType.DoValidate()
    End Sub

    ''' <summary>
    ''' Only VAT type "1" allows a VAT amount. Any other type zeroes it, unticks include-in-cost and
    ''' locks both.
    ''' </summary>
    Private Sub DD_VATType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_VATType.EditValueChanged
        If DD_VATType.Code = "1" Then
            CE_SummVAT.IsReadOnly = False
            CEC_IncludeVATInCost.IsReadOnly = False
        Else
            CE_SummVAT.IsReadOnly = True
            CEC_IncludeVATInCost.IsChecked = False
            CEC_IncludeVATInCost.IsReadOnly = True
        End If
        CalcSummVAT()
        CE_SummVAT.DoValidate()
    End Sub

    ''' <summary>
    ''' VAT is worked out from the entered overhead sum, in the document currency and rounded to 2
    ''' places, and only for VAT type "1".
    ''' </summary>
    Private Sub CalcSummVAT()
        If DD_VATType.Code = "1" Then
            CE_SummVAT.EditValue = Main.BOS.CS().CalcVATAmountByType(CE_Summ.Value, DD_VATType.Code, 2)
        Else
            CE_SummVAT.EditValue = 0D
        End If
    End Sub

    ''' <summary>
    ''' Only a positive sum triggers redistribution; setting the sum to zero or less leaves the
    ''' distributed amounts as they were.
    ''' </summary>
    Private Sub CE_Summ_EditValueChanged(ByVal sender As Object, e As RoutedEventArgs) Handles CE_Summ.EditValueChanged
        If CE_Summ.Value > 0 Then
            CE_SummValueChanged()
        End If
    End Sub

    ''' <summary>
    ''' Spreads the overhead sum over the included rows, in national currency. Rows are weighted
    ''' by their Summa when the distribution base is "1", by Quantity when it is "2", and by
    ''' Quantity × Coeff otherwise. Example: a sum of 100 at rate 450 / base 100 becomes 450.00.
    ''' Rows with Summa 300 and 600 then get 150.00 and 300.00. Under DistrType "2" nothing is
    ''' spread: the amounts typed by hand are kept and only the VAT is refreshed.
    ''' </summary>
    Private Sub CE_SummValueChanged()
        ' Without rows there is nothing to spread and the VAT is not touched either.
        If MTOverheadExpsList.Count = 0 Then Exit Sub
        If DD_DistrType.Code = "2" Then
            CalcSummVAT()
            MTOverheadExpGrid.Grid.RefreshData()
            Exit Sub
        End If
        Dim Summa As Decimal = 0D
        ' With an invalid rate, Summa stays 0 and every row's distributed sum is cleared in the
        ' first pass.
        If DD_CurrExChngRate.DoValidate Then
            Summa = RoundAs(CE_Summ.Value * DD_CurrExChngRate.Rate / DD_CurrExChngRate.Base, 2)
        End If

        Dim TotalAmount As Decimal = 0D
        Dim CoeffSum As Decimal = 0D
        Dim QuantitySum As Decimal = 0D
        Dim DiffSum As Decimal = 0D
        ' First pass: adds up the weights of included rows. The base "1" sums go into CoeffSum and
        ' the others into QuantitySum, so only one of the two totals is ever used.
        For Each Row In MTOverheadExpsList
            If Row.Include Then
                If DD_DistrSumBy.Code = "1" Then
                    CoeffSum += Row.Summa
                ElseIf DD_DistrSumBy.Code = "2" Then
                    QuantitySum += Row.Quantity
                Else
                    QuantitySum += Row.Quantity * Row.Coeff
                End If
            End If
            If Summa = 0D Then
                Row.DistributedSumma = 0D
            End If
        Next

        If Summa = 0D Then
            TotalAmount = CoeffSum
        Else
            ' If nothing is included, or every weight is zero, all rows are set to zero. The
            ' remainder step then puts the whole Summa on the last included row, if there is one.
            If CoeffSum <> 0D OrElse QuantitySum <> 0D Then
                For Each Row In MTOverheadExpsList
                    If Row.Include Then
                        If DD_DistrSumBy.Code = "1" Then
                            If CoeffSum <> 0D Then
                                Row.DistributedSumma = RoundAs(Row.Summa / CoeffSum * Summa, 2)
                            End If
                        ElseIf DD_DistrSumBy.Code = "2" Then
                            If QuantitySum <> 0 Then
                                Row.DistributedSumma = RoundAs(Row.Quantity / QuantitySum * Summa, 2)
                            End If
                        Else
                            If QuantitySum <> 0D Then
                                Row.DistributedSumma = RoundAs(Row.Quantity * Row.Coeff / QuantitySum * Summa, 2)
                            End If
                        End If
                        TotalAmount += Row.DistributedSumma
                    Else
                        Row.DistributedSumma = 0D
                    End If
                Next
            Else
                For Each Row In MTOverheadExpsList
                    Row.DistributedSumma = 0D
                Next
            End If
            ' Rounding can leave a few cents unassigned. E.g. 100.00 over three equal rows gives
            ' 33.33 each, 99.99 in total, so the 0.01 goes to the last included row, which gets
            ' 33.34.
            DiffSum = Summa - TotalAmount
            If DiffSum <> 0D Then
                ' Walks backwards so that the remainder lands on the last included row in list
                ' order.
                For RecordIndex As Integer = MTOverheadExpsList.Count - 1 To 0 Step -1
                    If MTOverheadExpsList(RecordIndex).Include Then
                        MTOverheadExpsList(RecordIndex).DistributedSumma += DiffSum
                        Exit For
                    End If
                Next
            End If
        End If
        CalcSummVAT()
        MTOverheadExpGrid.Grid.RefreshData()
    End Sub

    ''' <summary>
    ''' Reads e.NewValue because the handler is attached with AddHandler. Only base "3" shows the
    ''' coefficient column, and any change of base redistributes.
    ''' </summary>
    Private Sub DD_DistrSumBy_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        CoeffCol.Visible = (CStr(e.NewValue) = "3")
        CoeffCol.ShowInColumnChooser = CoeffCol.Visible
        CE_SummValueChanged()
    End Sub

    ''' <summary>
    ''' Reacts to Include ticks and to hand-typed distributed sums, but only while the grid itself
    ''' is editable.
    ''' </summary>
    Private Sub MTOverheadExpTableView_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles MTOverheadExpTableView.CellValueChanged
        If Not MTOverheadExpGrid.IsReadOnly Then
            If e.Column Is IncludeCol Then
                ' The double negation means the branch runs when the list-edit box is ticked or
                ' has no value.
                Dim AllowValueEditing As Boolean? = Not CHK_AllowMTListEdit.IsChecked
                If Not AllowValueEditing.GetValueOrDefault() Then
                    ' Under distribution type "1" toggling a row redistributes everything.
                    ' Otherwise the toggled row's hand-typed sum is zeroed.
                    If DD_DistrType.Code = "1" Then
                        CE_SummValueChanged()
                    Else
                        Dim Row = DirectCast(MTOverheadExpGrid.Grid.GetRow(e.RowHandle), MTOverheadExp.MTOverheadExpSpecificationRow)
                        If Row IsNot Nothing Then
                            Row.DistributedSumma = 0D
                        End If
                    End If
                End If
            ElseIf e.Column Is DistrSummaCol AndAlso DD_DistrType.Code = "2" Then
                ' При Quantity RecalcVATAmount
                If DD_VATType.Code = "1" Then
                    ' Here VAT follows the total of the hand-typed sums rather than the header sum
                    ' used by CalcSummVAT. E.g. rows of 40 and 60 give VAT on 100.
                    Dim TotalDistributedSumma As Decimal = 0D
                    For Each Row In MTOverheadExpsList
                        TotalDistributedSumma = TotalDistributedSumma + Row.DistributedSumma
                    Next
                    CE_SummVAT.Value = Main.BOS.CS().CalcVATAmountByType(TotalDistributedSumma, DD_VATType.Code, 2)
                Else
                    CE_SummVAT.Value = 0D
                End If
                MTOverheadExpGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clicking the Include header toggles all rows. Marking the click handled stops the grid from
    ''' sorting by that column.
    ''' </summary>
    Private Sub MTOverheadExpTableView_ColumnHeaderClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Grid.ColumnHeaderClickEventArgs) Handles MTOverheadExpTableView.ColumnHeaderClick
        If e.Column Is IncludeCol Then
            If MTOverheadExpGrid.Grid.VisibleRowCount <> 0 Then
                SelectDeselect()
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' If every row is already included, the rows are all excluded; otherwise every row is
    ''' included. The change applies only to rows the grid currently shows, and nothing happens
    ''' while the Include column is locked.
    ''' </summary>
    Private Sub SelectDeselect()
        If IncludeCol.AllowEditing <> DefaultBoolean.False Then
            Dim RowHandle As Integer
            Dim Row As MTOverheadExp.MTOverheadExpSpecificationRow
            Dim Exclude As Boolean = True

            For Each Row In MTOverheadExpsList
                If Not Row.Include Then
                    Exclude = False
                    Exit For
                End If
            Next

            For index As Integer = 0 To MTOverheadExpGrid.Grid.VisibleRowCount - 1
                RowHandle = MTOverheadExpGrid.Grid.GetRowHandleByVisibleIndex(index)
                Row = DirectCast(MTOverheadExpGrid.Grid.GetRow(RowHandle), MTOverheadExp.MTOverheadExpSpecificationRow)
                If Row IsNot Nothing Then
                    If Exclude Then
                        Row.Include = False
                    Else
                        Row.Include = True
                    End If
                End If

            Next

            MTOverheadExpGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Turning list editing off includes every row again, locks the Include column and respreads
    ''' the sum over all rows.
    ''' </summary>
    Private Sub CHK_AllowMTListEdit_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CHK_AllowMTListEdit.EditValueChanged
        Dim AllowEditing As Boolean = CHK_AllowMTListEdit.IsChecked.GetValueOrDefault()
        If AllowEditing Then
            MTOverheadExpGrid.Grid.Columns("Include").AllowEditing = DefaultBoolean.True
        Else
            For Each Row In MTOverheadExpsList
                Row.Include = True
            Next
            MTOverheadExpGrid.Grid.Columns("Include").AllowEditing = DefaultBoolean.False
            CE_SummValueChanged()
        End If
    End Sub

#End Region

#Region "Analytic Groups"

    ''' <summary>
    ''' The chosen analytic code goes straight into the entry parameters.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

#End Region

#Region " Base Document "

    ''' <summary>
    ''' Opens the journal dialog next to the dropdown. If the dialog is not confirmed, the selection
    ''' is cancelled.
    ''' </summary>
    Private Sub DDC_BaseDocument_ClickDropDown(ByVal sender As Object, ByVal e As QuataVik.Core.UI.DropDownControlEventArgs) Handles DDC_BaseDocument.ClickDropDown
        Dim BaseDocsDataView As Reports.DocumentsJournalDataView = DirectCast(e.DataView, Reports.DocumentsJournalDataView)
        BaseDocsDataView.DialogOwnerWindow = e.Owner
        BaseDocsDataView.DialogTop = e.Top
        BaseDocsDataView.DialogLeft = e.Left
        If Not e.DataView.ShowDialog(True, True) Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Routing the key through BaseISN makes a new base document rebuild the rows; an empty key
    ''' clears them.
    ''' </summary>
    Private Sub DDC_BaseDocument_EditKeyValueChanged(ByVal sender As Object, ByVal KeyValue As Object) Handles DDC_BaseDocument.EditKeyValueChanged
        If KeyValue IsNot Nothing Then
            BaseISN = DirectCast(KeyValue, Guid)
        Else
            BaseISN = Guid.Empty
        End If
    End Sub

    ''' <summary>
    ''' Clearing resets the key to Guid.Empty and revalidates the control.
    ''' </summary>
    Private Sub BE_BaseDocumentDelete_Click(ByVal sender As Object, ByVal KeyValue As Object) Handles DDC_BaseDocument.BtnClearClicked
        DDC_BaseDocument.KeyValue = Guid.Empty
        DDC_BaseDocument.DoValidate()
    End Sub

    ''' <summary>
    ''' Opens the chosen base document as a material income document, if one is set.
    ''' </summary>
    Private Sub BE_BaseDocumentSearch_Click(ByVal sender As Object, ByVal KeyValue As Object) Handles DDC_BaseDocument.BtnSearchClicked
        If Not mBaseISN = Guid.Empty Then
            ShowDocument(mBaseISN, DocumentType.MTIncomeDoc, False, False, -1)
        End If
    End Sub

#End Region

#Region "Grid"

    ''' <summary>
    ''' Under distribution type "2" a sum can be typed only on included rows; excluded rows keep
    ''' zero.
    ''' </summary>
    Private Sub MTOverheadExpTableView__ShowingEditor(sender As Object, e As DevExpress.Xpf.Grid.ShowingEditorEventArgs) Handles MTOverheadExpTableView.ShowingEditor
        If e.Row IsNot Nothing Then
            Dim Row = DirectCast(e.Row, MTOverheadExp.MTOverheadExpSpecificationRow)
            If DD_DistrType.Code = "2" AndAlso e.Column Is DistrSummaCol AndAlso Not Row.Include Then
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Distribution type "2" means sums are entered per row. List editing is forced on and locked,
    ''' and the overall sum and the distribution base are no longer required; the distributed-sum
    ''' column becomes editable.
    ''' </summary>
    Private Sub DD_DistrType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_DistrType.EditValueChanged
        If DD_DistrType.Code = "2" Then
            CHK_AllowMTListEdit.IsChecked = True
            CHK_AllowMTListEdit.IsReadOnly = True
            DD_DistrSumBy.IsRequired = False
            CE_Summ.IsRequired = False
            CE_Summ.DoValidate()
            DistrSummaCol.AllowEditing = DefaultBoolean.True
        Else
            CHK_AllowMTListEdit.IsReadOnly = False
            DD_DistrSumBy.IsRequired = True
            CE_Summ.IsRequired = True
            DistrSummaCol.AllowEditing = DefaultBoolean.False
        End If
    End Sub

#End Region

#End Region

#Region " Wizard and Wizard method for Items "

    ''' <summary>
    ''' Key of the base income document; the BaseISN property and LoadDataToControls keep it in step
    ''' with the grid rows.
    ''' </summary>
    Private mBaseISN As Guid = Guid.Empty

#End Region

#Region " Ribbon Items "

    ''' <summary>
    ''' Builds the report and action items. Each button is added only when the user's rights allow
    ''' its operation or view.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()
        AddRibbonPageGroupActions()

        '==============Add Items to Ribbon.PageCategories.Item("PageCategoryDocument").Pages("PageDocument").Groups("RibbonPageGroupReportes")
        'Journals
        BarSubItemJournals = New BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        'MTOperJournal
        BarButtonMTOperJournal = New BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, True) Then
            With BarButtonMTOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink)

            'to SubMenu JournalsList
            Dim barHomeItemLink As BarItemLink = BarButtonMTOperJournal.CreateLink
            ' The copy placed in the Journals submenu uses Replace merging.
            barHomeItemLink.MergeType = BarItemMergeType.Replace
            BarSubItemJournals.ItemLinks.Add(barHomeItemLink)
        End If

        '==============Add Items to Ribbon.PageCategories.Item("PageCategoryDocument").Pages("PageDocument").Groups("RibbonPageGroupActions")
        'Create Based On Doc
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PaymentOrder, True) Then
            BarButtonCreateBasedOnDoc = New BarButtonItem
            With BarButtonCreateBasedOnDoc
                .Content = Core.Resources.CreateBasedOnDoc
                .KeyGesture = New KeyGesture(Key.Y, ModifierKeys.Control Or ModifierKeys.Shift)
                .Glyph = Settings.GetImage("doc_based_on_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png", False, "")
            End With
            BarManager.Items.Add(BarButtonCreateBasedOnDoc)

            RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)

            ' Add to Quick Access Toolbar
            Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
        End If

        'Jump To
        BarButtonJumpTo = New BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With

            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)

            ' Add to Quick Access Toolbar
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If

        ' Add to Main Menu
        BarManager.Items.Add(BarSubItemJournals)
        ' Add to Quick Access Toolbar
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink)
    End Sub

    Private Sub BarButtonMTOperJournal_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        ShowDocReportByISN(NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    Private Sub BarButtonCreateBasedOnDoc_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            ' An unsaved or changed document must be saved first. Refusing or a failed save ends
            ' the action.
            If Not Doc.StoredInDb OrElse IsChanged Then
                If Core.UI.MessageBox.Show(Core.Resources.ForActionMustSaveDoc, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes OrElse Not SaveDocument(False) Then
                    Exit Sub
                End If
            End If

            Dim MenuDoc As New Controls.ContextMenu
            MenuDoc.FontFamily = New FontFamily(Settings.GetFontFamily(False))
            MenuDoc.FontSize = Settings.GetFontSize(False)

            Dim DocumentTypesRows = Main.BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute(Nothing)
            For Each row In DocumentTypesRows
                ' Only document types whose fType is 2 or 4 appear in the menu. Each item's Tag
                ' holds that fType, and CreateNewDocuments reads it back as a DocumentType.
                If CShort(row.fType).Inlist(2, 4) Then
                    Dim MenuDocItem As New Controls.MenuItem With {.Header = row.fComment, .Tag = row.fType}
                    AddHandler MenuDocItem.Click, AddressOf CreateNewDocuments
                    MenuDoc.Items.Add(MenuDocItem)
                End If
            Next

            MenuDoc.ToolTip = Core.Resources.NewDocuments

            MenuDoc.PlacementTarget = Me
            MenuDoc.Placement = Windows.Controls.Primitives.PlacementMode.Center
            MenuDoc.VerticalOffset = 0D
            MenuDoc.HorizontalOffset = 0D
            MenuDoc.IsOpen = True
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Jumps to this document in the all-documents journal, with the range limited to its own
        ' date.
        JumpToDocInJournal(Doc.ISN, DocumentType.MTOverheadExpDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

#Region " Unique Document Procedures "

#Region " Fill Document "

    ''' <summary>
    ''' Copies the controls back into Doc, mirroring LoadDataToControls, including the analytic
    ''' guard.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .BaseISN = BaseISN
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Nothing
            End If
            .Storage = DD_Storage.Code
            .CurrCode = DD_CurrCode.Code
            .CurrExChngRate = DD_CurrExChngRate.Rate
            .CurrExChngBase = DD_CurrExChngRate.Base
            .SupplierCode = DD_SupplierCode.Code
            .SupplierSyntAcc = DD_SupplierSyntAcc.Code
            .PrePaymentSyntAcc = DD_PrePaymentSyntAcc.Code
            .VATSyntAcc = DD_VATSyntAcc.Code
            If Doc.ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If Doc.ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .InvoiceNumber = TE_InvoiceNumber.Text
            .InvoiceDate = DC_InvoiceDate.EditValue
            .Comment = CB_Comment.Text
            .OverheadExpType = DD_OverheadExpType.Code
            .VATType = DD_VATType.Code
            .IncludeVATInCost = CEC_IncludeVATInCost.IsChecked.Value
            .DistrType = DD_DistrType.Code
            .DistrSumBy = DD_DistrSumBy.Code
            .Summ = CE_Summ.Value
            .AllowMTListEdit = CHK_AllowMTListEdit.IsChecked.Value

            ' Doc.MTList is replaced by the rows now in the grid, so excluded rows are stored too,
            ' with their Include flag off.
            .MTList.Clear()
            For Each Row In MTOverheadExpsList
                .MTList.Add(Row)
            Next
            .SummVAT = CE_SummVAT.Value
            ' Entries edited by hand are stored as they are. Otherwise the store request asks for
            ' them to be generated again from the saved document.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each tmpRow In GLE_Entries.EntriesRows
                    .AddNewEntry(tmpRow)
                Next
            Else
                sr.RegenerateEntries = True
            End If

        End With
    End Sub

#End Region

#Region " After Store "

    ''' <summary>
    ''' Runs after a successful store: advances the next number, records history, refreshes the open
    ''' journal and enables the journal buttons.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        With Doc
            ' The counter moves only when the saved number equals the proposed one, so saving
            ' under a hand-chosen number leaves it alone.
            If Main.BOS.Params.MTOvExpNumber.Trim = .DocNum.Trim Then
                Main.BOS.Params.MTOvExpNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If

            WriteInHistory()

            'Обновляем данные в журнале документов
            Dim DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If DataViewPanel IsNot Nothing Then
                DataViewPanel.Update(.ISN, True)
            End If
        End With

        BarButtonMTOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

#End Region

#End Region

#Region " Entries Control "

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Regenerates entries without storing the document and reloads the control only when that
    ''' succeeds.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps a field name to its editor. Unknown names return Nothing, and so do the analytic names
    ''' when those dropdowns were never created.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "SummVAT"
                Return CE_SummVAT
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "EntriesEngine"
                Return GLE_Entries
            Case Else
                Return Nothing
        End Select
    End Function

#End Region

#Region " Print "

    ''' <summary>
    ''' A document that is not stored, or is still a draft, is previewed with PartnerID set to -1.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(template As Core.Directories.PrintTemplate, mode As Core.UI.PrintMode)
        If Not Doc.StoredInDb OrElse Doc.IsDraftOrDeleted Then
            Doc.PartnerID = -1
        End If
        PrintPreview(Doc, template, mode)
    End Sub


    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function


    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Templates are looked up in the "D" template cache by this document type's numeric code.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(CByte(DocumentType.MTOverheadExpDoc), "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(CByte(DocumentType.MTOverheadExpDoc), "")
    End Function

#End Region

#Region " Unique Fields "

    ''' <summary>
    ''' Backing field for BaseMTIncomeDoc; setting it through the property also updates the
    ''' base-document text.
    ''' </summary>
    Private mBaseMTIncomeDoc As MTIncomeGE = Nothing

#Region " Controls "

    ''' <summary>
    ''' Creates a payment order or a cash-out document from this one. Any other menu tag is ignored.
    ''' </summary>
    Private Sub CreateNewDocuments(o As Object, e As RoutedEventArgs)
        Try
            Select Case DirectCast(DirectCast(o, Controls.MenuItem).Tag, DocumentType)
                Case DocumentType.PayOrdDoc
                    CreateNewPayOrdDocCommon(Doc, 0D, 0D, "")

                Case DocumentType.CashOutDoc
                    CreateNewCashOutDocCommon(Doc, "", 0D, 0D, "")

            End Select
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Setting a new key, or setting any key on a draft, clears the rows and rebuilds them from the
    ''' base document. A stored non-draft document keeps its rows when the same key is set again.
    ''' </summary>
    Private Property BaseISN As Guid
        Get
            Return mBaseISN
        End Get
        Set(ByVal myISN As Guid)
            If myISN.CompareTo(mBaseISN) <> 0 OrElse Doc.IsDraftOrDeleted Then
                mBaseISN = myISN
                MTOverheadExpsList.Clear()
                If mBaseISN = Guid.Empty Then
                    BaseMTIncomeDoc = Nothing
                Else
                    BaseMTIncomeDoc = DirectCast(Main.BOS.CS().LoadDocument(mBaseISN, False), MTIncomeGE)
                    DD_Storage.Code = BaseMTIncomeDoc.Storage
                    DD_Storage.DoValidate()
                    ' Sums are converted with the base document's own rate, not the rate shown in
                    ' this window.
                    Dim CurrExChngRate As Decimal = BaseMTIncomeDoc.CurrExChngRate
                    Dim CurrExChngBase As Decimal = BaseMTIncomeDoc.CurrExChngBase
                    ' Analytic codes are copied from the base document when it uses analytics.
                    If BaseMTIncomeDoc.ParamAnalyticsCount <> 0 Then
                        DD_AnalyticGroup1.Code = BaseMTIncomeDoc.AnalyticGroup1
                        If BaseMTIncomeDoc.ParamAnalyticsCount = 2 Then
                            DD_AnalyticGroup2.Code = BaseMTIncomeDoc.AnalyticGroup2
                        End If
                    End If
                    ' Constructing Grid 1
                    For Each Row In BaseMTIncomeDoc.MTList
                        ' Adding Row to the List
                        Dim NewRow = New MTOverheadExp.MTOverheadExpSpecificationRow(Doc)

                        With NewRow
                            .MTCode = Row.MTCode
                            .MTID = Row.MTID
                            .MTName = Row.MTName
                            .UnitBrief = Row.UnitBrief
                            .UnitFraction = Row.UnitFraction
                            .Quantity = Row.Quantity
                            ' The weighting coefficient comes from the material directory; if the
                            ' material is not found, the row keeps its default Coeff.
                            Dim Material As BusinessObjects.Directories.MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByID(Row.MTID, True)
                            If Material IsNot Nothing Then .Coeff = Material.Coeff
                            ' Under base VAT type "2", a row flagged as carrying VAT has its VAT
                            ' removed before conversion. E.g. if the VAT computed for 1200 were
                            ' 200, the net 1000 at rate 450, base 100 gives 4500.00.
                            If BaseMTIncomeDoc.VATType = "2" AndAlso Row.VAT Then      ' VAT
                                .Summa = RoundAs((Row.Summa - Main.BOS.CS().CalcVATAmountByType(Row.Summa, "2", 2)) * CurrExChngRate / CurrExChngBase, 2)
                            Else                                                                ' No VAT
                                .Summa = RoundAs(Row.Summa * CurrExChngRate / CurrExChngBase, 2)
                            End If
                            .DistributedSumma = 0D
                            .SyntAcc = Row.SyntAcc
                            .RowID = Row.RowID
                            ' New rows start included and with a zero distributed sum; the
                            ' redistribution below fills them in.
                            .Include = True
                        End With
                        MTOverheadExpsList.Add(NewRow)
                    Next

                    ' The base document's date is recorded on the overhead document.
                    Doc.OverheadExpDate = BaseMTIncomeDoc.DocDate

                    ' Rebuilt rows are spread at once when a sum is present; under type "2" only
                    ' the VAT is refreshed.
                    If DD_DistrType.Code <> "2" Then
                        If Not CE_Summ.Value = 0D Then
                            CE_SummValueChanged()
                        End If
                    Else
                        CalcSummVAT()
                        MTOverheadExpGrid.Grid.RefreshData()
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting the base document also updates the picker text to its type, date and number, or
    ''' clears it.
    ''' </summary>
    Private Property BaseMTIncomeDoc As MTIncomeGE
        Get
            Return mBaseMTIncomeDoc
        End Get
        Set(value As MTIncomeGE)
            mBaseMTIncomeDoc = value
            If mBaseMTIncomeDoc Is Nothing Then
                DDC_BaseDocument.Text = ""
            Else
                DDC_BaseDocument.Text = Main.BOS.CS().GetDocumentDescription(mBaseMTIncomeDoc, DocumentDescriptionMode.TypeDateNum)
            End If
        End Set
    End Property

#End Region

End Class
