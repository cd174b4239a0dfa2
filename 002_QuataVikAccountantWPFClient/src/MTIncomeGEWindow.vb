' Edits a materials income document from a supplier. ConstructUI builds the header and the
' general, materials-list, shipping and transactions tabs once. The mode hooks OnNew, OnEdit,
' OnView and OnNewAfterSave then fill the controls from Doc through LoadDataToControls and decide
' which controls are editable. Grid edits recompute each row's discounted price and sum, and then
' the document VAT total. Date, currency, rate and analytic changes are copied into the shared
' DocParams that the entries control reads. FillDocument writes the controls back into Doc before
' storing, AfterStore advances the next-number parameter, and the IsProcessingLoadDataToControls
' flag and detaching of the discount handler keep programmatic value changes from prompting the
' user.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.MTIncome
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports DevExpress.Xpf.Bars
Imports QuataVik.Core.UI.GE.DirectoriesInner
Imports QuataVik.Core.UI.GE
Imports QuataVik.Accountant.BusinessObjects.MTIncomeGE
Imports QuataVik.Accountant.BusinessObjects.GE
Imports QuataVik.Core.GE
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors

''' <summary> Մուտքագրման փաստաթուղթ: Մատակարարից: </summary>
Public Class MTIncomeGEWindow
    Inherits POEntriesDocumentWindow(Of MTIncomeGE)

#Region "Controls"

    ''' <summary>
    ''' Header controls. Fields declared WithEvents have Handles-bound handlers below; the rest are
    ''' only written by LoadDataToControls and read back by FillDocument.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    ''' <summary>
    ''' Created only when the user may view the cost calculation, so it can stay Nothing for the
    ''' whole life of the window.
    ''' </summary>
    Private WithEvents B_OverHeads As Button
    Private WithEvents DC_Date As DateEditControl
    Private DD_Storage As DropDownControl
    Private WithEvents DD_CurrCode As DropDownControl
    ''' <summary>
    ''' Holds a Rate and a Base; their ratio Rate / Base becomes DocParams.ParamCourse in the rate
    ''' handler.
    ''' </summary>
    Private WithEvents DD_CurrExChngRate As ExchangeRateControl
    Private WithEvents DD_PartnerCode As DropDownControl
    Private TE_PartnerName As TextEditExt
    Private DD_PartnerSyntAcc As DropDownControl
    ''' <summary>
    ''' Shares its data view instance with DD_PartnerSyntAcc; BindPartnerSyntAccDataView reassigns
    ''' both together.
    ''' </summary>
    Private DD_PrePaymentSyntAcc As DropDownControl
    ''' <summary>
    ''' The analytic dropdowns exist only when Doc.ParamAnalyticsCount is nonzero, and the second
    ''' one only when it equals 2; every access to them repeats that test because otherwise they are
    ''' Nothing.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private CB_Comment As ComboBoxEditExt
    'Mtacov 
    Private WithEvents DD_MTIncomeType As DropDownControl
    ''' <summary>
    ''' VAT type codes 1 and 2 show the grid's VAT column and let the VAT sum be edited. Codes 3 and
    ''' 4 are treated as one group when a partner is chosen.
    ''' </summary>
    Private WithEvents DD_VATType As DropDownControl
    Private CEC_IncludeVATInCost As CheckEditExt
    'Príceri cucak
    Private WithEvents MTIncomeGrid As DocumentGridControl
    Private WithEvents MTIncomeTableView As TableView
    ''' <summary>
    ''' Working list of specification rows. FillDocument clears Doc.MTList and refills it from this
    ''' list, and maxRowId supplies each new row's RowID.
    ''' </summary>
    Private MTIncomesList As BindingList(Of MTIncomeSpecificationRow)
    ''' <summary>
    ''' The column fields are kept so CellValueChanged can tell which column changed by comparing
    ''' column references.
    ''' </summary>
    Private MTCodeCol As DocumentGridColumn
    Private QuantityCol As DocumentGridColumn
    ''' <summary>
    ''' Price before discount. It is shown, and offered in the column chooser, only while
    ''' DiscountExists is true.
    ''' </summary>
    Private InitialCostCol As DocumentGridColumn 'METERI Gin
    Private DiscountCol As DocumentGridColumn
    Private CostCol As DocumentGridColumn
    Private SummaCol As DocumentGridColumn
    ''' <summary>
    ''' Document-wide discount percent. Its handler is attached with AddHandler rather than Handles,
    ''' so OnEdit and the decline path can detach it while the value is set in code.
    ''' </summary>
    Private WithEvents CE_DiscountPercent As PopupCalcEditExt
    ''' <summary>
    ''' Total VAT, overwritten by CalcSummVAT whenever rows or the VAT type change.
    ''' </summary>
    Private WithEvents CE_SummVAT As PopupCalcEditExt
    Private SynAccColumn As DocumentGridColumn


    'Փոխադրման մարմին
    Private TE_WayBillN As TextEditExt
    ''' <summary>
    ''' The waybill and invoice fields are always read-only; they only display values loaded from
    ''' Doc and are blanked in OnNewAfterSave.
    ''' </summary>
    Private TE_WayBillID As TextEditExt
    Private TE_InvoiceN As TextEditExt
    Private TE_InvoiceID As TextEditExt
    'DD_ShippingType
    Private WithEvents DD_ShippingType As DropDownControl
    Private TE_ShippingAddressStart As TextEditExt
    Private CB_ShippingAddressEnd As ComboBoxEditExt
    Private WithEvents DD_TransportType As DropDownControl
    Private TE_TransportOtherCaption As TextEditExt
    Private TE_DriverID As TextEditExt
    Private TE_DriverPerson As TextEditExt
    Private CB_CarNumber As ComboBoxEditExt
    Private TE_ShippingTrailer As TextEditExt
    Private WithEvents DD_ShippingCostsType As DropDownControl
    Private CE_ShippingCostsSumm As PopupCalcEditExt
    Private DC_ShippingStartDate As DateEditControl
    Private TM_ShippingStartTime As TimeEditControl
    Private TE_SubmittPerson As TextEditExt
    Private TE_ReceiverPerson As TextEditExt

    ''' <summary>
    ''' Ribbon items. OperJournal and JumpTo are always instantiated so their IsEnabled flags can be
    ''' set even when no link to them was added.
    ''' </summary>
    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonOperJournal As BarButtonItem
    Private WithEvents BarButtonCreateBasedOnDoc As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' Pattern parameters shared with GLE_Entries. The date, currency, rate and analytic handlers
    ''' keep them in step with the header controls.
    ''' </summary>
    Private DocParams As PatternParams
    Private WithEvents GLE_Entries As EntriesControl

#End Region
#Region "Param"

    ''' <summary>
    ''' Window title taken from the shared resource for this document type.
    ''' </summary>
    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return Core.Resources.DocMTIncome
        End Get
    End Property

    ''' <summary>
    ''' Help topic key for this window.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Warehouse_Documents_Income"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Builds every control once. The ribbon items are added first because BarButtonOperJournal and
    ''' BarButtonJumpTo are disabled a few lines later.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        Dim layoutGroup As LayoutGroup
        'Էջանիշի UI-ի կառուցումը
        AddItemsToRibbon()

        ' An unsaved document has no stored record to show in a journal or jump to. AfterStore
        ' enables both buttons once the document is stored.
        If Not Doc.StoredInDb Then
            BarButtonOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If
        ' One chart-of-accounts view is first shared by the partner account, the prepayment
        ' account and the grid's account column. BindPartnerSyntAccDataView later gives the two
        ' dropdowns currency-filtered views, but the grid column keeps this one.
        Dim CurrentDocumentChartOfAccountsListDataView As New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.InnerNode,
                                                                                                      ChartOfAccountsPartnerIdentType.All, "", "", False, True)

        'Shapka
        layoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal)
        DC_Date = AddDateControl(layoutGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        ' The number length is CommonConst.gLenDocNum, the same length AfterStore passes to
        ' NextDocNum when it advances the stored number.
        BE_DocNum = AddButtonEditControl(layoutGroup, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        DD_Storage = AddDropDownControl(Nothing, Core.Resources.Storage, True, New StoragesDataView(), False, HorizontalAlignment.Stretch)
        ' Without the cost-calculation permission the button is not added, and B_OverHeads stays
        ' Nothing.
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTCostCalculation, True) Then
            B_OverHeads = AddButton(layoutGroup, "", BusinessObjects.Resources.Resources.MTCostCalculation, "", "", False, HorizontalAlignment.Left)
        End If
        ' Header fields defined by the document's extension definition are added after the
        ' built-in header controls.
        ConstructExtensionUI(Doc.ExtensionDefinition)

        'Tabeum-er
        Dim TabControl = AddTabControl(Nothing)

        'TAB GENERAL'''''''''''
        layoutGroup = AddTabedGroup(TabControl, Core.Resources.General, "Tab_General")
        ' A change of currency fires DD_CurrCode_EditValueChanged, which sets the rate, the price
        ' headers and the account data views.
        DD_CurrCode = AddDropDownControl(layoutGroup, Core.Resources.Curr, True, New Core.UI.Directories.CurrencyDataView(True, False, ""), False, HorizontalAlignment.Stretch)
        DD_CurrExChngRate = AddExchangeRateControl(layoutGroup, Core.Resources.ExchangeRate, True, HorizontalAlignment.Left)
        ' Choosing a supplier fills TE_PartnerName from the dropdown's comment and can change the
        ' VAT type.
        DD_PartnerCode = AddDropDownControl(layoutGroup, Core.Resources.Supplier, False, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True, HorizontalAlignment.Left)
        DD_PartnerCode.ShowComment = False
        TE_PartnerName = AddStringControl(layoutGroup, Core.Resources.Name, False, 50, HorizontalAlignment.Stretch)
        DD_PartnerSyntAcc = AddDropDownControl(layoutGroup, BusinessObjects.Resources.Resources.MatakararAccount, False, CurrentDocumentChartOfAccountsListDataView, False, HorizontalAlignment.Stretch)
        DD_PrePaymentSyntAcc = AddDropDownControl(layoutGroup, BusinessObjects.Resources.Resources.GivedPrePayment, False, CurrentDocumentChartOfAccountsListDataView, False, HorizontalAlignment.Stretch)
        ' The analytic dropdowns are created under the same count test that guards their later
        ' use.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(layoutGroup, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.InnerNode, True), False, HorizontalAlignment.Left)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(layoutGroup, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.InnerNode, True), False, HorizontalAlignment.Left)
            End If
        End If
        ' The suggestions come from the cached STDCOMM code list. The combo still accepts free
        ' text up to 255 characters.
        CB_Comment = AddComboBoxControl(layoutGroup, Core.Resources.Comment, 255, False, BOS.Cache.CodeCaptionCache("STDCOMM").GetList.Select(Function(row) row.Caption), HorizontalAlignment.Stretch)
        'TAB MTLIST - Meqenayi cucak կառուցման սկզբը'''''''''''''''''
        layoutGroup = AddTabedGroup(TabControl, BusinessObjects.Resources.Resources.MTLIST, "Tab_Materials_list")
        Dim layoutGroup1 As LayoutGroup = AddLayoutGroup(layoutGroup, LayoutGroupView.Group, Orientation.Horizontal)
        Dim layoutGroup_1_1 As LayoutGroup = AddLayoutGroup(layoutGroup1, LayoutGroupView.Group, Orientation.Vertical)
        ' Income type and VAT type are stacked in the left column of the materials tab, and the
        ' discount percent sits on the right.
        DD_MTIncomeType = AddDropDownControl(layoutGroup_1_1, BusinessObjects.Resources.Resources.MTIncomeType, True, New MTIncomeTypesDataView(ReceivedTypeCaption.MTIncomeType), False, HorizontalAlignment.Stretch)
        DD_VATType = AddDropDownControl(layoutGroup_1_1, Core.Resources.AAH, True, New VATTypesDataView, False, HorizontalAlignment.Stretch)

        Dim layoutGroup_1_2 As LayoutGroup = AddLayoutGroup(layoutGroup1, LayoutGroupView.Group, Orientation.Vertical)

        ' The discount percent allows 6 digits with 2 decimals, the same format as the grid's
        ' Discount column.
        CE_DiscountPercent = AddNumericControl(layoutGroup_1_2, Core.Resources.DiscountPercent, False, 6, 2, False, True, HorizontalAlignment.Right)
        CEC_IncludeVATInCost = AddBooleanControl(layoutGroup, BusinessObjects.Resources.Resources.IncludeVATInCost, HorizontalAlignment.Left)
        ' The grid is required, so a document with no rows fails validation. Rows can be moved up
        ' and down.
        MTIncomeGrid = AddGrid(layoutGroup, BusinessObjects.Resources.Resources.MTLIST, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)
        With MTIncomeGrid
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True
            MTIncomeTableView = .View
            ' A change in this column triggers the material lookup in
            ' MTIncomeTableView_CellValueChanged.
            MTCodeCol = .AddDropDownColumn("MTCode", Core.Resources.Code, New MaterialsDataView(False, True, True), True, False)
            MTCodeCol.Width = 125
            Dim MTNameCol As DocumentGridColumn = .AddStringColumn("MTName", Core.Resources.Name, 200, True)
            MTNameCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            MTNameCol.Width = 225
            .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True).AllowEditing = DevExpress.Utils.DefaultBoolean.False
            ' Quantities and prices use 4 decimals and sums use 2 decimals. These match the
            ' RoundAs(4) and RoundAs(2) calls in the row calculations.
            QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, True, True, False)
            InitialCostCol = .AddNumberColumn("InitialCost", Core.Resources.Price, 18, 4, False, False, True, False)
            DiscountCol = .AddNumberColumn("Discount", Core.Resources.DiscountPercent, 6, 2, False, False, True, False)
            CostCol = .AddNumberColumn("Cost", Core.Resources.DiscountedPrice, 18, 4, False, False, True, False)
            SummaCol = .AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, False, True, True, False)
            ' The per-row VAT flag. Only rows with this flag set and a nonzero Summa count in
            ' CalcSummVAT.
            .AddBooleanColumn("VAT", Core.Resources.OptionsVAT).Width = 45
            SynAccColumn = .AddDropDownColumn("SyntAcc", Core.Resources.Account, CurrentDocumentChartOfAccountsListDataView, False, False)
        End With
        ' The list must exist before the next VAT-type assignment, because that assignment fires
        ' DD_VATType_EditValueChanged, which runs CalcSummVAT over this list.
        MTIncomesList = New BindingList(Of MTIncomeSpecificationRow)
        'End Panel
        CE_SummVAT = AddNumericControl(layoutGroup, Core.Resources.SummaVAT, False, 16, 2, False, True, HorizontalAlignment.Right)
        ' Default VAT type for a fresh window. LoadDataToControls later replaces it with
        ' Doc.VATType.
        DD_VATType.Code = "2"
        'TAB SHIPPING''''''''''''''''''
        Dim TAB_Shipping = AddTabedGroup(TabControl, Core.GE.Resources.Shipping, "Tab_Shipping")

        'Փոխադրման մարմին
        Dim layoutGroupNew As LayoutGroup = AddLayoutGroup(TAB_Shipping, LayoutGroupView.Group, Orientation.Horizontal)
        ' The waybill and invoice numbers are read-only display fields loaded from Doc.
        TE_WayBillN = AddStringControl(layoutGroupNew, Core.GE.Resources.WayBillN, False, 13)
        TE_WayBillN.IsReadOnly = True
        TE_WayBillID = AddStringControl(layoutGroupNew, Core.GE.Resources.WayBillID, False, 10)
        TE_WayBillID.IsReadOnly = True
        layoutGroupNew = AddLayoutGroup(TAB_Shipping, LayoutGroupView.Group, Orientation.Horizontal)
        TE_InvoiceN = AddStringControl(layoutGroupNew, Core.GE.Resources.InvoiceN, False, 13)
        TE_InvoiceN.IsReadOnly = True
        TE_InvoiceID = AddStringControl(layoutGroupNew, Core.GE.Resources.InvoiceID, False, 10)
        TE_InvoiceID.IsReadOnly = True
        DD_ShippingType = AddDropDownControl(TAB_Shipping, Core.GE.Resources.ShippingType, False, New ShippingTypesDataView(True))
        TE_ShippingAddressStart = AddStringControl(TAB_Shipping, Core.GE.Resources.ShippingAddressStart, False, 255)
        CB_ShippingAddressEnd = AddComboBoxControl(TAB_Shipping, Core.GE.Resources.ShippingAddressEnd, 255, False, Nothing)
        DD_TransportType = AddDropDownControl(TAB_Shipping, Core.GE.Resources.TransportType, False, New TransportTypesDataView(True))
        TE_TransportOtherCaption = AddStringControl(TAB_Shipping, Core.GE.Resources.OtherTransportCaption, False, 50)
        TE_DriverID = AddStringControl(TAB_Shipping, Core.GE.Resources.DriverID, False, 11)
        TE_DriverPerson = AddStringControl(TAB_Shipping, Core.GE.Resources.DriverPerson, False, 50)
        TE_DriverPerson.IsReadOnly = True
        CB_CarNumber = AddComboBoxControl(TAB_Shipping, Core.GE.Resources.CarNumber, 12, False, Nothing)
        TE_ShippingTrailer = AddStringControl(TAB_Shipping, Core.GE.Resources.ShippingTrailer, False, 50)
        DD_ShippingCostsType = AddDropDownControl(TAB_Shipping, Core.GE.Resources.ShippingCostsType, False, New ShippingCostsTypesDataView())
        CE_ShippingCostsSumm = AddNumericControl(TAB_Shipping, Core.GE.Resources.ShippingCostsSumm, False, 16, 2, False, True, HorizontalAlignment.Left)
        layoutGroupNew = AddLayoutGroup(TAB_Shipping, LayoutGroupView.Group, Orientation.Horizontal)
        DC_ShippingStartDate = AddDateControl(layoutGroupNew, Core.GE.Resources.ShippingStartDate, False, False, HorizontalAlignment.Left)
        TM_ShippingStartTime = AddTimeControl(layoutGroupNew, "", False, False, HorizontalAlignment.Left)
        TE_SubmittPerson = AddStringControl(TAB_Shipping, Core.GE.Resources.SubmittPerson, False, 50)
        TE_ReceiverPerson = AddStringControl(TAB_Shipping, Core.GE.Resources.ReceiverPerson, False, 50)
        ' Every shipping field is locked for input, but the shipping and transport handlers still
        ' change which of them are visible.
        DD_ShippingType.IsReadOnly = True
        TE_ShippingAddressStart.IsReadOnly = True
        CB_ShippingAddressEnd.IsReadOnly = True
        DD_TransportType.IsReadOnly = True
        TE_TransportOtherCaption.IsReadOnly = True
        TE_DriverID.IsReadOnly = True
        CB_CarNumber.IsReadOnly = True
        TE_ShippingTrailer.IsReadOnly = True
        DD_ShippingCostsType.IsReadOnly = True
        CE_ShippingCostsSumm.IsReadOnly = True
        DC_ShippingStartDate.IsReadOnly = True
        TM_ShippingStartTime.IsReadOnly = True
        TE_SubmittPerson.IsReadOnly = True
        TE_ReceiverPerson.IsReadOnly = True
        'TAB Transactions
        layoutGroup = AddTabedGroup(TabControl, BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        GLE_Entries = AddEntriesControl(layoutGroup, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)
        ' DocParams starts with the current date and the national currency. The date, currency,
        ' rate and analytic handlers update it from then on.
        DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate, BOS.NCC)
        GLE_Entries.DocParams = DocParams

        ConstructExtensionTabedUI(Doc.ExtensionDefinition, TabControl)
        'End Tabeum
        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)

        ' Window settings are stored under the numeric document type. RestoreSettings falls back
        ' to a 1090 by 440 size.
        RegistryKey = CType(DocumentType.MTIncomeDoc, Integer).ToString
        RestoreSettings(1090, 440)
    End Sub

    ''' <summary>
    ''' Starts a new document. The controls are loaded from the new Doc first, and the defaults
    ''' below are then laid over them.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
        LoadDataToControls()
        ' A document created from another one (BaseISN set) keeps the date loaded from Doc. Only a
        ' standalone new document gets today's date.
        If Doc.BaseISN = Guid.Empty Then DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate

        ' The number always comes from the stored next-number parameter, replacing any number
        ' loaded from Doc.
        SetNextDocumentNumber()

        ' Storage and account defaults apply only when the document starts with no rows, so a
        ' document created with rows keeps the values it brought.
        If MTIncomesList.Count = 0 Then
            Dim DefaultStorage As String = BOS.Params.DefaultStorage(BOS.UserId)
            If Not String.IsNullOrWhiteSpace(DefaultStorage) Then DD_Storage.Code = DefaultStorage

            Dim CreditForMTAcc As String = BOS.Params.CreditForMTAcc
            If Not String.IsNullOrWhiteSpace(CreditForMTAcc) Then DD_PartnerSyntAcc.Code = CreditForMTAcc
            Dim DepositMTAcc As String = BOS.Params.DepositMTAcc
            If Not String.IsNullOrWhiteSpace(DepositMTAcc) Then DD_PrePaymentSyntAcc.Code = DepositMTAcc
        End If

        ' For a document dated today the exchange rate is fetched here. The loading flag makes a
        ' failed rate lookup silent instead of showing an error.
        If Doc.DocDate = Settings.HostingEnvironment.CurrentDate Then
            IsProcessingLoadDataToControls = True
            DD_CurrCodeValueChanged()
            IsProcessingLoadDataToControls = False
        End If
        SetExtensionDefaultValues()
        ' The discount handler is attached only after the discount value has been loaded, so
        ' loading never asks for confirmation.
        AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
    End Sub

    ''' <summary>
    ''' Resets the window for another new document after a save. Doc is replaced before the base
    ''' call, and DiscountExists falls back to the parameter alone.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New MTIncomeGE(BOS)
        DiscountExists = ParamAllowDiscountInPurchase
        ConfigureDiscountFieldsAndColumns()
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        MTIncomesList.Clear()

        ' LoadDataToControls is not called on this path, so the VAT sum and the read-only waybill,
        ' invoice and time fields are cleared by hand.
        CE_SummVAT.EditValue = 0D
        TE_WayBillN.Text = ""
        TE_WayBillID.Text = ""

        TE_InvoiceN.Text = ""
        TE_InvoiceID.Text = ""
        ' The time editor's empty masked value.
        TM_ShippingStartTime.EditValue = "  :  "

        ' Unlocks the fields that a posted document had locked.
        SetReadOnlyOnEditOnNewAfterSave(False)
        ' The exchange rate stays editable only for a foreign currency.
        DD_CurrExChngRate.IsReadOnly = (DD_CurrCode.Code = BOS.NCC)
        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
        ' Clearing the pattern code together with the entries list leaves the entries control
        ' empty for the next document.
        GLE_Entries.cmbPatterns.Code = ""
        SetExtensionDefaultValues()
        AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        BarButtonOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Opens a stored document. The discount handler is detached while the controls load, so
    ''' setting CE_DiscountPercent from Doc does not ask for confirmation.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        ' Currency is set to the national currency first. LoadDataToControls then assigns the
        ' document's own currency code.
        DD_CurrCode.Code = BOS.NCC
        RemoveHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        LoadDataToControls()
        ' Drafts and deleted documents stay fully editable; any other stored document has its key
        ' fields locked.
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        ' Records the opening in the history once the controls are loaded.
        WriteInHistory()
    End Sub

    ''' <summary>
    ''' Read-only mode locks every editable control after loading. The discount handler is not
    ''' attached on this path.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DD_Storage.IsReadOnly = True
        CE_DiscountPercent.IsReadOnly = True
        DD_CurrCode.IsReadOnly = True
        DD_CurrExChngRate.IsReadOnly = True
        DD_PartnerCode.IsReadOnly = True
        TE_PartnerName.IsReadOnly = True
        DD_PartnerSyntAcc.IsReadOnly = True
        DD_PrePaymentSyntAcc.IsReadOnly = True
        ' The same count test as in construction, since the analytic dropdowns exist only under
        ' it.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        CB_Comment.IsReadOnly = True
        DD_MTIncomeType.IsReadOnly = True
        DD_VATType.IsReadOnly = True
        CEC_IncludeVATInCost.IsReadOnly = True
        MTIncomeGrid.IsReadOnly = True
        CE_SummVAT.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
        SetExtensionUIReadOnly(True)
    End Sub

    ''' <summary>
    ''' True while code, rather than the user, is filling the controls. DD_CurrCodeValueChanged
    ''' checks it to suppress error dialogs.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False
    ''' <summary>
    ''' The purchase-discount parameter is read once, when the window object is created.
    ''' </summary>
    Private ReadOnly ParamAllowDiscountInPurchase As Boolean = BOS.Params.AllowDiscountInPurchase
    ''' <summary>
    ''' True when purchase discounts are allowed or any loaded row has a discount. It decides
    ''' whether the InitialCost and Discount columns and the discount field are shown.
    ''' </summary>
    Private DiscountExists As Boolean = False
    ''' <summary>
    ''' Copies every Doc field into its control with the loading flag set. The grid source is bound
    ''' only after the list has been refilled.
    ''' </summary>
    Private Sub LoadDataToControls()
        IsProcessingLoadDataToControls = True
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_Storage.Code = .Storage
            DD_CurrCode.Code = .CurrCode
            DD_CurrExChngRate.Rate = .CurrExChngRate
            DD_CurrExChngRate.Base = .CurrExChngBase
            DD_PartnerCode.Code = .PartnerCode
            TE_PartnerName.EditValue = .PartnerName
            DD_PartnerSyntAcc.Code = .PartnerSyntAcc
            DD_PrePaymentSyntAcc.Code = .PrePaymentSyntAcc
            If Doc.ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = Doc.AnalyticGroup1
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = Doc.AnalyticGroup2
                End If
            End If
            CB_Comment.EditValue = .Comment
            ' The RowID counter continues from the stored maximum, so new rows get IDs not yet
            ' used in this document.
            maxRowId = .MaxRowId
            DD_MTIncomeType.Code = .MTIncomeType
            CEC_IncludeVATInCost.IsChecked = .IncludeVATInCost
            DD_VATType.Code = .VATType
            Dim discount As Decimal = 0
            MTIncomesList.Clear()
            For Each row In .MTList
                MTIncomesList.Add(row)
                ' Absolute values keep opposite discounts from cancelling out. Rows with -5 and +5
                ' sum to 10, not 0, so the discount columns stay visible.
                discount += Math.Abs(row.Discount)
            Next
            CE_DiscountPercent.Value = .Discount
            ' DiscountExists must be set before ConfigureDiscountFieldsAndColumns, which reads it.
            DiscountExists = ParamAllowDiscountInPurchase OrElse discount <> 0
            ConfigureDiscountFieldsAndColumns()
            CE_SummVAT.EditValue = .SummVAT
            'GjK - Fields
            TE_WayBillN.Text = Doc.WayBillN
            TE_WayBillID.Text = Doc.WayBillID
            TE_InvoiceN.Text = Doc.InvoiceN
            TE_InvoiceID.Text = Doc.InvoiceID
            DD_ShippingType.Code = Doc.ShippingType
            TE_ShippingAddressStart.Text = Doc.ShippingAddressStart
            CB_ShippingAddressEnd.Text = Doc.ShippingAddressEnd
            DD_TransportType.Code = Doc.TransportType
            TE_TransportOtherCaption.Text = Doc.TransportOtherCaption
            TE_DriverID.Text = Doc.DriverID
            TE_DriverPerson.Text = Doc.DriverPerson
            CB_CarNumber.Text = Doc.CarNumber
            TE_ShippingTrailer.Text = Doc.ShippingTrailer
            DD_ShippingCostsType.Code = Doc.ShippingCostsType
            CE_ShippingCostsSumm.Value = Doc.ShippingCostsSumm
            DC_ShippingStartDate.EditValue = Doc.ShippingStartDate
            TM_ShippingStartTime.EditValue = Doc.ShippingStartTime
            TE_SubmittPerson.Text = Doc.SubmittPerson
            TE_ReceiverPerson.Text = Doc.ReceiverPerson
            'End GjK - Fields
        End With
        ' The grid is bound after the list is refilled. Each later change to the list then reaches
        ' the grid through the BindingList.
        MTIncomeGrid.ItemsSource = MTIncomesList
        With Doc
            Dim EList As New List(Of EntriesRow)()
            ' Each stored entry is passed through Clone(Doc), and the results become the entries
            ' control's rows.
            For Each ER In .GetStoredEntriesList
                EList.Add(ER.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = EList
            ' Extension controls are filled only for documents that have an extension.
            If .HasExtension Then LoadDataToExtensionControls()
        End With
        IsProcessingLoadDataToControls = False
    End Sub

    ''' <summary>
    ''' Sets discount visibility and price headers. With a discount, InitialCost is labelled as the
    ''' price and Cost as the discounted price. Without one, Cost alone carries the price header. A
    ''' foreign currency uses the foreign-currency variants.
    ''' </summary>
    Private Sub ConfigureDiscountFieldsAndColumns()
        If DiscountExists Then
            ' The parent layout item is hidden rather than the editor, so its label disappears
            ' with it.
            CType(CE_DiscountPercent.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
            If DD_CurrCode.Code = BOS.NCC Then
                InitialCostCol.Header = Core.Resources.Price
                CostCol.Header = Core.Resources.DiscountedPrice
            Else
                InitialCostCol.Header = Core.Resources.FCPrice
                CostCol.Header = BusinessObjects.Resources.Resources.DiscountedFCPrice
            End If

        Else
            CType(CE_DiscountPercent.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            If DD_CurrCode.Code = BOS.NCC Then
                CostCol.Header = Core.Resources.Price
            Else
                CostCol.Header = Core.Resources.FCPrice
            End If
        End If
        ' InitialCost and Discount are shown and offered in the column chooser only when discounts
        ' are in use.
        InitialCostCol.Visible = DiscountExists
        InitialCostCol.ShowInColumnChooser = DiscountExists
        DiscountCol.Visible = DiscountExists
        DiscountCol.ShowInColumnChooser = DiscountExists
    End Sub

    ''' <summary>
    ''' A true argument locks the key fields. OnEdit passes it for posted documents; OnNewAfterSave
    ''' passes false to unlock them.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_Storage.IsReadOnly = OnEdit
        'DD_CurrCode'classification 16.07.2019
        DD_CurrCode.IsReadOnly = OnEdit
        'End classification 16.07.2019
        DD_MTIncomeType.IsReadOnly = OnEdit  'classification 18.12.2019

        ' Only income type "1" can make the VAT type editable. The include-VAT-in-cost box is then
        ' editable only when the fields are unlocked and the VAT type is not 3 or 4.
        If DD_MTIncomeType.Code = "1" Then 'classification 18.12.2019
            DD_VATType.IsReadOnly = OnEdit
            If OnEdit Then
                CEC_IncludeVATInCost.IsReadOnly = True
            Else
                CEC_IncludeVATInCost.IsReadOnly = DD_VATType.Code.Inlist("3", "4")
            End If
        Else
            DD_VATType.IsReadOnly = True
            CEC_IncludeVATInCost.IsReadOnly = True
        End If

        CE_SummVAT.IsReadOnly = OnEdit
        CE_DiscountPercent.IsReadOnly = OnEdit
        MTIncomeGrid.IsReadOnly = OnEdit
    End Sub

#Region "EventHandlers"

#Region "PronerCod & Name "
    ''' <summary>
    ''' A valid date refreshes the exchange rate for that date and moves the same date into
    ''' DocParams.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate Then
            If DC_Date.EditValue.HasValue Then
                DD_CurrCodeValueChanged()
                DocParams.ParamDate = DC_Date.EditValue.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty, national or invalid currency fixes the rate at 1/1, locks it and uses national
    ''' headers. A foreign currency unlocks the rate, except on a stored posted document, and
    ''' fetches its rate.
    ''' </summary>
    Private Sub DD_CurrCode_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse DD_CurrCode.Code = BOS.NCC OrElse Not DD_CurrCode.DoValidate() Then
            DD_CurrExChngRate.IsReadOnly = True
            If DiscountExists Then
                InitialCostCol.Header = Core.Resources.Price
                CostCol.Header = Core.Resources.DiscountedPrice
            Else
                CostCol.Header = Core.Resources.Price
            End If
            SummaCol.Header = Core.Resources.Summa
            ' With Rate 1 and Base 1 the rate handler gives ParamCourse 1 / 1 = 1.
            DD_CurrExChngRate.Rate = 1
            DD_CurrExChngRate.Base = 1
        Else
            ' On a stored posted document the rate stays locked, so DD_CurrCodeValueChanged will
            ' not overwrite the stored rate.
            DD_CurrExChngRate.IsReadOnly = Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted
            If DiscountExists Then
                InitialCostCol.Header = Core.Resources.FCPrice
                CostCol.Header = BusinessObjects.Resources.Resources.DiscountedFCPrice
            Else
                CostCol.Header = Core.Resources.FCPrice
            End If
            SummaCol.Header = Core.Resources.FCSumma
            DD_CurrCodeValueChanged()
        End If
        DD_CurrExChngRate.DoValidate()
        ' The account lists are filtered by currency, so they are rebuilt whenever the currency
        ' changes.
        BindPartnerSyntAccDataView()
        ' DocParams gets the national currency whenever the typed code is empty or fails
        ' validation.
        DocParams.ParamCURCode = If(String.IsNullOrWhiteSpace(CType(DD_CurrCode.InnerCodeEdit.EditValue, String)) OrElse Not DD_CurrCode.DoValidate(),
                 BOS.NCC, CType(DD_CurrCode.InnerCodeEdit.EditValue, String))


    End Sub

    ''' <summary>
    ''' Fetches the rate only for a valid foreign currency on a valid date with an editable rate
    ''' field. The buy output goes to Rate and the sell output to Base.
    ''' </summary>
    Private Sub DD_CurrCodeValueChanged()
        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso
                  DD_CurrCode.Code <> BOS.NCC AndAlso
                  DC_Date.DoValidate AndAlso
                  DD_CurrCode.DoValidate() AndAlso
                  Not DD_CurrExChngRate.IsReadOnly Then
            Try
                Dim buy As Decimal
                Dim sell As Decimal
                BOS.CS.GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value, buy, sell, Nothing)
                DD_CurrExChngRate.Rate = buy
                DD_CurrExChngRate.Base = sell
            Catch ex As Exception
                ' Lookup errors are shown only when the user caused the change, not while the
                ' controls are being loaded.
                If Not IsProcessingLoadDataToControls Then Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

#End Region
#Region "GJK EventHandlers"

#Region "ShippingType"
    ''' <summary>
    ''' Shipping type "3" or "4" hides and clears the end address. "3" also hides the transport type
    ''' and start date and time. The cost type is hidden for 1 or 3, and then the transport handler
    ''' runs.
    ''' </summary>
    Private Sub DD_ShippingType_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_ShippingType.EditValueChanged
        Dim _IsVisibleshippingAddressEnd As Boolean = DD_ShippingType.Code = "4"
        Dim _IsVisibleshippingAddressVisible As Boolean = DD_ShippingType.Code = "3"
        'En_yndhanur badarani depqum kam datark hascak chipi defqerum petq che
        'dranum kariqy elmtel en_ynezanoto...
        If _IsVisibleshippingAddressVisible OrElse _IsVisibleshippingAddressEnd Then
            CType(CB_ShippingAddressEnd.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            CB_ShippingAddressEnd.Text = ""
        Else
            CType(CB_ShippingAddressEnd.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
        End If
        If _IsVisibleshippingAddressVisible Then
            CType(DD_TransportType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            CType(DC_ShippingStartDate.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            CType(TM_ShippingStartTime.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
        Else
            CType(DD_TransportType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
            CType(DC_ShippingStartDate.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
            CType(TM_ShippingStartTime.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
        End If
        ' The transport handler called below sets the cost type's visibility again, and its
        ' setting wins. With shipping type 3 and transport type 1 the item ends up visible.
        If (DD_ShippingType.Code.Inlist(1, 3)) Then
            CType(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
        Else
            CType(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
        End If
        DD_TransportType.DoValidate()
        DD_TransportType_EditValueChanged()
    End Sub

#End Region

#Region "ShippingCostsType"

    ''' <summary>
    ''' Forwards to the parameterless overload, which the transport handler also calls.
    ''' </summary>
    Private Sub DD_ShippingCostsType_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_ShippingCostsType.EditValueChanged
        DD_ShippingCostsType_EditValueChanged()
    End Sub

    ''' <summary>
    ''' The cost sum is shown only when shipping type is not "3" and transport type is 1, 6 or 7.
    ''' The cost type's own value does not affect it.
    ''' </summary>
    Private Sub DD_ShippingCostsType_EditValueChanged()
        If DD_ShippingType.Code = "3" OrElse DD_TransportType.Code.Inlist(1, 6, 7) = False Then
            CType(CE_ShippingCostsSumm.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
        Else
            CType(CE_ShippingCostsSumm.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
        End If
        CE_ShippingCostsSumm.DoValidate()
    End Sub

#End Region

#Region "TransportType"
    Private Sub DD_TransportType_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_TransportType.EditValueChanged
        DD_TransportType_EditValueChanged()
    End Sub
    ''' <summary>
    ''' Transport types 1, 6 and 7 show the driver, car and trailer fields. The cost type also needs
    ''' a shipping type other than "1", and the caption field appears only for transport type "4".
    ''' </summary>
    Private Sub DD_TransportType_EditValueChanged()
        Dim TransportDataVisible = If(DD_TransportType.Code.Inlist(1, 6, 7), Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        CType(TE_DriverPerson.Parent, LayoutItemWithRequired).Visibility = TransportDataVisible
        CType(TE_DriverID.Parent, LayoutItemWithRequired).Visibility = TransportDataVisible
        CType(CB_CarNumber.Parent, LayoutItemWithRequired).Visibility = TransportDataVisible
        CType(TE_ShippingTrailer.Parent, LayoutItemWithRequired).Visibility = TransportDataVisible

        If TransportDataVisible = Windows.Visibility.Collapsed OrElse DD_ShippingType.Code = "1" Then
            CType(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
        Else
            CType(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
        End If

        If DD_TransportType.Code <> "4" Then
            CType(TE_TransportOtherCaption.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
        Else
            CType(TE_TransportOtherCaption.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
        End If
        ' Revalidates the fields whose visibility just changed, then refreshes the cost sum's
        ' visibility, which depends on the same codes.
        TE_TransportOtherCaption.DoValidate()
        DD_ShippingCostsType.DoValidate()
        DD_ShippingCostsType_EditValueChanged()
    End Sub
#End Region

#End Region
    ''' <summary>
    ''' The magic button reloads the next number and selects it so it can be typed over at once.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Only reads the next-number parameter. The number is not reserved; AfterStore advances it
    ''' only when the saved number matches it.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = BOS.Params.MTIncomeNumber
    End Sub


    ''' <summary>
    ''' Fills the partner name from the dropdown's comment. When the VAT type is editable, a
    ''' VAT-paying partner moves type 3 or 4 to "2", and any other partner moves a type outside 3
    ''' and 4 to "3".
    ''' </summary>
    Private Sub DD_PartnerCode_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_PartnerCode.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_PartnerCode.Code) Then
            TE_PartnerName.EditValue = DD_PartnerCode.Comment
            TE_PartnerName.DoValidate()
            If Not DD_VATType.IsReadOnly Then  'classification 13.06.2019
                Dim PData = BOS.Cache.Partners.GetPartnerByCode(DD_PartnerCode.Code, True)
                ' A partner missing from the cache leaves the VAT type unchanged.
                If Not PData Is Nothing Then
                    If PData.VATPayer Then
                        If DD_VATType.Code.Inlist("3", "4") Then DD_VATType.Code = "2"
                    Else
                        If Not DD_VATType.Code.Inlist("3", "4") Then DD_VATType.Code = "3"
                    End If
                End If
            End If   'classification 13.06.2019
        End If
        BindPartnerSyntAccDataView()
    End Sub

    ''' <summary>
    ''' Without a partner every account is listed; with one, only partner-identified accounts are.
    ''' Both lists are filtered by the current currency.
    ''' </summary>
    Private Sub BindPartnerSyntAccDataView()
        If String.IsNullOrWhiteSpace(DD_PartnerCode.Code) Then
            DD_PartnerSyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.InnerNode,
                                                                         ChartOfAccountsPartnerIdentType.All, "", DD_CurrCode.Code, False, True)
        Else
            DD_PartnerSyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.InnerNode,
                                                                         ChartOfAccountsPartnerIdentType.PartnerIdent, "", DD_CurrCode.Code, False, True)
        End If
        ' The prepayment account uses the same instance as the partner account.
        DD_PrePaymentSyntAcc.DataView = DD_PartnerSyntAcc.DataView
        ' Revalidating flags an account code that the new filtered list no longer contains.
        DD_PartnerSyntAcc.DoValidate()
        DD_PrePaymentSyntAcc.DoValidate()
    End Sub

    ''' <summary>
    ''' Income type "1" makes the VAT type required and defaults an empty one to "2". Other types
    ''' clear and lock it, and clearing fires the VAT handler, which zeroes the VAT sum.
    ''' </summary>
    Private Sub DD_MTIncomeType_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_MTIncomeType.EditValueChanged
        If DD_MTIncomeType.Code = "1" Then
            DD_VATType.IsRequired = True
            DD_VATType.IsReadOnly = False
            If String.IsNullOrWhiteSpace(DD_VATType.Code) Then DD_VATType.Code = "2"
        Else
            DD_VATType.IsRequired = False
            DD_VATType.IsReadOnly = True
            DD_VATType.Code = ""
        End If
        DD_VATType.DoValidate()
    End Sub
    ''' <summary>
    ''' VAT types 1 and 2 show the VAT column and make the sum editable. Other types zero the sum,
    ''' then uncheck and lock the include-VAT-in-cost box.
    ''' </summary>
    Private Sub DD_VATType_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_VATType.EditValueChanged
        Dim vatVisible = DD_VATType.Code.Inlist(1, 2)
        CE_SummVAT.IsReadOnly = Not vatVisible
        MTIncomeGrid.Grid.Columns("VAT").Visible = vatVisible
        MTIncomeGrid.Grid.Columns("VAT").ShowInColumnChooser = vatVisible
        CalcSummVAT()
        CE_SummVAT.DoValidate()
        If Not vatVisible Then CEC_IncludeVATInCost.IsChecked = False
        CEC_IncludeVATInCost.IsReadOnly = Not vatVisible
    End Sub

    ''' <summary>
    ''' Sums CalcVATAmountByType, rounded to 2 places, over rows with a nonzero Summa and the VAT
    ''' flag set. The result replaces any value typed into CE_SummVAT.
    ''' </summary>
    Private Sub CalcSummVAT()
        If DD_VATType.Code.Inlist(1, 2) Then
            Dim SummVAT As Decimal = 0
            For Each row In MTIncomesList
                If row.Summa <> 0 AndAlso row.VAT Then
                    SummVAT += BOS.CS.CalcVATAmountByType(row.Summa, DD_VATType.Code, 2)
                End If
            Next
            CE_SummVAT.EditValue = SummVAT
        Else
            CE_SummVAT.EditValue = 0D
        End If
    End Sub

#Region "Calculate Discount"
    ''' <summary>
    ''' Acts only when the percent really changes and rows exist. It asks for confirmation when the
    ''' old percent was nonzero or a row already has Cost different from InitialCost. Declining
    ''' restores the old value with the handler detached, so the restore does not re-enter.
    ''' </summary>
    Private Sub CE_DiscountPercent_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs)
        If e.NewValue IsNot Nothing AndAlso CDec(e.NewValue.ToString) <> CDec(If(e.OldValue, 0D).ToString) AndAlso MTIncomesList.Count > 0 Then
            ' CDec of a Nothing old value is 0. With old 0 and every row at InitialCost equal to
            ' Cost, the discount is applied without asking.
            If CDec(e.OldValue) <> 0 OrElse DiscountUsedInList() Then
                If Core.UI.MessageBox.Show(String.Format(Core.Resources.ComfirmDiscountChange), BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    CalculateDiscount(CDec(e.NewValue))
                    CalcSummVAT()
                    MTIncomeGrid.Grid.RefreshData()
                Else
                    RemoveHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
                    CE_DiscountPercent.EditValue = CDec(e.OldValue)
                    CE_DiscountPercent.DoValidate()
                    AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
                End If
            Else
                CalculateDiscount(CDec(e.NewValue))
                CalcSummVAT()
                MTIncomeGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any row whose Cost differs from its InitialCost counts as already discounted.
    ''' </summary>
    Private Function DiscountUsedInList() As Boolean
        For Each row In MTIncomesList
            If row.InitialCost <> row.Cost Then Return True
        Next
        Return False
    End Function

    'METERI Gin - InitialCost, Cost, Summa
    Private Sub CalculateDiscount(ByVal Discount As Decimal)
        ' Example: InitialCost 12.5 at a 10% discount gives Cost 11.25; Quantity 3 then gives
        ' Summa 33.75.
        For Each row In MTIncomesList
            row.Discount = Discount
            row.Cost = (row.InitialCost * (1 - (Discount / 100))).RoundAs(4)
            row.Summa = (row.Quantity * row.Cost).RoundAs(2)
        Next
    End Sub
#End Region

    ''' <summary>
    ''' A new row takes its VAT flag from the VAT type, the next RowID and, when discounts are in
    ''' use, the document discount. e.rowNumber tells the grid where the row landed.
    ''' </summary>
    Private Sub MTIncomeGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles MTIncomeGrid.AddingRow
        Dim newRow As New MTIncomeSpecificationRow(Doc) With {.VAT = DD_VATType.Code.Inlist(1, 2), .RowID = maxRowId}
        If DiscountExists Then
            newRow.Discount = CE_DiscountPercent.Value
        End If
        MTIncomesList.Add(newRow)
        maxRowId += 1

        e.rowNumber = MTIncomesList.Count - 1
    End Sub

    ''' <summary>
    ''' The copy gets a fresh RowID, so RowIDs stay unique within the document, and the VAT total is
    ''' recomputed to include it.
    ''' </summary>
    Private Sub MTIncomeGrid_DublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles MTIncomeGrid.DublicatingRow
        Dim row As MTIncomeSpecificationRow = CType(MTIncomeGrid.Grid.GetRow(e.rowHandle), MTIncomeSpecificationRow)
        If Not row Is Nothing Then
            Dim new_item As New MTIncomeSpecificationRow(Doc)
            row.Clone(new_item)
            new_item.RowID = maxRowId
            MTIncomesList.Add(new_item)
            maxRowId += 1
            e.newRowNumber = MTIncomesList.Count - 1
            CalcSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' Next unused RowID. Single adds increment it, dialogs advance it by AddedRows, and
    ''' FillDocument stores it as Doc.MaxRowId.
    ''' </summary>
    Private maxRowId As Integer
    ''' <summary>
    ''' The dialog receives the list and the grid and adds rows itself. The window only advances the
    ''' RowID counter, refreshes the grid and recomputes VAT.
    ''' </summary>
    Private Sub MTIncomeGrid_AddingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles MTIncomeGrid.AddingRowWithDialog
        Dim VATVisible As Boolean = DD_VATType.Code.Inlist(1, 2)
        Dim dialog = New MTIncomeRowAddEditDialog(DialogWindowMode.NewMode, Me,
                                                  maxRowId, MTIncomesList, MTIncomeGrid, VATVisible, DiscountExists, CE_DiscountPercent.Value, Nothing)
        dialog.Invoke()
        Dim AddedRowsAmount As Integer = dialog.AddedRows
        If AddedRowsAmount <> 0 Then
            maxRowId += AddedRowsAmount
            MTIncomeGrid.Grid.RefreshData()
            CalcSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' Same as the add dialog, but the selected row is passed in as the source to copy.
    ''' </summary>
    Private Sub MTIncomeGrid_DublicatingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles MTIncomeGrid.DublicatingRowWithDialog
        Dim row As MTIncomeSpecificationRow = CType(MTIncomeGrid.Grid.GetRow(e.rowHandle), MTIncomeSpecificationRow)
        Dim VATVisible As Boolean = DD_VATType.Code.Inlist(1, 2)
        Dim dialog = New MTIncomeRowAddEditDialog(DialogWindowMode.NewMode, Me, maxRowId, MTIncomesList, MTIncomeGrid, VATVisible, DiscountExists, CE_DiscountPercent.Value, row)
        dialog.Invoke()
        Dim AddedRowsAmount As Integer = dialog.AddedRows
        If AddedRowsAmount <> 0 Then
            maxRowId += AddedRowsAmount
            MTIncomeGrid.Grid.RefreshData()
            CalcSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' Opens the dialog in view mode when editing is not allowed. Result hands the dialog's outcome
    ''' back to the grid, and the refresh happens only for a confirmed edit.
    ''' </summary>
    Private Sub MTIncomeGrid_EditingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs, ByVal AllowEdit As Boolean, ByRef Result As Boolean) Handles MTIncomeGrid.EditingRowWithDialog
        Dim row As MTIncomeSpecificationRow = CType(MTIncomeGrid.Grid.GetRow(e.rowHandle), MTIncomeSpecificationRow)
        Dim VATVisible As Boolean = DD_VATType.Code.Inlist(1, 2)
        Dim dialog = New MTIncomeRowAddEditDialog(If(AllowEdit, DialogWindowMode.EditMode, DialogWindowMode.ViewMode), Me, maxRowId, MTIncomesList, MTIncomeGrid, VATVisible, DiscountExists, CE_DiscountPercent.Value, row)
        Result = dialog.Invoke.Value
        If AllowEdit Then
            If Result Then
                MTIncomeGrid.Grid.RefreshData()
                CalcSummVAT()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deleting a row changes the VAT total.
    ''' </summary>
    Private Sub MTIncomeGrid_DeletedRow(ByVal sender As Object) Handles MTIncomeGrid.DeletedRow
        CalcSummVAT()
    End Sub
    Private Sub MTIncomeGrid_MovingRowUp(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTIncomeGrid.MovingRowUp
        ' The row handle is turned into list indexes, and the move is applied only while every
        ' list row is visible. With filtering or grouping the move is not applied to the list.
        If MTIncomeTableView.Grid.VisibleRowCount = MTIncomesList.Count Then
            Dim row As MTIncomeSpecificationRow = CType(MTIncomeGrid.Grid.GetRow(e.rowHandle), MTIncomeSpecificationRow)
            If Not row Is Nothing Then
                ' Moving list index 2 up removes it and inserts it at 1. The target lies before
                ' the removed index, so it does not shift.
                Dim listIndex As Integer = MTIncomeGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = MTIncomeGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                MTIncomesList.RemoveAt(listIndex)
                MTIncomesList.Insert(targetIndex, row)
            End If
        End If
    End Sub
    Private Sub MTIncomeGrid_MovingRowDown(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTIncomeGrid.MovingRowDown
        If MTIncomeTableView.Grid.VisibleRowCount = MTIncomesList.Count Then
            Dim row As MTIncomeSpecificationRow = CType(MTIncomeGrid.Grid.GetRow(e.rowHandle), MTIncomeSpecificationRow)
            If Not row Is Nothing Then
                Dim listIndex As Integer = MTIncomeGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                ' Moving list index 2 down: after RemoveAt(2) the old index-3 row moves to 2, so
                ' inserting at 3 places the moved row after it.
                Dim targetIndex As Integer = MTIncomeGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                MTIncomesList.RemoveAt(listIndex)
                MTIncomesList.Insert(targetIndex, row)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the changed row. Cost = InitialCost × (1 − Discount/100), rounded to 4 places,
    ''' and Summa = Quantity × Cost, rounded to 2. Editing Cost or Summa works backwards to the
    ''' discount or initial price.
    ''' </summary>
    Private Sub MTIncomeTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles MTIncomeTableView.CellValueChanged

        Dim row = CType(MTIncomeGrid.Grid.GetRow(e.RowHandle), MTIncomeSpecificationRow)
        If e.Column Is MTCodeCol Then
            Try
                ' Clearing the code resets the material fields and marks the row with MTID -1
                ' while leaving quantity and prices unchanged.
                If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                    row.MTID = -1
                    row.MTName = ""
                    row.UnitBrief = ""
                    row.UnitFraction = False
                    row.SyntAcc = ""
                Else
                    Dim SelectedItem As String = e.Value.ToString
                    Dim material As New Material(BOS, SelectedItem, False, True)
                    row.MTID = material.MTID
                    row.MTName = material.Caption
                    row.UnitBrief = material.UnitBrief
                    row.UnitFraction = material.UnitFraction
                    row.SyntAcc = material.SyntAcc
                    ' A newly chosen material takes the document discount and the material's own
                    ' VAT flag.
                    If DiscountExists Then row.Discount = CE_DiscountPercent.Value
                    row.VAT = material.VAT
                End If
            Catch ex As Exception
                row.MTName = ""
                row.MTID = -1
                row.UnitBrief = ""
                row.UnitFraction = False
                row.Quantity = 0
                row.InitialCost = 0
                row.Discount = 0
                row.Summa = 0
                row.Cost = 0
                Settings.ErrorHandler(ex)
            End Try
        ElseIf e.Column Is QuantityCol Then
            ' Uses the row's current discounted Cost. Quantity 4 at Cost 2.5 gives Summa 10.
            row.Summa = (CDec(e.Value) * row.Cost).RoundAs(2)
            'METERI Gin - InitialCost, Cost, Summa
        ElseIf e.Column Is InitialCostCol Then
            ' InitialCost 20 at a 10% discount gives Cost 18; Quantity 3 then gives Summa 54.
            row.Cost = (CDec(e.Value) * (1 - (row.Discount / 100))).RoundAs(4)
            row.Summa = (row.Quantity * row.Cost).RoundAs(2)
        ElseIf e.Column Is DiscountCol Then
            row.Cost = (row.InitialCost * (1 - (CDec(e.Value) / 100))).RoundAs(4)
            row.Summa = (row.Quantity * row.Cost).RoundAs(2)
        ElseIf e.Column Is CostCol Then
            row.Summa = (row.Quantity * CDec(e.Value)).RoundAs(2)
            ' Without discounts the two prices are kept equal. With discounts, Cost 18 against
            ' InitialCost 20 gives a discount of 10.00. A zero InitialCost leaves the discount
            ' unchanged.
            If Not DiscountExists Then
                row.InitialCost = CDec(e.Value)
            Else
                If row.InitialCost <> 0 Then
                    row.Discount = (100 * (row.InitialCost - CDec(e.Value)) / row.InitialCost).RoundAs(2)
                End If
            End If
            'METERI Gin - InitialCost, Cost, Summa
        ElseIf e.Column Is SummaCol Then
            ' A zero quantity ignores the typed sum and leaves the row unchanged.
            If row.Quantity <> 0 Then
                'METERI Gin - InitialCost, Cost, Summa
                If DiscountExists Then
                    ' Summa 54 with Quantity 3 gives Cost 18. With InitialCost 20 the discount
                    ' becomes 10; with InitialCost 0 and discount 10, InitialCost becomes 18 × 100
                    ' / 90 = 20.
                    row.Cost = (CDec(e.Value) / row.Quantity).RoundAs(4)
                    If row.InitialCost <> 0 Then
                        row.Discount = (100 * (row.InitialCost - row.Cost) / row.InitialCost).RoundAs(2)
                    Else
                        ' A 100% discount would divide by zero, so the discount drops to 0 and
                        ' InitialCost takes the Cost.
                        If row.Discount <> 100 Then
                            row.InitialCost = (row.Cost * 100 / (100 - row.Discount)).RoundAs(4)
                        Else
                            row.Discount = 0
                            row.InitialCost = row.Cost
                        End If
                    End If
                Else
                    row.Cost = (CDec(e.Value) / row.Quantity).RoundAs(4)
                    row.InitialCost = row.Cost
                End If
                'END METERI Gin - InitialCost, Cost, Summa
            End If
        End If
        ' Every cell edit refreshes the grid and recomputes the VAT total.
        MTIncomeGrid.Grid.RefreshData()
        CalcSummVAT()
    End Sub

    ''' <summary> Ապրանքի կարծիքի ջեղեկատվության հաշվարկի հաշվետվության ցուցադրում </summary>
    Private Sub B_OverHeads_Click() Handles B_OverHeads.Click
        ' The cost calculation report needs a stored, posted document. Editing rights in the
        ' report follow the user's cost-calculation access.
        If Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted Then
            Dim report As New MTCostCalculationDataView(Doc.ISN) With {.AllowOperation = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTCostCalculation, False)}
            report.Show(False, True)
        Else
            Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ForReportMustSaveDoc)
        End If
    End Sub

    ''' <summary>
    ''' Rate 390 with Base 100 gives ParamCourse 3.9. DocParams is updated only when the rate passes
    ''' validation.
    ''' </summary>
    Private Sub DD_CurrExChngRate_EditValueChanged(sender As Object, isRateChanged As Boolean, e As EditValueChangedEventArgs) Handles DD_CurrExChngRate.EditValueChanged
        If DD_CurrExChngRate.DoValidate() Then
            DocParams.ParamCourse = DD_CurrExChngRate.Rate / DD_CurrExChngRate.Base
        End If
    End Sub

    ''' <summary>
    ''' Keeps the entries pattern parameters in step with the analytic selection.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    ''' <summary>
    ''' The journals sub-item is always added to the toolbar. Each other button gets links only when
    ''' the user has the matching permission, and the create-based-on button is created only if at
    ''' least one of five target permissions is granted.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        Me.AddRibbonPageGroupReportes()
        Me.AddRibbonPageGroupActions()
        BarSubItemJournals = New BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With
        BarButtonOperJournal = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, True) Then
            With BarButtonOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
                RibbonPageGroupReportes.ItemLinks.Add(.CreateLink())
                Dim journalLink = .CreateLink
                ' MergeItems lets this link merge with matching items in a parent ribbon.
                journalLink.MergeType = BarItemMergeType.MergeItems
                BarSubItemJournals.ItemLinks.Add(journalLink)
            End With
        End If

        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PaymentOrder, True) _
              OrElse BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOverheadExp, True) _
                      OrElse BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTReturnToSupplier, True) _
                      OrElse BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTMove, True) _
                      OrElse BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.CashOutputOrder, True) Then
            BarButtonCreateBasedOnDoc = New BarButtonItem
            With BarButtonCreateBasedOnDoc
                .Content = Core.Resources.CreateBasedOnDoc
                .KeyGesture = New KeyGesture(Key.Y, ModifierKeys.Control Or ModifierKeys.Shift)
                .Glyph = Settings.GetImage("doc_based_on_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png", False, "")
                BarManager.Items.Add(BarButtonCreateBasedOnDoc)
                Me.RibbonPageGroupActions.ItemLinks.Add(.CreateLink())
                Me.Ribbon.ToolbarItemLinks.Add(.CreateLink())
            End With
        End If
        BarButtonJumpTo = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
                Me.RibbonPageGroupActions.ItemLinks.Add(.CreateLink())
                Me.Ribbon.ToolbarItemLinks.Add(.CreateLink())
            End With
        End If
        BarManager.Items.Add(BarSubItemJournals)
        Me.Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())
    End Sub

    Private Sub BarButtonOperJournal_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonOperJournal.ItemClick
        'Mtacov 
        ShowDocReportByISN(NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    ''' <summary>
    ''' Creating documents from this one needs it stored and unchanged. The user may save first, and
    ''' a declined or failed save cancels the action. The menu offers nine document types, each
    ''' carrying its type in Tag.
    ''' </summary>
    Private Sub BarButtonCreateBasedOnDoc_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            If Not Doc.StoredInDb OrElse IsChanged Then
                If Core.UI.MessageBox.Show(Core.Resources.ForActionMustSaveDoc, BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    If Not Me.SaveDocument(False) Then Exit Sub
                Else
                    Exit Sub
                End If
            End If
            Dim contextMenu = New ContextMenu
            With contextMenu
                .FontFamily = New Windows.Media.FontFamily(Settings.GetFontFamily(False))
                .FontSize = Settings.GetFontSize(False)
                ' Document types come from the data provider, so captions follow the stored
                ' comments. The Inlist filter decides which types appear.
                For Each row In BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute(Nothing)
                    If CShort(row.fType).Inlist(CShort(DocumentType.PayOrdDoc), CShort(DocumentType.MTOverheadExpDoc), CShort(DocumentType.MTImportDeclarationDoc), CShort(DocumentType.MTReturnToSupplierDoc), CShort(DocumentType.MTMoveDoc), CShort(DocumentType.CashOutDoc), CShort(DocumentType.MTExpenseDoc), CShort(DocumentType.MTInvoiceDoc), CShort(DocumentType.MTInvoiceRetailDoc)) Then
                        Dim mI = New MenuItem With {.Header = row.fComment, .Tag = row.fType}
                        AddHandler mI.Click, AddressOf CreateNewDocuments
                        .Items.Add(mI)
                    End If
                Next

                .ToolTip = Core.Resources.NewDocuments
                .PlacementTarget = Me
                .Placement = Primitives.PlacementMode.Center
                .VerticalOffset = 0
                .HorizontalOffset = 0
                .IsOpen = True
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Dispatches on the menu item's Tag. Payment and cash-out orders start with zero amounts and
    ''' empty strings, and any failure goes to the error handler.
    ''' </summary>
    Private Sub CreateNewDocuments(sender As Object, e As RoutedEventArgs)
        Try
            Select Case CType(CType(sender, MenuItem).Tag, DocumentType)
                Case DocumentType.MTOverheadExpDoc : CreateNewMTOverHeadExpDocCommon(Doc)
                Case DocumentType.MTImportDeclarationDoc : CreateNewMTImportDeclarationDocCommon(Doc)
                Case DocumentType.MTReturnToSupplierDoc : CreateNewMTReturnToSupplierDocCommon(Doc)
                Case DocumentType.PayOrdDoc : CreateNewPayOrdDocCommon(Doc, 0D, 0D, "")
                Case DocumentType.MTMoveDoc : CreateNewMTMoveDocCommon(Doc)
                Case DocumentType.CashOutDoc : CreateNewCashOutDocCommon(Doc, "", 0D, 0D, "")
                Case DocumentType.MTExpenseDoc : CreateNewMTExpenseDocCommon(Doc)
                Case DocumentType.MTInvoiceDoc : CreateNewMTInvoiceDocCommon(Doc)
                Case DocumentType.MTInvoiceRetailDoc : CreateNewMTInvoiceRetailDocCommon(Doc, True)
            End Select
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the all-documents journal with a range that starts and ends on this document's
        ' date.
        JumpToDocInJournal(Doc.ISN, DocumentType.MTIncomeDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

    ''' <summary>
    ''' Copies the controls back into Doc before storing. An empty date becomes Date.MinValue, and
    ''' the row list is rebuilt from MTIncomesList.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            .DocDate = If(DC_Date.EditValue.HasValue, DC_Date.EditValue.Value, Date.MinValue)
            .Storage = DD_Storage.Code
            .CurrCode = DD_CurrCode.Code
            .CurrExChngRate = DD_CurrExChngRate.Rate
            .CurrExChngBase = DD_CurrExChngRate.Base
            .PartnerCode = DD_PartnerCode.Code
            .PartnerName = TE_PartnerName.Text
            .PartnerSyntAcc = DD_PartnerSyntAcc.Code
            .PrePaymentSyntAcc = DD_PrePaymentSyntAcc.Code
            If Doc.ParamAnalyticsCount <> 0 Then
                Doc.AnalyticGroup1 = DD_AnalyticGroup1.Code
                If Doc.ParamAnalyticsCount = 2 Then Doc.AnalyticGroup2 = DD_AnalyticGroup2.Code
            End If
            .Comment = CB_Comment.Text
            .MaxRowId = maxRowId
            .MTIncomeType = DD_MTIncomeType.Code
            .VATType = DD_VATType.Code
            .IncludeVATInCost = CEC_IncludeVATInCost.IsChecked.Value
            .MTList.Clear()
            For Each row In MTIncomesList
                .MTList.Add(row)
            Next
            .Discount = CE_DiscountPercent.Value
            .SummVAT = CE_SummVAT.Value
            '================GJK=========================================
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                Doc.SetNewEntryList()
                For Each item As EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
                    Doc.AddNewEntry(item)
                Next
            Else
                sr.RegenerateEntries = True
            End If
            '==============End GJK=========================================
            If .HasExtension Then FillExtension()
        End With
    End Sub

    ''' <summary> Փաստաթղթի գրանցումից հետո կատարվող գործողությունների իրականացում: </summary>
    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        ' Advances the next-number parameter only if the saved number equals it after trimming. A
        ' number typed by hand leaves the sequence alone.
        With Doc
            If BOS.Params.MTIncomeNumber.Trim() = .DocNum.Trim() Then
                BOS.Params.MTIncomeNumber = StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
            End If
            ' The discount handler is detached after a store.
            RemoveHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
            WriteInHistory()
            ' Refreshes this document's row in its journal panel, if that panel is open.
            Dim panel = Settings.HostingEnvironment().FindDataViewPanel(dvpID)
            If Not panel Is Nothing Then panel.Update(.ISN, True)
        End With

        BarButtonOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub


#Region "GL ENTRIES"

    ''' <summary>
    ''' Shows the entries control's message for the current row in the status bar.
    ''' </summary>
    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Rebuilds the entries without storing the document and reloads the control only when
    ''' regeneration succeeds.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    ''' <summary> Գրանցումների կառավարման կետի թարմացում ըստ փաստաթղթի: </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        ' Shows Doc's stored entries list directly in the entries control.
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub
#End Region

    ''' <summary> UI-ի դաշտի որոշումն ըստ դաշտի Db անվան</summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Controls.Control
        ' Maps stored field names to their controls. The analytic dropdowns may be Nothing when
        ' analytics are off, and unknown names return Nothing.
        Select Case name
            Case "MTList" : Return MTIncomeGrid
            Case "SummVAT" : Return CE_SummVAT
            Case "PartnerCode" : Return DD_PartnerCode
            Case "PartnerSyntAcc" : Return DD_PartnerSyntAcc
            Case "AnalyticGroup1" : Return DD_AnalyticGroup1
            Case "AnalyticGroup2" : Return DD_AnalyticGroup2
            Case "EntriesEngine" : Return GLE_Entries
            Case Else : Return Nothing
        End Select
    End Function

#Region "PrintPreview"
    Protected Overrides Sub onPrintPreview(ByVal template As QuataVik.Core.Directories.PrintTemplate, ByVal mode As QuataVik.Core.UI.PrintMode)
        ' For an unsaved, draft or deleted document, PartnerID is set to -1 before the preview.
        If Not Doc.StoredInDb OrElse Doc.IsDraftOrDeleted Then
            Doc.PartnerID = -1
        End If
        modDocumentWindow.PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        ' Printing is allowed for this document.
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        ' Printing is allowed even before the first save.
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of QuataVik.Core.Directories.PrintTemplate)
        ' Print templates come from the "D" template cache, keyed by this document type's byte
        ' code.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(CType(DocumentType.MTIncomeDoc, Byte), "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        ' The default template comes from the same cache and key.
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(CType(DocumentType.MTIncomeDoc, Byte), "")
    End Function
#End Region

    Protected Overrides Function AllowChangeGridMode() As Boolean
        ' Lets the user switch the grid's display mode.
        Return True
    End Function

End Class
