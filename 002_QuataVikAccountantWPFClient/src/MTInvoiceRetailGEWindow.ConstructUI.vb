' Builds the editing window for a retail invoice document and fills its supplier details from the
' company's own settings. ConstructUI first lets the base window build itself and adds the ribbon
' items. It then adds a header row and the buyer and barcode fields, followed by six tabs:
' General, Item list, Shipping, Supplier, Buyer and Transactions. Extension controls from the
' document's definition go before the tabs, and extension tabs go after them.
' FillSupplyerRekvizits writes into controls that ConstructUI creates, so it can only run after
' ConstructUI.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.Xpf.LayoutControl
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls



Partial Public Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceRetailGE)


    ''' <summary>
    ''' Calls MyBase.ConstructUI first, then adds controls in a fixed sequence; each Add call
    ''' appends to its parent group, so the order of the calls below is the order on screen.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()
        ' AddItemsToRibbon has to run before this check because it creates the three buttons
        ' disabled here; for a document with StoredInDb false they stay disabled, and nothing in
        ' this method enables them again.
        If Not Doc.StoredInDb Then
            BarButtonSalesJournal.IsEnabled = False
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If


        ' A single accounts view, showing all node types and all partner ident types, is shared by
        ' the buyer, VAT and bank acquiring account dropdowns and by the income account grid
        ' column, so all four offer the same list.
        Dim DV_AccountsDirectory As New QuataVik.Accountant.WPFClient.Directories.ChartOfAccountsListDataView(
            True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True)

        ' Parent Nothing puts this horizontal group at the window's top level, so the date,
        ' document number and ECR check number sit in one row.
        Dim g As LayoutGroup = Me.AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal)
        Me.DC_Date = Me.AddDateControl(g, QuataVik.Core.Resources.DateWord, True, , HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        ' Input length is capped by CommonConst.gLenDocNum; the magic button is enabled with a
        ' tooltip that offers the next document numbers.
        Me.BE_DocNum = Me.AddButtonEditControl(g, QuataVik.Core.Resources.DocNumber, True, CommonConst.gLenDocNum, , HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers
        ' Shown for display only: it is both read-only and disabled, so the user can neither type
        ' in it nor focus it.
        Me.TE_ECRCheckNum = Me.AddStringControl(g, QuataVik.Core.Resources.ECRCheckNum, , 13, HorizontalAlignment.Left)
        TE_ECRCheckNum.IsReadOnly = True
        TE_ECRCheckNum.IsEnabled = False

        ' Buyer and barcode also have parent Nothing, so they stack below the header row and stay
        ' outside every tab; the barcode caption advertises the F2 key.
        Me.DD_Buyer = Me.AddDropDownControl(Nothing, QuataVik.Core.Resources.Buyer, , New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True)
        Me.TE_BarCode = Me.AddStringControl(Nothing, QuataVik.Core.Resources.BarCode & " (F2)", , 20, HorizontalAlignment.Stretch)

        ' Runs before AddTabControl, so extension fields land above the tab strip; the tabbed part
        ' of the extension is added at the end, after the built-in tabs.
        Me.ConstructExtensionUI(Me.Doc.ExtensionDefinition)

        Me.Tabs = Me.AddTabControl()
        Dim Tab_General As LayoutGroup = Me.AddTabedGroup(Me.Tabs, QuataVik.Core.Resources.General, "Tab_General")

        Me.TE_Contract = Me.AddStringControl(Tab_General, QuataVik.Core.Resources.Contract, , 50, HorizontalAlignment.Left)
        Me.DC_ContractDate = Me.AddDateControl(Tab_General, QuataVik.Core.Resources.ContractDate, , , HorizontalAlignment.Left)
        Me.DD_CashDesk = Me.AddDropDownControl(Tab_General, QuataVik.Core.Resources.Cash, , New CashesDataView(BOS.NCC), , HorizontalAlignment.Left)

        Me.DD_BuyerSyntAcc = Me.AddDropDownControl(Tab_General, Accountant.BusinessObjects.Resources.Resources.BuyerAcc, , DV_AccountsDirectory, , HorizontalAlignment.Stretch)
        Me.DD_VATSyntAcc = Me.AddDropDownControl(Tab_General, Accountant.BusinessObjects.Resources.Resources.VATAcc, , DV_AccountsDirectory, , HorizontalAlignment.Stretch)
        Me.DD_BankAcquiringAccount = Me.AddDropDownControl(Tab_General, Accountant.BusinessObjects.Resources.Resources.BankAcquiringAccount, , DV_AccountsDirectory, , HorizontalAlignment.Stretch)

        ' ParamAnalyticsCount picks how many analytic dropdowns appear: 0 gives none, 2 gives
        ' both, and any other non-zero value (for example 1) gives only group 1; controls that are
        ' not created remain Nothing.
        If Doc.ParamAnalyticsCount <> 0 Then
            Me.DD_AnalyticGroup1 = Me.AddDropDownControl(Tab_General, Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, , New QuataVik.Accountant.WPFClient.Directories.AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), , HorizontalAlignment.Left)
            If Doc.ParamAnalyticsCount = 2 Then
                Me.DD_AnalyticGroup2 = Me.AddDropDownControl(Tab_General, Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, , New QuataVik.Accountant.WPFClient.Directories.AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), , HorizontalAlignment.Left)
            End If
        End If
        ' Captions from the "STDCOMM" code-caption cache become suggestions in the comment combo
        ' box, and the user can still type free text of up to 255 characters.
        Dim sr As IEnumerable(Of String) = From row In BOS.Cache.CodeCaptionCache("STDCOMM").GetList() Select row.Caption
        Me.CB_Comment = AddComboBoxControl(Tab_General, QuataVik.Core.Resources.Comment, 255, , sr, HorizontalAlignment.Stretch)

        Dim Tab_Items_list As LayoutGroup = Me.AddTabedGroup(Me.Tabs, QuataVik.Core.Resources.ItemList, "Tab_Items_list")
        ' Right after this tab is added, its index is the tab count minus one; General is the only
        ' earlier tab, so with two tabs the stored index is 1.
        Me.PriceListTabControlIndex = Me.Tabs.Items.Count - 1

        ' One horizontal row holds two vertical columns: Add1 for VAT type and storage, and Add2
        ' for the discount percent above a row that pairs the plastic card sum with a load button.
        Dim RowAdd As LayoutGroup = Me.AddLayoutGroup(Tab_Items_list, LayoutGroupView.Group, Orientation.Horizontal)
        Dim Add1 As LayoutGroup = Me.AddLayoutGroup(RowAdd, LayoutGroupView.Group, Orientation.Vertical)
        Dim Add2 As LayoutGroup = Me.AddLayoutGroup(RowAdd, LayoutGroupView.Group, Orientation.Vertical)

        ' The VAT type dropdown is created as required; it gets its starting code "1" further
        ' down, after the grid and totals exist.
        Me.DD_VATType = Me.AddDropDownControl(Add1, QuataVik.Core.Resources.AAH, True, New VATShortTypesDataView(True), , HorizontalAlignment.Stretch)
        Me.DD_Storage = Me.AddDropDownControl(Add1, QuataVik.Core.Resources.Storage, , New StoragesDataView, , HorizontalAlignment.Stretch)

        Me.CE_DiscountPercent = Me.AddNumericControl(Add2, QuataVik.Core.Resources.DiscountPercent, , 6, 2, True, True, HorizontalAlignment.Left)
        Dim RowAdd2 As LayoutGroup = Me.AddLayoutGroup(Add2, LayoutGroupView.Group, Orientation.Horizontal)
        Me.CE_SummaPlCard = Me.AddNumericControl(RowAdd2, Accountant.BusinessObjects.Resources.Resources.PlasticCardPaymentDialog, , 16, 2, True, True, HorizontalAlignment.Left)
        ' This button shows the fill_left_16.png icon with the ButtonLoad caption and sits beside
        ' the plastic card sum inside RowAdd2.
        Me.BE_LoadSumm = Me.AddButton(RowAdd2, "fill_left_16.png", "", "", QuataVik.Core.Resources.ButtonLoad, , HorizontalAlignment.Left)

        ' The item grid must have rows (IsRequired), and rows can be moved up and down; its view
        ' is kept in MTInvoiceRetailTableView so other code can reach it.
        MTInvoiceRetailGrid = Me.AddGrid(Tab_Items_list, QuataVik.Core.Resources.ItemList)
        With MTInvoiceRetailGrid
            .ToolTip = QuataVik.Core.Resources.ItemList
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True
            MTInvoiceRetailTableView = .View
            ' Row types are limited to those listed for the retail invoice type.
            Me.ItemTypeCol = .AddDropDownColumn("ItemType", QuataVik.Core.Resources.TypeWord, New InvoiceRowTypesDataView(Accountant.BusinessObjects.Common.CommonConst.InvoiceTypes.InvoiceRetail), , )
            Me.ItemTypeCol.Width = 55
            Me.StorageCol = .AddDropDownColumn("Storage", QuataVik.Core.Resources.Storage, 3, )
            Me.ItemCodeCol = .AddDropDownColumn("ItemCode", QuataVik.Core.Resources.Code, New MaterialsDataView(False, True), True)
            Me.ItemCodeCol.Width = 125
            Me.ItemNameCol = .AddStringColumn("ItemName", QuataVik.Core.Resources.Name, 255, True)
            Me.ItemNameCol.Width = 225
            ' Editing is switched on explicitly after the column is created, so the unit can be
            ' changed per row.
            .AddStringColumn("UnitBrief", QuataVik.Core.Resources.Unit, 6, True).AllowEditing = DevExpress.Utils.DefaultBoolean.True
            Me.QuantityCol = .AddNumberColumn("Quantity", QuataVik.Core.Resources.Quantity, 14)
            Me.InitPriceCol = .AddNumberColumn("InitPrice", QuataVik.Core.Resources.Price, 18)
            ' Discount uses the same 6-digit, 2-decimal format as the header discount control
            ' CE_DiscountPercent.
            Me.DiscountCol = .AddNumberColumn("Discount", QuataVik.Core.Resources.DiscountPercent, 6, 2, True)
            Me.PriceCol = .AddNumberColumn("Price", QuataVik.Core.Resources.DiscountedPrice, 18)
            ' Summa uses the 16-digit, 2-decimal format of the VAT and total controls below.
            Me.SummaCol = .AddNumberColumn("Summa", QuataVik.Core.Resources.Summa, 16, 2, , True)
            .AddBooleanColumn("VAT", QuataVik.Core.Resources.OptionsVAT).Width = 45
            Me.ExpAccCol = .AddDropDownColumn("ExpenseSyntAcc", Accountant.BusinessObjects.Resources.Resources.ExpAcc, 12)
            ' The field name comes from IncomeSyntAccName rather than a literal, and the column
            ' uses the shared accounts view.
            .AddDropDownColumn(Me.IncomeSyntAccName, Accountant.BusinessObjects.Resources.Resources.EarnAcc, DV_AccountsDirectory)
            Me.PartyCol = .AddDropDownColumn("PartyMethod", QuataVik.Core.Resources.Party, 19, , DevExpress.Xpf.Editors.GlyphKind.Search)
            ' With text editing off, the party can only be set through the column's search button,
            ' not by typing.
            CType(Me.PartyCol.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
        End With

        ' The row list is created empty and typed to MTInvoiceSpecificationRow; nothing in this
        ' method binds it to the grid.
        Me.MTInvoicesRetailList = New System.ComponentModel.BindingList(Of MTInvoiceSpecificationRow)

        ' The VAT sum and the total are read-only, so users cannot type them; only code can change
        ' their values.
        Me.CE_VATSumma = Me.AddNumericControl(Tab_Items_list, QuataVik.Core.Resources.SummaVAT, , 16, 2, , , HorizontalAlignment.Right)
        CE_VATSumma.IsReadOnly = True
        Me.CE_TotalSumma = Me.AddNumericControl(Tab_Items_list, QuataVik.Core.Resources.TotalSum, True, 16, 2, , , HorizontalAlignment.Right)
        CE_TotalSumma.IsReadOnly = True
        ' Sets the default VAT type now that DD_VATType exists.
        DD_VATType.Code = "1"

        Dim Tab_Shipping As LayoutGroup = Me.AddTabedGroup(Me.Tabs, QuataVik.Core.GE.Resources.Shipping, "Tab_Shipping")

        Dim GR_WayBil As LayoutGroup = Me.AddLayoutGroup(Tab_Shipping, LayoutGroupView.Group, Orientation.Horizontal)
        ' Waybill and invoice numbers and IDs are all read-only, so users can see them on this tab
        ' but cannot edit them.
        Me.TE_WayBillN = Me.AddStringControl(GR_WayBil, QuataVik.Core.GE.Resources.WayBillN, , 13, HorizontalAlignment.Left)
        Me.TE_WayBillN.IsReadOnly = True
        Me.TE_WayBillID = Me.AddStringControl(GR_WayBil, QuataVik.Core.GE.Resources.WayBillID, , 10, HorizontalAlignment.Left)
        Me.TE_WayBillID.IsReadOnly = True

        Dim GR_Inv As LayoutGroup = Me.AddLayoutGroup(Tab_Shipping, LayoutGroupView.Group, Orientation.Horizontal)
        Me.TE_InvoiceN = Me.AddStringControl(GR_Inv, QuataVik.Core.GE.Resources.InvoiceN, , 13, HorizontalAlignment.Left)
        Me.TE_InvoiceN.IsReadOnly = True
        Me.TE_InvoiceID = Me.AddStringControl(GR_Inv, QuataVik.Core.GE.Resources.InvoiceID, , 10, HorizontalAlignment.Left)
        Me.TE_InvoiceID.IsReadOnly = True

        Me.DD_ShippingType = Me.AddDropDownControl(Tab_Shipping, QuataVik.Core.GE.Resources.ShippingType, , New QuataVik.Core.UI.GE.DirectoriesInner.ShippingTypesDataView(), , HorizontalAlignment.Stretch)

        ' The start address is filled by FillSupplyerRekvizits from the supplier business address;
        ' the end address is a free-text combo box with no suggestion list supplied here.
        Me.TE_ShippingAddressStart = Me.AddStringControl(Tab_Shipping, QuataVik.Core.GE.Resources.ShippingAddressStart, , 255, HorizontalAlignment.Stretch)
        Me.CB_ShippingAddressEnd = Me.AddComboBoxControl(Tab_Shipping, QuataVik.Core.GE.Resources.ShippingAddressEnd, 255, , , HorizontalAlignment.Stretch)

        Me.DD_TransportType = Me.AddDropDownControl(Tab_Shipping, QuataVik.Core.GE.Resources.TransportType, , New QuataVik.Core.UI.GE.DirectoriesInner.TransportTypesDataView(True), , HorizontalAlignment.Stretch)
        Me.TE_TransportOtherCaption = Me.AddStringControl(Tab_Shipping, QuataVik.Core.GE.Resources.OtherTransportCaption, , 50, HorizontalAlignment.Left)
        Me.CEC_DriverForeign = Me.AddBooleanControl(Tab_Shipping, Accountant.BusinessObjects.Resources.Resources.ForeignPartner, ,)
        ' The driver is chosen from partners shown by TIN code; MaxLength is then raised to 100,
        ' replacing the 50 passed at creation.
        Me.DDC_DriverID = Me.AddDropDownCommentControl(Tab_Shipping, QuataVik.Core.GE.Resources.DriverID, False, New PartnersDataView(ShowPartnersModeType.TINCode, True), 50, HorizontalAlignment.Stretch)
        Me.DDC_DriverID.MaxLength = 100
        Me.TE_DriverPerson = Me.AddStringControl(Tab_Shipping, QuataVik.Core.GE.Resources.DriverPerson, , 50, HorizontalAlignment.Stretch)
        ' The driver person field is read-only, so users cannot type a driver name here.
        Me.TE_DriverPerson.IsReadOnly = True
        Me.CB_CarNumber = Me.AddComboBoxControl(Tab_Shipping, QuataVik.Core.GE.Resources.CarNumber, 12, )
        Me.TE_ShippingTrailer = Me.AddStringControl(Tab_Shipping, QuataVik.Core.GE.Resources.ShippingTrailer, , 50, HorizontalAlignment.Stretch)
        Me.DD_ShippingCostsType = Me.AddDropDownControl(Tab_Shipping, QuataVik.Core.GE.Resources.ShippingCostsType, , New QuataVik.Core.UI.GE.DirectoriesInner.ShippingCostsTypesDataView, , HorizontalAlignment.Stretch)
        Me.CE_ShippingCostsSumm = Me.AddNumericControl(Tab_Shipping, QuataVik.Core.GE.Resources.ShippingCostsSumm)

        Dim GR_Date As LayoutGroup = Me.AddLayoutGroup(Tab_Shipping, LayoutGroupView.Group, Orientation.Horizontal)
        Me.DC_ShippingStartDate = Me.AddDateControl(GR_Date, QuataVik.Core.GE.Resources.ShippingStartDate, , , HorizontalAlignment.Left)
        ' The time control goes into the same horizontal group as the start date, so date and time
        ' sit side by side.
        Me.TM_ShippingStartTime = Me.AddTimeControl(GR_Date,,,, HorizontalAlignment.Left)

        Me.TE_SubmittPerson = Me.AddStringControl(Tab_Shipping, QuataVik.Core.GE.Resources.SubmittPerson, , 50, HorizontalAlignment.Stretch)
        Me.TE_ReceiverPerson = Me.AddStringControl(Tab_Shipping, QuataVik.Core.GE.Resources.ReceiverPerson, , 50, HorizontalAlignment.Stretch)

        ' The tab's registered name is "Tab_Supplier", even though its variables are spelled
        ' Supplyer.
        Dim Tab_Supplyer As LayoutGroup = Me.AddTabedGroup(Me.Tabs, QuataVik.Core.Resources.Supplier, "Tab_Supplier")
        Me.TE_SupplyerName = Me.AddStringControl(Tab_Supplyer, QuataVik.Core.Resources.Name, , 100, HorizontalAlignment.Stretch)
        Me.TE_SupplyerName.IsReadOnly = True
        Me.TE_SupplyerLegalAddress = Me.AddStringControl(Tab_Supplyer, QuataVik.Core.Resources.LegalAddresses, , 255, HorizontalAlignment.Stretch)
        Me.TE_SupplyerLegalAddress.IsReadOnly = True
        ' The supplier business address is a dropdown with a comment, and its choices come from
        ' StoragesDataView.
        Me.DDC_SupplyerBusinessAddress = Me.AddDropDownCommentControl(Tab_Supplyer, QuataVik.Core.Resources.BusinessAddresses, False, New StoragesDataView, 255, HorizontalAlignment.Stretch)
        Me.DD_SupplyerSettlAcc = Me.AddDropDownControl(Tab_Supplyer, QuataVik.Core.Resources.SettlementAccount, , New AccountInBanksDataView("", ""), , HorizontalAlignment.Stretch)
        ' CheckValue is turned off here and on the buyer settlement account in the same way.
        Me.DD_SupplyerSettlAcc.CheckValue = False
        Me.TE_SupplyerTaxCode = Me.AddStringControl(Tab_Supplyer, QuataVik.Core.Resources.OptionsTaxCode, , 20, HorizontalAlignment.Stretch)
        Me.TE_SupplyerTaxCode.IsReadOnly = True
        ' Execute runs once, when this query is built; the Select is lazy, so each combo box that
        ' reads SrM or SrAcc (supplier and buyer tabs) walks the fetched rows again.
        Dim SrM As IEnumerable(Of String) = From row In BOS.Data.GetManagerPositionsDataProviderInnerDir().Execute() Select row.Caption
        Me.CB_SupplyerMngPost = Me.AddComboBoxControl(Tab_Supplyer, QuataVik.Core.Resources.ManagerPost, , , SrM, HorizontalAlignment.Stretch)
        Me.TE_SupplyerMngName = Me.AddStringControl(Tab_Supplyer, QuataVik.Core.Resources.ManagerFIO, , 50, HorizontalAlignment.Stretch)
        Dim SrAcc As IEnumerable(Of String) = From row In BOS.Data.GetChiefAccPositionsDataProviderInnerDir().Execute() Select row.Caption
        Me.CB_SupplyerChiefAccPost = Me.AddComboBoxControl(Tab_Supplyer, QuataVik.Core.Resources.AccountantPost, , , SrAcc, HorizontalAlignment.Stretch)
        Me.TE_SupplyerChiefAccName = Me.AddStringControl(Tab_Supplyer, QuataVik.Core.Resources.ChAccFIO, , 50, HorizontalAlignment.Stretch)

        Dim Tab_Customer As LayoutGroup = Me.AddTabedGroup(Me.Tabs, QuataVik.Core.Resources.Buyer, "Tab_Customer")
        ' Unlike the supplier tab, the buyer's name, addresses, tax code and officers are left
        ' editable.
        Me.TE_BuyerName = Me.AddStringControl(Tab_Customer, QuataVik.Core.Resources.Name, , 50, HorizontalAlignment.Stretch)
        Me.TE_BuyerLegalAddress = Me.AddStringControl(Tab_Customer, QuataVik.Core.Resources.LegalAddresses, , 255, HorizontalAlignment.Stretch)
        Me.CB_BuyerBusinessAddress = Me.AddComboBoxControl(Tab_Customer, QuataVik.Core.Resources.BusinessAddresses, 255, , , HorizontalAlignment.Stretch)
        Me.DD_BuyerSettlAcc = Me.AddDropDownControl(Tab_Customer, QuataVik.Core.Resources.SettlementAccount, , New PartnerAccountsInBankDataView, , HorizontalAlignment.Stretch)
        Me.DD_BuyerSettlAcc.CheckValue = False
        Me.TE_BuyerTaxCode = Me.AddStringControl(Tab_Customer, QuataVik.Core.Resources.OptionsTaxCode, , 20, HorizontalAlignment.Stretch)
        Me.CEC_BuyerForeign = Me.AddBooleanControl(Tab_Customer, Accountant.BusinessObjects.Resources.Resources.ForeignPartner, ,)
        Me.CB_BuyerMngPost = Me.AddComboBoxControl(Tab_Customer, QuataVik.Core.Resources.ManagerPost, , , SrM, HorizontalAlignment.Stretch)
        Me.TE_BuyerMngName = Me.AddStringControl(Tab_Customer, QuataVik.Core.Resources.ManagerFIO, , 50, HorizontalAlignment.Stretch)
        Me.CB_BuyerChiefAccPost = Me.AddComboBoxControl(Tab_Customer, QuataVik.Core.Resources.AccountantPost, , , SrAcc, HorizontalAlignment.Stretch)
        Me.TE_BuyerChiefAccName = Me.AddStringControl(Tab_Customer, QuataVik.Core.Resources.ChAccFIO, , 50, HorizontalAlignment.Stretch)
        ' The state register field exists only under the Georgia localization. Elsewhere
        ' TE_BuyerStateRegNum stays Nothing.
        If Core.SettingsHelper.Localization = Localizations.Georgia Then
            Me.TE_BuyerStateRegNum = Me.AddStringControl(Tab_Customer, Accountant.BusinessObjects.Resources.Resources.PartStateRegister, , 50, HorizontalAlignment.Stretch)
        End If

        Dim Tab_Entries As LayoutGroup = Me.AddTabedGroup(Me.Tabs, Accountant.BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        Me.GLE_Entries = Me.AddEntriesControl(Tab_Entries, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)
        ' One PatternParams object, built from the current date and BOS.NCC, is kept in DocParams
        ' and also handed to the entries control, so both refer to the same object.
        Me.DocParams = New PatternParams(HostingEnvironment.CurrentDate, BOS.NCC)
        Me.GLE_Entries.DocParams = Me.DocParams

        Me.ConstructExtensionTabedUI(Me.Doc.ExtensionDefinition, Me.Tabs)

        ' Minimum size is scaled through SizeCalculator from 620 by 250.
        Me.MinWidth = SizeCalculator.Width(620)
        Me.MinHeight = SizeCalculator.Height(250)

        ' RegistryKey has to be set before RestoreSettings so the saved layout is looked up under
        ' the retail invoice document type; RestoreSettings is passed 1090 and 500.
        Me.RegistryKey = DocumentType.MTInvoiceRetailDoc.ToString
        Me.RestoreSettings(1090, 500)
    End Sub

    ''' <summary>
    ''' Copies the company's business address, default settlement account, manager and chief
    ''' accountant from BOS.Params into the supplier tab.
    ''' </summary>
    Private Sub FillSupplyerRekvizits()

        Me.DDC_SupplyerBusinessAddress.Text = Main.BOS.Params.CompanyBusAddr
        ' Reads the address back from the control only after it has been set above, so the
        ' shipping start address starts equal to the company business address.
        Me.TE_ShippingAddressStart.Text = Me.DDC_SupplyerBusinessAddress.Text
        ' The account code comes from GetDefaultSettlementAccount for BOS.NCC.
        Me.DD_SupplyerSettlAcc.Code = modDocumentWindow.GetDefaultSettlementAccount(BOS.NCC)
        Me.CB_SupplyerMngPost.EditValue = Main.BOS.Params.ManagerPost
        Me.TE_SupplyerMngName.EditValue = Main.BOS.Params.ManagerName
        Me.CB_SupplyerChiefAccPost.EditValue = Main.BOS.Params.ChiefAccountantPost
        Me.TE_SupplyerChiefAccName.EditValue = Main.BOS.Params.ChiefAccountantName
    End Sub

End Class
