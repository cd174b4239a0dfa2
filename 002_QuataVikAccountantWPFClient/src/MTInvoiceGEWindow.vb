' Builds and initialises the editing window for an MTInvoiceGE goods invoice. ConstructUI creates
' every control: the date, number, buyer and barcode header, then tabs for general data, the item
' grid, shipping, supplier, buyer and accounting entries, with extension controls and tabs taken
' from the "MTInvoice" definition. Each control is stored in a form field, so ConstructUI must run
' before OnNew and FillSupplierRekvizits, which read and write those fields. OnNew loads the
' document into the controls, then fills defaults and attaches change handlers. The bForB2BDocLoad
' flag, shared by ConstructUI and AllowNewAfterSave, hides the ribbon additions and blocks
' starting a new document after save.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst
Imports QuataVik.Accountant.BusinessObjects.DataProviders.Goods
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports QuataVik.Accountant.BusinessObjects.Storages
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.Storages
Imports QuataVik.Accountant.WPFClient.Utils.PrintingServices
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.GE
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Core.UI.GE
Imports QuataVik.Core.UI.GE.DirectoriesInner
Imports DevExpress.Spreadsheet
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports Microsoft.Win32
Imports Resources = QuataVik.Core.Resources
Imports ResourcesGE = QuataVik.Core.GE.Resources

Partial Public Class MTInvoiceGEWindow
	Inherits POEntriesDocumentWindow(Of MTInvoiceGE)
#Region "Form Fields"

#End Region


