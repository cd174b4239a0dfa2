' Builds and drives the editing window for a unit invoice document whose rows come from waybills.
' ConstructUI lays out the header, the tabs and two grids once. OnNew, OnEdit and OnView then copy
' the document into the controls through LoadDataToControls and lock fields through SetReadOnly.
' FillDocument copies only the number and comment back before a store, and AfterStore advances the
' shared next-number parameter and refreshes the journal panel. OnRSCreateInvoice and
' OnRSSendInvoice save the document and call the eInvoicingClient and eWayBillsClient services
' inside one database transaction. They then write the invoice id, number and state to this
' document and to each linked waybill document.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Core.UI.GE.GE
Imports DevExpress.Xpf.Editors
Imports System.ComponentModel
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows.Controls

''' <summary>
''' The window is typed to MTInvoiceUnitGE, so every use of Doc below reaches that document's
''' waybill list, invoice fields and MTList.
''' </summary>
Public Class MTInvoiceUnitGEWindow
	Inherits PODocumentWindow(Of MTInvoiceUnitGE)

	Protected Overrides ReadOnly Property Caption As String
		Get
			Return Core.Resources.Invoice
		End Get
	End Property

	Public Overrides ReadOnly Property HelpID As String
		Get
			Return "Warehouse_Documents_InvoiceUnit"
		End Get
	End Property

#Region "Implementing Interface"
	''' <summary>
	''' BE_DocNum is declared WithEvents so that BE_DocNum_MagicClick can handle its MagicClick
	''' event.
	''' </summary>
	Private WithEvents BE_DocNum As ButtonEditExt
	Private DC_Date As DateEditControl
	Private DD_Buyer As DropDownControl
	Private DD_CurrCode As DropDownControl
	Private DD_CurrExChngRate As ExchangeRateControl
	Private CB_Comment As ComboBoxEditExt
	Private TE_SupplyerName As TextEditExt
	Private TE_SupplyerLegalAddress As TextEditExt
	Private TE_SupplyerTaxCode As TextEditExt
	Private TE_BuyerName As TextEditExt
	Private CB_BuyerBusinessAddress As ComboBoxEditExt
	Private TE_BuyerTaxCode As TextEditExt

	Private DD_VATType As DropDownControl
	''' <summary>
	''' BE_LoadMTList is declared WithEvents for its Click handler; it is the button that
	''' ConstructUI adds to the item grid's own button bar.
	''' </summary>
	Private WithEvents BE_LoadMTList As Button
	Private MTInvoiceGrid As DocumentGridControl
	Private MTInvoiceTableView As TableView
	''' <summary>
	''' MTInvoicesList is the backing list of the item grid. LoadDataToControls binds it but never
	''' fills it; only BE_LoadMTList_Click adds rows to it.
	''' </summary>
	Private MTInvoicesList As BindingList(Of MTInvoiceSpecificationRow)

	Private ItemTypeCol As DocumentGridColumn
	Private StorageCol As DocumentGridColumn
	Private ItemCodeCol As DocumentGridColumn
	Private ItemNameCol As DocumentGridColumn
	Private QuantityCol As DocumentGridColumn
	Private UnitCol As DocumentGridColumn
	Private SummaCol As DocumentGridColumn
	Private VATSummaCol As DocumentGridColumn
	Private TE_InvoiceN As TextEditExt
	Private TE_InvoiceID As TextEditExt
	Private WayBillsGrid As DocumentGridControl
	Private WayBillsTableView As TableView
	''' <summary>
	''' WayBillsList holds the same row objects as Doc.WayBillList. LoadDataToControls rebuilds it
	''' on each call so the read-only waybill grid follows the document.
	''' </summary>
	Private WayBillsList As BindingList(Of MTInvoiceUnitGE.WayBillRow)

