' Builds the editing window for a customer-return document of goods, on top of the generic
' posting-document window. ConstructUI first runs the base construction, then adds a header row,
' the buyer and base-document pickers, and six tabs: general, item list, shipping, supplier, buyer
' and transactions. Most created controls are kept in fields so that other members can read and
' fill them. FillSupplierRekvizits fills the supplier tab and the shipping start address from
' company parameters, so it can only run after ConstructUI has created those controls and a
' currency has been chosen.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core.DocumentStates
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Core.UI.GE
Partial Public Class MTReturnFromCustomerWindow
    Inherits POEntriesDocumentWindow(Of MTReturnFromCustomer)
#Region "Construction and setting rights"
    ''' <summary>
    '''  Construction of UI elements.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Protected Overrides Sub ConstructUI()
        ' The base construction runs before any control of this document is added, and the ribbon
        ' items follow. Only after that does the code read Doc to decide which ribbon buttons stay
        ' enabled.
        MyBase.ConstructUI()
        AddItemsToRibbon()
        'шапка документа
        If (Doc.StoredInDb = False) Then
            ' Only a document already stored in the database keeps the sales journal,
            ' goods-operation journal and jump-to buttons enabled. For a new document they stay
            ' off.
            BarButtonSalesJournal.IsEnabled = False
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If
        ' One chart-of-accounts view is shared by the buyer and VAT account drop-downs below. The
        ' income account column builds its own view with different options.
        Dim coa As New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.PartnerIdent)
        ' The VAT rate is read from the parameters once, when the window is built.
        ConstVAT = Main.BOS.Params.VAT
        Dim row1 = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Windows.Controls.Orientation.Horizontal)
        DC_Date = AddDateControl(row1, Core.Resources.DateWord)
        DC_Date.Margin = New Windows.Thickness(0, 0, 10, 0)
        ' The document number field has a button for the next numbers, as set on the next two
        ' lines.
        BE_DocNum = AddButtonEditControl(row1, Core.Resources.DocNumber, True,, 13)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        ' The base document picker lists only journal entries of the "ONLYINVOICES" kind with the
        ' written-off tax invoice type, in draft or processed state. Because its text is not
        ' editable, it can only be picked from the list, searched or cleared.
        DDC_BaseDocument = AddDropDownCommentControl(Nothing, Core.Resources.BaseDoc, False, New DocumentsJournalDataView("ONLYINVOICES",, Common.CommonConst.TaxInvoiceTypes.WrittenOff) With {.DocState = Core.DocumentStates.DraftOrProcessedState}, 50, HorizontalAlignment.Stretch)
        DDC_BaseDocument.ShowClearButton = True
        DDC_BaseDocument.ShowSearchButton = True
        DDC_BaseDocument.IsTextEditable = False
        DD_Buyer = AddDropDownControl(Nothing, Core.Resources.Buyer, False, New PartnersDataView(ShowPartnersModeType.CodeCaption),)
        TE_BarCode = AddStringControl(Nothing, Core.Resources.BarCode & " (F2)",,, 20)
        'вкладки
        Tabs = AddTabControl()
        'Table1
        Dim tab1 = AddTabedGroup(Tabs, Core.Resources.General, "Tab_General")
        DD_CurrCode = AddDropDownControl(tab1, Core.Resources.Curr, True, New CurrencyDataView(True))
        DD_CurrExChngRate = AddExchangeRateControl(tab1, Core.Resources.ExchangeRate, False)
        TE_Contract = AddStringControl(tab1, Core.Resources.Contract)
        DC_ContractDate = AddDateControl(tab1, Core.Resources.ContractDate)
        DD_BuyerSyntAcc = AddDropDownControl(tab1, BusinessObjects.Resources.Resources.BuyerAcc, , coa)
        DD_VATSyntAcc = AddDropDownControl(tab1, BusinessObjects.Resources.Resources.VATAcc, , coa)
        ' The analytics setting chooses which group pickers exist: 0 gives none, 2 gives both, and
        ' any other value gives group 1 only. For example, a count of 1 creates DD_AnalyticGroup1
        ' and leaves DD_AnalyticGroup2 unassigned here.
        If (Doc.ParamAnalyticsCount <> 0) Then
            DD_AnalyticGroup1 = AddDropDownControl(tab1, BusinessObjects.Resources.Resources.AnalyticGroup1,, New AnalyticGroup1ListDataView())
            If (Doc.ParamAnalyticsCount = 2) Then
                DD_AnalyticGroup2 = AddDropDownControl(tab1, BusinessObjects.Resources.Resources.AnalyticGroup2,, New AnalyticGroup2ListDataView())
            End If
        End If
        ' The suggestions for the comment box are the captions of the "STDCOMM" code cache, taken
        ' once at build time.
        CB_Comment = AddComboBoxControl(tab1, Core.Resources.Comment, 255,,
                                        From row In Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList Select row.Caption)
        'Table2
        Dim tab2 = AddTabedGroup(Tabs, Core.Resources.ItemList, "Tab_Items_list")
        ' This is read right after the item list tab is added, so Count - 1 is that tab's index.
        ' If another tab were inserted before this line, the stored index would point elsewhere.
        PriceListTabControlIndex = Tabs.Items.Count - 1
        Dim g1 = AddLayoutGroup(tab2, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Windows.Controls.Orientation.Horizontal)
        Dim g11 = AddLayoutGroup(g1)
        Dim g12 = AddLayoutGroup(g1)
        g12.HorizontalAlignment = Windows.HorizontalAlignment.Right
        DD_VATType = AddDropDownControl(g11, Core.Resources.Aah, True, New VATTypesDataView())
        DD_Storage = AddDropDownControl(g11, Core.Resources.Storage, False, New StoragesDataView())
        ' The document-level discount uses the same 6, 2 numeric format as the Discount column of
        ' the grid.
        CE_DiscountPercent = AddNumericControl(g12, Core.Resources.DiscountPercent, False, 6, 2, HorizontalAlignment.Right)
        'List
        MTRetFromCustGrid = AddGrid(tab2, Core.Resources.ItemList, Windows.HorizontalAlignment.Stretch, Windows.VerticalAlignment.Stretch, True)
        ' The grid must have rows, and its rows can be moved up and down.
        With MTRetFromCustGrid
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True
            MTRetFromCustTableView = .View
            .ToolTip = Core.Resources.ItemList
            ' The row types offered are only those defined for return-from-customer invoices.
            ItemTypeCol = .AddDropDownColumn("ItemType", Core.Resources.TypeWord, New InvoiceRowTypesDataView(Common.CommonConst.InvoiceTypes.ReturnFromCustomer))
            ItemTypeCol.Width = 55
            StorageCol = .AddDropDownColumn("Storage", Core.Resources.Storage, 3)
            ItemCodeCol = .AddDropDownColumn("ItemCode", Core.Resources.Code, New MaterialsDataView(), True)
            ItemCodeCol.Width = 125
            ItemNameCol = .AddStringColumn("ItemName", Core.Resources.Name, 255, True)
            ItemNameCol.Width = 225
            UnitCol = .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True)
            QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4)
            InitPriceCol = .AddNumberColumn("InitPrice", Core.Resources.Price)
            DiscountCol = .AddNumberColumn("Discount", Core.Resources.DiscountPercent, 6, 2, True)
            PriceCol = .AddNumberColumn("Price", Core.Resources.DiscountedPrice)
            SummaCol = .AddNumberColumn("Summa", Core.Resources.Summa, , , , True)
            .AddBooleanColumn("VAT", Core.Resources.OptionsVAT).Width = 45
            CostPriceCol = .AddNumberColumn("CostPrice", BusinessObjects.Resources.Resources.SelfCostWithoutVAT)
            CostSummaCol = .AddNumberColumn("CostSumma", BusinessObjects.Resources.Resources.SelfCostSumWithoutVAT, , , , True)
            VATSummaCol = .AddNumberColumn("VATSumma", BusinessObjects.Resources.Resources.CostVATSumm, , , , True)
            CostSyntAccCol = .AddDropDownColumn("CostSyntAcc", BusinessObjects.Resources.Resources.CostSyntAcc, 12)
            ExpAccCol = .AddDropDownColumn("ExpenseSyntAcc", BusinessObjects.Resources.Resources.ExpAcc, 12)
            ' The income account column is bound through IncomeSyntAccName rather than a literal
            ' and is not kept in a field. Its account view allows all partner-identification
            ' types, unlike the shared view above.
            .AddDropDownColumn(IncomeSyntAccName, BusinessObjects.Resources.Resources.EarnAcc, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", True, True))
        End With
        ' The backing list starts empty and uses the retail invoice specification row type.
        MTRetFromCustList = New BindingList(Of MTInvoiceRetail.MTInvoiceSpecificationRow)
        CE_VATSumma = AddNumericControl(tab2, Core.Resources.SummaVAT,,, 2, True, Windows.HorizontalAlignment.Right)
        ' Only the VAT sum is made read-only; the total sum stays editable.
        CE_VATSumma.IsReadOnly = True
        CE_TotalSumma = AddNumericControl(tab2, Core.Resources.TotalSum,,, 2, True, Windows.HorizontalAlignment.Right)
        ' The default VAT type code is "1" for Georgia localization and "2" for any other.
        If SettingsHelper.Localization = Core.Localizations.Georgia Then
            DD_VATType.Code = "1"
        Else
            DD_VATType.Code = "2"
        End If
        ' Unlike the other tabs, the shipping tab is added without a name argument.
        Dim contTab = AddTabedGroup(Tabs, Core.GE.Resources.Shipping)
        Dim contrRow1 = AddLayoutGroup(contTab, Nothing, Windows.Controls.Orientation.Horizontal)
        TE_WayBillN = AddStringControl(contrRow1, Core.GE.Resources.WayBillN, False, 13)
        ' The waybill and invoice numbers and IDs on this tab are all read-only, so users can see
        ' them but not type them.
        TE_WayBillN.IsReadOnly = True
        TE_WayBillID = AddStringControl(contrRow1, Core.GE.Resources.WayBillID, False, 10)
        TE_WayBillID.IsReadOnly = True
        Dim contrRow2 = AddLayoutGroup(contTab)
        TE_InvoiceN = AddStringControl(contrRow2, Core.GE.Resources.InvoiceN)
        TE_InvoiceN.IsReadOnly = True
        TE_InvoiceID = AddStringControl(contrRow2, Core.GE.Resources.InvoiceID)
        TE_InvoiceID.IsReadOnly = True
        CB_ShippingAddressStart = AddComboBoxControl(contTab, Core.GE.Resources.ShippingAddressStart, 255)
        TE_ShippingAddressEnd = AddStringControl(contTab, Core.GE.Resources.ShippingAddressEnd, , 255, HorizontalAlignment.Stretch)
        DD_TransportType = AddDropDownControl(contTab, Core.GE.Resources.TransportType, False, New QuataVik.Core.UI.GE.DirectoriesInner.TransportTypesDataView(False))
        TE_TransportOtherCaption = AddStringControl(contTab, Core.GE.Resources.OtherTransportCaption)
        CEC_DriverForeign = AddBooleanControl(contTab, BusinessObjects.Resources.Resources.ForeignPartner, , False)
        ' The driver picker shows partners by tax identification number, and its text may be up to
        ' 100 characters.
        DDC_DriverID = AddDropDownCommentControl(contTab, Core.GE.Resources.DriverID, False, New PartnersDataView(ShowPartnersModeType.TINCode), 50, HorizontalAlignment.Stretch)
        DDC_DriverID.MaxLength = 100
        TE_DriverPerson = AddStringControl(contTab, Core.GE.Resources.DriverPerson, False)
        ' The driver's name is read-only, while the ID next to it stays editable.
        TE_DriverPerson.IsReadOnly = True
        CB_CarNumber = AddComboBoxControl(contTab, Core.GE.Resources.CarNumber, 12)
        TE_ShippingTrailer = AddStringControl(contTab, Core.GE.Resources.ShippingTrailer, , 50, HorizontalAlignment.Stretch)
        DD_ShippingCostsType = AddDropDownControl(contTab, Core.GE.Resources.ShippingCostsType, , New QuataVik.Core.UI.GE.DirectoriesInner.ShippingCostsTypesDataView())
        CE_ShippingCostsSumm = AddNumericControl(contTab, Core.GE.Resources.ShippingCostsSumm, False)
        ' The shipping start date and time share one horizontal row.
        Dim shipdate As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(contTab, Nothing, Windows.Controls.Orientation.Horizontal)
        DC_ShippingStartDate = AddDateControl(shipdate, Core.GE.Resources.ShippingStartDate)
        TM_ShippingStartTime = AddTimeControl(shipdate)
        TE_SubmittPerson = AddStringControl(contTab, Core.GE.Resources.SubmittPerson, , 50, HorizontalAlignment.Stretch)
        TE_ReceiverPerson = AddStringControl(contTab, Core.GE.Resources.ReceiverPerson, , 50, HorizontalAlignment.Stretch)
        'Table3
        Dim tab3 = AddTabedGroup(Tabs, Core.Resources.Supplier, "Tab_Supplier")
        ' The supplier's name, legal address and tax code are read-only. Business address,
        ' settlement account, positions and names stay editable.
        TE_SupplierName = AddStringControl(tab3, Core.Resources.Name, False, , 100)
        TE_SupplierName.IsReadOnly = True
        TE_SupplierLegalAddress = AddStringControl(tab3, Core.Resources.LegalAddresses, False)
        TE_SupplierLegalAddress.IsReadOnly = True
        ' Business addresses are offered from the storages view.
        DDC_SupplierBusinessAddress = AddDropDownCommentControl(tab3, Core.Resources.BusinessAddresses, False, New StoragesDataView(),, HorizontalAlignment.Stretch)
        DD_SupplierSettlAcc = AddDropDownControl(tab3, Core.Resources.SettlementAccount, , New AccountInBanksDataView("", ""))
        DD_SupplierSettlAcc.CheckValue = False
        TE_SupplierTaxCode = AddStringControl(tab3, Core.Resources.OptionsTaxCode, False,, 20)
        TE_SupplierTaxCode.IsReadOnly = True
        ' The position list is fetched once. The caption query over it is deferred and is reused
        ' by both the supplier and buyer manager-position combos.
        Dim managerPostList As List(Of Core.DirectoriesInner.CodeCaptionPairsRow) = Main.BOS.Data().GetManagerPositionsDataProviderInnerDir().Execute()
        Dim postsManagers = From row In managerPostList Select row.Caption
        CB_SupplierMngPost = AddComboBoxControl(tab3, Core.Resources.ManagerPost,,, postsManagers, HorizontalAlignment.Stretch)
        TE_SupplierMngName = AddStringControl(tab3, Core.Resources.ManagerFIO)
        ' The chief accountant positions are likewise fetched once and shared by the supplier and
        ' buyer combos.
        Dim accMLP As List(Of Core.DirectoriesInner.CodeCaptionPairsRow) = Main.BOS.Data().GetChiefAccPositionsDataProviderInnerDir().Execute()
        Dim accMLPs = From row In accMLP Select row.Caption
        CB_SupplierChiefAccPost = AddComboBoxControl(tab3, Core.Resources.AccountantPost,,, accMLPs, HorizontalAlignment.Stretch)
        TE_SupplierChiefAccName = AddStringControl(tab3, Core.Resources.ChAccFIO)
        'Table4
        Dim tab4 = AddTabedGroup(Tabs, Core.Resources.Buyer, "Tab_Customer")
        ' Unlike the supplier tab, the buyer's name and legal address stay editable.
        TE_BuyerName = AddStringControl(tab4, Core.Resources.Name, False, , 50)
        TE_BuyerLegalAddress = AddStringControl(tab4, Core.Resources.LegalAddresses, False)
        CB_BuyerBusinessAddress = AddComboBoxControl(tab4, Core.Resources.BusinessAddresses)
        DD_BuyerSettlAcc = AddDropDownControl(tab4, Core.Resources.SettlementAccount, , New PartnerAccountsInBankDataView())
        DD_BuyerSettlAcc.CheckValue = False
        ' The buyer tax code has a button that takes the name from the tax number.
        TE_BuyerTaxCode = AddButtonEditControl(tab4, Core.Resources.OptionsTaxCode, False, , 20, Windows.HorizontalAlignment.Left)
        TE_BuyerTaxCode.AllowMagicButton = True
        TE_BuyerTaxCode.MagicToolTip = Core.GE.Resources.GetNameFromTIN
        ' This edit-value handler is attached here only to the buyer tax code.
        AddHandler TE_BuyerTaxCode.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        CEC_BuyerForeign = AddBooleanControl(tab4, BusinessObjects.Resources.Resources.ForeignPartner, , False)
        CB_BuyerMngPost = AddComboBoxControl(tab4, Core.Resources.ManagerPost,,, postsManagers, HorizontalAlignment.Stretch)
        TE_BuyerMngName = AddStringControl(tab4, Core.Resources.ManagerFIO)
        CB_BuyerChiefAccPost = AddComboBoxControl(tab4, Core.Resources.AccountantPost,,, accMLPs, HorizontalAlignment.Stretch)
        TE_BuyerChiefAccName = AddStringControl(tab4, Core.Resources.ChAccFIO)
        'Table5
        Dim tab5 = AddTabedGroup(Tabs, BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        GLE_Entries = AddEntriesControl(tab5, Windows.HorizontalAlignment.Stretch, Windows.VerticalAlignment.Stretch)
        ' The document parameters use the hosting environment's current date at build time. The
        ' same object is handed to the entries control.
        DocParams = New PatternParams(Settings.HostingEnvironment().CurrentDate, Main.BOS.NCC())
        GLE_Entries.DocParams = DocParams
        ' Minimum window sizes pass through SizeCalculator rather than being raw pixel values.
        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)
        ' The registry key must be set before RestoreSettings so that saved settings are read
        ' under this document type's name. The numbers passed to RestoreSettings are the fallback
        ' size.
        RegistryKey = Accountant.BusinessObjects.DocumentType.MTReturnFromCustomerDoc.ToString
        RestoreSettings(1090, 500)
    End Sub
    ''' <summary>
    ''' Fills the supplier fields from company parameters. It overwrites whatever the user typed in
    ''' them, so it should only run when defaults are wanted.
    ''' </summary>
    Private Sub FillSupplierRekvizits()
        DDC_SupplierBusinessAddress.Text = Main.BOS.Params().CompanyBusAddr
        ' The shipping start address is copied from the business address just set, so these two
        ' lines must keep this order.
        CB_ShippingAddressStart.Text = DDC_SupplierBusinessAddress.Text
        ' The default settlement account depends on the current currency code, so the currency
        ' must already be chosen when this runs.
        DD_SupplierSettlAcc.Code = GetDefaultSettlementAccount(DD_CurrCode.Code.Trim)
        CB_SupplierMngPost.EditValue = Main.BOS.Params().ManagerPost
        TE_SupplierMngName.EditValue = Main.BOS.Params().ManagerName
        CB_SupplierChiefAccPost.EditValue = Main.BOS.Params().ChiefAccountantPost
        TE_SupplierChiefAccName.EditValue = Main.BOS.Params().ChiefAccountantName
    End Sub
#End Region
End Class