#Region "Form method overrides"

	''' <summary>
	''' The base UI is built first, then the controls are created in the order they appear in the
	''' form. Several controls depend on earlier ones: the shared chart-of-accounts view, the
	''' item-list tab index and the extension definition.
	''' </summary>
	Protected Overrides Sub ConstructUI()
		MyBase.ConstructUI()

		' When the window is opened for a B2B document load, no ribbon items are added, and the
		' journal and jump buttons are left untouched.
		If bForB2BDocLoad = False Then
			'Добавление элементов в "Ленту" - кнопки печати и пр.
			AddItemsToRibbon()

			' A document not yet stored in the database has no saved record for the journals or
			' the jump to refer to, so these three buttons start disabled.
			If Doc.StoredInDb = False Then
				BarButtonSalesJournal.IsEnabled = False
				BarButtonMTOperJournal.IsEnabled = False
				BarButtonJumpTo.IsEnabled = False
			End If
		End If

		' A single chart-of-accounts view instance backs the buyer, prepayment and VAT account
		' drop-downs and the income account column in the item grid.
		Dim oChartOfAccDataView As New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, String.Empty, String.Empty, False, True)

		Dim DateAndNumGroup As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")

		DC_Date = AddDateControl(DateAndNumGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
		DC_Date.Margin = New Thickness(0, 0, 10, 0)
		' The number field's length is capped by CommonConst.gLenDocNum, and its magic button
		' offers the next document numbers.
		BE_DocNum = AddButtonEditControl(DateAndNumGroup, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
		BE_DocNum.AllowMagicButton = True
		BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

		DD_Buyer = AddDropDownControl(Nothing, Core.Resources.Buyer, False, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True, HorizontalAlignment.Stretch)

		'Shtrixkod
		TE_BarCode = AddStringControl(Nothing, Core.Resources.BarCode & " (F2)", False, 20, HorizontalAlignment.Stretch)


		' The extension definition is used twice: here to add header controls, and after the
		' Transactions tab to add extension tabs.
		Dim DocExtension As DocumentExtensionDefinition = Main.BOS.MetaDataInfo.GetDocumentExtensionDefinition("MTInvoice")

		ConstructExtensionUI(DocExtension)


		Tabs = AddTabControl(Nothing)
		'Tab 1 - Основное
		Dim GeneralTabGroup As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.General, "Tab_General")

		DD_CurrCode = AddDropDownControl(GeneralTabGroup, Core.Resources.Curr, True, New CurrencyDataView(True, False, ""), False, HorizontalAlignment.Stretch)
		DD_CurrExChngRate = AddExchangeRateControl(GeneralTabGroup, Core.Resources.ExchangeRate, True, HorizontalAlignment.Left)

		TE_Contract = AddStringControl(GeneralTabGroup, Core.Resources.Contract, False, 50, HorizontalAlignment.Left)
		DC_ContractDate = AddDateControl(GeneralTabGroup, Core.Resources.ContractDate, False, False, HorizontalAlignment.Left)

		DD_BuyerSyntAcc = AddDropDownControl(GeneralTabGroup, BusinessObjects.Resources.Resources.BuyerAcc, False, oChartOfAccDataView, False, HorizontalAlignment.Stretch)


		DD_PrePaymentSyntAcc = AddDropDownControl(GeneralTabGroup, BusinessObjects.Resources.Resources.ReceivedPrePayment, False, oChartOfAccDataView, False, HorizontalAlignment.Stretch)
		DD_VATSyntAcc = AddDropDownControl(GeneralTabGroup, BusinessObjects.Resources.Resources.VATAcc, False, oChartOfAccDataView, False, HorizontalAlignment.Stretch)


		'АНАЛИТИКА
		If Doc.ParamAnalyticsCount <> 0 Then
			' The analytic drop-downs depend on Doc.ParamAnalyticsCount. With 0 neither is
			' created, with 1 only group 1 is created, and with exactly 2 both are created. Any
			' later use of DD_AnalyticGroup2 must allow for it not being built here.
			DD_AnalyticGroup1 = AddDropDownControl(GeneralTabGroup, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView(String.Empty, ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Left)
			If Doc.ParamAnalyticsCount = 2 Then
				DD_AnalyticGroup2 = AddDropDownControl(GeneralTabGroup, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView(String.Empty, ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Left)
			End If
		End If

		' The comment combo box offers only the captions from the cached "STDCOMM" code-caption
		' list.
		Dim CommentList = (From row In Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList
						   Select row.Caption
						  )
		CB_Comment = AddComboBoxControl(GeneralTabGroup, Core.Resources.Comment, 255, False, CommentList, HorizontalAlignment.Stretch)


		Dim ItemListTabGroup = AddTabedGroup(Tabs, Core.Resources.ItemList, "Tab_Items_list")

		' This is read right after the item-list tab is added, so it holds that tab's position in
		' Tabs. Moving the line below a later AddTabedGroup call would record a different tab.
		PriceListTabControlIndex = Tabs.Items.Count - 1

		Dim KindPricesGroup As LayoutGroup = AddLayoutGroup(ItemListTabGroup, LayoutGroupView.Group, Orientation.Horizontal, "")
		DD_VATType = AddDropDownControl(KindPricesGroup, Core.Resources.AAH, True, New VATTypesDataView, False, HorizontalAlignment.Stretch)

		CE_DiscountPercent = AddNumericControl(KindPricesGroup, Core.Resources.DiscountPercent, False, 6, 2, True, True, HorizontalAlignment.Right)


		DD_Storage = AddDropDownControl(ItemListTabGroup, Core.Resources.Storage, False, New StoragesDataView, False, HorizontalAlignment.Stretch)

		' The grid is marked required, and its rows can be moved up and down. Its view is kept in
		' MTInvoiceTableView for later access.
		MTInvoiceGrid = AddGrid(ItemListTabGroup, Core.Resources.ItemList, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)

		With MTInvoiceGrid
			.IsRequired = True
			.AllowMoveUp = True
			.AllowMoveDown = True
			MTInvoiceTableView = .View

			.ToolTip = Core.Resources.ItemList

			' Row type choices come from the invoice-type filter of InvoiceRowTypesDataView.
			ItemTypeCol = .AddDropDownColumn("ItemType", Core.Resources.TypeWord, New InvoiceRowTypesDataView(InvoiceTypes.Invoice), False, False)
			ItemTypeCol.Width = 55

			StorageCol = .AddDropDownColumn("Storage", Core.Resources.Storage, 3, False, DevExpress.Xpf.Editors.GlyphKind.Regular)

			ItemCodeCol = .AddDropDownColumn("ItemCode", Core.Resources.Code, New MaterialsDataView(False, True, False), True, True)
			ItemCodeCol.Width = 125

			ItemNameCol = .AddStringColumn("ItemName", Core.Resources.Name, 255, True)
			ItemNameCol.Width = 225

			UnitCol = .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True)

			QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, True, True, False)
			InitPriceCol = .AddNumberColumn("InitPrice", Core.Resources.Price, 18, 4, False, False, True, False)
			' The per-row discount column takes the same 6, 2 numeric arguments as the header
			' CE_DiscountPercent control.
			DiscountCol = .AddNumberColumn("Discount", Core.Resources.DiscountPercent, 6, 2, True, False, True, False)

			PriceCol = .AddNumberColumn("Price", Core.Resources.DiscountedPrice, 18, 4, False, False, True, False)

			SummaCol = .AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, False, True, True, False)


			VATCol = .AddBooleanColumn("VAT", Core.Resources.OptionsVAT)
			VATCol.Width = 45

			ExpAccCol = .AddDropDownColumn("ExpenseSyntAcc", BusinessObjects.Resources.Resources.ExpAcc, 12, False, DevExpress.Xpf.Editors.GlyphKind.Regular)


			' The income account column is not kept in a field. It is bound through
			' IncomeSyntAccName and draws on the shared chart-of-accounts view.
			.AddDropDownColumn(IncomeSyntAccName, BusinessObjects.Resources.Resources.EarnAcc, oChartOfAccDataView, False, False)
			PartyCol = .AddDropDownColumn("PartyMethod", Core.Resources.Party, 19, False, DevExpress.Xpf.Editors.GlyphKind.Search)
			' The party cell's text cannot be typed, so its value can only be set through the
			' column's search-glyph button.
			DirectCast(PartyCol.EditSettings, ButtonEditSettings).IsTextEditable = False

		End With

		' The row list starts empty. OnNew checks its Count to decide whether to fill new-document
		' defaults.
		MTInvoicesList = New BindingList(Of MTInvoiceSpecificationRow)

		' The VAT total is display-only, while the grand total stays editable. OnNew later watches
		' the grand total through its EditValueChanging handler.
		CE_VATSumma = AddNumericControl(ItemListTabGroup, Core.Resources.SummaVAT, False, 16, 2, False, True, HorizontalAlignment.Right)
		CE_VATSumma.IsReadOnly = True

		CE_TotalSumma = AddNumericControl(ItemListTabGroup, Core.Resources.TotalSum, False, 16, 2, False, True, HorizontalAlignment.Right)


		' The VAT type is chosen by localization: code "1" for Georgia and "2" for all others.
		If SettingsHelper.Localization = Localizations.Georgia Then
			DD_VATType.Code = "1"
		Else
			DD_VATType.Code = "2"
		End If

		'Tab 2 - Транспортировка
		Dim ShippingTabGroup As LayoutGroup = AddTabedGroup(Tabs, ResourcesGE.Shipping, "Tab_Shipping")

		'********************************
		Dim groupLine1 = AddLayoutGroup(ShippingTabGroup, LayoutGroupView.Group, Orientation.Horizontal, "")
		TE_WayBillN = AddStringControl(groupLine1, ResourcesGE.WayBillN, False, 13, HorizontalAlignment.Left)
		' The waybill and invoice number and ID fields in the shipping tab are read-only, so they
		' can be filled only from code.
		TE_WayBillN.IsReadOnly = True
		TE_WayBillID = AddStringControl(groupLine1, ResourcesGE.WayBillID, False, 10, HorizontalAlignment.Left)
		TE_WayBillID.IsReadOnly = True

		Dim groupLine2 = AddLayoutGroup(ShippingTabGroup, LayoutGroupView.Group, Orientation.Horizontal, "")
		TE_InvoiceN = AddStringControl(groupLine2, ResourcesGE.InvoiceN, False, 13, HorizontalAlignment.Left)
		TE_InvoiceN.IsReadOnly = True
		TE_InvoiceID = AddStringControl(groupLine2, ResourcesGE.InvoiceID, False, 10, HorizontalAlignment.Left)
		TE_InvoiceID.IsReadOnly = True
		'********************************

		DD_ShippingType = AddDropDownControl(ShippingTabGroup, ResourcesGE.ShippingType, False, New QuataVik.Core.UI.GE.DirectoriesInner.ShippingTypesDataView(False), False, HorizontalAlignment.Stretch)
		TE_ShippingAddressStart = AddStringControl(ShippingTabGroup, ResourcesGE.ShippingAddressStart, False, 255, HorizontalAlignment.Stretch)
		' The end-address combo box starts with no suggestion list. The car number and buyer
		' business address combo boxes below are built the same way.
		CB_ShippingAddressEnd = AddComboBoxControl(ShippingTabGroup, ResourcesGE.ShippingAddressEnd, 255, False, Nothing, HorizontalAlignment.Stretch)
		DD_TransportType = AddDropDownControl(ShippingTabGroup, ResourcesGE.TransportType, False, New QuataVik.Core.UI.GE.DirectoriesInner.TransportTypesDataView(True), False, HorizontalAlignment.Stretch)
		TE_TransportOtherCaption = AddStringControl(ShippingTabGroup, ResourcesGE.OtherTransportCaption, False, 50, HorizontalAlignment.Left)

		CEC_DriverForeign = AddBooleanControl(ShippingTabGroup, BusinessObjects.Resources.Resources.ForeignPartner, HorizontalAlignment.Left, False)
		' The driver is picked from partners shown by TIN. MaxLength is raised to 100 after
		' creation, overriding the 50 passed in the call.
		DDC_DriverID = AddDropDownCommentControl(ShippingTabGroup, ResourcesGE.DriverID, False, New PartnersDataView(ShowPartnersModeType.TINCode, True), 50, HorizontalAlignment.Stretch)
		DDC_DriverID.MaxLength = 100

		TE_DriverPerson = AddStringControl(ShippingTabGroup, ResourcesGE.DriverPerson, False, 50, HorizontalAlignment.Stretch)
		' The driver's name is read-only here.
		TE_DriverPerson.IsReadOnly = True

		CB_CarNumber = AddComboBoxControl(ShippingTabGroup, ResourcesGE.CarNumber, 12, False, Nothing, HorizontalAlignment.Left)
		TE_ShippingTrailer = AddStringControl(ShippingTabGroup, ResourcesGE.ShippingTrailer, False, 50, HorizontalAlignment.Stretch)
		DD_ShippingCostsType = AddDropDownControl(ShippingTabGroup, ResourcesGE.ShippingCostsType, False, New ShippingCostsTypesDataView(), False, HorizontalAlignment.Stretch)
		CE_ShippingCostsSumm = AddNumericControl(ShippingTabGroup, ResourcesGE.ShippingCostsSumm, False, 16, 2, False, True, HorizontalAlignment.Left)

		'******************************************************
		Dim ShippingDateTimeLayoutGroup As LayoutGroup = AddLayoutGroup(ShippingTabGroup, LayoutGroupView.Group, Orientation.Horizontal, "")
		DC_ShippingStartDate = AddDateControl(ShippingDateTimeLayoutGroup, ResourcesGE.ShippingStartDate, False, False, HorizontalAlignment.Left)
		TM_ShippingStartTime = AddTimeControl(ShippingDateTimeLayoutGroup, "", False, False, HorizontalAlignment.Left)
		' The time control has an empty caption and sits beside the start date in one horizontal
		' group, forming a single start date-time row. It gets an explicit Name.
		TM_ShippingStartTime.Name = "ShippingStartTime"
		'******************************************************

		TE_SubmittPerson = AddStringControl(ShippingTabGroup, ResourcesGE.SubmittPerson, False, 50, HorizontalAlignment.Stretch)
		TE_ReceiverPerson = AddStringControl(ShippingTabGroup, ResourcesGE.ReceiverPerson, False, 50, HorizontalAlignment.Stretch)


		'Tab 3 - Поставщик
		Dim SupplierTabGroup As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.Supplier, "Tab_Supplier")

		TE_SupplierName = AddStringControl(SupplierTabGroup, Core.Resources.Name, False, 100, HorizontalAlignment.Stretch)
		TE_SupplierName.IsReadOnly = True

		TE_SupplierLegalAddress = AddStringControl(SupplierTabGroup, Core.Resources.LegalAddresses, False, 255, HorizontalAlignment.Stretch)
		TE_SupplierLegalAddress.IsReadOnly = True

		' The supplier business address drop-down draws its choices from the storages view.
		DDC_SupplierBusinessAddress = AddDropDownCommentControl(SupplierTabGroup, Core.Resources.BusinessAddresses, False, New StoragesDataView, 255, HorizontalAlignment.Stretch)
		DD_SupplierSettlAcc = AddDropDownControl(SupplierTabGroup, Core.Resources.SettlementAccount, False, New AccountInBanksDataView("", ""), False, HorizontalAlignment.Stretch)
		DD_SupplierSettlAcc.CheckValue = False
		TE_SupplierTaxCode = AddStringControl(SupplierTabGroup, Core.Resources.OptionsTaxCode, False, 20, HorizontalAlignment.Stretch)
		TE_SupplierTaxCode.IsReadOnly = True

		' The manager and chief-accountant position captions are each queried once here and reused
		' for both the supplier and the buyer post combo boxes.
		Dim ManagerPositionsRows = Main.BOS.Data.GetManagerPositionsDataProviderInnerDir.Execute(Nothing)
		Dim MajorPostValuesList = (From row In ManagerPositionsRows
								   Select row.Caption
								  )
		CB_SupplierMngPost = AddComboBoxControl(SupplierTabGroup, Core.Resources.ManagerPost, 50, False, MajorPostValuesList, HorizontalAlignment.Stretch)

		TE_SupplierMngName = AddStringControl(SupplierTabGroup, Core.Resources.ManagerFIO, False, 50, HorizontalAlignment.Stretch)

		Dim ChiefAccPositionsRows = Main.BOS.Data.GetChiefAccPositionsDataProviderInnerDir.Execute(Nothing)
		Dim AccPostValuesList = (From row In ChiefAccPositionsRows
								 Select row.Caption
								)
		CB_SupplierChiefAccPost = AddComboBoxControl(SupplierTabGroup, Core.Resources.AccountantPost, 50, False, AccPostValuesList, HorizontalAlignment.Stretch)

		TE_SupplierChiefAccName = AddStringControl(SupplierTabGroup, Core.Resources.ChAccFIO, False, 50, HorizontalAlignment.Stretch)


		'Tab 4 - Покупатель
		Dim CustomerTabGroup As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.Buyer, "Tab_Customer")

		TE_BuyerName = AddStringControl(CustomerTabGroup, Core.Resources.Name, False, 50, HorizontalAlignment.Stretch)
		TE_BuyerLegalAddress = AddStringControl(CustomerTabGroup, Core.Resources.LegalAddresses, False, 255, HorizontalAlignment.Stretch)

		CB_BuyerBusinessAddress = AddComboBoxControl(CustomerTabGroup, Core.Resources.BusinessAddresses, 255, False, Nothing, HorizontalAlignment.Stretch)
		DD_BuyerSettlAcc = AddDropDownControl(CustomerTabGroup, Core.Resources.SettlementAccount, False, New PartnerAccountsInBankDataView(-1), False, HorizontalAlignment.Stretch)
		DD_BuyerSettlAcc.CheckValue = False

		' The buyer tax code has a magic button for looking up a name from the TIN. Its value is
		' passed through the shared trim handler on every change.
		TE_BuyerTaxCode = AddButtonEditControl(CustomerTabGroup, Core.Resources.OptionsTaxCode, False, 20, 1, HorizontalAlignment.Left)
		TE_BuyerTaxCode.AllowMagicButton = True
		TE_BuyerTaxCode.MagicToolTip = ResourcesGE.GetNameFromTIN
		AddHandler TE_BuyerTaxCode.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged

		CEC_BuyerForeign = AddBooleanControl(CustomerTabGroup, BusinessObjects.Resources.Resources.ForeignPartner, HorizontalAlignment.Left, False)

		CB_BuyerMngPost = AddComboBoxControl(CustomerTabGroup, Core.Resources.ManagerPost, 50, False, MajorPostValuesList, HorizontalAlignment.Stretch)
		TE_BuyerMngName = AddStringControl(CustomerTabGroup, Core.Resources.ManagerFIO, False, 50, HorizontalAlignment.Stretch)

		CB_BuyerChiefAccPost = AddComboBoxControl(CustomerTabGroup, Core.Resources.AccountantPost, 50, False, AccPostValuesList, HorizontalAlignment.Stretch)
		TE_BuyerChiefAccName = AddStringControl(CustomerTabGroup, Core.Resources.ChAccFIO, False, 50, HorizontalAlignment.Stretch)


		'TRANSACTIONS
		Dim TransTabGroup As LayoutGroup = AddTabedGroup(Tabs, BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
		GLE_Entries = AddEntriesControl(TransTabGroup, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

		' The entries control receives pattern parameters built from the current hosting date and
		' Main.BOS.NCC.
		DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate, Main.BOS.NCC)
		GLE_Entries.DocParams = DocParams

		' Extension tabs are added after the Transactions tab, so they follow all built-in tabs.
		ConstructExtensionTabedUI(DocExtension, Tabs)


		' The minimum size is scaled through SizeCalculator rather than set in raw pixels.
		MinWidth = SizeCalculator.Width(620)
		MinHeight = SizeCalculator.Height(250)

		' RegistryKey must be set before RestoreSettings, so the saved window settings are stored
		' under the MTInvoiceDoc document type. RestoreSettings is given the values 1090 and 500.
		RegistryKey = DocumentType.MTInvoiceDoc.ToString()
		RestoreSettings(1090, 500)

	End Sub

	''' <summary>
	''' Copies company parameters into the supplier tab. The shipping start address is copied from
	''' the business address text just set, so both begin equal. The settlement account is looked up
	''' by the trimmed currency code, so DD_CurrCode must already hold the currency when this runs.
	''' </summary>
	Private Sub FillSupplierRekvizits()
		DDC_SupplierBusinessAddress.Text = Main.BOS.Params.CompanyBusAddr
		TE_ShippingAddressStart.Text = DDC_SupplierBusinessAddress.Text
		DD_SupplierSettlAcc.Code = GetDefaultSettlementAccount(DD_CurrCode.Code.Trim)
		CB_SupplierMngPost.EditValue = Main.BOS.Params().ManagerPost
		TE_SupplierMngName.EditValue = Main.BOS.Params().ManagerName
		CB_SupplierChiefAccPost.EditValue = Main.BOS.Params().ChiefAccountantPost
		TE_SupplierChiefAccName.EditValue = Main.BOS.Params().ChiefAccountantName

	End Sub

	''' <summary>
	''' The order matters: base setup, a fresh entries list, loading the document into controls,
	''' then defaults. Change handlers are attached only at the end, so the default assignments made
	''' earlier do not trigger them.
	''' </summary>
	Protected Overrides Sub OnNew()
		MyBase.OnNew()
		' The entries control gets its own new empty list of entries rows.
		GLE_Entries.EntriesRows = New BindingList(Of BusinessObjects.EntriesEngine.EntriesRow)

		LoadDataToControls()

		DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
		SetNextDocumentNumber()

		' For any shipping type code other than "3", the start date and time default to now. With
		' "3", the loaded values are kept.
		If DD_ShippingType.Code <> "3" Then
			DC_ShippingStartDate.EditValue = Settings.HostingEnvironment.CurrentDate
			' The formatted stamp ends in "HH:mm", so Right(…, 5) keeps only the hour and minute,
			' for example "14:35". The time comes from the system clock via Now(), while the date
			' comes from the hosting environment.
			TM_ShippingStartTime.EditValue = Right(Format(Now(), "yyyy-MM-ddTHH:mm"), 5)
		End If
		' Defaults are filled only when the item list is empty.
		If MTInvoicesList.Count = 0 Then

			'Set the last storage for current users
			Dim sDefStorage As String = Main.BOS.Params.DefaultStorage(Main.BOS.UserId)

			' A blank or whitespace-only saved storage leaves DD_Storage as loaded.
			If Not String.IsNullOrWhiteSpace(sDefStorage) Then
				DD_Storage.Code = sDefStorage
			End If

			' The VAT account is always set from CrVATAccount inside this block, even if the
			' parameter is empty.
			DD_VATSyntAcc.Code = Main.BOS.Params.CrVATAccount

			' FillSupplierRekvizits runs after LoadDataToControls, so the currency it reads is the
			' one already loaded into the form.
			FillSupplierRekvizits()

			'Если вновь созданная, проставляем счёт покупателя, пришедший из настроек
			Dim accSale As String = Main.BOS.Params.SaleDbAccount
			' The buyer and prepayment accounts are set only when their parameters are non-blank.
			' Otherwise the loaded values stay.
			If Not String.IsNullOrWhiteSpace(accSale) Then
				DD_BuyerSyntAcc.Code = accSale
			End If

			Dim accPrePay As String = Main.BOS.Params.GetDepositAcc
			If Not String.IsNullOrWhiteSpace(accPrePay) Then
				DD_PrePaymentSyntAcc.Code = accPrePay
			End If

		End If

		' The exchange rate is refreshed only when the document date equals the current hosting
		' date. IsProcessingLoadDataToControls is raised around the call so
		' DD_CurrCodeValueChanged runs in load mode, then cleared afterwards.
		If Doc.DocDate = Settings.HostingEnvironment.CurrentDate Then
			'Устанавливается курс за последний прошедший день
			IsProcessingLoadDataToControls = True
			DD_CurrCodeValueChanged()
			IsProcessingLoadDataToControls = False
		End If

		' These handlers are attached after all defaults are set, so the storage code written
		' above does not fire DD_Storage_EditValueChanged.
		AddHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging
		AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
		AddHandler DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged

		' Extension defaults are applied last, after every built-in default.
		SetExtensionDefaultValues()
	End Sub

	''' <summary>
	''' Starting a new document right after saving is allowed only when the window was not opened
	''' for a B2B document load.
	''' </summary>
	Protected Overrides Function AllowNewAfterSave() As Boolean
		Return Not bForB2BDocLoad
	End Function

#End Region

End Class