#End Region
	''' <summary>
	''' BarButtonJumpTo is created unconditionally in AddItemsToRibbon, so ConstructUI and
	''' AfterStore can set IsEnabled even when the ribbon link is not added.
	''' </summary>
	Private WithEvents BarButtonJumpTo As BarButtonItem
	Private Tabs As DevExpress.Xpf.Core.DXTabControl

	Protected Overrides Sub ConstructUI()
		MyBase.ConstructUI()
		AddItemsToRibbon()

		' A document that is not yet in the database has no journal entry to jump to, so the
		' button stays disabled until AfterStore enables it.
		If Not Doc.StoredInDb Then
			BarButtonJumpTo.IsEnabled = False
		End If
		Dim _MainGroup As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")

		DC_Date = AddDateControl(_MainGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
		DC_Date.Margin = New Thickness(0, 0, 10, 0)

		' The length is the gLenDocNum that NextDocNum gets in AfterStore, so the generated next number
		' fits the field.
		BE_DocNum = AddButtonEditControl(_MainGroup, Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
		BE_DocNum.AllowMagicButton = True
		BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

		DD_Buyer = AddDropDownControl(Nothing, Core.Resources.Buyer, False, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True, HorizontalAlignment.Stretch)

		Tabs = AddTabControl(Nothing)

		Dim _GeneralTab As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.General, "")
		DD_CurrCode = AddDropDownControl(_GeneralTab, Core.Resources.Curr, True, New QuataVik.Core.UI.Directories.CurrencyDataView(True, False, ""), False, HorizontalAlignment.Stretch)
		DD_CurrExChngRate = AddExchangeRateControl(_GeneralTab, Core.Resources.ExchangeRate, True, HorizontalAlignment.Left)

		Dim _HorizontalGroupGeneral As LayoutGroup = AddLayoutGroup(_GeneralTab, LayoutGroupView.Group, Orientation.Horizontal, "")

		TE_InvoiceN = AddStringControl(_HorizontalGroupGeneral, QuataVik.Core.GE.Resources.InvoiceN, False, 13, HorizontalAlignment.Left)
		TE_InvoiceN.IsReadOnly = True
		TE_InvoiceID = AddStringControl(_HorizontalGroupGeneral, QuataVik.Core.GE.Resources.InvoiceID, False, 10, HorizontalAlignment.Left)
		TE_InvoiceID.IsReadOnly = True

		' The comment combo offers the captions of the "STDCOMM" code-caption cache as
		' suggestions, and any text up to 255 characters may still be typed.
		CB_Comment = AddComboBoxControl(_GeneralTab, Core.Resources.Comment, 255, False, (From row In Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList() Select row.Caption), HorizontalAlignment.Stretch)

		Dim _ItemListTab As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.ItemList, "")
		Dim Lg_VatTypesInvoice As LayoutGroup = AddLayoutGroup(_ItemListTab, LayoutGroupView.Group, Orientation.Horizontal, "")
		DD_VATType = AddDropDownControl(_ItemListTab, Core.Resources.AAH, True, New VATTypesDataView, False, HorizontalAlignment.Stretch)
		MTInvoiceGrid = AddGrid(_ItemListTab, Core.Resources.ItemList, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
		MTInvoiceGrid.ShowButtons = False
		BE_LoadMTList = MTInvoiceGrid.AddButton("fill_down_16.png", Core.Resources.ButtonLoad, Core.Resources.ButtonLoad)
		BE_LoadMTList.IsTabStop = True
		BE_LoadMTList.Visibility = Visibility.Visible

		MTInvoiceTableView = MTInvoiceGrid.View
		MTInvoiceGrid.ToolTip = Core.Resources.ItemList

		' The item columns mirror MTInvoiceSpecificationRow properties by name: ItemType, Storage,
		' ItemCode, ItemName, UnitBrief, Quantity, Summa, VAT and Summa1. Summa1 holds the VAT
		' amount.
		ItemTypeCol = MTInvoiceGrid.AddDropDownColumn("ItemType", Core.Resources.TypeWord, New InvoiceRowTypesDataView(QuataVik.Accountant.BusinessObjects.Common.CommonConst.InvoiceTypes.Invoice), False, False)
		ItemTypeCol.Width = 55
		StorageCol = MTInvoiceGrid.AddDropDownColumn("Storage", Core.Resources.Storage, 3, False, GlyphKind.Regular)
		ItemCodeCol = MTInvoiceGrid.AddDropDownColumn("ItemCode", Core.Resources.Code, New MaterialsDataView(False, True, False), True, True)
		ItemCodeCol.Width = 125
		ItemNameCol = MTInvoiceGrid.AddStringColumn("ItemName", Core.Resources.Name, 255, True)
		ItemNameCol.Width = 225
		UnitCol = MTInvoiceGrid.AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True)
		QuantityCol = MTInvoiceGrid.AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, False, True, False)
		SummaCol = MTInvoiceGrid.AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, False, True, True, False)
		Dim VATcol As DocumentGridColumn = MTInvoiceGrid.AddBooleanColumn("VAT", Core.Resources.OptionsVAT)
		VATcol.Width = 45
		VATSummaCol = MTInvoiceGrid.AddNumberColumn("Summa1", Core.Resources.SummaVAT, 16, 2, False, True, True, False)

		MTInvoicesList = New BindingList(Of MTInvoiceSpecificationRow)

		' The waybill grid is placed on the General tab and made read-only, because waybill rows
		' arrive with the document and are not edited here.
		WayBillsGrid = AddGrid(_GeneralTab, QuataVik.Core.GE.Resources.WayBills, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
		With WayBillsGrid
			.AddStringColumn("WayBillN", QuataVik.Core.GE.Resources.WayBillN, 13, True)
			.AddStringColumn("ShippingTypeName", QuataVik.Core.GE.Resources.ShippingType, 15, True)
			.AddStringColumn("CreatedDateTime", QuataVik.Core.GE.Resources.RSCreateDate, 12, True)
			.AddStringColumn("ActivatedDateTime", QuataVik.Core.GE.Resources.RSActivateDate, 12, True)
			.AddNumberColumn("Summ", Core.Resources.Summa, 16, 2, False, True, True, False)
			.AddStringColumn("ShippingStartDateTime", QuataVik.Core.GE.Resources.ShippingStartDate, 12, True)
			.ToolTip = QuataVik.Core.GE.Resources.WayBills
			.IsReadOnly = True
			.ShowButtons = False
			WayBillsTableView = .View
		End With
		WayBillsList = New BindingList(Of MTInvoiceUnitGE.WayBillRow)

		Dim _SupplyerTab As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.Supplier, "")
		TE_SupplyerName = AddStringControl(_SupplyerTab, Core.Resources.Name, False, 100, HorizontalAlignment.Stretch)
		TE_SupplyerName.IsReadOnly = True
		TE_SupplyerLegalAddress = AddStringControl(_SupplyerTab, Core.Resources.LegalAddresses, False, 255, HorizontalAlignment.Stretch)
		TE_SupplyerLegalAddress.IsReadOnly = True
		TE_SupplyerTaxCode = AddStringControl(_SupplyerTab, Core.Resources.OptionsTaxCode, False, 20, HorizontalAlignment.Stretch)
		TE_SupplyerTaxCode.IsReadOnly = True

		Dim _BuyerTab As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.Buyer, "")
		TE_BuyerName = AddStringControl(_BuyerTab, Core.Resources.Name, False, 50, HorizontalAlignment.Stretch)
		CB_BuyerBusinessAddress = AddComboBoxControl(_BuyerTab, Core.Resources.BusinessAddresses, 255, False, Nothing, HorizontalAlignment.Stretch)
		TE_BuyerTaxCode = AddStringControl(_BuyerTab, Core.Resources.OptionsTaxCode, False, 20, HorizontalAlignment.Stretch)

		MinWidth = SizeCalculator.Width(620)
		MinHeight = SizeCalculator.Height(250)
		' RegistryKey is assigned before RestoreSettings is called, and 1090 by 500 is passed to
		' that call.
		RegistryKey = DocumentType.MTInvoiceUnitGEDoc.ToString()
		RestoreSettings(1090, 500)
	End Sub

	''' <summary>
	''' The controls are filled first, and then the date and number are overwritten with today's
	''' date and the next free number. A new document whose WayBillList is empty is refused with an
	''' exception afterwards.
	''' </summary>
	Protected Overrides Sub OnNew()
		MyBase.OnNew()
		LoadDataToControls()
		DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
		SetNextDocumentNumber()
		If Doc.WayBillList.Count = 0 Then
			Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.UnitInvoiceGECreateFromSalesJournals, 64)
		End If
	End Sub

	''' <summary>
	''' Returning False means the window does not start another blank document after a save; a unit
	''' invoice needs existing waybills.
	''' </summary>
	Protected Overrides Function AllowNewAfterSave() As Boolean
		Return False
	End Function

	''' <summary>
	''' In edit mode SetReadOnly(False) leaves only the number and comment editable, which matches
	''' the two fields FillDocument writes back. The edited document is also recorded in the history
	''' list.
	''' </summary>
	Protected Overrides Sub OnEdit()
		MyBase.OnEdit()
		LoadDataToControls()
		SetReadOnly(False)
		SetFocusOnActivation = BE_DocNum
		WriteDocItemInHistory(Doc)
	End Sub

	Protected Overrides Sub OnView()
		MyBase.OnView()
		LoadDataToControls()
		SetReadOnly()
	End Sub

	''' <summary>
	''' The header, currency, buyer and VAT fields are always locked. Only BE_DocNum and CB_Comment
	''' follow the argument, so the default True locks everything for view mode.
	''' </summary>
	Private Sub SetReadOnly(Optional ByVal IsEntriesAlsoReadOnly As Boolean = True)
		BE_DocNum.IsReadOnly = IsEntriesAlsoReadOnly
		DC_Date.IsReadOnly = True
		DD_Buyer.IsReadOnly = True
		DD_CurrCode.IsReadOnly = True
		DD_CurrExChngRate.IsReadOnly = True
		CB_Comment.IsReadOnly = IsEntriesAlsoReadOnly
		TE_BuyerName.IsReadOnly = True
		CB_BuyerBusinessAddress.IsReadOnly = True
		TE_BuyerTaxCode.IsReadOnly = True
		DD_VATType.IsReadOnly = True
	End Sub

	''' <summary>
	''' Supplier fields come from the company parameters rather than from the document, so they
	''' always show the current company data.
	''' </summary>
	Private Sub LoadDataToControls()
		With Doc
			BE_DocNum.Text = .DocNum
			DC_Date.EditValue = .DocDate
			DD_Buyer.Code = .BuyerCode
			DD_CurrCode.Code = .CurrCode
			DD_CurrExChngRate.Rate = .CurrExChngRate
			DD_CurrExChngRate.Base = .CurrExChngBase
			CB_Comment.Text = .Comment

			TE_SupplyerName.EditValue = Main.BOS.CoreParams.CompanyName
			TE_SupplyerLegalAddress.EditValue = Main.BOS.Params.CompanyAddress
			TE_SupplyerTaxCode.EditValue = Main.BOS.Params.TaxCode

			TE_BuyerName.Text = .BuyerName
			CB_BuyerBusinessAddress.Text = .BuyerBusinessAddress
			TE_BuyerTaxCode.Text = .BuyerTaxCode

			' The item grid is only bound here; its rows stay empty until the load button is
			' pressed.
			Me.MTInvoiceGrid.ItemsSource = Me.MTInvoicesList

			' The list is cleared before it is refilled so that repeated calls, such as after an
			' RS operation, do not duplicate waybill rows.
			Me.WayBillsList.Clear()
			For Each wbRow As MTInvoiceUnitGE.WayBillRow In .WayBillList
				Me.WayBillsList.Add(wbRow)
			Next
			Me.WayBillsGrid.ItemsSource = Me.WayBillsList

			DD_VATType.Code = .VATType

			Me.TE_InvoiceN.Text = .InvoiceN
			Me.TE_InvoiceID.Text = .InvoiceID
		End With
	End Sub

	Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
		SetNextDocumentNumber()
		BE_DocNum.SelectAll()
	End Sub

	''' <summary>
	''' The number is read from the shared MTInvoiceUnitNumber parameter. AfterStore moves that
	''' parameter on only when the saved number matches it.
	''' </summary>
	Private Sub SetNextDocumentNumber()
		Me.BE_DocNum.EditValue = Main.BOS.Params.MTInvoiceUnitNumber
	End Sub

	''' <summary>
	''' Rows are loaded only while the grid is empty, so a second click does nothing. After loading,
	''' the grid becomes read-only and IsChanged is reset, because filling the display is not a user
	''' edit.
	''' </summary>
	Private Sub BE_LoadMTList_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BE_LoadMTList.Click
		If Me.MTInvoicesList.Count = 0 Then
			Doc.LoadMTList()
			For Each item As MTInvoiceSpecificationRow In Doc.MTList
				Me.MTInvoicesList.Add(item)
			Next
			MTInvoiceGrid.IsReadOnly = True
			IsChanged = False
			MTInvoiceGrid.Grid.RefreshData()
		End If
	End Sub

	''' <summary>
	''' The jump button joins the ribbon only when the user may open the all-documents journal;
	''' otherwise it exists but is never shown.
	''' </summary>
	Private Sub AddItemsToRibbon()
		BarButtonJumpTo = New BarButtonItem

		If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
			AddRibbonPageGroupActions()
			With BarButtonJumpTo
				.Content = Core.Resources.JumpTo
				.Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
				.LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
			End With
			RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
			Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
		End If
	End Sub

	Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
		' Passing DocDate as both ends of the range opens the journal on that single day,
		' positioned on this document's ISN.
		JumpToDocInJournal(Doc.ISN, DocumentType.MTInvoiceUnitGEDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
	End Sub

	''' <summary>
	''' Only the number and comment are copied back. Every other field is read-only in the window
	''' and keeps the value already in Doc.
	''' </summary>
	Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
		With CType(Doc, Document)
			.DocNum = BE_DocNum.Text
			.Comment = CB_Comment.Text
		End With
	End Sub

	Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
		With Doc
			' Both sides are trimmed before comparing. For example, with the parameter "15" and a
			' saved DocNum "15 ", the parameter advances through NextDocNum. If the user typed
			' "20" instead, the parameter stays at "15".
			If Main.BOS.Params.MTInvoiceUnitNumber.Trim = .DocNum.Trim Then
				Main.BOS.Params.MTInvoiceUnitNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
			End If
			WriteDocItemInHistory(Doc)
			UpdateDataViewPanel()
		End With
		' The document now exists in the database, so jumping to its journal entry becomes
		' possible.
		BarButtonJumpTo.IsEnabled = True
	End Sub

	''' <summary>
	''' The panel is looked up by dvpID and may not be open. When it is found, only the row for this
	''' document's ISN is refreshed.
	''' </summary>
	Private Sub UpdateDataViewPanel()
		Dim _DVP As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
		If _DVP IsNot Nothing Then
			_DVP.Update(Doc.ISN, True)
		End If
	End Sub

	''' <summary>
	''' Only the name "Date" maps to a control here; any other name yields Nothing.
	''' </summary>
	Protected Overrides Function ControlByName(ByVal name As String) As Control
		Select Case name
			Case "Date" : Return DC_Date
		End Select
		Return Nothing
	End Function

	Protected Overrides Sub onPrintPreview(ByVal template As PrintTemplate, ByVal mode As PrintMode)
		' A document that is unsaved, a draft or deleted gets PartnerID -1 before the preview is
		' built.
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


	Protected Overrides Function PrintTemplates() As System.Collections.Generic.List(Of QuataVik.Core.Directories.PrintTemplate)
		Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.MTInvoiceUnitGEDoc, "")
	End Function

	Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
		Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.MTInvoiceUnitGEDoc, "")
	End Function

	Protected Overrides Function AllowRSCreateInvoice() As Boolean
		Return True
	End Function

	Protected Overrides Function AllowRSSendInvoice() As Boolean
		Return True
	End Function

	Protected Overrides Sub OnRSCreateInvoice()
		Dim _Error As String = ""
		Dim _HasUnknownPlace As Boolean = False
		Dim _IsOnlyServices As Boolean = False
		' AndAlso binds tighter than OrElse. A stored, unchanged document proceeds without a
		' prompt; otherwise the user is asked, and the code goes on only if the answer is not No
		' and SaveDocument succeeds.
		If (Doc.StoredInDb AndAlso Not IsChanged) OrElse Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.RSCreateInvoice, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.No AndAlso SaveDocument(False) Then
			' These checks run in order and keep only the first failure: the document must not be
			' a draft or deleted, must have no InvoiceID yet, and must not have VATType "1".
			If Doc.IsDraftOrDeleted Then
				_Error = QuataVik.Core.GE.Resources.DocumentMustBeSavedNotDraft
			ElseIf Not String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
				_Error = QuataVik.Core.GE.Resources.DocAlreadyCreateInvoice
			ElseIf Doc.VATType = "1" Then
				_Error = QuataVik.Core.GE.Resources.InvalidVATType
			Else
				Doc.LoadMTList()
				' ExistsMaterialOrFA sets _HasUnknownPlace by reference. When its result is False,
				' a blank buyer tax code is rejected before any service call.
				_IsOnlyServices = Main.BOS.CS.ExistsMaterialOrFA(Doc.MTList, _HasUnknownPlace)
				If Not _IsOnlyServices AndAlso String.IsNullOrWhiteSpace(Doc.BuyerTaxCode) Then
					_Error = QuataVik.Core.GE.Resources.EmptyBuyerTIN
				End If
			End If
			If String.IsNullOrWhiteSpace(_Error) Then
				Dim _IsAlsoSendToBuyer As Boolean = False
				Dim _Dialog As New UI.DialogWindow(Me) With {.Name = "CreateInvoice", .Caption = QuataVik.Core.Resources.RSCreateInvoice}
				_Dialog.AddBooleanControl("IsAlsoSendToBuyer", QuataVik.Core.GE.Resources.IsAlsoSendToBuyer, False).EditValue = False
				' GetValueOrDefault(True) treats a dialog that returns no result as accepted, so
				' only an explicit False cancels.
				If _Dialog.ShowDialog.GetValueOrDefault(True) Then
					_IsAlsoSendToBuyer = DirectCast(_Dialog.Value("IsAlsoSendToBuyer"), Boolean)
					_Dialog = Nothing
					Try
						Dim _RSDialogCaption As String = ""
						If Not _IsAlsoSendToBuyer Then
							_RSDialogCaption = QuataVik.Core.Resources.RSCreateInvoice
						Else
							_RSDialogCaption = QuataVik.Core.GE.Resources.RSCreateInvoiceAndSendBuyer
						End If
						Dim _InvoiceID As Integer = 0
						Dim _IdentityProvider As New RSIdentityProvider(Me)
						Dim _NewWayBillNumber As Integer = -1
						Dim client As New eInvoicingClient(eWayBillsClientBufferSize.Big, AddressOf _IdentityProvider.GetRSIdentity)
						Using (client)
							' If CheckServiceUser fails, nothing below runs: no transaction is
							' opened and the window is not reloaded.
							client.GetUserIdentity()
							If client.CheckServiceUser() Then
								Mouse.OverrideCursor = Cursors.Wait
								Main.BOS.BeginTrans()
								' The document is stored inside the transaction before any remote
								' call, keeping its draft flag, so the service sees saved data.
								Doc.Store(New StoreRequest() With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})

								' In this branch the invoice is created from the first waybill
								' that has a non-blank WayBillID. That waybill's number is kept in
								' _NewWayBillNumber so the linking loop below can skip it.
								If _IsOnlyServices AndAlso Not _HasUnknownPlace Then
									If Doc.WayBillList.Count > 0 Then
										Using ws As New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf _IdentityProvider.GetRSIdentity)
											ws.GetUserIdentity()
											If ws.CheckServiceUser() Then
												For Each _Row As MTInvoiceUnitGE.WayBillRow In Doc.WayBillList
													If Not String.IsNullOrWhiteSpace(_Row.WayBillID) Then
														_NewWayBillNumber = CInt(_Row.WayBillID)
														_InvoiceID = ws.CreateInvoiceFromWayBill(_NewWayBillNumber)
														Exit For
													End If
												Next
											End If
										End Using
									End If
								End If
								' This fallback runs when the waybill route was skipped or
								' returned no positive id. It resets _NewWayBillNumber so every
								' waybill gets linked, gathers goods from each waybill document
								' that IncludeServices accepts, and stores one serialized invoice.
								If _InvoiceID <= 0 Then
									_NewWayBillNumber = -1
									Dim _InvoiceGE As MTInvoiceGE
									Dim _GoodsList As New List(Of eInvoicing.Good)
									For Each _WayBillRow As MTInvoiceUnitGE.WayBillRow In Doc.WayBillList
										_InvoiceGE = Main.BOS.CS.LoadDocument(_WayBillRow.WayBillDocISN, False)
										If IncludeServices(_IdentityProvider, _InvoiceGE, _WayBillRow.WayBillID) Then
											Main.BOS.CS.AddServicesToInvoiceUnitGE(_InvoiceGE, _GoodsList)
										End If
									Next
									Dim _Invoice As eInvoicing.Invoce = Main.BOS.CS.SerializeOneInvoiceUnitGE(Doc, _GoodsList)
									' Only Successed yields an id and GoodsFailed throws. Any
									' other status leaves _InvoiceID at 0, which reaches the
									' "UnKnown Error." throw below.
									Dim _StoreInvoiceActionResult As eInvoicing.InvoiceStoreStatus = client.StoreInvoice(_Invoice, True)
									If _StoreInvoiceActionResult = eInvoicing.InvoiceStoreStatus.Successed Then
										_InvoiceID = _Invoice.Id
									ElseIf _StoreInvoiceActionResult = eInvoicing.InvoiceStoreStatus.GoodsFailed Then
										Throw New ASException("Goods failed Error")
									End If
								End If
								If _InvoiceID > 0 Then
									Doc.InvoiceID = _InvoiceID.ToString
									For Each _WayBillRow As MTInvoiceUnitGE.WayBillRow In Doc.WayBillList
										' For example, with waybills 101 and 102 and the invoice
										' created from 101, only 102 is referred to the invoice.
										' In the fallback route _NewWayBillNumber is -1, so both
										' are referred.
										If Not String.IsNullOrWhiteSpace(_WayBillRow.WayBillID) AndAlso _NewWayBillNumber <> CInt(_WayBillRow.WayBillID) Then
											ReferWayBillToInvoice(_IdentityProvider, CInt(_WayBillRow.WayBillID), _InvoiceID)
										End If
									Next

									If _IsAlsoSendToBuyer Then
										client.ChangeInvoiceStatus(_InvoiceID, eInvoicing.InvoiceStatus.Confirmed)
									End If

									' The invoice is read back after any status change. A positive
									' Number marks it as sent to the buyer; otherwise it stays in
									' the created state with the matching log caption.
									Dim invoice As eInvoicing.Invoce = client.GetInvoice(_InvoiceID, False, False)
									Doc.InvoiceN = invoice.Series.Trim

									If invoice.Number > 0 Then
										Doc.InvoiceN &= " " & invoice.Number.ToString
										Doc.RSInvoiceState = QuataVik.Core.GE.Common.RSInvoiceStates.SendedToBuyerState
										_RSDialogCaption = QuataVik.Core.GE.Resources.RSCreateInvoiceAndSendBuyer
									Else
										Doc.RSInvoiceState = QuataVik.Core.GE.Common.RSInvoiceStates.CreatedState
										_RSDialogCaption = QuataVik.Core.Resources.RSCreateInvoice
									End If


									' After this document is stored, each linked waybill document
									' is loaded, given the same invoice id, number and state, and
									' stored with the same log comment, all in the same
									' transaction.
									Doc.Store(New StoreRequest() With {.DocLogComment = _RSDialogCaption})
									For Each _WayBillRow As MTInvoiceUnitGE.WayBillRow In Doc.WayBillList
										Dim _WayBill As MTInvoiceGE = Main.BOS.CS.LoadDocument(_WayBillRow.WayBillDocISN, False)
										_WayBill.InvoiceID = _InvoiceID.ToString()
										_WayBill.InvoiceN = Doc.InvoiceN
										_WayBill.RSInvoiceState = Doc.RSInvoiceState
										_WayBill.Store(New StoreRequest() With {.DocLogComment = _RSDialogCaption})
									Next
								Else
									Throw New ASException("UnKnown Error.")
								End If
								' Only after the commit is the cursor restored and the window
								' refreshed from Doc. SetReadOnly(False) keeps the number and
								' comment editable.
								Main.BOS.CommitTrans()
								Mouse.OverrideCursor = Nothing
								LoadDataToControls()
								IsChanged = False
								SetReadOnly(False)
								UpdateDataViewPanel()
							End If
						End Using
					Catch ex As Exception
						' After the error is shown, the document is reloaded from the database by
						' DocISN, so the window drops any invoice fields set in memory before the
						' failure.
						Core.UI.Settings.ErrorHandler(ex)
						ReLoadDocument(Main.BOS.CS.LoadDocument(Doc.DocISN, False))
					End Try
				End If
			Else
				Core.UI.MessageBox.Show(_Error, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
			End If
		End If
	End Sub

	Protected Overrides Sub OnRSSendInvoice()
		Dim _Error As String = ""
		If (Doc.StoredInDb AndAlso Not IsChanged) OrElse Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.RSSendInvoice, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.No AndAlso SaveDocument(False) Then
			' Sending requires a saved, non-draft document that already has an InvoiceID and whose
			' RSInvoiceState is not past CreatedState.
			If Doc.IsDraftOrDeleted Then
				_Error = QuataVik.Core.GE.Resources.DocumentMustBeSavedNotDraft
			ElseIf String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
				_Error = QuataVik.Core.GE.Resources.DocIsNotCreateInvoice
			ElseIf Doc.RSInvoiceState > QuataVik.Core.GE.Common.RSInvoiceStates.CreatedState Then
				_Error = QuataVik.Core.GE.Resources.DocAlreadySendInvoice
			End If
			If String.IsNullOrWhiteSpace(_Error) Then
				Try
					Dim _IdentityProvider As New RSIdentityProvider(Me)
					Dim client As New eInvoicingClient(eWayBillsClientBufferSize.Big, AddressOf _IdentityProvider.GetRSIdentity)
					Using (client)
						client.GetUserIdentity()

						If client.CheckServiceUser Then
							Mouse.OverrideCursor = Cursors.Wait
							Dim _RSDialogCaption As String = QuataVik.Core.Resources.RSSendInvoice
							Main.BOS.BeginTrans()
							' The document is stored again inside the transaction before the
							' remote status is checked, as in OnRSCreateInvoice.
							Doc.Store(New StoreRequest() With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
							Dim _Invoice As eInvoicing.Invoce
							' CInt throws on a non-numeric InvoiceID, and that exception lands in
							' the Catch below.
							Dim _InvoiceID As Integer = CInt(Doc.InvoiceID)
							If _InvoiceID > 0 Then
								_Invoice = client.GetInvoice(_InvoiceID, False, False)
								' The remote invoice must exist and be in Draft status. Canceled,
								' deleted or any other status aborts with a specific message
								' before Confirmed is set.
								If _Invoice Is Nothing Then
									Throw New ASException(QuataVik.Core.GE.Resources.InvoiceDocumentAbsentInRSGE)
								ElseIf _Invoice.Status = eInvoicing.InvoiceStatus.Canceled Then
									Throw New ASException(QuataVik.Core.GE.Resources.DocumentIsCanceled)
								ElseIf _Invoice.Status = eInvoicing.InvoiceStatus.Deleted Then
									Throw New ASException(QuataVik.Core.GE.Resources.DocumentIsDeleted)
								ElseIf _Invoice.Status <> eInvoicing.InvoiceStatus.Draft Then
									Throw New ASException(QuataVik.Core.GE.Resources.DocumentIsNotCreatedState)
								End If
								client.ChangeInvoiceStatus(_InvoiceID, eInvoicing.InvoiceStatus.Confirmed)

								' The invoice is re-read after confirmation so the series and
								' number come from the service. RSInvoiceState changes only when a
								' positive number comes back.
								_Invoice = client.GetInvoice(_InvoiceID, False, False)
								Doc.InvoiceN = _Invoice.Series.Trim
								If _Invoice.Number > 0 Then
									Doc.InvoiceN &= " " & _Invoice.Number.ToString
									Doc.RSInvoiceState = QuataVik.Core.GE.Common.RSInvoiceStates.SendedToBuyerState
								End If
								Doc.Store(New StoreRequest() With {.DocLogComment = _RSDialogCaption})

								' Each linked waybill document receives the same invoice id,
								' number and state so that it agrees with this document after the
								' commit.
								For Each _WayBillRow As MTInvoiceUnitGE.WayBillRow In Doc.WayBillList
									Dim _WayBill As MTInvoiceGE = Main.BOS.CS.LoadDocument(_WayBillRow.WayBillDocISN, False)
									_WayBill.InvoiceID = _InvoiceID.ToString
									_WayBill.InvoiceN = Doc.InvoiceN
									_WayBill.RSInvoiceState = Doc.RSInvoiceState
									_WayBill.Store(New StoreRequest() With {.DocLogComment = _RSDialogCaption})
								Next
							Else
								Throw New ASException("UnKnown Error.")
							End If
							Main.BOS.CommitTrans()
							Mouse.OverrideCursor = Nothing
							LoadDataToControls()
							IsChanged = False
							SetReadOnly(False)
							UpdateDataViewPanel()
						End If
					End Using
				Catch ex As Exception
					' The document is reloaded from the database, so the window matches what is
					' stored after a failed send.
					Core.UI.Settings.ErrorHandler(ex)
					ReLoadDocument(Main.BOS.CS.LoadDocument(Doc.DocISN, False))
				End Try
			Else
				Core.UI.MessageBox.Show(_Error, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
			End If
		End If
	End Sub

End Class
