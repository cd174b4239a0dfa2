' Edits an invoice-for-payment document in a DevExpress layout: a header with date, number and
' buyer, a General tab, an item tab whose grid is bound to InvoicesList, and supplier and buyer
' tabs. OnNew, OnEdit and OnView each call LoadDataToControls to copy the document into controls;
' OnNew and OnEdit then attach the total and discount handlers, which AfterStore detaches again.
' Grid edits, dropdown picks and barcode entry change rows in InvoicesList and then call
' CalcSummAndSummVAT to rewrite the VAT and total boxes. FillDocument copies the controls back
' into the document. bForB2BDocLoad and the supplier fields must be set before ConstructUI and
' LoadDataToControls run, because both read them.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI.GE
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core.BusinessObjectsServer
Imports System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports QuataVik.Accountant.BusinessObjects.Engines.MTEngine
Imports System.Windows.Threading
Imports DevExpress.Xpf.Editors
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core.DBCache.CacheBase
Imports QuataVik.Core.PersistableObject


''' <summary>
''' Doc and doc below name the same base-class member, since Visual Basic identifiers ignore case.
''' </summary>
Public Class InvoiceForPayWindow
    Inherits PODocumentWindow(Of InvoiceForPay)

#Region "UI Elements"

    ''' <summary>
    ''' The magic button on this field refills it from the number counter in BOS.Params; see
    ''' BE_DocNum_MagicClick.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_Buyer As DropDownControl
    Private WithEvents TE_BarCode As TextEditExt
    Private WithEvents DD_CurrCode As DropDownControl
    Private WithEvents DD_CurrExChngRate As ExchangeRateControl
    Private TE_Contract As TextEditExt
    Private DC_ContractDate As DateEditControl
    Private CB_Comment As ComboBoxEditExt
    Private TE_SupplierName As TextEditExt
    Private TE_SupplierLegalAddress As TextEditExt
    Private WithEvents DDC_SupplierBusinessAddress As DropDownCommentControl
    Private DD_SupplierSettlAcc As DropDownControl
    Private TE_SupplierTaxCode As TextEditExt
    Private CB_SupplierMngPost As ComboBoxEditExt
    Private TE_SupplierMngName As TextEditExt
    Private CB_SupplierChiefAccPost As ComboBoxEditExt
    Private TE_SupplierChiefAccName As TextEditExt
    Private TE_BuyerName As TextEditExt
    Private TE_BuyerLegalAddress As TextEditExt
    Private WithEvents CB_BuyerBusinessAddress As ComboBoxEditExt
    Private DD_BuyerSettlAcc As DropDownControl
    Private WithEvents TE_BuyerTaxCode As ButtonEditExt
    Private CEC_BuyerForeign As CheckEditExt
    Private CB_BuyerMngPost As ComboBoxEditExt
    Private TE_BuyerMngName As TextEditExt
    Private CB_BuyerChiefAccPost As ComboBoxEditExt
    Private TE_BuyerChiefAccName As TextEditExt
    Private WithEvents DD_VATType As DropDownControl
    Private WithEvents CE_DiscountPercent As PopupCalcEditExt

    Private WithEvents DD_Storage As DropDownControl
    Private CE_VATSumma As PopupCalcEditExt
    Private CE_TotalSumma As PopupCalcEditExt

    Private WithEvents InvoiceGrid As DocumentGridControl
    Private WithEvents InvoiceTableView As TableView
    ''' <summary>
    ''' Working list of specification rows and the grid's ItemsSource. Every row operation in this
    ''' window edits this list, and FillDocument rebuilds the document's MTList from it in list
    ''' order, so row moves made here are what gets saved.
    ''' </summary>
    Private InvoicesList As BindingList(Of MTInvoiceRetail.MTInvoiceSpecificationRow)

    Private ItemTypeCol As DocumentGridColumn
    Private StorageCol As DocumentGridColumn
    Private ItemCodeCol As DocumentGridColumn
    Private ItemNameCol As DocumentGridColumn
    Private QuantityCol As DocumentGridColumn
    Private UnitCol As DocumentGridColumn
    Private InitPriceCol As DocumentGridColumn
    Private DiscountCol As DocumentGridColumn
    Private PriceCol As DocumentGridColumn
    Private SummaCol As DocumentGridColumn
    Private WithEvents BarButtonCreateBasedOnDoc As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem
    Private Tabs As DXTabControl
    ''' <summary>
    ''' Position of the item list tab inside Tabs, so the barcode handler can bring that tab forward
    ''' before adding a row.
    ''' </summary>
    Private PriceListTabControlIndex As Integer
    ''' <summary>
    ''' False while CalcSummAndSummVAT writes the total box, so CE_TotalSumma_EditValueChanging
    ''' checks only values typed by the user. It starts False and becomes True at the end of the
    ''' first recalculation.
    ''' </summary>
    Private bValidateTotalSumm As Boolean
    ''' <summary>
    ''' Next RowID to hand out. It is loaded from the document's MaxRowId and written back in
    ''' FillDocument, so IDs stay unique across saves. RowID is the key MTRowFindPredicate uses to
    ''' find a row's entries in MTExpDocSelectedPartiesList.
    ''' </summary>
    Private maxRowId As Integer
    ''' <summary>
    ''' Raised while stored values are copied into controls. DD_CurrCodeValueChanged checks it and
    ''' skips the error dialog when an exchange rate lookup fails during loading.
    ''' </summary>
    Private isProcessingLoadDataToControls As Boolean = False

#End Region

    ''' <summary>
    ''' Decided in LoadDataToControls. It controls whether the discount box and columns are shown,
    ''' whether an InitPrice or Summa edit takes the row discount into account, and whether a
    ''' buyer's sale discount is copied in.
    ''' </summary>
    Private isUsingDiscount As Boolean

    ''' <summary>
    ''' When True, ConstructUI builds no ribbon items and hides the storage, barcode, storage column
    ''' and code column. LoadDataToControls then shows the three supplier fields below, and
    ''' AllowNewAfterSave returns False. It must be set before ConstructUI runs.
    ''' </summary>
    Public bForB2BDocLoad As Boolean = False
    ''' <summary>
    ''' Used only in B2B mode, where LoadDataToControls shows these fields in the read-only supplier
    ''' boxes in place of the company parameters.
    ''' </summary>
    Public SupplierName As String
    Public SupplierTIN As String
    Public SupplierLegalAddress As String

#Region "Events Overrides"
    Protected Overrides ReadOnly Property Caption As String
        Get
            Return Core.Resources.InvoiceForPay
        End Get
    End Property

    ''' <value>Help keyword</value>
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Accounting_Documents_Transfer_Invoice"
        End Get
    End Property

    ''' <summary>
    ''' Builds all controls in a fixed order: header, General tab, item tab, Supplier tab, Buyer
    ''' tab. It then restores the saved window layout. Field references created here are used by
    ''' every later handler.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        ' The ribbon is skipped in B2B mode, so BarButtonJumpTo stays Nothing there; AfterStore
        ' tests for Nothing before enabling it.
        If Not bForB2BDocLoad Then
            AddItemsToRibbon()
            ' An unsaved document has nothing to jump to in the journal; OnNewAfterSave disables
            ' the button again, and AfterStore enables it.
            If Not Doc.StoredInDB Then
                Me.BarButtonJumpTo.IsEnabled = False
            End If
        End If

        Dim HeaderGroup As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
        Me.DC_Date = AddDateControl(HeaderGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        Me.DC_Date.Margin = New Thickness(0, 0, 10, 0)
        ' The maximum length gLenDocNum is the same length AfterStore passes to NextDocNum, so
        ' generated numbers fit the field.
        Me.BE_DocNum = AddButtonEditControl(HeaderGroup, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        Me.BE_DocNum.AllowMagicButton = True
        Me.BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        Me.DD_Buyer = AddDropDownControl(Nothing, Core.Resources.Buyer, False, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True, HorizontalAlignment.Stretch)
        ' The "(F2)" caption matches OnF2, which moves focus to this field; TE_BarCode_KeyDown
        ' handles Enter in it.
        Me.TE_BarCode = AddStringControl(Nothing, Core.Resources.BarCode & " (F2)", False, 20, HorizontalAlignment.Stretch)
        Me.Tabs = AddTabControl(Nothing)
        '////////////////////  Закладка Общее  /////////////////////

        Dim MainTab As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.General, "")
        Me.DD_CurrCode = AddDropDownControl(MainTab, Core.Resources.Curr, True, New Core.UI.Directories.CurrencyDataView(True, False, ""), False, HorizontalAlignment.Stretch)
        Me.DD_CurrExChngRate = AddExchangeRateControl(MainTab, Core.Resources.ExchangeRate, True, HorizontalAlignment.Left)
        Me.TE_Contract = AddStringControl(MainTab, Core.Resources.Contract, False, 50, HorizontalAlignment.Left)
        Me.DC_ContractDate = AddDateControl(MainTab, Core.Resources.ContractDate, False, False, HorizontalAlignment.Left)

        ' Suggestions are the captions of the STDCOMM code-caption cache; any other text up to 255
        ' characters can still be typed.
        CB_Comment = AddComboBoxControl(MainTab, Core.Resources.Comment, 255, False, BOS.Cache.CodeCaptionCache("STDCOMM").GetList().Select(Function(row As BusinessObjects.Directories.CodeCaptionPairsRow) row.Caption), HorizontalAlignment.Stretch)

        '////////////////////  Закладка Материалы  /////////////////////
        Dim MT_Tab As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.ItemList, "")

        ' Read right after AddTabedGroup so that Count - 1 is this tab. With General added first,
        ' the value is 1.
        Me.PriceListTabControlIndex = Tabs.Items.Count - 1
        Dim MT_Tab_L1 As LayoutGroup = AddLayoutGroup(MT_Tab, LayoutGroupView.Group, Orientation.Horizontal, "")
        Me.DD_VATType = AddDropDownControl(MT_Tab_L1, Core.Resources.AAH, True, New VATTypesDataView, False, HorizontalAlignment.Stretch)

        Me.CE_DiscountPercent = AddNumericControl(MT_Tab_L1, Core.Resources.DiscountPercent, False, 6, 2, True, True, HorizontalAlignment.Right)


        Me.DD_Storage = AddDropDownControl(MT_Tab, Core.Resources.Storage, False, New StoragesDataView, False, HorizontalAlignment.Stretch)

        ' Each editor's Parent is collapsed as well, so the labeled layout item disappears and not
        ' only the editor inside it.
        If bForB2BDocLoad Then
            Me.DD_Storage.Visibility = Visibility.Collapsed
            CType(Me.DD_Storage.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
            TE_BarCode.Visibility = Visibility.Collapsed
            CType(TE_BarCode.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
        End If

        ' The grid is marked required; ControlByName returns it for the name "MTList".
        Me.InvoiceGrid = AddGrid(MT_Tab, Core.Resources.ItemList, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)

        With Me.InvoiceGrid
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True
            Me.InvoiceTableView = .View
            .ToolTip = Core.Resources.ItemList

            ' The ItemType value drives which lookup the code column uses, which cells may be
            ' edited in MTInvoiceTableView_ShowingEditor, and how
            ' InvoiceTableView_CellValueChanged resets a row.
            Me.ItemTypeCol = .AddDropDownColumn("ItemType", Core.Resources.TypeWord, New InvoiceRowTypesDataView(BusinessObjects.Common.CommonConst.InvoiceTypes.Invoice), False, False)
            Me.ItemTypeCol.Width = 55

            Me.StorageCol = .AddDropDownColumn("Storage", Core.Resources.Storage, 3, False, DevExpress.Xpf.Editors.GlyphKind.Regular)
            Me.ItemCodeCol = .AddDropDownColumn("ItemCode", Core.Resources.Code, New MaterialsDataView(False, True, False), True, True)
            Me.ItemCodeCol.Width = 125
            Me.ItemNameCol = .AddStringColumn("ItemName", Core.Resources.Name, 255, True)
            Me.ItemNameCol.Width = 225
            Me.UnitCol = .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True)
            ' Quantity and the two price columns keep 4 decimals and Summa keeps 2. These match
            ' the RoundAs(4) and RoundAs(2) calls used wherever prices and sums are computed.
            Me.QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, False, True, False)
            Me.InitPriceCol = .AddNumberColumn("InitPrice", Core.Resources.Price, 18, 4, False, False, True, False)
            Me.DiscountCol = .AddNumberColumn("Discount", Core.Resources.DiscountPercent, 6, 2, True, False, True, False)
            Me.PriceCol = .AddNumberColumn("Price", Core.Resources.DiscountedPrice, 18, 4, False, False, True, False)
            Me.SummaCol = .AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, False, True, True, False)
            ' Per-row VAT flag. Only rows with it set add to the VAT sum in CalcSummAndSummVAT.
            ' DD_VATType_EditValueChanged hides the column unless the VAT type is "1" or "2".
            Dim VATcol = .AddBooleanColumn("VAT", Core.Resources.OptionsVAT)
            VATcol.Width = 45

        End With

        ' In B2B mode rows are not picked from storages or the code lookup, so both columns are
        ' hidden.
        If bForB2BDocLoad Then
            Me.StorageCol.Visible = False

            Me.ItemCodeCol.Visible = False

        End If

        Me.InvoicesList = New BindingList(Of MTInvoiceRetail.MTInvoiceSpecificationRow)

        Me.CE_VATSumma = AddNumericControl(MT_Tab, Core.Resources.SummaVAT, False, 16, 2, False, True, HorizontalAlignment.Right)
        ' Read-only here: the VAT box changes only through recalculation or through
        ' CE_TotalSumma_EditValueChanging, which puts any accepted total adjustment into it.
        Me.CE_VATSumma.IsReadOnly = True
        Me.CE_TotalSumma = AddNumericControl(MT_Tab, Core.Resources.TotalSum, True, 16, 2, False, True, HorizontalAlignment.Right)

        ' Default VAT type for a blank window: "1" under the Georgia localization, "2" otherwise.
        ' LoadDataToControls later replaces it with the document's VATType.
        If SettingsHelper.Localization = Core.Localizations.Georgia Then
            Me.DD_VATType.Code = "1"
        Else
            Me.DD_VATType.Code = "2"
        End If

        '////////////////////  Закладка Поставщик  /////////////////////

        Dim SupplierTab As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.Supplier, "")
        ' Supplier name, legal address and tax code are read-only and are never written back by
        ' FillDocument; LoadDataToControls refills them on every load.
        Me.TE_SupplierName = AddStringControl(SupplierTab, Core.Resources.Name, False, 100, HorizontalAlignment.Stretch)
        Me.TE_SupplierName.IsReadOnly = True
        Me.TE_SupplierLegalAddress = AddStringControl(SupplierTab, Core.Resources.LegalAddresses, False, 255, HorizontalAlignment.Stretch)
        Me.TE_SupplierLegalAddress.IsReadOnly = True

        ' The dropdown lists storages, but the field holds free text; choosing a storage replaces
        ' the text with that storage's address through
        ' DDC_SupplierBusinessAddress_EditKeyValueChanged.
        Me.DDC_SupplierBusinessAddress = AddDropDownCommentControl(SupplierTab, Core.Resources.BusinessAddresses, False, New StoragesDataView(), 255, HorizontalAlignment.Stretch)

        Me.DD_SupplierSettlAcc = AddDropDownControl(SupplierTab, Core.Resources.SettlementAccount, False, New AccountInBanksDataView("", ""), False, HorizontalAlignment.Stretch)
        Me.DD_SupplierSettlAcc.CheckValue = False
        Me.TE_SupplierTaxCode = AddStringControl(SupplierTab, Core.Resources.OptionsTaxCode, False, 20, HorizontalAlignment.Stretch)
        Me.TE_SupplierTaxCode.IsReadOnly = True
        ' Position lists are read once and shared by the supplier and buyer combo boxes below.
        Dim ManagerPositions As IEnumerable(Of String) = BOS.Data().GetManagerPositionsDataProviderInnerDir().Execute(Nothing).Select(Function(row As Core.DirectoriesInner.CodeCaptionPairsRow) row.Caption)
        Me.CB_SupplierMngPost = AddComboBoxControl(SupplierTab, Core.Resources.ManagerPost, 50, False, ManagerPositions, HorizontalAlignment.Stretch)
        Me.TE_SupplierMngName = AddStringControl(SupplierTab, Core.Resources.ManagerFIO, False, 50, HorizontalAlignment.Stretch)
        Dim ChiefAccPositions As IEnumerable(Of String) = BOS.Data().GetChiefAccPositionsDataProviderInnerDir().Execute(Nothing).Select(Function(row As Core.DirectoriesInner.CodeCaptionPairsRow) row.Caption)
        Me.CB_SupplierChiefAccPost = AddComboBoxControl(SupplierTab, Core.Resources.AccountantPost, 50, False, ChiefAccPositions, HorizontalAlignment.Stretch)
        Me.TE_SupplierChiefAccName = AddStringControl(SupplierTab, Core.Resources.ChAccFIO, False, 50, HorizontalAlignment.Stretch)

        '////////////////////  Закладка Покупатель  /////////////////////
        Dim PartnerTab As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.Buyer, "")
        Me.TE_BuyerName = AddStringControl(PartnerTab, Core.Resources.Name, False, 50, HorizontalAlignment.Stretch)
        Me.TE_BuyerLegalAddress = AddStringControl(PartnerTab, Core.Resources.LegalAddresses, False, 255, HorizontalAlignment.Stretch)
        ' The buyer address list starts empty; DD_Buyer_EditValueChanged fills it from the chosen
        ' partner's business addresses.
        Me.CB_BuyerBusinessAddress = AddComboBoxControl(PartnerTab, Core.Resources.BusinessAddresses, 255, False, Nothing, HorizontalAlignment.Stretch)

        ' Built with -1 while no buyer is chosen; DD_Buyer_EditValueChanged replaces the data view
        ' with one built for the partner's PartID.
        Me.DD_BuyerSettlAcc = AddDropDownControl(PartnerTab, Core.Resources.SettlementAccount, False, New PartnerAccountsInBankDataView(-1), False, HorizontalAlignment.Stretch)
        Me.DD_BuyerSettlAcc.CheckValue = False
        Me.TE_BuyerTaxCode = AddButtonEditControl(PartnerTab, Core.Resources.OptionsTaxCode, False, 20, 1, HorizontalAlignment.Left)
        Me.TE_BuyerTaxCode.AllowMagicButton = True
        Me.TE_BuyerTaxCode.MagicToolTip = Core.GE.Resources.GetNameFromTIN
        AddHandler Me.TE_BuyerTaxCode.EditValueChanged, AddressOf UI.CommonEventHandlers.TrimEditValueChanged

        Me.CEC_BuyerForeign = AddBooleanControl(PartnerTab, BusinessObjects.Resources.Resources.ForeignPartner, HorizontalAlignment.Left, False)


        Me.CB_BuyerMngPost = AddComboBoxControl(PartnerTab, Core.Resources.ManagerPost, 50, False, ManagerPositions, HorizontalAlignment.Stretch)
        Me.TE_BuyerMngName = AddStringControl(PartnerTab, Core.Resources.ManagerFIO, False, 50, HorizontalAlignment.Stretch)
        Me.CB_BuyerChiefAccPost = AddComboBoxControl(PartnerTab, Core.Resources.AccountantPost, 50, False, ChiefAccPositions, HorizontalAlignment.Stretch)
        Me.TE_BuyerChiefAccName = AddStringControl(PartnerTab, Core.Resources.ChAccFIO, False, 50, HorizontalAlignment.Stretch)

        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)

        'Store in registry

        Me.RegistryKey = DocumentType.InvoiceForPayDoc.ToString()
        Me.RestoreSettings(1090, 500)

    End Sub

    ''' <summary>
    ''' Fills the supplier tab from company parameters. The settlement account comes from
    ''' GetDefaultSettlementAccount for the current currency, so this must run after DD_CurrCode has
    ''' been loaded. OnNew calls it only for a document without rows.
    ''' </summary>
    Private Sub FillSupplierRekvizits()
        Me.DDC_SupplierBusinessAddress.Text = BOS.Params.CompanyBusAddr
        Me.DD_SupplierSettlAcc.Code = GetDefaultSettlementAccount(Me.DD_CurrCode.Code.Trim())

        Me.CB_SupplierMngPost.EditValue = BOS.Params.ManagerPost
        Me.TE_SupplierMngName.EditValue = BOS.Params.ManagerName
        Me.CB_SupplierChiefAccPost.EditValue = BOS.Params.ChiefAccountantPost
        Me.TE_SupplierChiefAccName.EditValue = BOS.Params.ChiefAccountantName
    End Sub

    ''' <summary>
    ''' Loads the new document first, then overrides its date with today and its number with the
    ''' counter. This order matters because LoadDataToControls would otherwise overwrite both.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls()

        Me.DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate

        SetNextDocumentNumber()

        ' An empty list marks a fresh document. A new document that arrives with rows keeps the
        ' storage and supplier requisites it was loaded with.
        If Me.InvoicesList.Count = 0 Then
            Dim DefaultStorage As String = BOS.Params.DefaultStorage(BOS.UserID)
            If Not String.IsNullOrWhiteSpace(DefaultStorage) Then
                Me.DD_Storage.Code = DefaultStorage
            End If
            FillSupplierRekvizits()
        End If

        ' When the date is today, the rate is fetched again with the loading flag raised, so a
        ' failed lookup does not show an error while the window opens.
        If Me.Doc.DocDate = Settings.HostingEnvironment.CurrentDate Then
            Me.isProcessingLoadDataToControls = True
            DD_CurrCodeValueChanged()
            Me.isProcessingLoadDataToControls = False
        End If

        ' Both handlers are attached only after loading, so the totals and discount set by
        ' LoadDataToControls neither trigger the total check nor ask for discount confirmation.
        AddHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging

        AddHandler Me.CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged

    End Sub

    ''' <summary>
    ''' In B2B mode the window does not move on to a fresh document after saving.
    ''' </summary>
    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return Not bForB2BDocLoad
    End Function

    ''' <summary>
    ''' Replaces the saved document with a new InvoiceForPay before the base call. In this method
    ''' only the number, rows, totals, rate lock, handlers and jump button are changed.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Me.doc = New InvoiceForPay(BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        Me.InvoicesList.Clear()
        Me.CE_VATSumma.EditValue = Decimal.Zero
        Me.CE_TotalSumma.EditValue = Decimal.Zero
        ' The rate is locked when the currency equals BOS.NCC, the same rule
        ' DD_CurrCode_EditValueChanged applies.
        Me.DD_CurrExChngRate.IsReadOnly = Me.DD_CurrCode.Code = BOS.NCC
        ' These AddHandler calls are balanced by the RemoveHandler calls in AfterStore. Visual
        ' Basic does not skip duplicate AddHandler calls, so without the removal each save would
        ' make the handlers run one more time per change.
        AddHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging

        AddHandler Me.CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged

        Me.BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Opens a stored document for editing. LoadDataToControls replaces the currency set just
    ''' before it with the document's CurrCode. The total and discount handlers are attached after
    ''' loading, for the same reason as in OnNew.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        Me.DD_CurrCode.Code = BOS.NCC()
        LoadDataToControls()
        AddHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging
        AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged

        Me.SetFocusOnActivation = Me.BE_DocNum
        WriteDocItemInHistory(Me.Doc)
    End Sub

    ''' <summary>
    ''' Recomputes the VAT and total boxes from InvoicesList. Under VAT type "1" or "2", each row
    ''' with a nonzero Summa and VAT set adds CalcVATAmountByType(Summa) to the VAT. Example: rows
    ''' of 100 with VAT and 50 without; if the VAT call returns 18 for the first row, VAT is 18 and
    ''' the total is 168 under "1", or 150 under "2".
    ''' </summary>
    Private Sub CalcSummAndSummVAT()
        Dim VATSumma As Decimal = 0
        Dim TotalSumma As Decimal = 0
        ' Cleared so the EditValueChanging handler on CE_TotalSumma does not check or reject these
        ' programmatic writes.
        bValidateTotalSumm = False

        If StringExtension.Inlist(Me.DD_VATType.Code.Trim(), "1", "2") Then
            Dim SummaVATcalculated As Decimal

            For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In Me.InvoicesList
                ' Rows with a zero sum or no VAT flag add nothing to VAT, but their Summa still
                ' counts in the total.
                If row.Summa <> Decimal.Zero AndAlso row.VAT Then
                    SummaVATcalculated = BOS.CS().CalcVATAmountByType(row.Summa, Me.DD_VATType.Code, 2)
                    VATSumma = VATSumma + SummaVATcalculated
                End If

                TotalSumma += row.Summa

            Next

            Me.CE_VATSumma.EditValue = VATSumma
            Me.CE_TotalSumma.EditValue = TotalSumma

            ' Only VAT type "1" adds the VAT on top of the row sums.
            If Me.DD_VATType.Code.Trim() = "1" Then
                Me.CE_TotalSumma.EditValue = CDec(Me.CE_TotalSumma.EditValue) + CDec(Me.CE_VATSumma.EditValue)
            End If
        Else
            ' Any other VAT type: VAT is zero and the total is the plain sum of row Summa values.
            Me.CE_VATSumma.EditValue = Decimal.Zero
            For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In Me.InvoicesList

                TotalSumma += row.Summa

            Next
            Me.CE_TotalSumma.EditValue = TotalSumma
        End If
        bValidateTotalSumm = True

    End Sub

    ''' <summary>
    ''' общую сумму и сумму НДС записываем в переменные
    ''' </summary>
    Private Sub CalcInvoiceTotalAndVATSumm(ByRef TotalSumm As Decimal, ByRef VATSumm As Decimal)
        ' Repeats the CalcSummAndSummVAT arithmetic but only returns the figures, without touching
        ' controls or bValidateTotalSumm. CE_TotalSumma_EditValueChanging uses it to compare a
        ' typed total with the computed one.
        Dim vatSumma As Decimal
        Dim totalSumma As Decimal

        If StringExtension.Inlist(Me.DD_VATType.Code.Trim(), "1", "2") Then
            Dim SummaVATcalculated As Decimal

            For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In Me.InvoicesList
                If row.Summa <> Decimal.Zero AndAlso row.VAT Then
                    SummaVATcalculated = BOS.CS().CalcVATAmountByType(row.Summa, Me.DD_VATType.Code, 2)
                    vatSumma += SummaVATcalculated
                End If

                totalSumma += row.Summa

            Next

            VATSumm = vatSumma
            TotalSumm = totalSumma

            If Me.DD_VATType.Code.Trim() = "1" Then
                TotalSumm = totalSumma + VATSumm
            End If
        Else
            VATSumm = Decimal.Zero
            For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In Me.InvoicesList

                totalSumma += row.Summa

            Next
            TotalSumm = totalSumma
        End If
    End Sub

    ''' <summary>
    ''' Shows a document without editing. After loading, every editor and all grid operations are
    ''' locked. The total and discount handlers are never attached in this mode, so no confirmation
    ''' or total check can appear.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()

        Me.BE_DocNum.IsReadOnly = True
        Me.DC_Date.IsReadOnly = True
        Me.DD_Buyer.IsReadOnly = True

        Me.DD_CurrCode.IsReadOnly = True
        Me.DD_CurrExChngRate.IsReadOnly = True
        Me.TE_Contract.IsReadOnly = True
        Me.DC_ContractDate.IsReadOnly = True
        Me.CB_Comment.IsReadOnly = True

        'Supplier
        Me.DDC_SupplierBusinessAddress.IsReadOnly = True
        Me.DD_SupplierSettlAcc.IsReadOnly = True
        Me.CB_SupplierMngPost.IsReadOnly = True
        Me.TE_SupplierMngName.IsReadOnly = True
        Me.CB_SupplierChiefAccPost.IsReadOnly = True
        Me.TE_SupplierChiefAccName.IsReadOnly = True

        'Partner
        Me.TE_BuyerName.IsReadOnly = True
        Me.TE_BuyerLegalAddress.IsReadOnly = True
        Me.CB_BuyerBusinessAddress.IsReadOnly = True
        Me.DD_BuyerSettlAcc.IsReadOnly = True
        Me.TE_BuyerTaxCode.IsReadOnly = True
        Me.CB_BuyerMngPost.IsReadOnly = True
        Me.TE_BuyerMngName.IsReadOnly = True
        Me.CB_BuyerChiefAccPost.IsReadOnly = True
        Me.TE_BuyerChiefAccName.IsReadOnly = True
        Me.CEC_BuyerForeign.IsReadOnly = True


        ' Locking the grid alone is not enough, because the add, edit, delete, duplicate and move
        ' buttons are switched off separately.
        Me.InvoiceGrid.IsReadOnly = True
        Me.InvoiceGrid.AllowAdd = False
        Me.InvoiceGrid.AllowEdit = False
        Me.InvoiceGrid.AllowDelete = False
        Me.InvoiceGrid.AllowDublicate = False
        Me.InvoiceGrid.AllowMoveUp = False
        Me.InvoiceGrid.AllowMoveDown = False

        Me.DD_VATType.IsReadOnly = True
        Me.CE_DiscountPercent.IsReadOnly = True

        Me.DD_Storage.IsReadOnly = True
        Me.TE_BarCode.IsReadOnly = True
        Me.CE_TotalSumma.IsReadOnly = True
        Me.CE_VATSumma.IsReadOnly = True

    End Sub

    ''' <summary>
    ''' Copies the document into the controls with the loading flag raised. Later steps depend on
    ''' earlier ones: rows must be in InvoicesList before GetDiscountUse runs, and the stored totals
    ''' are set last so that nothing computed during loading replaces them.
    ''' </summary>
    Private Sub LoadDataToControls()
        Me.isProcessingLoadDataToControls = True
        With Me.doc
            Me.BE_DocNum.Text = .DocNum
            Me.DC_Date.EditValue = .DocDate

            Me.DD_Buyer.Code = .BuyerCode

            Me.DD_CurrCode.Code = .CurrCode
            Me.DD_CurrExChngRate.Rate = .CurrExChngRate
            Me.DD_CurrExChngRate.Base = .CurrExChngBase
            Me.TE_Contract.Text = .Contract
            Me.DC_ContractDate.EditValue = .ContractDate

            Me.CB_Comment.Text = .Comment

            ' New rows continue numbering from the stored MaxRowId, so their RowID values do not
            ' collide with rows already saved.
            Me.maxRowId = .MaxRowId
            'Supplier
            If bForB2BDocLoad Then

                ' The B2B supplier identity comes from the public fields set by the caller.
                Me.TE_SupplierName.Text = SupplierName
                Me.TE_SupplierTaxCode.Text = SupplierTIN
                Me.TE_SupplierLegalAddress.Text = SupplierLegalAddress
            Else
                ' Outside B2B mode the supplier identity is always taken from the current company
                ' parameters, whatever the stored document held.
                Me.TE_SupplierName.EditValue = BOS.CoreParams().CompanyName
                Me.TE_SupplierLegalAddress.EditValue = BOS.Params().CompanyAddress
                Me.TE_SupplierTaxCode.EditValue = BOS.Params().TaxCode
            End If

            Me.DDC_SupplierBusinessAddress.Text = .SupplierBusinessAddress
            Me.DD_SupplierSettlAcc.Code = .SupplierSettlAcc
            Me.CB_SupplierMngPost.EditValue = .SupplierMngPost
            Me.TE_SupplierMngName.Text = .SupplierMngName
            Me.CB_SupplierChiefAccPost.EditValue = .SupplierChiefAccPost
            Me.TE_SupplierChiefAccName.Text = .SupplierChiefAccName

            'Buyer
            Me.TE_BuyerName.Text = .BuyerName
            Me.TE_BuyerLegalAddress.Text = .BuyerLegalAddress
            Me.CB_BuyerBusinessAddress.Text = .BuyerBusinessAddress
            Me.DD_BuyerSettlAcc.Code = .BuyerSettlAcc
            Me.TE_BuyerTaxCode.Text = .BuyerTaxCode
            Me.CB_BuyerMngPost.EditValue = .BuyerMngPost
            Me.TE_BuyerMngName.Text = .BuyerMngName
            Me.CB_BuyerChiefAccPost.EditValue = .BuyerChiefAccPost
            Me.TE_BuyerChiefAccName.Text = .BuyerChiefAccName
            Me.CEC_BuyerForeign.IsChecked = .BuyerForeign

            ' The list is cleared first so that reloading the same document does not duplicate
            ' rows.
            Me.InvoicesList.Clear()

            For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In .MTList
                Me.InvoicesList.Add(row)
                ' Loaded rows get the same IsStorageRequired = False that new rows get in
                ' InvoiceGrid_AddingRow and AddMTToList.
                row.IsStorageRequired = False
            Next
            ' The list is bound after it is filled.
            Me.InvoiceGrid.ItemsSource = Me.InvoicesList

            Me.DD_VATType.Code = .VATType
            Me.DD_Storage.Code = .Storage
            Me.CE_DiscountPercent.Value = .Discount

            ' Discount controls are shown if the parameter enables discounts or any loaded row
            ' already has Price different from InitPrice. Example: with the parameter off and one
            ' row at InitPrice 200, Price 170, GetDiscountUse returns True and the discount box
            ' and columns appear.
            If BOS.Params().DiscountUse OrElse GetDiscountUse() Then
                Me.isUsingDiscount = True
                CType(CE_DiscountPercent.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
            Else
                Me.isUsingDiscount = False
                CType(CE_DiscountPercent.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
            End If
            ' Hidden columns are also removed from the column chooser, so the user cannot bring
            ' them back while discounts are off.
            Me.InvoiceGrid.Grid.Columns("Discount").Visible = Me.isUsingDiscount
            Me.InvoiceGrid.Grid.Columns("Price").Visible = Me.isUsingDiscount
            Me.DiscountCol.ShowInColumnChooser = Me.isUsingDiscount
            Me.PriceCol.ShowInColumnChooser = Me.isUsingDiscount

            ' Totals come from the stored values and are not recalculated, so a total the user
            ' adjusted within the allowed difference survives reopening.
            Me.CE_TotalSumma.Value = .Summ
            Me.CE_VATSumma.Value = .SummVAT

        End With
        Me.isProcessingLoadDataToControls = False
    End Sub

    ''' <summary>
    ''' Only for an unsaved document: choosing a header storage copies that storage's address into
    ''' the supplier business address. A storage that is missing from the cache or has a blank
    ''' address leaves the current text unchanged.
    ''' </summary>
    Private Sub DD_Storage_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Storage.EditValueChanged
        If Not Doc.StoredInDb AndAlso Not String.IsNullOrWhiteSpace(Me.DD_Storage.Code) Then
            Dim StorageRow As BusinessObjects.Directories.StoragesRow = BOS.Cache.Storages().GetStorageByCode(Me.DD_Storage.Code, True)
            If StorageRow IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(StorageRow.Address) Then
                Me.DDC_SupplierBusinessAddress.Text = StorageRow.Address
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the per-row VAT column only for VAT types "1" and "2", recomputes both boxes and
    ''' revalidates the VAT box.
    ''' </summary>
    Private Sub DD_VATType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_VATType.EditValueChanged
        'Columns VAT  
        Dim ShowVATs As Boolean = StringExtension.Inlist(Me.DD_VATType.Code, "1", "2")
        Me.InvoiceGrid.Grid.Columns("VAT").Visible = ShowVATs
        Me.InvoiceGrid.Grid.Columns("VAT").ShowInColumnChooser = ShowVATs
        CalcSummAndSummVAT()
        Me.CE_VATSumma.DoValidate()
    End Sub
    ''' <summary>
    ''' For a blank currency, BOS.NCC or an invalid code, the rate is locked at 1/1 and the plain
    ''' column headers are used. Any other currency unlocks the rate, switches to the
    ''' foreign-currency headers and fetches the rate. OrElse ensures DoValidate runs only for a
    ''' non-blank code that differs from BOS.NCC.
    ''' </summary>
    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        If String.IsNullOrWhiteSpace(Me.DD_CurrCode.Code) OrElse Me.DD_CurrCode.Code = BOS.NCC OrElse Not Me.DD_CurrCode.DoValidate() Then
            Me.DD_CurrExChngRate.IsReadOnly = True
            Me.InitPriceCol.Header = QuataVik.Core.Resources.Price
            Me.PriceCol.Header = QuataVik.Core.Resources.DiscountedPrice
            Me.SummaCol.Header = QuataVik.Core.Resources.Summa
            Me.DD_CurrExChngRate.Rate = Decimal.One
            Me.DD_CurrExChngRate.Base = Decimal.One
        Else
            ' Unlocked before DD_CurrCodeValueChanged is called, because that method does nothing
            ' while the rate control is read-only.
            Me.DD_CurrExChngRate.IsReadOnly = False

            Me.InitPriceCol.Header = QuataVik.Core.Resources.FCPrice
            Me.PriceCol.Header = QuataVik.Accountant.BusinessObjects.Resources.Resources.FCDiscountPrice
            Me.SummaCol.Header = QuataVik.Core.Resources.FCSumma
            DD_CurrCodeValueChanged()
        End If
        ' Revalidates the rate in both branches, so a rate left invalid by a failed lookup is
        ' flagged.
        Me.DD_CurrExChngRate.DoValidate()
    End Sub

    ''' <summary>
    ''' Fetches the rate again for the new date, but only once the date validates and is not empty.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If Me.DC_Date.DoValidate() Then
            If Me.DC_Date.EditValue IsNot Nothing Then
                DD_CurrCodeValueChanged()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fetches the exchange rate and base for the current currency and date. It does nothing for a
    ''' blank or BOS.NCC currency, an invalid date or currency, or a locked rate control.
    ''' GetExchangeRates fills CurrRate and CurrBase through its ByRef arguments, and Date.MinValue
    ''' is passed as its last argument.
    ''' </summary>
    Private Sub DD_CurrCodeValueChanged()
        Dim CurrRate As Decimal
        Dim CurrBase As Decimal
        If Not String.IsNullOrWhiteSpace(Me.DD_CurrCode.Code) AndAlso Me.DD_CurrCode.Code <> BOS.NCC AndAlso Me.DC_Date.DoValidate() AndAlso Me.DD_CurrCode.DoValidate() AndAlso Not Me.DD_CurrExChngRate.IsReadOnly Then
            Try
                BOS.CS().GetExchangeRates(Me.DD_CurrCode.Code, Me.DC_Date.EditValue.Value, CurrRate, CurrBase, Date.MinValue)
                Me.DD_CurrExChngRate.Rate = CurrRate
                Me.DD_CurrExChngRate.Base = CurrBase
            Catch ex As Exception
                ' A failure is reported only when the call does not come from loading; during
                ' loading the rate fields keep whatever they held.
                If Not Me.isProcessingLoadDataToControls Then
                    Settings.ErrorHandler(ex)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refills the number and selects it, so the user can overtype it at once.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        Me.SetNextDocumentNumber()
        Me.BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Only reads the counter; AfterStore advances it after a save that used it.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        Me.BE_DocNum.EditValue = BOS.Params.InvoiceForPayNumber
    End Sub

    ''' <summary>
    ''' Fills the buyer tab, contract and, with discounts on, the discount from the chosen partner
    ''' record. A blank or invalid code clears the buyer fields instead.
    ''' </summary>
    Private Sub DD_Buyer_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Buyer.EditValueChanged
        If Not String.IsNullOrWhiteSpace(Me.DD_Buyer.Code) AndAlso Me.DD_Buyer.DoValidate() Then
            Dim PartnerDoc As New Partner(BOS, Me.DD_Buyer.Code, True)
            ' Name and tax code are overwritten only under the Georgia localization or while the
            ' field is editable, so text the user cannot change is left as loaded.
            If SettingsHelper.Localization = Core.Localizations.Georgia OrElse Not Me.TE_BuyerName.IsReadOnly Then
                Me.TE_BuyerName.Text = PartnerDoc.Caption
            End If

            Me.TE_BuyerLegalAddress.Text = PartnerDoc.Address

            Me.CB_BuyerBusinessAddress.Text = PartnerDoc.BusinessAddress
            ' Address suggestions become the partner's own business addresses.
            Me.CB_BuyerBusinessAddress.ItemsSource = PartnerDoc.PartnerBusinessAddresses.Select(Function(row As Partner.PartnerBusinessAddressRow) row.Caption)
            Me.CEC_BuyerForeign.IsChecked = PartnerDoc.Foreign

            Me.DD_BuyerSettlAcc.Code = PartnerDoc.DefaultSettlementAccount
            ' The account list is rebuilt for this partner's PartID, so only that partner's
            ' accounts are offered.
            Me.DD_BuyerSettlAcc.DataView = New PartnerAccountsInBankDataView(PartnerDoc.PartID)

            If SettingsHelper.Localization = Core.Localizations.Georgia OrElse Not Me.TE_BuyerTaxCode.IsReadOnly Then
                Me.TE_BuyerTaxCode.Text = PartnerDoc.TaxCode
            End If
            Me.CB_BuyerMngPost.EditValue = PartnerDoc.ManagerPost
            Me.TE_BuyerMngName.Text = PartnerDoc.ManagerFIO
            Me.CB_BuyerChiefAccPost.EditValue = PartnerDoc.ChiefaccPost
            Me.TE_BuyerChiefAccName.Text = PartnerDoc.ChiefaccFIO
            Me.TE_Contract.Text = PartnerDoc.Contract
            Me.DC_ContractDate.EditValue = PartnerDoc.ContractDate
            ' The buyer's sale discount is copied only while discounts are shown. Changing
            ' CE_DiscountPercent here can trigger CE_DiscountPercent_EditValueChanged and its
            ' confirmation.
            If Me.isUsingDiscount Then
                Me.CE_DiscountPercent.EditValue = PartnerDoc.SaleDiscountPercent
            End If
            PartnerDoc = Nothing
        Else
            ' Clearing follows the same localization and read-only rule as filling.
            If SettingsHelper.Localization = Core.Localizations.Georgia OrElse Not Me.TE_BuyerName.IsReadOnly Then
                Me.TE_BuyerName.Text = ""
            End If
            Me.TE_BuyerLegalAddress.Text = ""
            Me.CB_BuyerBusinessAddress.Text = ""
            Me.CB_BuyerBusinessAddress.ItemsSource = Nothing
            Me.DD_BuyerSettlAcc.Code = ""
            If SettingsHelper.Localization = Core.Localizations.Georgia OrElse Not Me.TE_BuyerTaxCode.IsReadOnly Then
                Me.TE_BuyerTaxCode.Text = ""
            End If
            Me.CB_BuyerMngPost.EditValue = ""
            Me.TE_BuyerMngName.Text = ""
            Me.CB_BuyerChiefAccPost.EditValue = ""
            Me.TE_BuyerChiefAccName.Text = ""
            ' Resets to the same -1 data view ConstructUI uses when no buyer is chosen.
            Me.DD_BuyerSettlAcc.DataView = New PartnerAccountsInBankDataView(-1)
        End If

    End Sub

    ''' <summary>
    ''' Builds the row the grid adds. It refuses with an error while the date is invalid, because
    ''' prices and stock lists depend on the date. Throwing aborts the add.
    ''' </summary>
    Private Sub InvoiceGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles InvoiceGrid.AddingRow
        If Not Me.DC_Date.DoValidate() Then
            Me.SetFocus(Me.DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        Dim Row As New MTInvoiceRetail.MTInvoiceSpecificationRow(Me.Doc)

        Row.IsStorageRequired = False
        Row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials)
        Row.Storage = Me.DD_Storage.Code
        Row.Discount = Me.CE_DiscountPercent.Value
        ' VAT starts set only when the header VAT type is "1" or "2".
        Row.VAT = StringExtension.Inlist(Me.DD_VATType.Code, "1", "2")
        ' The RowID is taken before maxRowId is incremented, so the first new row in a document
        ' with MaxRowId 7 gets 7 and the next one gets 8.
        Row.RowID = maxRowId
        Me.InvoicesList.Add(Row)
        maxRowId += 1
        ' Reports the list index of the new row, which is the last one.
        e.rowNumber = Me.InvoicesList.Count - 1
    End Sub

    ''' <summary>
    ''' Opens a modal browser for the code or storage cell of the clicked row, chosen by the row's
    ''' ItemType. A picked value is returned in e.newValue. Afterwards the grid is refreshed and the
    ''' totals recomputed. Any exception is passed to Settings.ErrorHandler.
    ''' </summary>
    Private Sub InvoiceGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles InvoiceGrid.ClickDropDown
        Try
            Dim curRow As MTInvoiceRetail.MTInvoiceSpecificationRow = DirectCast(Me.InvoiceGrid.Grid.GetRow(e.rowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)

            ' In the code column, service rows browse services and material rows browse the stock
            ' available on the document date; any other row type browses fixed asset folders.
            If e.column Is Me.ItemCodeCol Then

                If curRow IsNot Nothing AndAlso curRow.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Services) Then
                    Dim dv As IDataView = New ServicesDataView(True, True)
                    Dim MB As New ModalBrowser(dv, False)
                    MB.LookUpValue = e.value
                    MB.Owner = e.Owner
                    MB.Left = e.Left
                    MB.Top = e.Top
                    MB.SearchString = e.value

                    If MB.Show(e.UpClick) Then
                        e.newValue = dv.ValueMember(MB.SelectedRowIndex)
                    End If
                ElseIf curRow IsNot Nothing AndAlso curRow.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    If Not Me.DC_Date.DoValidate() Then
                        Throw New ASException(Core.Resources.ValidateEmptyDate)
                    End If
                    Dim dv As IDataView
                    ' A blank currency or BOS.NCC passes "1" with the currency code; any other
                    ' currency passes "3".
                    If Me.DD_CurrCode.Code = BOS.NCC OrElse String.IsNullOrWhiteSpace(Me.DD_CurrCode.Code) Then
                        dv = New MTAvailabilityListDataView(Me.DC_Date.EditValue.Value, curRow.Storage, "1", Me.DD_CurrCode.Code)
                    Else
                        dv = New MTAvailabilityListDataView(Me.DC_Date.EditValue.Value, curRow.Storage, "3", Me.DD_CurrCode.Code)

                    End If

                    Dim MB As New ModalBrowser(dv, False)
                    MB.LookUpValue = e.value
                    MB.Owner = e.Owner
                    MB.Left = e.Left
                    MB.Top = e.Top
                    MB.SearchString = e.value

                    If MB.Show(e.UpClick) Then
                        e.newValue = dv.ValueMember(MB.SelectedRowIndex)
                    End If
                Else

                    ' Rows that are neither services nor materials use the fixed asset folder
                    ' browser, with the same arguments as ChangeItemCodeColumnAdditonalView.
                    Dim dv As IDataView = New FACardFoldersDataView("4", True)
                    Dim MB As New ModalBrowser(dv, False)
                    MB.LookUpValue = e.value
                    MB.Owner = e.Owner
                    MB.Left = e.Left
                    MB.Top = e.Top
                    MB.SearchString = e.value

                    If MB.Show(e.UpClick) Then
                        e.newValue = dv.ValueMember(MB.SelectedRowIndex)
                    End If

                End If
            ElseIf e.column Is Me.StorageCol Then
                ' Only material rows have a storage to pick; for other rows the click returns
                ' before the refresh and recalculation.
                If curRow Is Nothing OrElse curRow.ItemType <> CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    Return
                End If

                Dim dv As IDataView = New StoragesDataView()
                Dim MB As New ModalBrowser(dv, False)
                MB.LookUpValue = e.value
                MB.Owner = e.Owner
                MB.Left = e.Left
                MB.Top = e.Top
                MB.SearchString = e.value

                If MB.Show(e.UpClick) Then
                    e.newValue = dv.ValueMember(MB.SelectedRowIndex)
                End If
            End If
            ' Runs after every branch that did not return, so the totals reflect any value the
            ' browser put into the cell.
            Me.InvoiceGrid.Grid.RefreshData()
            CalcSummAndSummVAT()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the row has left the list, so the totals are computed without it.
    ''' </summary>
    Private Sub InvoiceGrid_DeletedRow(sender As Object) Handles InvoiceGrid.DeletedRow
        CalcSummAndSummVAT()
    End Sub

    ''' <summary>
    ''' Runs while the row can still be read: its selected parties are removed by RowID, so no
    ''' selections remain for a row that no longer exists.
    ''' </summary>
    Private Sub InvoiceGrid_DeletingRow(sender As Object, e As DocumentGridDeletingRowEventArgs) Handles InvoiceGrid.DeletingRow
        Dim row As MTInvoiceRetail.MTInvoiceSpecificationRow = DirectCast(InvoiceGrid.Grid.GetRow(e.rowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)
        If row IsNot Nothing Then
            Dim Predicate As New BusinessObjects.Engines.MTRowFindPredicate(row.RowID)
            CType(Me.doc, MTInvoiceRetail).MTExpDocSelectedPartiesList.RemoveAll(AddressOf Predicate.FindGridRowInList)
        End If

    End Sub

    ''' <summary>
    ''' Works only when every list row is visible. The row is moved by the list indexes of the row
    ''' and its displayed neighbour, because a sorted grid's row handle is not the list index.
    ''' </summary>
    Private Sub InvoiceGrid_MovingRowUp(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles InvoiceGrid.MovingRowUp
        If Me.InvoiceTableView.Grid.VisibleRowCount = Me.InvoicesList.Count Then
            Dim Row As MTInvoiceRetail.MTInvoiceSpecificationRow = DirectCast(Me.InvoiceGrid.Grid.GetRow(e.rowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)
            If Row IsNot Nothing Then
                ' Example with sorting: if row handle 2 shows list index 5 and handle 1 shows list
                ' index 0, the row is removed at 5 and inserted at 0. Unsorted, for [a,b,c,d],
                ' moving c (index 2) up removes it and inserts it at 1, giving [a,c,b,d].
                Dim listIndex As Integer = Me.InvoiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = Me.InvoiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                Me.InvoicesList.RemoveAt(listIndex)
                Me.InvoicesList.Insert(targetIndex, Row)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors MovingRowUp with the neighbour below. For [a,b,c,d], moving b (index 1) down uses
    ''' target 2: after the removal the list is [a,c,d], and inserting at 2 gives [a,c,b,d].
    ''' </summary>
    Private Sub InvoiceGrid_MovingRowDown(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles InvoiceGrid.MovingRowDown
        If Me.InvoiceTableView.Grid.VisibleRowCount = Me.InvoicesList.Count Then
            Dim Row As MTInvoiceRetail.MTInvoiceSpecificationRow = DirectCast(Me.InvoiceGrid.Grid.GetRow(e.rowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)
            If Row IsNot Nothing Then
                Dim listIndex As Integer = Me.InvoiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = Me.InvoiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                Me.InvoicesList.RemoveAt(listIndex)
                Me.InvoicesList.Insert(targetIndex, Row)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the code column's lookup in step with the focused row's type, so typing a code checks
    ''' it against the right directory.
    ''' </summary>
    Private Sub InvoiceTableView_FocusedRowHandleChangedEventArgs(sender As Object, e As FocusedRowHandleChangedEventArgs) Handles InvoiceTableView.FocusedRowHandleChanged
        Dim CurrentRowHandle = Me.InvoiceTableView.FocusedRowHandle

        Dim row As MTInvoiceRetail.MTInvoiceSpecificationRow = DirectCast(Me.InvoiceGrid.Grid.GetRow(CurrentRowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)
        If row IsNot Nothing Then
            ChangeItemCodeColumnAdditonalView(row.ItemType)
        End If
    End Sub

    ''' <summary>
    ''' Sets the code column's data view for a row type. An unknown type leaves the current view
    ''' unchanged.
    ''' </summary>
    Private Sub ChangeItemCodeColumnAdditonalView(ByVal TypeValue As String)
        If TypeValue = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
            Me.ItemCodeCol.DataView = New MaterialsDataView(False, True, False)
        ElseIf TypeValue = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Services) Then
            Me.ItemCodeCol.DataView = New ServicesDataView(True, False)
        ElseIf TypeValue = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.FixedAssets) Then
            Me.ItemCodeCol.DataView = New FACardFoldersDataView("4", True)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the edited row consistent after any cell change: it resets dependent fields, fills
    ''' item data, keeps party selections valid, and derives price, discount or sum from the edited
    ''' value. It always ends with a grid refresh and a recalculation of both totals.
    ''' </summary>
    Private Sub InvoiceTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles InvoiceTableView.CellValueChanged
        Dim row As MTInvoiceRetail.MTInvoiceSpecificationRow = DirectCast(Me.InvoiceGrid.Grid.GetRow(e.RowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)
        If row IsNot Nothing Then

            If e.Column Is Me.ItemTypeCol Then
                ' A real type change clears the item, prices, quantity and accounts, because none
                ' of them apply to the new type.
                If e.OldValue.ToString().Trim() <> e.Value.ToString().Trim() Then
                    row.Storage = ""
                    row.ItemCode = ""
                    row.ItemID = -1
                    row.ItemName = ""
                    row.Quantity = Decimal.Zero
                    row.Summa = Decimal.Zero
                    row.Price = Decimal.Zero
                    row.InitPrice = Decimal.Zero

                    row.IncomeSyntAcc = ""
                    row.ExpenseSyntAcc = ""
                    row.ExpenseMethod = ""
                    row.UnitBrief = ""
                    row.UnitFraction = False
                    row.ServCode = ""
                    row.ServID = -1
                    row.MTID = -1
                    row.MTCode = ""
                    ' New material rows start with automatic party selection; other types have no
                    ' party method.
                    row.PartyMethod = If(row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials), Core.Resources.AutoSelection, "")
                    ' A row that was material loses its party selections, which only material rows
                    ' use.
                    If e.OldValue.ToString() = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                        Dim RowFindPredicate As New BusinessObjects.Engines.MTRowFindPredicate(row.RowID)
                        CType(Me.doc, MTInvoiceRetail).MTExpDocSelectedPartiesList.RemoveAll(AddressOf RowFindPredicate.FindGridRowInList)
                    End If

                    ' A row that becomes material gets the sale expense and income accounts from
                    ' the parameters.
                    If e.Value.ToString() = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                        row.ExpenseSyntAcc = BOS.Params().MTSaleExpenseAcc
                        row.IncomeSyntAcc = BOS.Params().MTSaleIncomeAcc
                    End If

                    ' A value that is not one of the three known types is rejected by restoring
                    ' the old type on the row.
                    If e.Value.ToString() <> CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) AndAlso e.Value.ToString() <> CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Services) AndAlso e.Value.ToString() <> CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.FixedAssets) Then
                        row.ItemType = CStr(e.OldValue)
                    End If

                    ' A material row needs a storage, so the header storage is used when the row
                    ' has none.
                    If row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) AndAlso String.IsNullOrWhiteSpace(row.Storage) Then
                        row.Storage = Me.DD_Storage.Code
                    End If

                    ' Refreshes the code lookup to match the new type, the same as moving focus to
                    ' the row would.
                    ChangeItemCodeColumnAdditonalView(e.Value.ToString())

                End If
            ElseIf e.Column Is Me.ItemCodeCol Then
                Try
                    ' The predicate matches this row's entries in the selected parties list by
                    ' RowID.
                    Dim RowFindPredicate As New BusinessObjects.Engines.MTRowFindPredicate(row.RowID)

                    'value == null или пустая
                    If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString()) Then

                        ' An emptied code clears every item field and drops the row's party
                        ' selections.
                        CType(Me.doc, MTInvoiceRetail).MTExpDocSelectedPartiesList.RemoveAll(AddressOf RowFindPredicate.FindGridRowInList)

                        row.MTID = -1
                        row.ServID = -1
                        row.InvNumID = -1
                        row.MTCode = ""
                        row.ServCode = ""
                        row.InvNumCode = ""
                        row.ItemName = ""
                        row.UnitBrief = ""
                        row.UnitFraction = False
                        row.ExpenseMethod = ""
                        row.Price = Decimal.Zero
                        row.InitPrice = Decimal.Zero
                        row.Summa = Decimal.Zero
                        row.PartyMethod = If(row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials), Core.Resources.AutoSelection, "")

                    ElseIf e.OldValue Is Nothing OrElse e.OldValue.ToString().Trim() <> e.Value.ToString().Trim() Then 'value НЕ равен predValue
                        ' When a material row's code changes from one non-blank value to another,
                        ' the selections made for the old material are dropped and the row goes
                        ' back to automatic selection.
                        If row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) AndAlso e.OldValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.OldValue.ToString()) AndAlso e.OldValue.ToString().Trim() <> e.Value.ToString().Trim() Then
                            CType(Me.doc, MTInvoiceRetail).MTExpDocSelectedPartiesList.RemoveAll(AddressOf RowFindPredicate.FindGridRowInList)
                            row.PartyMethod = Core.Resources.AutoSelection
                        End If

                        Dim Code As String = e.Value.ToString()

                        ' Looks for another row of the same type with the same code, ignoring
                        ' trailing spaces. Example: "A10 " matches "A10" in another material row
                        ' but not in a service row. Answering No clears this row and stops; Yes
                        ' keeps the duplicate, and only the first match is asked about.
                        For Each CurrRow As MTInvoiceRetail.MTInvoiceSpecificationRow In InvoicesList
                            If Not Object.ReferenceEquals(row, CurrRow) AndAlso RTrim(Code) = RTrim(CurrRow.ItemCode) AndAlso CurrRow.ItemType = row.ItemType Then
                                Dim Msg As String
                                If row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                                    Msg = BusinessObjects.Resources.Resources.MTCodeRepeatedInList
                                ElseIf row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Services) Then
                                    Msg = BusinessObjects.Resources.Resources.ServCodeRepeatedInList
                                Else
                                    Msg = BusinessObjects.Resources.Resources.InvNumCodeRepeatedInList
                                End If
                                If UI.MessageBox.Show(String.Format(Msg, Code), CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                    row.ItemCode = ""
                                    row.ItemID = -1
                                    row.ItemName = ""
                                    row.Quantity = Decimal.Zero
                                    row.Summa = Decimal.Zero
                                    row.InitPrice = Decimal.Zero
                                    row.Price = Decimal.Zero
                                    row.IncomeSyntAcc = ""
                                    row.ExpenseSyntAcc = ""
                                    row.ExpenseMethod = ""
                                    row.UnitBrief = ""
                                    row.UnitFraction = False
                                    row.ServCode = ""
                                    row.ServID = -1
                                    row.MTID = -1
                                    row.MTCode = ""
                                    row.InvNumCode = ""
                                    row.InvNumID = -1
                                    row.PartyMethod = If(row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials), Core.Resources.AutoSelection, "")
                                    Me.InvoiceGrid.Grid.RefreshData()
                                    Return
                                End If
                                Exit For
                            End If
                        Next

                        ' A currency equal to BOS.NCC passes "1" to GetItemPriceByDate; any other
                        ' passes "3".
                        Dim CurrencyCodeId As String
                        If Me.DD_CurrCode.Code = BOS.NCC Then
                            CurrencyCodeId = "1"
                        Else
                            CurrencyCodeId = "3"
                        End If

                        Select Case row.ItemType

                            Case CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials)
                                Dim MT As New Material(BOS, Code, False, True)

                                With row
                                    .ItemName = MT.Caption
                                    .MTCode = Code
                                    .MTID = MT.MTID()
                                    .UnitBrief = MT.UnitBrief
                                    .UnitFraction = MT.UnitFraction
                                    .ServID = -1
                                    .ServCode = ""
                                    .InvNumCode = ""
                                    .InvNumID = -1
                                    .ExpenseMethod = MT.ExpenseMethod
                                    .VAT = MT.VAT
                                    ' Looks up the price for the document date, then applies the
                                    ' row discount. Example: InitPrice 200 with Discount 15 gives
                                    ' Price 170.0000; with Quantity 3, Summa is 510.00.
                                    .InitPrice = BOS.CS().GetItemPriceByDate(Me.DC_Date.EditValue.Value, 1, CurrencyCodeId, Me.DD_CurrCode.Code, .MTID)
                                    .Price = (.InitPrice - (.InitPrice * .Discount) / 100).RoundAs(4)
                                    .Summa = (.Price * .Quantity).RoundAs(2)

                                    .PartyMethod = Core.Resources.AutoSelection

                                End With

                            Case CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Services)
                                Dim Service As New Service(BOS, Code, False, True)
                                With row
                                    ' FullCaption is preferred, and Caption is used when
                                    ' FullCaption is blank.
                                    .ItemName = If(String.IsNullOrWhiteSpace(Service.FullCaption), Service.Caption, Service.FullCaption)
                                    .MTCode = ""
                                    .MTID = -1
                                    .UnitBrief = Service.UnitBrief
                                    .UnitFraction = Service.UnitFraction
                                    .ServID = Service.ServID
                                    .ServCode = Code
                                    .InvNumCode = ""
                                    .InvNumID = -1
                                    .InitPrice = BOS.CS().GetItemPriceByDate(Me.DC_Date.EditValue.Value, 2, CurrencyCodeId, Me.DD_CurrCode.Code, .ServID)
                                    .Price = (.InitPrice - (.InitPrice * .Discount) / 100).RoundAs(4)
                                    .Summa = (.Price * .Quantity).RoundAs(2)
                                    .ExpenseSyntAcc = ""
                                    .IncomeSyntAcc = Service.SyntAcc
                                    .VAT = Service.VAT
                                    .PartyMethod = ""
                                End With

                            Case CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.FixedAssets)
                                ' Fixed assets are loaded by code. Their income account comes from
                                ' ProfitsAccFromFASale.
                                Dim InvNum As New InvNum(BOS)
                                InvNum.Load(Code)

                                With row
                                    .ItemName = If(String.IsNullOrWhiteSpace(InvNum.FullCaption), InvNum.Caption, InvNum.FullCaption)
                                    .MTCode = ""
                                    .MTID = -1
                                    .UnitBrief = ""
                                    .UnitFraction = False
                                    .ServID = -1
                                    .ServCode = ""
                                    .InvNumCode = Code
                                    .InvNumID = InvNum.InvNumID
                                    .ExpenseSyntAcc = ""
                                    .IncomeSyntAcc = BOS.Params().ProfitsAccFromFASale
                                    .PartyMethod = ""

                                End With

                        End Select

                    End If

                Catch ex As Exception
                    ' Any failure while loading item data leaves the row cleared rather than half
                    ' filled.
                    With row
                        .MTID = -1
                        .ServID = -1
                        .MTCode = ""
                        .ServCode = ""
                        .ItemName = ""
                        .ItemID = -1
                        .UnitBrief = ""
                        .UnitFraction = False
                        .Quantity = Decimal.Zero
                        .Price = Decimal.Zero
                        .InitPrice = Decimal.Zero
                        .Summa = Decimal.Zero
                        .PartyMethod = If(row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials), Core.Resources.AutoSelection, "")

                    End With
                End Try

            ElseIf e.Column Is Me.StorageCol Then

                ' A new storage invalidates parties chosen from the old one, so a material row
                ' with selected parties returns to automatic selection.
                If row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) AndAlso row.PartyMethod = Core.Resources.PartySelected Then
                    Dim RowFindPredicate As New BusinessObjects.Engines.MTRowFindPredicate(row.RowID)
                    CType(Me.doc, MTInvoiceRetail).MTExpDocSelectedPartiesList.RemoveAll(AddressOf RowFindPredicate.FindGridRowInList)
                    row.PartyMethod = Core.Resources.AutoSelection
                End If
            ElseIf e.Column Is Me.QuantityCol Then

                ' Changing a nonzero quantity on a row with selected parties tells the user and
                ' drops the selections. The first quantity entered, where the old value is 0,
                ' keeps them.
                If row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) AndAlso CDec(e.OldValue) <> CDec(e.Value) AndAlso CDec(e.OldValue) <> 0 AndAlso row.PartyMethod = Core.Resources.PartySelected Then
                    UI.MessageBox.Show(BusinessObjects.Resources.Resources.ForRowSelectedParties, CommonConst.ProgramName(), MessageBoxButton.OK, MessageBoxImage.Information)
                    Dim RowFindPredicate As New BusinessObjects.Engines.MTRowFindPredicate(row.RowID)
                    CType(Me.doc, MTInvoiceRetail).MTExpDocSelectedPartiesList.RemoveAll(AddressOf RowFindPredicate.FindGridRowInList)
                    row.PartyMethod = Core.Resources.AutoSelection
                End If
                ' The new quantity is taken from e.Value because it is the edited value. Example:
                ' 2.5 at Price 12.3456 gives 30.864, rounded to 30.86.
                row.Summa = (CDec(e.Value) * row.Price).RoundAs(2)
            ElseIf e.Column Is Me.InitPriceCol Then
                ' With discounts off, Price simply follows InitPrice; with discounts on, the row
                ' discount is applied.
                row.InitPrice = CDec(e.Value)
                If isUsingDiscount Then
                    row.Price = (row.InitPrice - (row.InitPrice * row.Discount) / 100).RoundAs(4)
                Else
                    row.Price = row.InitPrice
                End If
                row.Summa = (row.Price * row.Quantity).RoundAs(2)
            ElseIf e.Column Is Me.DiscountCol Then
                ' Example: InitPrice 80 with Discount 12.5 gives Price 70.0000.
                row.Discount = CDec(e.Value)
                row.Price = (row.InitPrice - (row.InitPrice * row.Discount) / 100).RoundAs(4)
                row.Summa = (row.Price * row.Quantity).RoundAs(2)
            ElseIf e.Column Is Me.PriceCol Then
                ' An edited discounted price updates the other side. With InitPrice 0 and Discount
                ' 20, Price 80 gives InitPrice 8000 / 80 = 100.0000. With InitPrice 100, Price 85
                ' gives Discount 15.00.
                row.Price = (CType(e.Value, Decimal))
                If row.InitPrice = Decimal.Zero Then
                    ' A 100 percent discount is reset to 0 first, because 100 - Discount would
                    ' otherwise be a zero divisor.
                    If row.Discount = 100 Then row.Discount = 0
                    row.InitPrice = ((row.Price * 100) / (100 - row.Discount)).RoundAs(4)
                Else
                    row.Discount = ((100 * (row.InitPrice - row.Price)) / row.InitPrice).RoundAs(2)
                End If
                row.Summa = (row.Quantity * row.Price).RoundAs(2)
            ElseIf e.Column Is Me.SummaCol Then
                ' An edited sum gives the price when quantity is positive. Example: Summa 100 and
                ' Quantity 3 give Price 33.3333; with discount 10, InitPrice is 3333.33 / 90 =
                ' 37.0370. With Quantity 0 only Summa changes.
                row.Summa = CDec(e.Value)
                If row.Quantity > Decimal.Zero Then
                    row.Price = (row.Summa / row.Quantity).RoundAs(4)
                    If isUsingDiscount Then
                        If row.Discount = 100 Then row.Discount = 0
                        row.InitPrice = ((row.Price * 100) / (100 - row.Discount)).RoundAs(4)
                    Else
                        row.InitPrice = row.Price
                    End If

                End If

            End If
            ' Every branch ends here, so the grid shows the derived fields and the header totals
            ' follow the row.
            Me.InvoiceGrid.Grid.RefreshData()
            CalcSummAndSummVAT()
        End If

    End Sub

    ''' <summary>
    ''' Choosing a storage in the supplier address dropdown replaces the text with that storage's
    ''' address. A missing storage leaves the text as it is.
    ''' </summary>
    Private Sub DDC_SupplierBusinessAddress_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_SupplierBusinessAddress.EditKeyValueChanged
        If KeyValue IsNot Nothing Then
            Dim SupplierBusinessAddressRow As BusinessObjects.Directories.StoragesRow = BOS.Cache.Storages().GetStorageByCode(CStr(KeyValue), True)
            If SupplierBusinessAddressRow IsNot Nothing Then
                Me.DDC_SupplierBusinessAddress.Text = SupplierBusinessAddressRow.Address
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blocks cell editors that do not fit the row type: storage for service and fixed asset rows,
    ''' the unit for anything but fixed assets, and the name for materials, whose name comes from
    ''' the material record.
    ''' </summary>
    Private Sub MTInvoiceTableView_ShowingEditor(sender As Object, e As ShowingEditorEventArgs) Handles InvoiceTableView.ShowingEditor
        If e.Row IsNot Nothing Then
            If e.Column Is Me.StorageCol Then
                Dim row As MTInvoiceRetail.MTInvoiceSpecificationRow = DirectCast(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow)
                If row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Services) OrElse row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.FixedAssets) Then
                    e.Cancel = True
                    Return
                End If
            ElseIf e.Column Is Me.UnitCol Then
                If DirectCast(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow).ItemType <> CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.FixedAssets) Then
                    e.Cancel = True
                    Return
                End If
            ElseIf e.Column Is Me.ItemNameCol Then
                If DirectCast(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow).ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    e.Cancel = True
                    Return
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' On plain Enter with a non-empty, editable barcode, the text is resolved to a material or
    ''' service and added to the list. A material needs a valid header storage. Errors are shown
    ''' through Settings.ErrorHandler.
    ''' </summary>
    Private Sub TE_BarCode_KeyDown(sender As Object, e As KeyEventArgs) Handles TE_BarCode.KeyDown
        Try
            If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.None AndAlso Not Me.TE_BarCode.IsReadOnly AndAlso Not String.IsNullOrWhiteSpace(Me.TE_BarCode.Text) Then

                'Search Material or Service
                Dim MT As Material = Nothing
                Dim ServiceTask As Service = Nothing
                ' The barcode lookups run first, and AndAlso means the service lookup runs only
                ' when the material lookup returns -1. When both return -1, the text is tried as a
                ' material code and then as a service code.
                If BOS.CS().GetMaterialIDFromBarCode(Me.TE_BarCode.Text, MT) = -1 AndAlso BOS.CS().GetServiceIDFromBarCode(Me.TE_BarCode.Text, ServiceTask) = -1 Then
                    MT = New Material(BOS, TE_BarCode.Text, False, False)
                    ' An MTID or ServID of 0 means the code load found nothing. When both are 0,
                    ' the field is focused and an error names the text.
                    If MT.MTID = 0 Then
                        ServiceTask = New Service(BOS, TE_BarCode.Text, False, False)
                        If ServiceTask.ServID = 0 Then
                            Me.SetFocus(Me.TE_BarCode, True)
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.BarCodeOrCodeNotExistMTOrService, Me.TE_BarCode.Text.Trim()))
                        End If
                    End If

                End If

                ' Material rows go to the header storage, so it must be filled and valid before
                ' the row is added.
                If MT IsNot Nothing AndAlso MT.MTID > 0 Then
                    If String.IsNullOrWhiteSpace(Me.DD_Storage.Code) Then
                        Me.SetFocus(Me.DD_Storage, True)
                        Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Storage))
                    End If
                    If Not Me.DD_Storage.DoValidate() Then
                        Me.SetFocus(Me.DD_Storage, True)
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.StorageNotExist, Me.DD_Storage.Code))
                    End If
                    ' Shows the item tab so the user sees the row being added or incremented.
                    If Me.Tabs.SelectedIndex <> Me.PriceListTabControlIndex Then
                        Me.Tabs.SelectedContainer = Me.Tabs.Items(Me.PriceListTabControlIndex)
                    End If
                    AddMTToList(MT)
                    Me.TE_BarCode.Text = ""
                    CalcSummAndSummVAT()
                    Me.CE_VATSumma.DoValidate()
                End If
                ' Services need no storage; they are added with the same tab switch and
                ' recalculation as materials.
                If ServiceTask IsNot Nothing AndAlso ServiceTask.ServID > 0 Then
                    If Me.Tabs.SelectedIndex <> Me.PriceListTabControlIndex Then
                        Me.Tabs.SelectedContainer = Me.Tabs.Items(Me.PriceListTabControlIndex)
                    End If
                    AddServiceToList(ServiceTask)
                    Me.TE_BarCode.Text = ""
                    CalcSummAndSummVAT()
                    Me.CE_VATSumma.DoValidate()
                End If
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub
#End Region

#Region "Items Add To Grid"

    ''' <summary>
    ''' Adds one unit of a service. If a row with the same ServID exists, its quantity goes up by
    ''' one instead. Either way the affected row's Quantity cell is selected. The document date must
    ''' be valid, because prices are looked up by date.
    ''' </summary>
    Public Sub AddServiceToList(ByVal ServiceDoc As Service)
        If Not Me.DC_Date.DoValidate() Then
            Me.SetFocus(Me.DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        Dim CurrencyCodeId As String
        If Me.DD_CurrCode.Code = BOS.NCC Then
            CurrencyCodeId = "1"
        Else
            CurrencyCodeId = "3"
        End If

        Dim x As Integer

        For RowIndex = 0 To Me.InvoicesList.Count - 1
            Dim Row As MTInvoiceRetail.MTInvoiceSpecificationRow = Me.InvoicesList(RowIndex)

            ' Rows are matched by ServID alone. Example: a row at Quantity 2 and Price 15 becomes
            ' Quantity 3 and Summa 45.00.
            If ServiceDoc.ServID = Row.ServID Then
                With Row
                    .Quantity += 1
                    ' Price and InitPrice are filled only when zero, so a price the user typed is
                    ' kept.
                    If .InitPrice = Decimal.Zero Then
                        .InitPrice = BOS.CS().GetItemPriceByDate(Me.DC_Date.EditValue.Value, 2, CurrencyCodeId, Me.DD_CurrCode.Code, ServiceDoc.ServID)
                    End If
                    If .Price = Decimal.Zero Then
                        .Price = (.InitPrice - (.InitPrice * .Discount) / 100).RoundAs(4)
                    End If

                    .Summa = (.Price * .Quantity).RoundAs(2)

                    ' The list index is converted to a row handle because the grid may be sorted.
                    x = Me.InvoiceGrid.Grid.GetRowHandleByListIndex(RowIndex)

                    Me.InvoiceGrid.Grid.RefreshRow(x)
                    SelectCellInDocGrid(Me.InvoiceTableView, Me.InvoiceGrid, x, "Quantity")


                End With
                Return
            End If

        Next

        Dim Row1 As New MTInvoiceRetail.MTInvoiceSpecificationRow(Me.Doc)
        Row1.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Services)
        Row1.ServID = ServiceDoc.ServID
        Row1.ServCode = ServiceDoc.ServCode

        Row1.ItemID = ServiceDoc.ServID
        Row1.ItemCode = ServiceDoc.ServCode

        Row1.ItemName = ServiceDoc.Caption
        Row1.UnitBrief = ServiceDoc.UnitBrief
        Row1.UnitFraction = ServiceDoc.UnitFraction
        Row1.Quantity = Decimal.One
        Row1.InitPrice = BOS.CS().GetItemPriceByDate(Me.DC_Date.EditValue.Value, 2, CurrencyCodeId, Me.DD_CurrCode.Code, ServiceDoc.ServID)
        Row1.Discount = Me.CE_DiscountPercent.Value
        Row1.Price = (Row1.InitPrice - (Row1.InitPrice * Row1.Discount) / 100).RoundAs(4)
        ' Quantity is 1, so the sum equals the price.
        Row1.Summa = Row1.Price
        Row1.VAT = ServiceDoc.VAT
        Row1.RowID = maxRowId
        Me.InvoicesList.Add(Row1)
        maxRowId += 1

        x = Me.InvoiceGrid.Grid.GetRowHandleByListIndex(Me.InvoicesList.Count - 1)

        Me.InvoiceGrid.Grid.RefreshRow(x)
        SelectCellInDocGrid(Me.InvoiceTableView, Me.InvoiceGrid, x, "Quantity")
        ' Updates the grid's button states now that the list has changed.
        Me.InvoiceGrid.ConfigureButtons()

    End Sub

    ''' <summary>
    ''' Adds one unit of a material at the header storage, with the same merge-or-append behaviour
    ''' as AddServiceToList. The caller must ensure the header storage is valid.
    ''' </summary>
    Private Sub AddMTToList(ByVal MaterialDoc As Material)
        If Not Me.DC_Date.DoValidate() Then
            Me.SetFocus(Me.DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        Dim CurrencyCodeId As String


        If Me.DD_CurrCode.Code = BOS.NCC Then
            CurrencyCodeId = "1"
        Else
            CurrencyCodeId = "3"
        End If
        Dim x As Integer
        For RowIndex = 0 To Me.InvoicesList.Count - 1
            Dim Row As MTInvoiceRetail.MTInvoiceSpecificationRow = Me.InvoicesList(RowIndex)

            ' A row is reused only if it has the same material and the same storage and uses
            ' automatic party selection. Rows with chosen parties are never incremented.
            If MaterialDoc.MTID = Row.MTID AndAlso Me.DD_Storage.Code = Row.Storage AndAlso Row.PartyMethod = Core.Resources.AutoSelection Then
                With Row
                    .Quantity += 1
                    If .InitPrice = Decimal.Zero Then
                        .InitPrice = BOS.CS().GetItemPriceByDate(Me.DC_Date.EditValue.Value, 1, CurrencyCodeId, Me.DD_CurrCode.Code, MaterialDoc.MTID)
                    End If

                    ' A zero price is derived from InitPrice and the row discount; a nonzero price
                    ' is kept.
                    If .Price = Decimal.Zero Then
                        .Price = (.InitPrice - (.InitPrice * .Discount) / 100).RoundAs(4)
                    End If

                    .Summa = (.Price * .Quantity).RoundAs(2)

                    x = Me.InvoiceGrid.Grid.GetRowHandleByListIndex(RowIndex)

                    Me.InvoiceGrid.Grid.RefreshRow(x)
                    SelectCellInDocGrid(Me.InvoiceTableView, Me.InvoiceGrid, x, "Quantity")

                End With
                Return
            End If
        Next
        Dim Row1 As New MTInvoiceRetail.MTInvoiceSpecificationRow(Me.Doc)
        Row1.IsStorageRequired = False
        Row1.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials)
        Row1.Storage = Me.DD_Storage.Code
        Row1.PartyMethod = Core.Resources.AutoSelection
        Row1.MTID = MaterialDoc.MTID
        Row1.MTCode = MaterialDoc.MTCode
        Row1.ItemID = MaterialDoc.MTID
        Row1.ItemCode = MaterialDoc.MTCode
        Row1.ItemName = MaterialDoc.Caption
        Row1.UnitBrief = MaterialDoc.UnitBrief
        Row1.UnitFraction = MaterialDoc.UnitFraction
        Row1.Quantity = Decimal.One
        Row1.InitPrice = BOS.CS().GetItemPriceByDate(Me.DC_Date.EditValue.Value, 1, CurrencyCodeId, Me.DD_CurrCode.Code, MaterialDoc.MTID)
        Row1.Discount = Me.CE_DiscountPercent.Value
        Row1.Price = (Row1.InitPrice - (Row1.InitPrice * Row1.Discount) / 100).RoundAs(4)
        Row1.Summa = Row1.Price
        Row1.VAT = MaterialDoc.VAT
        Row1.RowID = maxRowId
        Me.InvoicesList.Add(Row1)
        maxRowId += 1

        x = Me.InvoiceGrid.Grid.GetRowHandleByListIndex(Me.InvoicesList.Count - 1)

        Me.InvoiceGrid.Grid.RefreshRow(x)
        SelectCellInDocGrid(Me.InvoiceTableView, Me.InvoiceGrid, x, "Quantity")
        Me.InvoiceGrid.ConfigureButtons()
    End Sub

#End Region

    ''' <summary>
    ''' Copies the current row into a new row at the end of the list. It gets a fresh RowID and, for
    ''' materials, automatic party selection, so it shares none of the original row's party
    ''' selections.
    ''' </summary>
    Private Sub InvoiceGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles InvoiceGrid.DublicatingRow
        Dim curRow As MTInvoiceRetail.MTInvoiceSpecificationRow = DirectCast(Me.InvoiceGrid.Grid.GetRow(e.rowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)
        If curRow IsNot Nothing Then
            Dim NewRow As MTInvoiceRetail.MTInvoiceSpecificationRow = New MTInvoiceRetail.MTInvoiceSpecificationRow(Me.Doc)
            curRow.Clone(NewRow)
            NewRow.PartyMethod = If(NewRow.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials), Core.Resources.AutoSelection, "")
            NewRow.RowID = maxRowId
            Me.InvoicesList.Add(NewRow)
            maxRowId += 1
            e.newRowNumber = Me.InvoicesList.Count - 1
            CalcSummAndSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' F2 moves focus to the barcode field unless it is read-only, as in view mode.
    ''' </summary>
    Protected Overrides Sub OnF2()
        If Not Me.TE_BarCode.IsReadOnly Then
            Me.SetFocus(Me.TE_BarCode, True)
        End If
    End Sub

#Region "Help Functions"

    ''' <summary>
    ''' Checks a total typed by the user against the computed total. If the difference, converted by
    ''' rate and base, exceeds 1, the edit is cancelled and an error is shown. Otherwise the
    ''' difference is put into the VAT box. Example: computed total 1000 and VAT 180; typing 1000.80
    ''' at rate 1 and base 1 gives VAT 180.80.
    ''' </summary>
    Private Sub CE_TotalSumma_EditValueChanging(sender As Object, e As EditValueChangingEventArgs)
        Dim TotalSumm As Decimal = 0
        Dim VATSumm As Decimal = 0
        If bValidateTotalSumm Then
            Try
                Dim DiffSumm As Decimal
                CalcInvoiceTotalAndVATSumm(TotalSumm, VATSumm)

                If Me.DD_CurrExChngRate.DoValidate() Then

                    ' Example: at rate 2.5 and base 1, typing 1001.50 against 1000 gives 1.5 * 2.5
                    ' = 3.75, so the edit is rejected.
                    DiffSumm = ((Math.Abs(CDec(e.NewValue) - TotalSumm) * Me.DD_CurrExChngRate.Rate) / Me.DD_CurrExChngRate.Base)

                    If DiffSumm > 1 Then
                        e.IsCancel = True
                        e.Handled = True
                        ' The old value is put back before the exception, and the catch below
                        ' reports it.
                        Me.CE_TotalSumma.Value = CDec(e.OldValue)
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.BigDifference, New Decimal(1)))
                    End If
                End If

                Me.CE_VATSumma.Value = ((VATSumm + CDec(e.NewValue)) - TotalSumm)

            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Applies a changed header discount to every row. If the old discount was nonzero or any row
    ''' already has a discount, the user must confirm first, with No as the default. Otherwise the
    ''' discount is applied without asking. Nothing happens while the list is empty.
    ''' </summary>
    Private Sub CE_DiscountPercent_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        If e.NewValue IsNot Nothing AndAlso CDec(e.NewValue.ToString()) <> CDec(e.OldValue.ToString()) AndAlso Me.InvoicesList.Count > 0 Then
            If CDec(e.OldValue) <> Decimal.Zero OrElse GetDiscountUse() Then
                If UI.MessageBox.Show(String.Format(Core.Resources.ComfirmDiscountChange), CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    CalculateDiscount(CDec(Me.CE_DiscountPercent.EditValue))
                    CalcSummAndSummVAT()
                    Me.InvoiceGrid.Grid.RefreshData()
                End If
            Else
                CalculateDiscount(CDec(Me.CE_DiscountPercent.EditValue))
                CalcSummAndSummVAT()
                Me.InvoiceGrid.Grid.RefreshData()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Sums the absolute gaps between InitPrice and Price. The absolute values keep gaps of +5 and
    ''' -5 from cancelling to zero, so any single discounted row returns True.
    ''' </summary>
    Private Function GetDiscountUse() As Boolean
        Dim discountUse As Decimal = 0
        For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In Me.InvoicesList
            discountUse += Math.Abs(row.InitPrice - row.Price)
        Next
        Return discountUse <> Decimal.Zero
    End Function

    ''' <summary>
    ''' Overwrites each row's discount and recomputes price and sum. Example: InitPrice 19.99 at 10
    ''' percent gives Price 17.9910; with Quantity 3, Summa is 53.97.
    ''' </summary>
    Private Sub CalculateDiscount(ByVal DiscountPercent As Decimal)
        For Each Row As MTInvoiceRetail.MTInvoiceSpecificationRow In Me.InvoicesList

            Row.Discount = DiscountPercent
            Row.Price = ((Row.InitPrice * (100 - DiscountPercent)) / 100).RoundAs(4)
            Row.Summa = (Row.Price * Row.Quantity).RoundAs(2)

        Next

    End Sub

#End Region
#Region "Item MenuBar"

    ''' <summary>
    ''' Adds the ribbon actions. The create-based-on button (Ctrl+Shift+Y) is created only when
    ''' either accountant or materials rights allow invoices. The jump button is always created, so
    ''' ConstructUI and OnNewAfterSave can disable it, but it is shown only with journal rights.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupActions()

        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.Invoice, True) OrElse BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.Invoice, True) Then
            Me.BarButtonCreateBasedOnDoc = New BarButtonItem With {
                .Content = Core.Resources.CreateBasedOnDoc,
                .KeyGesture = New Input.KeyGesture(Key.Y, ModifierKeys.Control Or ModifierKeys.Shift),
                .Glyph = Settings.GetImage("doc_based_on_16.png", False, ""),
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png", False, "")
            }
            BarManager.Items.Add(Me.BarButtonCreateBasedOnDoc)
            RibbonPageGroupActions.ItemLinks.Add(Me.BarButtonCreateBasedOnDoc.CreateLink())

            Ribbon.ToolbarItemLinks.Add(Me.BarButtonCreateBasedOnDoc.CreateLink())

        End If
        Me.BarButtonJumpTo = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            With Me.BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
                RibbonPageGroupActions.ItemLinks.Add(Me.BarButtonJumpTo.CreateLink())

                Ribbon.ToolbarItemLinks.Add(Me.BarButtonJumpTo.CreateLink())

            End With

        End If
    End Sub

    ''' <summary>
    ''' Creating a new document from this one needs a saved, unchanged document. The user is asked
    ''' to save first, with No as the default. A refusal or a failed SaveDocument(False) stops the
    ''' action.
    ''' </summary>
    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            If Not Doc.StoredInDb OrElse IsChanged Then
                If UI.MessageBox.Show(Core.Resources.ForActionMustSaveDoc, CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes OrElse Not SaveDocument(False) Then
                    Return
                End If
            End If
            CreateNewMTInvoiceDocCommon(Me.doc)
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the all-documents journal filtered to this document's date on both ends.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        JumpToDocInJournal(Me.Doc.ISN, DocumentType.InvoiceForPayDoc, Me.Doc.DocDate, Me.Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

#Region "Save-Copy-Delete"

    ''' <summary>
    ''' Copies the controls back into the document. Supplier name, legal address and tax code are
    ''' not written, because LoadDataToControls always refills them.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As StoreRequest)
        With Me.doc
            .DocNum = Me.BE_DocNum.Text

            ' An empty date is stored as Date.MinValue.
            If DC_Date.EditValue.HasValue Then
                .DocDate = Me.DC_Date.EditValue.Value
            Else
                .DocDate = Date.MinValue
            End If

            .BuyerCode = Me.DD_Buyer.Code

            .CurrCode = Me.DD_CurrCode.Code
            .CurrExChngRate = Me.DD_CurrExChngRate.Rate
            .CurrExChngBase = Me.DD_CurrExChngRate.Base
            .Contract = Me.TE_Contract.Text
            .ContractDate = Me.DC_ContractDate.EditValue
            .Comment = Me.CB_Comment.Text

            ' Stores the row ID counter so the next session continues numbering after it.
            .MaxRowId = Me.maxRowId

            'Supplier


            .SupplierBusinessAddress = Me.DDC_SupplierBusinessAddress.Text
            .SupplierSettlAcc = Me.DD_SupplierSettlAcc.Code
            .SupplierMngPost = CStr(Me.CB_SupplierMngPost.EditValue)
            .SupplierMngName = Me.TE_SupplierMngName.Text
            .SupplierChiefAccPost = CStr(Me.CB_SupplierChiefAccPost.EditValue)
            .SupplierChiefAccName = Me.TE_SupplierChiefAccName.Text

            'Buyer
            .BuyerName = Me.TE_BuyerName.Text
            .BuyerLegalAddress = Me.TE_BuyerLegalAddress.Text
            .BuyerBusinessAddress = Me.CB_BuyerBusinessAddress.Text
            .BuyerSettlAcc = Me.DD_BuyerSettlAcc.Code
            .BuyerTaxCode = Me.TE_BuyerTaxCode.Text
            .BuyerMngPost = CStr(Me.CB_BuyerMngPost.EditValue)
            .BuyerMngName = Me.TE_BuyerMngName.Text
            .BuyerChiefAccPost = CStr(Me.CB_BuyerChiefAccPost.EditValue)
            .BuyerChiefAccName = Me.TE_BuyerChiefAccName.Text
            .BuyerForeign = CType(Me.CEC_BuyerForeign.IsChecked, Boolean)

            'MTList
            .MTList.Clear()
            ' MTList is rebuilt in InvoicesList order, so grid moves are saved.
            For Each Row As MTInvoiceRetail.MTInvoiceSpecificationRow In Me.InvoicesList
                .MTList.Add(Row)

            Next

            .VATType = Me.DD_VATType.Code

            .Storage = Me.DD_Storage.Code
            .Discount = Me.CE_DiscountPercent.Value

            ' Totals are saved as shown, including any adjustment the user made within the allowed
            ' difference.
            .Summ = CDec(Me.CE_TotalSumma.Value)
            .SummVAT = CDec(Me.CE_VATSumma.Value)
        End With
    End Sub

    ''' <summary>
    ''' After a save, the counter is advanced, the total and discount handlers are detached, the
    ''' document goes into history, the matching data view panel row is refreshed, and the jump
    ''' button is enabled.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As Core.StoreRequest, isNewDocument As Boolean)
        With Me.doc
            ' The counter advances only when this save used the suggested number. Example: if the
            ' counter holds 125 and the document was saved as 125, it moves on with NextDocNum; a
            ' hand-typed 300 leaves it at 125.
            If BOS.Params.InvoiceForPayNumber.Trim() = .DocNum.Trim() Then
                BOS.Params.InvoiceForPayNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If

            ' Detached here because OnNewAfterSave attaches both handlers again; see the note
            ' there.
            RemoveHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging

            RemoveHandler Me.CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged

            WriteDocItemInHistory(Me.doc)


            ' The panel that opened this window, if still present, refreshes the row for this
            ' document's ISN.
            Dim dvp = Settings.HostingEnvironment().FindDataViewPanel(Me.dvpID)
            If dvp IsNot Nothing Then
                dvp.Update(.ISN, True)
            End If
        End With
        ' Nothing in B2B mode, where AddItemsToRibbon never ran.
        If Me.BarButtonJumpTo IsNot Nothing Then
            Me.BarButtonJumpTo.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Does the same refresh as AfterStore: finds the panel by dvpID and updates the row for this
    ''' document.
    ''' </summary>
    Private Sub UpdateDataViewPanel()
        Dim DataViewPanel As UI.DataViewPanel = Settings.HostingEnvironment().FindDataViewPanel(Me.dvpID)
        If DataViewPanel IsNot Nothing Then
            DataViewPanel.Update(Me.Doc.Isn, True)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Maps the names "Date", "Buyer" and "MTList" to their controls; any other name returns
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Control
        Select Case name
            Case "Date"
                Return Me.DC_Date
            Case "Buyer"
                Return Me.DD_Buyer
            Case "MTList"
                Return Me.InvoiceGrid
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' For a document that is unsaved, a draft or deleted, PartnerID is set to -1 on the document
    ''' before the preview is built.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(ByVal template As Core.Directories.PrintTemplate, ByVal mode As UI.PrintMode)
        If Not Me.Doc.StoredInDb OrElse Me.Doc.IsDraftOrDeleted Then
            Me.Doc.PartnerID = -1
        End If

        PrintPreview(Me.Doc, template, mode)
    End Sub

    ''' <summary>
    ''' Printing is allowed in every mode, and AllowPrintOnNew below allows it before the first save
    ''' as well.
    ''' </summary>
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Выборка из с/м "Шаблоны печати"
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
        ' Both template functions ask the "D" template cache for this document type with an empty
        ' second argument.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.InvoiceForPayDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.InvoiceForPayDoc, "")
    End Function

End Class
