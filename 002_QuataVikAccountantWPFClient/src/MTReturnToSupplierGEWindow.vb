' Builds and drives the editing window for a return of materials to a supplier. ConstructUI lays
' out the tabs and controls once; OnNew, OnEdit, OnView or OnNewAfterSave then fill them from Doc
' through LoadDataToControls and set which ones can change. A return can point to a base income
' document. Choosing one through BaseISN either copies the base lines into MTRetToSupList or only
' links the existing lines to the base's parties in Doc.MTExpDocSelectedPartiesList. Grid handlers
' keep line sums, party selections and totals in step, with maxRowID handing out row identifiers.
' FillDocument copies the controls back into Doc before storing, and AfterStore advances the
' stored number counter.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core.UI
Imports QuataVik.Core.BaseListDirectoryService
Imports QuataVik.Accountant.WPFClient.Directories
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports QuataVik.Core.UI.GE
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports DevExpress.Xpf.LayoutControl

Public Class MTReturnToSupplierGEWindow
    Inherits POEntriesDocumentWindow(Of MTReturnToSupplierGE)

#Region " UI Controls "

    Private WithEvents DC_Date As DateEditControl
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DDC_BaseDocument As DropDownCommentControl

    ''' <summary>
    ''' Holds the loaded base income document. Every assignment in this class goes through the
    ''' BaseMTIncomeDoc property, whose setter also rewrites the base document text.
    ''' </summary>
    Private mBaseMTIncomeDoc As MTIncomeGE = Nothing

    Private Tabs As DevExpress.Xpf.Core.DXTabControl
    Private WithEvents DD_CurrCode As DropDownControl
    Private WithEvents DD_CurrExChngRate As ExchangeRateControl
    Private WithEvents DD_PartnerCode As DropDownControl
    Private DD_PartnerSyntAcc As DropDownControl
    Private DD_TransitAcc As DropDownControl
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private CB_Comment As ComboBoxEditExt

    Private TE_SupplierName As TextEditExt
    Private TE_SupplierLegalAddress As TextEditExt
    Private CB_SupplierBusinessAddress As ComboBoxEditExt
    Private DD_SupplierSettlAcc As DropDownControl
    Private TE_SupplierTaxCode As TextEditExt
    Private CB_SupplierMngPost As ComboBoxEditExt
    Private TE_SupplierMngName As TextEditExt
    Private CB_SupplierChiefAccPost As ComboBoxEditExt
    Private TE_SupplierChiefAccName As TextEditExt

    Private TE_BuyerName As TextEditExt
    Private TE_BuyerLegalAddress As TextEditExt
    Private WithEvents DDC_BuyerBusinessAddress As DropDownCommentControl
    Private DD_BuyerSettlAcc As DropDownControl
    Private TE_BuyerTaxCode As TextEditExt
    Private CB_BuyerMngPost As ComboBoxEditExt
    Private TE_BuyerMngName As TextEditExt
    Private CB_BuyerChiefAccPost As ComboBoxEditExt
    Private TE_BuyerChiefAccName As TextEditExt

    Private WithEvents DD_VATType As DropDownControl
    Private CEC_VATIncludedInCost As CheckEditExt
    Private CE_VATSumma As PopupCalcEditExt
    Private CE_TotalSumma As PopupCalcEditExt

    Private WithEvents MTRetToSupGrid As DocumentGridControl
    Private WithEvents MTRetToSupTableView As TableView

    ''' <summary>
    ''' Data source of MTRetToSupGrid. Handlers add, remove and reorder rows in this list rather
    ''' than through the grid. FillDocument copies it into Doc.MTList in its current order, so a
    ''' moved row keeps its new position when stored.
    ''' </summary>
    Private MTRetToSupList As BindingList(Of MTReturnToSupplierGE.MTRetToSupSpecificationRow)

    ''' <summary>
    ''' Kept as fields so the cell handlers can tell which column changed or was clicked, by
    ''' comparing e.Column or e.column against them by reference.
    ''' </summary>
    Private StorageCol As DocumentGridColumn
    Private MTCodeCol As DocumentGridColumn
    Private QuantityCol As DocumentGridColumn
    Private PriceCol As DocumentGridColumn
    Private SummaCol As DocumentGridColumn
    Private PartyCol As DocumentGridColumn

    ''' <summary>
    ''' Position of the materials tab within Tabs, read from Tabs.Items.Count right after that tab
    ''' is added.
    ''' </summary>
    Private PriceListTabControlIndex As Integer

    Private TE_WayBillN As TextEditExt
    Private TE_WayBillID As TextEditExt

    Private TE_InvoiceN As TextEditExt
    Private TE_InvoiceID As TextEditExt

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

    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonMTOperJournal As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

    Private WithEvents GLE_Entries As EntriesControl

    ''' <summary>
    ''' Pattern parameters handed to GLE_Entries; the analytic group handlers write into this same
    ''' object as the user picks values.
    ''' </summary>
    Private DocParams As PatternParams

#End Region

    ''' <summary>
    ''' Next RowID to hand out: each new line takes the current value and then increments it. Party
    ''' selections point back to a line through that RowID, so two lines must never share one.
    ''' Deleting a line does not lower it. FillDocument stores it in Doc.MaxRowID, and it is reset
    ''' to zero only by OnNewAfterSave and by a full fill from the base document, which first clears
    ''' every line.
    ''' </summary>
    Private maxRowID As Integer

    ''' <summary>
    ''' Key of the base income document, Guid.Empty when there is none. LoadDataToControls writes it
    ''' directly; user changes go through the BaseISN property so that the base is loaded and
    ''' applied.
    ''' </summary>
    Private mBaseISN As Guid = Guid.Empty
    Private mBaseDocument As Document = Nothing

    ''' <summary>
    ''' Currency code, rate and base as last loaded from the document by LoadDataToControls.
    ''' </summary>
    Private mOldDocCurrCode As String
    Private mOldDocCurrExChngRate As Decimal = 1
    Private mOldDocCurrExChngBase As Decimal = 1

    ''' <summary>
    ''' Cleared while currency and VAT type are assigned from code (OnEdit, LoadDataToControls) and
    ''' set back to True right after.
    ''' </summary>
    Private IsAskQuestionConfirmSummChange As Boolean = True

    ''' <summary>
    ''' True while controls are being filled programmatically. DD_CurrCodeValueChanged checks it to
    ''' swallow exchange rate lookup errors instead of reporting them, and OnNew sets it the same
    ''' way around its own rate refresh.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False

#Region " Implementation of BaseDocumentWindow template method interface "

    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTReturnToSupplier
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Purchases_Documents_Returntovendor"
        End Get
    End Property

    ''' <summary>
    ''' Creates every control once, and later methods assume these fields are set. The exceptions
    ''' are DD_AnalyticGroup1 and DD_AnalyticGroup2, which exist only when Doc.ParamAnalyticsCount
    ''' is nonzero (the second only when it is 2), so the code guards them with the same count
    ''' checks. The VAT type handler is not wired here; OnNew, OnNewAfterSave and OnEdit attach it.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()

        ' A document not yet in the database has nothing to show in the operations journal or to
        ' jump to. AfterStore enables both buttons once the document has been stored.
        If Not Doc.StoredInDB Then
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        ' One account data view instance serves both the partner account and the transit account
        ' drop-downs. BindPartnerSyntAccDataView later gives the partner account drop-down its own
        ' view, filtered by currency and partner.
        Dim DV_AllMTAcc As New WPFClient.Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, _
                                                                                 ChartOfAccountsPartnerIdentType.All, "", "", False, True)
        Dim MainGroupGroup As LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")

        DC_Date = AddDateControl(MainGroupGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)

        BE_DocNum = AddButtonEditControl(MainGroupGroup, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        ' Lists candidate base documents under the MTBASEDOCS key, limited to draft or processed
        ' states. The text cannot be typed: a base is chosen only through the drop-down dialog or
        ' removed with the clear button, and both paths end in BaseISN.
        Dim DV_BaseDoc As New WPFClient.Reports.DocumentsJournalDataView("MTBASEDOCS", "", Common.CommonConst.TaxInvoiceTypes.ReturnBase, False)
        DV_BaseDoc.DocState = CStr(DocumentStates.DraftOrProcessedState)
        DDC_BaseDocument = AddDropDownCommentControl(Nothing, Core.Resources.BaseDoc, False, DV_BaseDoc, 50, HorizontalAlignment.Stretch)
        DDC_BaseDocument.ShowClearButton = True
        DDC_BaseDocument.ShowSearchButton = True
        DDC_BaseDocument.IsTextEditable = False

        Tabs = AddTabControl(Nothing)

        Dim GeneralGroup As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.General, "")

        DD_CurrCode = AddDropDownControl(GeneralGroup, Core.Resources.Curr, True, _
                                         New Core.UI.Directories.CurrencyDataView(True, False, ""), _
                                         False, HorizontalAlignment.Stretch)

        DD_CurrExChngRate = AddExchangeRateControl(GeneralGroup, Core.Resources.ExchangeRate, True, HorizontalAlignment.Left)

        DD_PartnerCode = AddDropDownControl(GeneralGroup, Core.Resources.Supplier, False, _
                                            New Directories.PartnersDataView(ShowPartnersModeType.CodeCaption, True), _
                                            True, HorizontalAlignment.Left)

        DD_PartnerSyntAcc = AddDropDownControl(GeneralGroup, QuataVik.Accountant.BusinessObjects.Resources.Resources.MatakararAccount, False, _
                                               DV_AllMTAcc, False, HorizontalAlignment.Stretch)

        DD_TransitAcc = AddDropDownControl(GeneralGroup, QuataVik.Accountant.BusinessObjects.Resources.Resources.MTComplTransitAccount, False, _
                                           DV_AllMTAcc, False, HorizontalAlignment.Stretch)

        ' The analytic drop-downs are created only for the configured number of analytic groups,
        ' so the fields stay Nothing when the count is 0.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(GeneralGroup, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, False, _
                                                   New WPFClient.Directories.AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), _
                                                   False, HorizontalAlignment.Left)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(GeneralGroup, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, False, _
                                                       New WPFClient.Directories.AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), _
                                                       False, HorizontalAlignment.Left)
            End If
        End If

        ' Only captions from the STDCOMM code/caption cache are offered as comment suggestions.
        Dim lstStdComments As List(Of CodeCaptionPairsRow) = BOS.Cache.CodeCaptionCache("STDCOMM").GetList()
        Dim lstStrComments As IEnumerable(Of String) = From row As CodeCaptionPairsRow In lstStdComments Select row.Caption
        CB_Comment = AddComboBoxControl(GeneralGroup, Core.Resources.Comment, 255, False, lstStrComments, HorizontalAlignment.Stretch)

        Dim PriceListAndTotalsGroup As LayoutGroup = AddTabedGroup(Tabs, QuataVik.Accountant.BusinessObjects.Resources.Resources.MTLIST, "")
        PriceListTabControlIndex = Tabs.Items.Count - 1

        DD_VATType = AddDropDownControl(PriceListAndTotalsGroup, Core.Resources.AAH, True, _
                                        New DirectoriesInner.VATTypesDataView(), _
                                        False, HorizontalAlignment.Stretch)

        CEC_VATIncludedInCost = AddBooleanControl(PriceListAndTotalsGroup, QuataVik.Accountant.BusinessObjects.Resources.Resources.VATIncludedInCost, HorizontalAlignment.Left, False)

        ' The grid is bound to MTRetToSupList later, in LoadDataToControls and CreateBasedOnDoc.
        ' Quantity and price keep four decimals and the sum keeps two, matching the rounding in
        ' MTRetToSupTableView_CellValueChanged. Name and unit are filled from the material and
        ' cannot be edited.
        MTRetToSupGrid = AddGrid(PriceListAndTotalsGroup, QuataVik.Accountant.BusinessObjects.Resources.Resources.MTLIST, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)
        With MTRetToSupGrid
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True
            .ToolTip = QuataVik.Accountant.BusinessObjects.Resources.Resources.MTLIST
            MTRetToSupTableView = .View

            StorageCol = .AddDropDownColumn("Storage", Core.Resources.Storage, New WPFClient.Directories.StoragesDataView, False, False)
            MTCodeCol = .AddDropDownColumn("MTCode", Core.Resources.Code, New WPFClient.Directories.MaterialsDataView(False, True, False), True, True)
            MTCodeCol.Width = 125
            Dim MTNameCol As DocumentGridColumn = .AddStringColumn("MTName", Core.Resources.Name, 200, True)
            MTNameCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            MTNameCol.Width = 225
            .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True).AllowEditing = DevExpress.Utils.DefaultBoolean.False
            QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, False, True, False)
            PriceCol = .AddNumberColumn("Price", Core.Resources.Price, 18, 4, False, False, True, False)
            SummaCol = .AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, False, True, True, False)
            Dim VATCol As DocumentGridColumn = .AddBooleanColumn("VAT", Core.Resources.OptionsVAT)
            VATCol.Width = 45
            ' The party column is a button editor whose text cannot be typed, so its value changes
            ' only through MTRetToSupGrid_ClickDropDown and the code that assigns PartyMethod.
            PartyCol = .AddDropDownColumn("PartyMethod", Core.Resources.Party, 19, False, CType(4, DevExpress.Xpf.Editors.GlyphKind))
            CType(PartyCol.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
        End With

        MTRetToSupList = New BindingList(Of MTReturnToSupplierGE.MTRetToSupSpecificationRow)

        ' Both totals are read-only. They are written only by CalcSummAndSummVAT, VATTypeValidate,
        ' DD_VATType_EditValueChanged and LoadDataToControls.
        CE_VATSumma = AddNumericControl(PriceListAndTotalsGroup, Core.Resources.SummaVAT, False, 16, 2, False, True, HorizontalAlignment.Right)
        CE_VATSumma.IsReadOnly = True
        CE_TotalSumma = AddNumericControl(PriceListAndTotalsGroup, Core.Resources.TotalSum, True, 16, 2, False, True, HorizontalAlignment.Right)
        CE_TotalSumma.IsReadOnly = True

        'Supplier Group
        Dim lstMngPost As List(Of Core.DirectoriesInner.CodeCaptionPairsRow) = BOS.Data().GetManagerPositionsDataProviderInnerDir().Execute(Nothing)
        ' The manager and chief accountant post lists are read once and shared by the supplier and
        ' buyer combo boxes.
        Dim SuppMngPostIEnumrble As IEnumerable(Of String) = From row As Core.DirectoriesInner.CodeCaptionPairsRow In lstMngPost Select row.Caption

        Dim lstAccPost As List(Of Core.DirectoriesInner.CodeCaptionPairsRow) = BOS.Data().GetChiefAccPositionsDataProviderInnerDir().Execute(Nothing)
        Dim SuppChAccPostIEnumrble As IEnumerable(Of String) = From row As Core.DirectoriesInner.CodeCaptionPairsRow In lstAccPost Select row.Caption

        Dim SupplierGroup As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.Supplier, "")

        TE_SupplierName = AddStringControl(SupplierGroup, Core.Resources.Name, False, 100, HorizontalAlignment.Stretch)
        TE_SupplierLegalAddress = AddStringControl(SupplierGroup, Core.Resources.LegalAddresses, False, 255, HorizontalAlignment.Stretch)
        CB_SupplierBusinessAddress = AddComboBoxControl(SupplierGroup, Core.Resources.BusinessAddresses, 255, False, Nothing, HorizontalAlignment.Stretch)

        DD_SupplierSettlAcc = AddDropDownControl(SupplierGroup, Core.Resources.SettlementAccount, False, _
                                                 New WPFClient.Directories.AccountInBanksDataView("", ""), _
                                                 False, HorizontalAlignment.Stretch)
        DD_SupplierSettlAcc.CheckValue = False

        TE_SupplierTaxCode = AddStringControl(SupplierGroup, Core.Resources.OptionsTaxCode, False, 20, HorizontalAlignment.Stretch)
        CB_SupplierMngPost = AddComboBoxControl(SupplierGroup, Core.Resources.ManagerPost, 50, False, SuppMngPostIEnumrble, HorizontalAlignment.Stretch)
        TE_SupplierMngName = AddStringControl(SupplierGroup, Core.Resources.ManagerFIO, False, 50, HorizontalAlignment.Stretch)
        CB_SupplierChiefAccPost = AddComboBoxControl(SupplierGroup, Core.Resources.AccountantPost, 50, False, SuppChAccPostIEnumrble, HorizontalAlignment.Stretch)
        TE_SupplierChiefAccName = AddStringControl(SupplierGroup, Core.Resources.ChAccFIO, False, 50, HorizontalAlignment.Stretch)

        ' Buyer name, legal address and tax code are read-only; OnNew fills them from company
        ' parameters and LoadDataToControls from the stored document.
        Dim BuyerGroup As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.Buyer, "")
        TE_BuyerName = AddStringControl(BuyerGroup, Core.Resources.Name, False, 50, HorizontalAlignment.Stretch)
        TE_BuyerName.IsReadOnly = True
        TE_BuyerLegalAddress = AddStringControl(BuyerGroup, Core.Resources.LegalAddresses, False, 255, HorizontalAlignment.Stretch)
        TE_BuyerLegalAddress.IsReadOnly = True
        ' The buyer business address is picked from the storages data view, and its text is stored
        ' as the document's buyer business address.
        DDC_BuyerBusinessAddress = AddDropDownCommentControl(BuyerGroup, Core.Resources.BusinessAddresses, False, _
                                                             New WPFClient.Directories.StoragesDataView, 255, HorizontalAlignment.Stretch)
        DD_BuyerSettlAcc = AddDropDownControl(BuyerGroup, Core.Resources.SettlementAccount, False, _
                                                         New WPFClient.Directories.AccountInBanksDataView("", ""), _
                                                         False, HorizontalAlignment.Stretch)
        DD_BuyerSettlAcc.CheckValue = False
        TE_BuyerTaxCode = AddStringControl(BuyerGroup, Core.Resources.OptionsTaxCode, False, 20, HorizontalAlignment.Stretch)
        TE_BuyerTaxCode.IsReadOnly = True
        CB_BuyerMngPost = AddComboBoxControl(BuyerGroup, Core.Resources.ManagerPost, 50, False, SuppMngPostIEnumrble, HorizontalAlignment.Stretch)
        TE_BuyerMngName = AddStringControl(BuyerGroup, Core.Resources.ManagerFIO, False, 50, HorizontalAlignment.Stretch)
        CB_BuyerChiefAccPost = AddComboBoxControl(BuyerGroup, Core.Resources.AccountantPost, 50, False, SuppChAccPostIEnumrble, HorizontalAlignment.Stretch)
        TE_BuyerChiefAccName = AddStringControl(BuyerGroup, Core.Resources.ChAccFIO, False, 50, HorizontalAlignment.Stretch)

        ' Waybill, invoice and shipping fields are display-only: all are made read-only below,
        ' filled by LoadDataToControls and not copied back by FillDocument.
        Dim ShippingGroup As LayoutGroup = AddTabedGroup(Tabs, Core.GE.Resources.Shipping, "")

        Dim WayBillNandIDGoup As LayoutGroup = AddLayoutGroup(ShippingGroup, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")
        TE_WayBillN = AddStringControl(WayBillNandIDGoup, Core.GE.Resources.WayBillN, False, 13, HorizontalAlignment.Left)
        TE_WayBillN.IsReadOnly = True
        TE_WayBillID = AddStringControl(WayBillNandIDGoup, Core.GE.Resources.WayBillID, False, 10, HorizontalAlignment.Left)
        TE_WayBillID.IsReadOnly = True
        Dim InvoiceNandIDGoup As LayoutGroup = AddLayoutGroup(ShippingGroup, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")
        TE_InvoiceN = AddStringControl(InvoiceNandIDGoup, Core.GE.Resources.InvoiceN, False, 13, HorizontalAlignment.Left)
        TE_InvoiceN.IsReadOnly = True
        TE_InvoiceID = AddStringControl(InvoiceNandIDGoup, Core.GE.Resources.InvoiceID, False, 10, HorizontalAlignment.Left)
        TE_InvoiceID.IsReadOnly = True

        DD_ShippingType = AddDropDownControl(ShippingGroup, Core.GE.Resources.ShippingType, False, _
                                             New Core.UI.GE.DirectoriesInner.ShippingTypesDataView(True), _
                                             False, HorizontalAlignment.Stretch)

        TE_ShippingAddressStart = AddStringControl(ShippingGroup, Core.GE.Resources.ShippingAddressStart, False, 255, HorizontalAlignment.Stretch)
        CB_ShippingAddressEnd = AddComboBoxControl(ShippingGroup, Core.GE.Resources.ShippingAddressEnd, 255, False, Nothing, HorizontalAlignment.Stretch)

        DD_TransportType = AddDropDownControl(ShippingGroup, Core.GE.Resources.TransportType, False, _
                                              New Core.UI.GE.DirectoriesInner.TransportTypesDataView(True), _
                                              False, HorizontalAlignment.Stretch)

        TE_TransportOtherCaption = AddStringControl(ShippingGroup, Core.GE.Resources.OtherTransportCaption, False, 50, HorizontalAlignment.Left)

        TE_DriverID = AddStringControl(ShippingGroup, Core.GE.Resources.DriverID, False, 11, HorizontalAlignment.Left)
        TE_DriverPerson = AddStringControl(ShippingGroup, Core.GE.Resources.DriverPerson, False, 50, HorizontalAlignment.Stretch)
        TE_DriverPerson.IsReadOnly = True
        CB_CarNumber = AddComboBoxControl(ShippingGroup, Core.GE.Resources.CarNumber, 12, False, Nothing, HorizontalAlignment.Left)
        TE_ShippingTrailer = AddStringControl(ShippingGroup, Core.GE.Resources.ShippingTrailer, False, 50, HorizontalAlignment.Stretch)

        DD_ShippingCostsType = AddDropDownControl(ShippingGroup, Core.GE.Resources.ShippingCostsType, False, _
                                                  New Core.UI.GE.DirectoriesInner.ShippingCostsTypesDataView(), _
                                                  False, HorizontalAlignment.Stretch)

        CE_ShippingCostsSumm = AddNumericControl(ShippingGroup, Core.GE.Resources.ShippingCostsSumm, False, 16, 2, False, True, HorizontalAlignment.Left)

        Dim ShippingDateGroup As LayoutGroup = AddLayoutGroup(ShippingGroup, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")
        DC_ShippingStartDate = AddDateControl(ShippingDateGroup, Core.GE.Resources.ShippingStartDate, False, False, HorizontalAlignment.Left)
        TM_ShippingStartTime = AddTimeControl(ShippingDateGroup, "", False, False, HorizontalAlignment.Left)

        TE_SubmittPerson = AddStringControl(ShippingGroup, Core.GE.Resources.SubmittPerson, False, 50, HorizontalAlignment.Stretch)
        TE_ReceiverPerson = AddStringControl(ShippingGroup, Core.GE.Resources.ReceiverPerson, False, 50, HorizontalAlignment.Stretch)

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

        ' The entries tab. FillDocument keeps these rows only when the user edited them by hand;
        ' otherwise it asks for regeneration.
        Dim ManualEntriesGroup As LayoutGroup = AddTabedGroup(Tabs, QuataVik.Accountant.BusinessObjects.Resources.Resources.Transactions, "")
        GLE_Entries = AddEntriesControl(ManualEntriesGroup, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

        ' Built once with the current working date and BOS.NCC(). The analytic handlers update
        ' this same object, so GLE_Entries sees those changes without being reassigned.
        DocParams = New PatternParams(Core.UI.Settings.HostingEnvironment().CurrentDate, BOS.NCC())
        GLE_Entries.DocParams = DocParams

        Me.MinWidth = QuataVik.Core.UI.SizeCalculator.Width(700)
        Me.MinHeight = QuataVik.Core.UI.SizeCalculator.Height(250)

        RegistryKey = DocumentType.MTReturnToSupplierDoc.ToString()

        RestoreSettings(1090, 440)

    End Sub

    ''' <summary>
    ''' Prepares a new document. A document whose material list already has rows is treated as a
    ''' clone: its lines are kept, the base document is not re-applied and the buyer and account
    ''' defaults below are skipped. Date and number are always reset, to the current date and to the
    ''' next number from parameters.
    ''' </summary>
    Protected Overrides Sub OnNew()

        MyBase.OnNew()

        Dim isClonedDoc As Boolean = Doc.MTList.Count <> 0

        ' Attached before LoadDataToControls, so assigning the VAT type during loading already
        ' reaches DD_VATType_EditValueChanged. On a fresh window the material list is still empty
        ' at that point, so VATTypeValidate changes no prices.
        AddHandler DD_VATType.EditValueChanged, New Core.UI.DropDownControl.EditValueChangedEventHandler(AddressOf DD_VATType_EditValueChanged)

        LoadDataToControls(isClonedDoc)
        ' Runs after LoadDataToControls, so the current date replaces whatever date the document
        ' or a clone carried.
        DC_Date.EditValue = Core.UI.Settings.HostingEnvironment().CurrentDate

        SetNextDocumentNumber()

        If Not isClonedDoc Then
            'Assign buyers default params
            TE_BuyerName.Text = BOS.CoreParams().CompanyName
            DDC_BuyerBusinessAddress.Text = BOS.Params().CompanyBusAddr
            TE_BuyerLegalAddress.Text = BOS.Params().CompanyAddress

            ' The buyer settlement account defaults to the one returned for the currency already
            ' loaded into DD_CurrCode.
            DD_BuyerSettlAcc.Code = GetDefaultSettlementAccount(DD_CurrCode.Code)
            CB_BuyerMngPost.EditValue = BOS.Params().ManagerPost
            TE_BuyerMngName.EditValue = BOS.Params().ManagerName
            CB_BuyerChiefAccPost.EditValue = BOS.Params().ChiefAccountantPost
            TE_BuyerChiefAccName.EditValue = BOS.Params().ChiefAccountantName
            TE_BuyerTaxCode.Text = BOS.Params().TaxCode

            ' Refreshes the exchange rate only when the document date is the current date. The
            ' processing flag makes DD_CurrCodeValueChanged drop lookup errors silently instead of
            ' showing them.
            If Doc.DocDate = Core.UI.Settings.HostingEnvironment().CurrentDate Then
                IsProcessingLoadDataToControls = True
                DD_CurrCodeValueChanged()
                IsProcessingLoadDataToControls = False
            End If

            'Assign default contra transit acc
            Dim DefaultTransitAcc As String = BOS.Params().VarianceAcc
            ' A blank VarianceAcc leaves the transit account as loaded.
            If Not String.IsNullOrWhiteSpace(DefaultTransitAcc) Then
                DD_TransitAcc.Code = DefaultTransitAcc
            End If

            'Assign default Credit for Raw Materials account
            If mBaseISN = Guid.Empty Then
                ' Applies only without a base document; with one, CreateBasedOnDoc has already
                ' taken the partner account from the base.
                Dim DefaultCreditForMTAcc As String = BOS.Params().CreditForMTAcc
                If Not String.IsNullOrWhiteSpace(DefaultCreditForMTAcc) Then
                    DD_PartnerSyntAcc.Code = DefaultCreditForMTAcc
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Starts a fresh document in the same window after a save. A new MTReturnToSupplierGE replaces
    ''' Doc before the base method runs; then lines, base document, row counter and totals are
    ''' cleared and the controls unlocked.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()

        Doc = New MTReturnToSupplierGE(BOS)

        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()
        MTRetToSupList.Clear()
        DDC_BaseDocument.Text = ""
        ' MTRetToSupList is already empty here, so when a base was set the setter's per-row loop
        ' has nothing to visit. Setting Guid.Empty when the key is already empty returns at once.
        BaseISN = Guid.Empty
        maxRowID = 0
        CalcSummAndSummVAT()

        SetReadOnlyOnEditOnNewAfterSave(False)

        ' The rate stays editable only when the carried-over currency differs from BOS.NCC().
        DD_CurrExChngRate.IsReadOnly = (DD_CurrCode.Code = BOS.NCC())

        ' Re-attached because AfterStore detached it during the save.
        AddHandler DD_VATType.EditValueChanged, New Core.UI.DropDownControl.EditValueChangedEventHandler(AddressOf DD_VATType_EditValueChanged)

        BarButtonMTOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Opens a stored document. Stored documents that are neither draft nor deleted are locked by
    ''' SetReadOnlyOnEditOnNewAfterSave; drafts and deleted ones stay editable.
    ''' </summary>
    Protected Overrides Sub OnEdit()

        MyBase.OnEdit()
        ' Setting the currency to BOS.NCC() first makes the assignment in LoadDataToControls a
        ' value change whenever the document uses another currency, so
        ' DD_CurrCode_EditValueChanged runs for it.
        IsAskQuestionConfirmSummChange = False
        DD_CurrCode.Code = BOS.NCC()
        IsAskQuestionConfirmSummChange = True

        AddHandler DD_VATType.EditValueChanged, New Core.UI.DropDownControl.EditValueChangedEventHandler(AddressOf DD_VATType_EditValueChanged)

        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)

        SetFocusOnActivation = BE_DocNum
        WriteInHistory()

    End Sub

    ''' <summary>
    ''' Read-only viewing: everything the user could change is locked after loading. The shipping
    ''' controls are already read-only from ConstructUI, and the analytic drop-downs are touched
    ''' only when they exist.
    ''' </summary>
    Protected Overrides Sub OnView()

        MyBase.OnView()
        LoadDataToControls()

        DC_Date.IsReadOnly = True
        BE_DocNum.IsReadOnly = True
        DDC_BaseDocument.IsReadOnly = True
        DD_PartnerCode.IsReadOnly = True
        DD_CurrCode.IsReadOnly = True
        DD_CurrExChngRate.IsReadOnly = True

        CB_Comment.IsReadOnly = True
        DD_VATType.IsReadOnly = True
        CEC_VATIncludedInCost.IsReadOnly = True
        MTRetToSupGrid.IsReadOnly = True
        DD_TransitAcc.IsReadOnly = True

        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If

        TE_BuyerName.IsReadOnly = True
        TE_BuyerLegalAddress.IsReadOnly = True
        DDC_BuyerBusinessAddress.IsReadOnly = True
        DD_BuyerSettlAcc.IsReadOnly = True
        TE_BuyerTaxCode.IsReadOnly = True
        CB_BuyerMngPost.IsReadOnly = True
        TE_BuyerMngName.IsReadOnly = True
        CB_BuyerChiefAccPost.IsReadOnly = True
        TE_BuyerChiefAccName.IsReadOnly = True

        TE_SupplierName.IsReadOnly = True
        TE_SupplierLegalAddress.IsReadOnly = True
        CB_SupplierBusinessAddress.IsReadOnly = True
        DD_SupplierSettlAcc.IsReadOnly = True
        TE_SupplierTaxCode.IsReadOnly = True
        CB_SupplierMngPost.IsReadOnly = True
        TE_SupplierMngName.IsReadOnly = True
        CB_SupplierChiefAccPost.IsReadOnly = True
        TE_SupplierChiefAccName.IsReadOnly = True

    End Sub

    ''' <summary>
    ''' Fetches the rate and base for the chosen currency on the document date into
    ''' DD_CurrExChngRate. Nothing happens for a blank code, for BOS.NCC(), when the date or
    ''' currency does not validate, or when the rate control is read-only.
    ''' DD_CurrCode_EditValueChanged makes it read-only for stored documents that are neither draft
    ''' nor deleted, so their stored rate is kept.
    ''' </summary>
    Private Sub DD_CurrCodeValueChanged()
        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso _
           DD_CurrCode.Code <> BOS.NCC() AndAlso _
           DC_Date.DoValidate AndAlso DD_CurrCode.DoValidate AndAlso _
           Not DD_CurrExChngRate.IsReadOnly Then

            Dim Rate As Decimal, Base As Decimal
            Try
                BOS.CS.GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value, Rate, Base, Nothing)
                DD_CurrExChngRate.Rate = Rate
                DD_CurrExChngRate.Base = Base
            Catch ex As Exception
                ' During programmatic loading an error is dropped and the rate is left as it was;
                ' at other times it goes to the common error handler.
                If Not IsProcessingLoadDataToControls Then
                    Core.UI.Settings.ErrorHandler(ex)
                End If
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Locks (True) or unlocks (False) the fields that must not change on a processed document.
    ''' OnEdit passes whether the document is neither draft nor deleted, and OnNewAfterSave passes
    ''' False.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)

        DC_Date.IsReadOnly = OnEdit
        DD_CurrCode.IsReadOnly = OnEdit
        DDC_BaseDocument.IsReadOnly = OnEdit
        DD_VATType.IsReadOnly = OnEdit
        ' When unlocked, VAT-included-in-cost stays read-only for VAT types "3" and "4". This is
        ' the same pair that DD_PartnerCode_EditValueChanged switches to for partners that are not
        ' VAT payers.
        If OnEdit Then
            CEC_VATIncludedInCost.IsReadOnly = True
        Else
            CEC_VATIncludedInCost.IsReadOnly = Core.StringExtension.Inlist(DD_VATType.Code, "3", "4")
        End If

        For Each colu As GridColumn In MTRetToSupGrid.Grid.Columns
            colu.ReadOnly = OnEdit
        Next

        MTRetToSupGrid.AllowAdd = Not OnEdit
        MTRetToSupGrid.AllowEdit = Not OnEdit
        MTRetToSupGrid.AllowDelete = Not OnEdit
        MTRetToSupGrid.AllowDublicate = Not OnEdit
        MTRetToSupGrid.AllowMoveUp = Not OnEdit
        MTRetToSupGrid.AllowMoveDown = Not OnEdit
        ' Runs after the loop, so this method never leaves the party column read-only, while its
        ' text stays non-typable. MTRetToSupGrid_ClickDropDown passes a different mode value to
        ' the party window for such locked documents.
        Dim PartyMethodColumn As GridColumn = MTRetToSupGrid.Grid.Columns("PartyMethod")
        PartyMethodColumn.ReadOnly = False
        CType(PartyMethodColumn.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False

    End Sub

    ''' <summary>
    ''' Copies Doc into every control and the grid list, and the order matters. The base document is
    ''' loaded first. The currency comes before its rate, so the rate set by the currency handler is
    ''' overwritten by the stored one. The VAT type comes before the lines. The base document is
    ''' applied last, and only for an unsaved document that has a base and is not a clone.
    ''' </summary>
    Private Sub LoadDataToControls(Optional ByVal IsClonedDoc As Boolean = False)

        IsProcessingLoadDataToControls = True

        Dim MTReturnToSupDoc As MTReturnToSupplierGE = Doc

        mBaseISN = MTReturnToSupDoc.BaseISN

        ' Guid.Empty clears the base text. Otherwise the base is loaded only to show its
        ' description, and DirectCast throws if the loaded document is not an MTIncomeGE.
        If mBaseISN = Guid.Empty Then
            BaseMTIncomeDoc = Nothing
        Else
            BaseMTIncomeDoc = DirectCast(BOS.CS.LoadDocument(mBaseISN, False), MTIncomeGE)
        End If

        'Load common document properties
        DC_Date.EditValue = MTReturnToSupDoc.DocDate
        BE_DocNum.EditValue = MTReturnToSupDoc.DocNum
        DD_TransitAcc.Code = MTReturnToSupDoc.TransitSyntAcc
        If MTReturnToSupDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.Code = MTReturnToSupDoc.AnalyticGroup1
            If MTReturnToSupDoc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.Code = MTReturnToSupDoc.AnalyticGroup2
            End If
        End If

        'Load Partner Details
        DD_PartnerCode.Code = MTReturnToSupDoc.PartnerCode
        DD_PartnerSyntAcc.Code = MTReturnToSupDoc.PartnerSyntAcc

        ' Currency and rate are assigned with the flag cleared. The snapshot taken next reflects
        ' what the controls hold after any currency handler has run.
        IsAskQuestionConfirmSummChange = False
        DD_CurrCode.Code = MTReturnToSupDoc.CurrCode
        DD_CurrExChngRate.Rate = MTReturnToSupDoc.CurrExChngRate
        DD_CurrExChngRate.Base = MTReturnToSupDoc.CurrExChngBase

        mOldDocCurrCode = DD_CurrCode.Code
        mOldDocCurrExChngRate = DD_CurrExChngRate.Rate
        mOldDocCurrExChngBase = DD_CurrExChngRate.Base

        CB_Comment.Text = MTReturnToSupDoc.Comment

        DD_VATType.Code = MTReturnToSupDoc.VATType
        CEC_VATIncludedInCost.IsChecked = MTReturnToSupDoc.VATIncludedInCost

        IsAskQuestionConfirmSummChange = True

        ' Rebuilt from Doc.MTList each time and then rebound. maxRowID is taken from the document,
        ' so new lines continue from the document's stored counter.
        MTRetToSupList.Clear()

        For Each IncRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTReturnToSupDoc.MTList
            MTRetToSupList.Add(IncRow)
        Next
        MTRetToSupGrid.ItemsSource = MTRetToSupList
        maxRowID = MTReturnToSupDoc.MaxRowID

        ' Totals are shown as stored, not recomputed.
        CE_VATSumma.Value = MTReturnToSupDoc.SummVAT
        CE_TotalSumma.Value = MTReturnToSupDoc.Summ

        TE_BuyerName.Text = MTReturnToSupDoc.BuyerName
        TE_BuyerLegalAddress.Text = MTReturnToSupDoc.BuyerLegalAddress
        DDC_BuyerBusinessAddress.Text = MTReturnToSupDoc.BuyerBusinessAddress
        DD_BuyerSettlAcc.Code = MTReturnToSupDoc.BuyerSettlAcc
        TE_BuyerTaxCode.Text = MTReturnToSupDoc.BuyerTaxCode
        CB_BuyerMngPost.EditValue = MTReturnToSupDoc.BuyerMngPost
        TE_BuyerMngName.Text = MTReturnToSupDoc.BuyerMngName
        CB_BuyerChiefAccPost.EditValue = MTReturnToSupDoc.BuyerChiefAccPost
        TE_BuyerChiefAccName.Text = MTReturnToSupDoc.BuyerChiefAccName

        TE_SupplierName.EditValue = MTReturnToSupDoc.SupplierName
        TE_SupplierLegalAddress.EditValue = MTReturnToSupDoc.SupplierLegalAddress
        CB_SupplierBusinessAddress.Text = MTReturnToSupDoc.SupplierBusinessAddress
        DD_SupplierSettlAcc.Code = MTReturnToSupDoc.SupplierSettlAcc
        TE_SupplierTaxCode.EditValue = MTReturnToSupDoc.SupplierTaxCode
        CB_SupplierMngPost.EditValue = MTReturnToSupDoc.SupplierMngPost
        TE_SupplierMngName.Text = MTReturnToSupDoc.SupplierMngName
        CB_SupplierChiefAccPost.EditValue = MTReturnToSupDoc.SupplierChiefAccPost
        TE_SupplierChiefAccName.Text = MTReturnToSupDoc.SupplierChiefAccName

        TE_WayBillN.Text = MTReturnToSupDoc.WayBillN
        TE_WayBillID.Text = MTReturnToSupDoc.WayBillID
        TE_InvoiceN.Text = MTReturnToSupDoc.InvoiceN
        TE_InvoiceID.Text = MTReturnToSupDoc.InvoiceID

        DD_ShippingType.Code = MTReturnToSupDoc.ShippingType

        TE_ShippingAddressStart.Text = MTReturnToSupDoc.ShippingAddressStart
        CB_ShippingAddressEnd.Text = MTReturnToSupDoc.ShippingAddressEnd

        DD_TransportType.Code = MTReturnToSupDoc.TransportType
        TE_TransportOtherCaption.Text = MTReturnToSupDoc.TransportOtherCaption

        TE_DriverID.Text = MTReturnToSupDoc.DriverID
        TE_DriverPerson.Text = MTReturnToSupDoc.DriverPerson
        CB_CarNumber.Text = MTReturnToSupDoc.CarNumber
        TE_ShippingTrailer.Text = MTReturnToSupDoc.ShippingTrailer

        DD_ShippingCostsType.Code = MTReturnToSupDoc.ShippingCostsType
        CE_ShippingCostsSumm.Value = MTReturnToSupDoc.ShippingCostsSumm
        DC_ShippingStartDate.EditValue = MTReturnToSupDoc.ShippingStartDate
        TM_ShippingStartTime.EditValue = MTReturnToSupDoc.ShippingStartTime

        TE_SubmittPerson.Text = MTReturnToSupDoc.SubmittPerson
        TE_ReceiverPerson.Text = MTReturnToSupDoc.ReceiverPerson

        ' Applies the base document's data to the controls of a new document. OnNew passes the
        ' clone flag so that a copied document keeps its own lines and parties.
        If mBaseISN <> Guid.Empty AndAlso Not MTReturnToSupDoc.StoredInDB AndAlso Not IsClonedDoc Then
            CreateBasedOnDoc()
        End If

        Dim loadedEntryList As New List(Of EntriesEngine.EntriesRow)
        For Each entriesRow As EntriesEngine.EntriesRow In MTReturnToSupDoc.GetStoredEntriesList
            loadedEntryList.Add(entriesRow.Clone(Doc))
        Next
        GLE_Entries.EntriesRows = loadedEntryList

        MTReturnToSupDoc = Nothing

        ' Cleared last, after all programmatic assignments, including CreateBasedOnDoc, have
        ' raised their change events.
        IsProcessingLoadDataToControls = False

    End Sub

    ''' <summary>
    ''' The magic button restores the suggested next number and selects it for overtyping.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' The suggested number is the MTReturnToSupNumber parameter, which AfterStore advances when a
    ''' document is stored under exactly that number.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = BOS.Params().MTReturnToSupNumber
    End Sub

    ''' <summary>
    ''' Fills the supplier tab from the chosen partner, or clears it when the code is blank or
    ''' invalid, then rebinds the partner account list. The VAT type is adjusted only while it is
    ''' editable: a VAT payer on "3" or "4" moves to "1", and a non-payer moves to "3" unless it is
    ''' already on "3" or "4". When the VAT handler is attached, each such change reprices the lines
    ''' through VATTypeValidate.
    ''' </summary>
    Private Sub DD_PartnerCode_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_PartnerCode.EditValueChanged

        If Not String.IsNullOrWhiteSpace(DD_PartnerCode.Code) AndAlso DD_PartnerCode.DoValidate Then

            TE_SupplierName.EditValue = DD_PartnerCode.Comment
            TE_SupplierName.DoValidate()

            ' The Partner object is loaded from the code only to read its details; the name comes
            ' from the drop-down comment instead.
            Dim SuppPart As New QuataVik.Accountant.BusinessObjects.Partner(BOS, DD_PartnerCode.Code, True)

            TE_SupplierLegalAddress.Text = SuppPart.Address
            CB_SupplierBusinessAddress.Text = SuppPart.BusinessAddress
            CB_SupplierBusinessAddress.ItemsSource = From row As QuataVik.Accountant.BusinessObjects.Partner.PartnerBusinessAddressRow In SuppPart.PartnerBusinessAddresses Select row.Caption
            DD_SupplierSettlAcc.Code = SuppPart.DefaultSettlementAccount
            ' The settlement account list is narrowed to this partner's bank accounts; the cleared
            ' state below uses partner id -1 for the same view.
            DD_SupplierSettlAcc.DataView = New WPFClient.Directories.PartnerAccountsInBankDataView(SuppPart.PartID)
            ' A read-only tax code keeps its current text.
            If Not TE_SupplierTaxCode.IsReadOnly Then
                TE_SupplierTaxCode.Text = SuppPart.TaxCode
            End If
            CB_SupplierMngPost.EditValue = SuppPart.ManagerPost
            TE_SupplierMngName.Text = SuppPart.ManagerFIO
            CB_SupplierChiefAccPost.EditValue = SuppPart.ChiefaccPost
            TE_SupplierChiefAccName.Text = SuppPart.ChiefaccFIO

            If Not DD_VATType.IsReadOnly Then
                If SuppPart.VATPayer Then
                    If Core.StringExtension.Inlist(DD_VATType.Code, "3", "4") Then
                        DD_VATType.Code = "1"
                    End If
                Else
                    If Not Core.StringExtension.Inlist(DD_VATType.Code, "3", "4") Then
                        DD_VATType.Code = "3"
                    End If
                End If
            End If

            SuppPart = Nothing

        Else

            ' A read-only supplier name is left as it was; the other supplier fields are blanked
            ' regardless.
            If Not TE_SupplierName.IsReadOnly Then
                TE_SupplierName.Text = ""
            End If

            TE_SupplierLegalAddress.Text = ""
            CB_SupplierBusinessAddress.Text = ""
            CB_SupplierBusinessAddress.ItemsSource = Nothing
            DD_SupplierSettlAcc.Code = ""
            If Not TE_SupplierTaxCode.IsReadOnly Then
                TE_SupplierTaxCode.Text = ""
            End If
            CB_SupplierMngPost.EditValue = ""
            TE_SupplierMngName.Text = ""
            CB_SupplierChiefAccPost.EditValue = ""
            TE_SupplierChiefAccName.Text = ""
            DD_SupplierSettlAcc.DataView = New WPFClient.Directories.PartnerAccountsInBankDataView(-1)

        End If

        BindPartnerSyntAccDataView()

    End Sub

    ''' <summary>
    ''' Rebuilds the partner account list for the current currency; with a partner chosen, only
    ''' partner-identified accounts are offered. The current code is then revalidated against the
    ''' new list.
    ''' </summary>
    Private Sub BindPartnerSyntAccDataView()
        If String.IsNullOrWhiteSpace(DD_PartnerCode.Code) Then
            DD_PartnerSyntAcc.DataView = _
                New WPFClient.Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", DD_CurrCode.Code, False, True)
        Else
            DD_PartnerSyntAcc.DataView = _
                New WPFClient.Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.PartnerIdent, "", DD_CurrCode.Code, False, True)
        End If
        DD_PartnerSyntAcc.DoValidate()
    End Sub

    ''' <summary>
    ''' Keeps DocParams in step with the analytic choice, as the next handler does for the second
    ''' group.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    ''' <summary>
    ''' Positions the base document dialog at the drop-down. Dismissing the dialog cancels the
    ''' drop-down, so the base stays unchanged.
    ''' </summary>
    Private Sub DDC_BaseDocument_ClickDropDown(ByVal sender As Object, ByVal e As DropDownControlEventArgs) Handles DDC_BaseDocument.ClickDropDown
        With DirectCast(e.DataView, WPFClient.Reports.DocumentsJournalDataView)
            .DialogOwnerWindow = e.Owner
            .DialogTop = e.Top
            .DialogLeft = e.Left
        End With

        If Not e.DataView.ShowDialog(True, True) Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' A selected base arrives as its Guid key and a cleared one as Nothing. Both end in the
    ''' BaseISN setter, which ignores a repeat of the current key.
    ''' </summary>
    Private Sub DDC_BaseDocument_EditKeyValueChanged(ByVal sender As Object, ByVal KeyValue As Object) Handles DDC_BaseDocument.EditKeyValueChanged

        If KeyValue IsNot Nothing Then
            BaseISN = DirectCast(KeyValue, Guid)
        Else
            BaseISN = Guid.Empty
        End If

    End Sub

    ''' <summary>
    ''' Clears the base by setting the key to Guid.Empty; if that raises EditKeyValueChanged, the
    ''' handler passes Guid.Empty on to BaseISN as well.
    ''' </summary>
    Private Sub BE_BaseDocumentDelete_Click(ByVal sender As Object, ByVal KeyValue As Object) Handles DDC_BaseDocument.BtnClearClicked
        DDC_BaseDocument.KeyValue = Guid.Empty
        DDC_BaseDocument.DoValidate()
    End Sub

    ''' <summary>
    ''' Opens the current base document, if one is set.
    ''' </summary>
    Private Sub BE_BaseDocumentSearch_Click(ByVal sender As Object, ByVal KeyValue As Object) Handles DDC_BaseDocument.BtnSearchClicked
        If mBaseISN <> Guid.Empty Then
            ShowDocument(mBaseISN, 0, False, False, -1)
        End If
    End Sub

    ''' <summary>
    ''' Changing the base drives the whole fill. Clearing it drops the base document but leaves the
    ''' lines and their party selections as they are. Choosing one loads it as MTIncomeGE and asks
    ''' whether to fill from it. Yes replaces every line with the base lines; No keeps the lines and
    ''' only links them to the base's parties.
    ''' </summary>
    Private Property BaseISN() As Guid
        Get
            Return mBaseISN
        End Get
        Set(ByVal Value As Guid)

            If Value = mBaseISN Then
                Return
            End If

            mBaseISN = Value

            If mBaseISN = Guid.Empty Then

                BaseMTIncomeDoc = Nothing

                For Each MTRetToSupRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                    BOS.Cache.Materials.GetMaterialByID(MTRetToSupRow.MTID, True)
                Next

            Else

                BaseMTIncomeDoc = DirectCast(BOS.CS.LoadDocument(mBaseISN, False), MTIncomeGE)

                ' The question defaults to Yes; No still applies the base header fields, but only
                ' adds party links for the lines.
                If Core.UI.MessageBox.Show(QuataVik.Accountant.BusinessObjects.Resources.Resources.FillUsingBaseQ, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                    CreateBasedOnDoc()
                Else
                    CreateBasedOnDoc(True)
                End If

            End If

        End Set
    End Property

    Private Property BaseMTIncomeDoc() As MTIncomeGE
        Get
            Return mBaseMTIncomeDoc
        End Get
        Set(ByVal Value As MTIncomeGE)
            mBaseMTIncomeDoc = Value
            If mBaseMTIncomeDoc Is Nothing Then
                DDC_BaseDocument.Text = ""
            Else
                DDC_BaseDocument.Text = BOS.CS.GetDocumentDescription(mBaseMTIncomeDoc, 1)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies partner, currency, rate, accounts, analytics, comment and VAT settings from
    ''' BaseMTIncomeDoc, which must already be loaded. Without bChangeOnlyParties, the lines and
    ''' party selections are discarded and rebuilt by LoadMTList. With it, the lines stay, and each
    ''' line whose material appears in the base gets a party selection on the base.
    ''' </summary>
    Private Sub CreateBasedOnDoc(Optional ByVal bChangeOnlyParties As Boolean = False)

        With BaseMTIncomeDoc

            DD_PartnerCode.Code = .PartnerCode
            ' The currency is set before the rate, so the rate copied from the base replaces
            ' whatever the currency handler fetched.
            DD_CurrCode.Code = .CurrCode
            DD_CurrExChngRate.Rate = .CurrExChngRate
            DD_CurrExChngRate.Base = .CurrExChngBase
            DD_PartnerSyntAcc.Code = .PartnerSyntAcc
            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            CB_Comment.Text = .Comment
            ' The VAT type changes before the lines are replaced. When it differs and the handler
            ' is attached, VATTypeValidate first reprices the old lines, which the full fill then
            ' clears.
            DD_VATType.Code = .VATType
            CEC_VATIncludedInCost.IsChecked = .IncludeVATInCost

            If Not bChangeOnlyParties Then

                MTRetToSupList.Clear()
                Doc.MTExpDocSelectedPartiesList.Clear()
                maxRowID = 0
                LoadMTList(.MTList, .Storage)

            Else

                ' Matching is by MTID only, and List.Find returns the first base line with that
                ' material, so a material listed twice in the base links to its first line.
                Dim MTRowInBase As MTIncome.MTIncomeSpecificationRow = Nothing
                For Each MTRowToSelect As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                    mMTID = MTRowToSelect.MTID
                    MTRowInBase = .MTList.Find(AddressOf FindMTIDInList)
                    If MTRowInBase IsNot Nothing Then
                        MTRowToSelect.PartyMethod = Core.Resources.PartySelected
                        Dim SelectedPartyRow As New Engines.MTEngine.PartyRow
                        With SelectedPartyRow
                            .Base = BaseMTIncomeDoc.ISN
                            .Row = MTRowInBase.RowID
                            .GridRow = MTRowToSelect.RowID
                            .IncomeDate = BaseMTIncomeDoc.DocDate
                            .MTID = mMTID
                            .Qty = MTRowInBase.Quantity
                            .ExpQty = MTRowToSelect.Quantity
                            .Summa = MTRowInBase.Summa
                            .SyntAcc = MTRowInBase.SyntAcc
                            ' The return's share of the base line's sum is proportional to
                            ' quantity, rounded to 4 places. A base line of 8 units for 120.00 and
                            ' a return of 3 units gives 120 / 8 * 3 = 45.0000. The base quantity
                            ' must be nonzero, since Decimal division by zero throws.
                            .ExpSumma = Core.DecimalExtension.RoundAs((MTRowInBase.Summa / .Qty) * .ExpQty, 4)
                        End With

                        Doc.MTExpDocSelectedPartiesList.Add(SelectedPartyRow)

                    End If
                Next
            End If

        End With

        ' Rebinding, totals and refresh run in both modes, so the grid also shows changed party
        ' methods.
        MTRetToSupGrid.ItemsSource = MTRetToSupList
        CalcSummAndSummVAT()
        DirectCast(MTRetToSupGrid.Grid, DataControlBase).RefreshData()

    End Sub

    ''' <summary>
    ''' Appends one return line per base line, all in the base document's single storage, with the
    ''' price taken from the base cost. A line whose material uses expense method "5", or is missing
    ''' from the cache, gets AutoSelection and no party row. Every other line gets PartySelected and
    ''' a party row covering the whole base quantity and sum. Example: with maxRowID at 0 and three
    ''' base lines, the lines get RowIDs 0, 1, 2, each party row's GridRow matches its line, and
    ''' maxRowID ends at 3.
    ''' </summary>
    Private Sub LoadMTList(ByVal MTList As List(Of MTIncome.MTIncomeSpecificationRow), ByVal Storage As String)
        For Each MTIncRow As MTIncome.MTIncomeSpecificationRow In MTList
            Dim MTReturnToSupRow As New MTReturnToSupplierGE.MTRetToSupSpecificationRow(Doc)
            With MTReturnToSupRow
                .Storage = Storage
                .MTID = MTIncRow.MTID
                .MTCode = MTIncRow.MTCode
                .MTName = MTIncRow.MTName
                .FullName = MTIncRow.FullName
                .UnitBrief = MTIncRow.UnitBrief
                .Quantity = MTIncRow.Quantity
                .Price = MTIncRow.Cost
                .Summa = MTIncRow.Summa
                .VAT = MTIncRow.VAT
                .RowID = maxRowID
            End With

            ' The cache lookup decides both the party method and whether a party row is written,
            ' so the two checks below must stay in agreement.
            Dim m As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(MTReturnToSupRow.MTID, True)
            If m IsNot Nothing Then
                MTReturnToSupRow.ExpenseMethod = m.ExpenseMethod
                If MTReturnToSupRow.ExpenseMethod = "5" Then
                    MTReturnToSupRow.PartyMethod = Core.Resources.AutoSelection
                Else
                    MTReturnToSupRow.PartyMethod = Core.Resources.PartySelected
                End If
            Else
                MTReturnToSupRow.PartyMethod = Core.Resources.AutoSelection
            End If

            MTRetToSupList.Add(MTReturnToSupRow)

            If m IsNot Nothing AndAlso m.ExpenseMethod <> "5" Then

                Dim SelectedPartyRow As New Engines.MTEngine.PartyRow
                With SelectedPartyRow
                    .Base = BaseMTIncomeDoc.ISN
                    .Row = MTIncRow.RowID
                    .GridRow = maxRowID
                    .IncomeDate = BaseMTIncomeDoc.DocDate
                    .MTID = MTIncRow.MTID
                    .Qty = MTIncRow.Quantity
                    .ExpQty = MTIncRow.Quantity
                    .Summa = MTIncRow.Summa
                    .SyntAcc = MTIncRow.SyntAcc
                    ' The whole base line is returned, so the returned sum equals the base sum.
                    .ExpSumma = .Summa
                End With

                Doc.MTExpDocSelectedPartiesList.Add(SelectedPartyRow)

            End If

            maxRowID += 1

        Next

    End Sub

    ''' <summary>
    ''' Carries the MTID that FindMTIDInList compares against. CreateBasedOnDoc sets it before each
    ''' List.Find call, because the predicate receives only the row.
    ''' </summary>
    Private mMTID As Integer
    Public Function FindMTIDInList(ByVal xRow As MTIncome.MTIncomeSpecificationRow) As Boolean
        Return xRow.MTID = mMTID
    End Function

    ''' <summary>
    ''' For a document not yet stored, or stored as draft or deleted, PartnerID is set to -1 on Doc
    ''' itself before printing, and the value is not restored afterwards.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(ByVal template As Core.Directories.PrintTemplate, ByVal mode As Core.UI.PrintMode)
        If (Not Doc.StoredInDB) OrElse Doc.IsDraftOrDeleted Then
            Doc.PartnerID = -1
        End If
        PrintPreview(Doc, template, mode)
    End Sub

    protected overrides function AllowPrint() as Boolean
        return true
    end function

    protected overrides function AllowPrintOnNew() as Boolean
        return true
    end function

	''' <summary>
	''' Templates are looked up in the "D" template cache by the document type as a byte;
	''' DefaultPrintTemplate uses the same key.
	''' </summary>
	Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
		Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(CByte(Doc.DocType), "")
	End Function

	Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
		Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(CByte(Doc.DocType), "")
	End Function

    protected overrides function AllowChangeGridMode() as Boolean
        return true
    end function

    ''' <summary>
    ''' Builds the reports and actions ribbon items. Both buttons are created even when the user
    ''' lacks the permission, so the IsEnabled assignments in ConstructUI, OnNewAfterSave and
    ''' AfterStore always have an object. They are linked into the ribbon only when permitted. The
    ''' journals sub-item is added to the toolbar either way and may be empty.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()

        BarSubItemJournals = New DevExpress.Xpf.Bars.BarSubItem()
        With BarSubItemJournals
            .Content = ""
            .Glyph = Core.UI.Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Core.UI.Settings.GetImage("report_32.png", False, "")
        End With

        BarButtonMTOperJournal = New BarButtonItem()
        If BOS.CSBase().AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, True) Then

            With BarButtonMTOperJournal
                .Content = QuataVik.Accountant.BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Core.UI.Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Core.UI.Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink())

            Dim BarSubItemJournalsLink As BarItemLink = BarButtonMTOperJournal.CreateLink()
            BarSubItemJournalsLink.MergeType = BarItemMergeType.Replace
            BarSubItemJournals.ItemLinks.Add(BarSubItemJournalsLink)

        End If

        BarButtonJumpTo = New BarButtonItem()
        If BOS.CSBase().AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then


            AddRibbonPageGroupActions()

            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Core.UI.Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Core.UI.Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())

        End If

        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())

    End Sub

    ''' <summary>
    ''' Opens the materials operations journal for this document.
    ''' </summary>
    Private Sub BarButtonMTOperJournal_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        ShowDocReportByISN(NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Jumps to this document in the all-documents journal, using the document date as both
        ' ends of the date range.
        JumpToDocInJournal(Doc.ISN, DocumentType.MTReturnToSupplierDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    ''' <summary>
    ''' Copies the controls into Doc before storing. A missing date becomes Date.MinValue, and the
    ''' supplier name fills both PartnerName and SupplierName. Shipping fields are not written,
    ''' since their controls are read-only.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)

        With Doc

            .BaseISN = BaseISN
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Date.MinValue
            End If
            .CurrCode = DD_CurrCode.Code
            .CurrExChngRate = DD_CurrExChngRate.Rate
            .CurrExChngBase = DD_CurrExChngRate.Base
            .PartnerCode = DD_PartnerCode.Code
            .PartnerName = TE_SupplierName.Text
            .PartnerSyntAcc = DD_PartnerSyntAcc.Code
            .TransitSyntAcc = DD_TransitAcc.Code
            If .ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If

            .VATType = DD_VATType.Code
            .VATIncludedInCost = CEC_VATIncludedInCost.IsChecked.Value
            .SummVAT = CE_VATSumma.Value
            .Summ = CE_TotalSumma.Value
            .Comment = CB_Comment.Text
            .MaxRowID = maxRowID

            .BuyerName = TE_BuyerName.Text
            .BuyerLegalAddress = TE_BuyerLegalAddress.Text
            .BuyerBusinessAddress = DDC_BuyerBusinessAddress.Text
            .BuyerSettlAcc = DD_BuyerSettlAcc.Code
            .BuyerTaxCode = TE_BuyerTaxCode.Text
            .BuyerMngPost = CType(CB_BuyerMngPost.EditValue, String)
            .BuyerMngName = TE_BuyerMngName.Text
            .BuyerChiefAccPost = CType(CB_BuyerChiefAccPost.EditValue, String)
            .BuyerChiefAccName = TE_BuyerChiefAccName.Text

            .SupplierName = TE_SupplierName.Text
            .SupplierLegalAddress = TE_SupplierLegalAddress.Text
            .SupplierBusinessAddress = CB_SupplierBusinessAddress.Text
            .SupplierSettlAcc = DD_SupplierSettlAcc.Code
            .SupplierTaxCode = TE_SupplierTaxCode.Text
            .SupplierMngPost = CType(CB_SupplierMngPost.EditValue, String)
            .SupplierMngName = TE_SupplierMngName.Text
            .SupplierChiefAccPost = CType(CB_SupplierChiefAccPost.EditValue, String)
            .SupplierChiefAccName = TE_SupplierChiefAccName.Text

            ' update MT List
            .MTList.Clear()

            ' Doc.MTList is rebuilt from the grid list in display order, so moves and deletions
            ' made in the window carry over.
            For Each MTRetroRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                .MTList.Add(MTRetroRow)
            Next

            ' Hand-edited entries replace the document's entry list row by row; in any other state
            ' the store request is told to regenerate entries.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each entriesRow As EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(entriesRow)
                Next
            Else
                sr.RegenerateEntries = True
            End If

        End With
    End Sub

    ''' <summary>
    ''' Runs after a store. It advances the number counter, detaches the VAT handler attached by
    ''' OnNew, OnNewAfterSave or OnEdit, records history, refreshes the journal panel and enables
    ''' the journal and jump buttons.
    ''' </summary>
    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)

        With Doc

            ' The counter moves only when the stored number equals it after trimming. With
            ' MTReturnToSupNumber "000041" and that number stored, the counter becomes
            ' NextDocNum("000041", gLenDocNum); a number typed by hand leaves it alone.
            If BOS.Params().MTReturnToSupNumber.Trim = .DocNum.Trim() Then
                BOS.Params().MTReturnToSupNumber = Core.StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
            End If

            RemoveHandler DD_VATType.EditValueChanged, AddressOf DD_VATType_EditValueChanged

            WriteInHistory()

            ' The data view panel identified by dvpID is refreshed for this document when one is
            ' found.
            Dim DVP As DataViewPanel = Core.UI.Settings.HostingEnvironment().FindDataViewPanel(dvpID)
            If DVP IsNot Nothing Then
                DVP.Update(.ISN, True)
            End If

        End With

        BarButtonMTOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True

    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' The entries control's auto-generate request regenerates entries without storing the
    ''' document, and reloads the control only when that succeeds.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries

        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If

    End Sub

    ''' <summary>
    ''' Reloads the entries control from the document's stored entry list; called here after
    ''' regeneration.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

#End Region

    ''' <summary>
    ''' Maps document field names to the controls that show them. Any other name gives Nothing, and
    ''' so do the analytic names when ConstructUI did not create those drop-downs.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "MTList"
                Return MTRetToSupGrid
            Case "PartnerCode"
                Return DD_PartnerCode
            Case "PartnerSyntAcc"
                Return DD_PartnerSyntAcc
            Case "TransitSyntAcc"
                Return DD_TransitAcc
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

    ''' <summary>
    ''' Adds an empty line on AutoSelection with the next RowID. If the date is missing or invalid,
    ''' it focuses the date and throws instead, so no line is added.
    ''' </summary>
    Private Sub MTRetToSupGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles MTRetToSupGrid.AddingRow
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        Dim MTRetToSupRow As New MTReturnToSupplierGE.MTRetToSupSpecificationRow(Doc)
        MTRetToSupRow.PartyMethod = Core.Resources.AutoSelection
        MTRetToSupRow.RowID = maxRowID
        MTRetToSupList.Add(MTRetToSupRow)
        maxRowID += 1
        ' The new line is appended, so its position is the last index of MTRetToSupList.
        e.rowNumber = MTRetToSupList.Count - 1
    End Sub

    ''' <summary>
    ''' Adds lines through the party selection dialog, which receives the list, the grid and the
    ''' next RowID. The window adds nothing itself: it advances maxRowID by the number of rows the
    ''' dialog reports. It refreshes and recomputes totals only when that number is nonzero.
    ''' </summary>
    Private Sub MTRetToSupGrid_AddingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles MTRetToSupGrid.AddingRowWithDialog

        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        ' True only for VAT types "1" and "2", the same pair for which the VAT column is visible.
        Dim VATIsIncludedAndAllowed As Boolean = Core.StringExtension.Inlist(DD_VATType.Code, "1", "2")

        Dim MTQWSelectPartyWnd As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue.Value, "", VATIsIncludedAndAllowed, maxRowID, MTRetToSupList, MTRetToSupGrid, Nothing)

        MTQWSelectPartyWnd.ShowDialog()

        If MTQWSelectPartyWnd.AddedRows <> 0 Then
            maxRowID += MTQWSelectPartyWnd.AddedRows
            DirectCast(MTRetToSupGrid.Grid, DataControlBase).RefreshData()
            CalcSummAndSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' Works like adding with the dialog, but starts from the selected line and its storage;
    ''' nothing happens when no line is under the handle.
    ''' </summary>
    Private Sub MTRetToSupGrid_DublicatingRowWithDialog(ByVal sender As Object, ByVal e As Core.UI.DocumentGridDublicatingRowEventArgs) Handles MTRetToSupGrid.DublicatingRowWithDialog

        Dim editRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow = DirectCast(DirectCast(MTRetToSupGrid.Grid, DataControlBase).GetRow(e.rowHandle), MTReturnToSupplierGE.MTRetToSupSpecificationRow)
        If editRow IsNot Nothing Then

            If Not DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If

            Dim VATIsIncludedAndAllowed As Boolean = Core.StringExtension.Inlist(DD_VATType.Code, "1", "2")

            Dim MTQWSelectPartyWnd As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue.Value, editRow.Storage, VATIsIncludedAndAllowed, maxRowID, MTRetToSupList, MTRetToSupGrid, editRow)

            MTQWSelectPartyWnd.ShowDialog()

            If MTQWSelectPartyWnd.AddedRows <> 0 Then
                maxRowID += MTQWSelectPartyWnd.AddedRows
                DirectCast(MTRetToSupGrid.Grid, DataControlBase).RefreshData()
                CalcSummAndSummVAT()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Opens the party selection dialog for one line, in edit mode when AllowEdit is set and in
    ''' view mode otherwise. Result reports the dialog outcome to the grid. The grid is refreshed
    ''' and totals recomputed only for an accepted edit.
    ''' </summary>
    Private Sub MTRetToSupGrid_EditingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs, ByVal AllowEdit As Boolean, ByRef Result As Boolean) Handles MTRetToSupGrid.EditingRowWithDialog

        Dim editRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow = DirectCast(DirectCast(MTRetToSupGrid.Grid, DataControlBase).GetRow(e.rowHandle), MTReturnToSupplierGE.MTRetToSupSpecificationRow)
        If editRow IsNot Nothing Then

            If Not DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If

            Dim VATIsIncludedAndAllowed As Boolean = Core.StringExtension.Inlist(DD_VATType.Code, "1", "2")

            Dim MTQWSelectPartyWnd As New MTQWSelectPartyWindow(If(AllowEdit, DialogWindowMode.EditMode, DialogWindowMode.ViewMode), Me, DC_Date.EditValue.Value, editRow.Storage, VATIsIncludedAndAllowed, maxRowID, MTRetToSupList, MTRetToSupGrid, editRow)

            Result = MTQWSelectPartyWnd.ShowDialog().Value

            If AllowEdit Then
                If Result Then
                    DirectCast(MTRetToSupGrid.Grid, DataControlBase).RefreshData()
                    CalcSummAndSummVAT()
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Handles drop-down buttons in the material code and party columns. Any exception, including
    ''' the validation ones thrown here, goes to the common error handler rather than to the grid.
    ''' Unless an exception occurs, the refresh and total recalculation at the end run whichever
    ''' column was clicked.
    ''' </summary>
    Private Sub MTRetToSupGrid_ClickDropDown(ByVal sender As Object, ByVal e As DocumentGridClickDropDownEventArgs) Handles MTRetToSupGrid.ClickDropDown
        Try
            Dim retToSupRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow = DirectCast(DirectCast(MTRetToSupGrid.Grid, DataControlBase).GetRow(e.rowHandle), MTReturnToSupplierGE.MTRetToSupSpecificationRow)
            If retToSupRow Is Nothing Then Return

            If e.column Is MTCodeCol Then

                If Not DC_Date.DoValidate Then
                    Throw New ASException(Core.Resources.ValidateEmptyDate)
                End If

                ' Offers the materials available on the document date in the line's storage. The
                ' chosen row's key becomes e.newValue; a dismissed browser leaves it unset.
                Dim RetMTIncDV As IDataView = New WPFClient.Reports.MTAvailabilityListDataView(DC_Date.EditValue.Value, retToSupRow.Storage, "", Nothing)
                Dim RetMTIncBrowser As New ModalBrowser(RetMTIncDV, False)
                RetMTIncBrowser.LookUpValue = e.value
                RetMTIncBrowser.Owner = e.Owner
                RetMTIncBrowser.Left = e.Left
                RetMTIncBrowser.Top = e.Top
                If RetMTIncBrowser.Show(False) Then
                    e.newValue = RetMTIncDV.ValueMember(RetMTIncBrowser.SelectedRowIndex)
                End If

            ElseIf e.column Is PartyCol Then

                ' Choosing parties needs a date, a material code and a storage on the line.
                If Not DC_Date.DoValidate Then
                    Throw New ASException(Core.Resources.ValidateEmptyDate)
                End If

                If String.IsNullOrWhiteSpace(retToSupRow.MTCode) Then
                    Throw New ASException(Core.Resources.ValidateEmptyCode)
                End If

                If String.IsNullOrWhiteSpace(retToSupRow.Storage) Then
                    Throw New ASException(Core.Resources.ValidateEmptyStorage)
                End If

                ' The last argument is 2 for a stored document that is neither draft nor deleted,
                ' and 1 otherwise.
                Dim selPartyWindow As New MTSelectPartyWindow(retToSupRow.Storage, DC_Date.EditValue.Value, retToSupRow.MTCode, retToSupRow.ExpenseMethod, retToSupRow.UnitBrief, _
                                                              retToSupRow.Quantity, retToSupRow.RowID, CShort(IIf(Doc.StoredInDB AndAlso Not Doc.IsDraftOrDeleted, 2, 1)))
                ' The window works on the document's whole selection list. When the dialog is
                ' accepted, the list it hands back replaces Doc.MTExpDocSelectedPartiesList.
                selPartyWindow.MTExpDocSelectedPartiesList = Doc.MTExpDocSelectedPartiesList
                selPartyWindow.load()
                selPartyWindow.Owner = Me
                If selPartyWindow.ShowDialog().GetValueOrDefault() Then
                    Doc.MTExpDocSelectedPartiesList = selPartyWindow.MTExpDocSelectedPartiesList

                    ' An empty PartyMethod from the window leaves the line as it was. Otherwise
                    ' the material is reloaded by its code, and the line's quantity and sum become
                    ' the totals of the selected parties.
                    If selPartyWindow.PartyMethod <> "" Then
                        Dim m As New Material(BOS, retToSupRow.MTCode, False, True)
                        retToSupRow.MTID = m.MTID
                        retToSupRow.MTName = m.Caption
                        retToSupRow.UnitBrief = m.UnitBrief
                        retToSupRow.UnitFraction = m.UnitFraction
                        retToSupRow.ExpenseMethod = m.ExpenseMethod
                        retToSupRow.Quantity = selPartyWindow.TotalExpQty
                        retToSupRow.Summa = selPartyWindow.TotalExpSumm
                        retToSupRow.PartyMethod = selPartyWindow.PartyMethod
                        retToSupRow.ValidateWithoutResponse()
                        DirectCast(MTRetToSupGrid.Grid, DataControlBase).RefreshRow(e.rowHandle)
                    End If
                End If
                selPartyWindow = Nothing
            End If

            DirectCast(MTRetToSupGrid.Grid, DataControlBase).RefreshData()
            CalcSummAndSummVAT()
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Totals are recomputed after the row has left the list.
    ''' </summary>
    Private Sub MTRetToSupGrid_DeletedRow(ByVal sender As Object) Handles MTRetToSupGrid.DeletedRow
        CalcSummAndSummVAT()
    End Sub

    ''' <summary>
    ''' Before a line is removed, its party selections are removed with it. They are matched by the
    ''' predicate built on the line's RowID, the value party rows store as GridRow.
    ''' </summary>
    Private Sub MTRetToSupGrid_DeletingRow(ByVal sender As Object, ByVal e As Core.UI.DocumentGridDeletingRowEventArgs) Handles MTRetToSupGrid.DeletingRow
        Dim RetToSupRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow = DirectCast(DirectCast(MTRetToSupGrid.Grid, DataControlBase).GetRow(e.rowHandle), MTReturnToSupplierGE.MTRetToSupSpecificationRow)
        If RetToSupRow IsNot Nothing Then
            Dim usedParty As New Engines.MTRowFindPredicate(RetToSupRow.RowID)
            Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf usedParty.FindGridRowInList)
        End If
    End Sub

    ''' <summary>
    ''' Moving a row edits MTRetToSupList directly at the row's own list index, because a sorted
    ''' grid's row handle is not that index. With a filter or grouping active the move is skipped.
    ''' </summary>
    Private Sub MTRetToSupGrid_MovingRowUp(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTRetToSupGrid.MovingRowUp
        If DirectCast(MTRetToSupTableView.Grid, DataControlBase).VisibleRowCount <> MTRetToSupList.Count Then
            Return
        End If
        Dim MTRetToSupSpec As MTReturnToSupplierGE.MTRetToSupSpecificationRow = DirectCast(DirectCast(MTRetToSupGrid.Grid, DataControlBase).GetRow(e.rowHandle), MTReturnToSupplierGE.MTRetToSupSpecificationRow)
        Dim idx As Integer = MTRetToSupList.IndexOf(MTRetToSupSpec)
        ' Index 0 is already first, and -1 (a row not in the list) moves nothing.
        If idx > 0 Then
            MTRetToSupList.RemoveAt(idx)
            MTRetToSupList.Insert(idx - 1, MTRetToSupSpec)
        End If
    End Sub

    ''' <summary>
    ''' Same rule as moving up: nothing moves unless the grid shows every row of MTRetToSupList.
    ''' </summary>
    Private Sub MTRetToSupGrid_MovingRowDown(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTRetToSupGrid.MovingRowDown
        If DirectCast(MTRetToSupTableView.Grid, DataControlBase).VisibleRowCount <> MTRetToSupList.Count Then
            Return
        End If
        Dim MTRetToSupSpec As MTReturnToSupplierGE.MTRetToSupSpecificationRow = DirectCast(DirectCast(MTRetToSupGrid.Grid, DataControlBase).GetRow(e.rowHandle), MTReturnToSupplierGE.MTRetToSupSpecificationRow)
        Dim idx As Integer = MTRetToSupList.IndexOf(MTRetToSupSpec)
        ' The last row, or a row not found (-1), stays where it is.
        If idx >= 0 AndAlso idx < MTRetToSupList.Count - 1 Then
            MTRetToSupList.RemoveAt(idx)
            MTRetToSupList.Insert(idx + 1, MTRetToSupSpec)
        End If
    End Sub

    ''' <summary>
    ''' The copy takes every field through Clone, then gets AutoSelection and a fresh RowID. The
    ''' original's party selections are not carried over, since no party rows are added for the new
    ''' RowID.
    ''' </summary>
    Private Sub MTRetToSupGrid_DublicatingRow(ByVal sender As Object, ByVal e As Core.UI.DocumentGridDublicatingRowEventArgs) Handles MTRetToSupGrid.DublicatingRow
        Dim MTRetToSupSpec As MTReturnToSupplierGE.MTRetToSupSpecificationRow = DirectCast(DirectCast(MTRetToSupGrid.Grid, DataControlBase).GetRow(e.rowHandle), MTReturnToSupplierGE.MTRetToSupSpecificationRow)
        If MTRetToSupSpec IsNot Nothing Then
            Dim newMTRetToSupSpec As New MTReturnToSupplierGE.MTRetToSupSpecificationRow(Doc)
            MTRetToSupSpec.Clone(newMTRetToSupSpec)
            newMTRetToSupSpec.PartyMethod = Core.Resources.AutoSelection
            newMTRetToSupSpec.RowID = maxRowID
            MTRetToSupList.Add(newMTRetToSupSpec)
            maxRowID += 1
            e.newRowNumber = MTRetToSupList.Count - 1
            CalcSummAndSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' Keeps a line consistent after a cell edit, then refreshes the grid and recomputes totals.
    ''' </summary>
    Private Sub MTRetToSupTableView_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles MTRetToSupTableView.CellValueChanged
        Dim MTRetToSupSpec As MTReturnToSupplierGE.MTRetToSupSpecificationRow = DirectCast(DirectCast(MTRetToSupGrid.Grid, DataControlBase).GetRow(e.RowHandle), MTReturnToSupplierGE.MTRetToSupSpecificationRow)
        If MTRetToSupSpec IsNot Nothing Then
            With MTRetToSupSpec
                ' A new material code drops the line's party selections, reloads name, unit,
                ' expense method and VAT flag from the material, and reverts to AutoSelection;
                ' quantity and price are kept. A cleared code, or a code whose material fails to
                ' load, resets the whole line with MTID -1.
                If e.Column Is MTCodeCol Then

                    Try
                        Dim usedParty As New Engines.MTRowFindPredicate(MTRetToSupSpec.RowID)
                        If e.Value Is Nothing Then
                            Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf usedParty.FindGridRowInList)
                            .MTID = -1
                            .MTCode = ""
                            .MTName = ""
                            .UnitBrief = ""
                            .Quantity = 0
                            .Price = 0
                            .Summa = 0
                            .VAT = False
                            .PartyMethod = ""
                            .ExpenseMethod = ""
                        Else
                            Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf usedParty.FindGridRowInList)
                            Dim m As New Material(BOS, e.Value.ToString, False, True)
                            .MTID = m.MTID
                            .MTName = m.Caption
                            .UnitBrief = m.UnitBrief
                            .ExpenseMethod = m.ExpenseMethod
                            .VAT = m.VAT
                            .PartyMethod = Core.Resources.AutoSelection
                        End If
                    Catch ex As Exception
                        .MTID = -1
                        .MTCode = ""
                        .MTName = ""
                        .UnitBrief = ""
                        .Quantity = 0
                        .Price = 0
                        .Summa = 0
                        .VAT = False
                        .PartyMethod = ""
                        .ExpenseMethod = ""
                    End Try

                ElseIf e.Column Is QuantityCol Then
                    ' Changing a nonzero quantity on a line with selected parties informs the
                    ' user, drops those selections and returns the line to AutoSelection. The
                    ' first quantity typed on a line (old value 0) never does.
                    If CType(e.OldValue, Decimal) <> CType(e.Value, Decimal) AndAlso CType(e.OldValue, Decimal) <> 0 AndAlso MTRetToSupSpec.PartyMethod = Core.Resources.PartySelected Then
                        Core.UI.MessageBox.Show(QuataVik.Accountant.BusinessObjects.Resources.Resources.ForRowSelectedParties, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                        Dim usedParty As New Engines.MTRowFindPredicate(MTRetToSupSpec.RowID)
                        Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf usedParty.FindGridRowInList)
                        MTRetToSupSpec.PartyMethod = Core.Resources.AutoSelection
                    End If
                    ' The sum follows quantity at 2 decimals: price 12.3456 and quantity 3 give
                    ' 37.0368, stored as 37.04.
                    .Summa = Core.DecimalExtension.RoundAs(.Price * CType(e.Value, Decimal), 2)
                ElseIf e.Column Is PriceCol Then
                    .Summa = Core.DecimalExtension.RoundAs(CType(e.Value, Decimal) * .Quantity, 2)
                ElseIf e.Column Is SummaCol Then
                    ' Editing the sum derives the price at 4 decimals: 100.00 over quantity 3
                    ' gives 33.3333. With quantity 0 the price is left unchanged.
                    If .Quantity <> 0 Then
                        .Price = Core.DecimalExtension.RoundAs(CType(e.Value, Decimal) / .Quantity, 4)
                    End If
                End If
            End With
            DirectCast(MTRetToSupGrid.Grid, DataControlBase).RefreshData()
            CalcSummAndSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' Warns and refocuses when the date is empty or invalid; the value itself is not reverted.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If Not DC_Date.DoValidate OrElse DC_Date.EditValue Is Nothing Then
            SetFocus(DC_Date, True)
            Core.UI.MessageBox.Show(QuataVik.Core.Resources.ValidateEmptyDate, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' The code from BOS.NCC(), a blank code or an invalid one forces rate and base to 1, locks the
    ''' rate and shows plain price and sum headers. Any other currency shows foreign-currency
    ''' headers and fetches the rate. It unlocks the rate unless the document is stored and neither
    ''' draft nor deleted. Either way the rate is revalidated and the partner account list is
    ''' rebuilt for the currency.
    ''' </summary>
    Private Sub DD_CurrCode_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged

        If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse DD_CurrCode.Code = BOS.NCC() OrElse Not DD_CurrCode.DoValidate Then
            DD_CurrExChngRate.IsReadOnly = True
            PriceCol.Header = QuataVik.Core.Resources.Price
            SummaCol.Header = QuataVik.Core.Resources.Summa
            DD_CurrExChngRate.Rate = 1
            DD_CurrExChngRate.Base = 1
        Else
            DD_CurrExChngRate.IsReadOnly = Doc.StoredInDB AndAlso Not Doc.IsDraftOrDeleted
            PriceCol.Header = QuataVik.Core.Resources.FCPrice
            SummaCol.Header = QuataVik.Core.Resources.FCSumma
            DD_CurrCodeValueChanged()
        End If

        DD_CurrExChngRate.DoValidate()
        BindPartnerSyntAccDataView()

    End Sub

    ''' <summary>
    ''' Attached with AddHandler rather than Handles, so it runs only between the AddHandler calls
    ''' and AfterStore's RemoveHandler. A blank type is ignored. Otherwise the VAT column is shown
    ''' only for "1" and "2", the VAT total is zeroed for other types, and the lines are repriced
    ''' from the old type to the new one.
    ''' </summary>
    Private Sub DD_VATType_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)

        If String.IsNullOrWhiteSpace(DD_VATType.Code) Then
            Return
        End If

        Dim slctVat As Boolean = Core.StringExtension.Inlist(DD_VATType.Code, "1", "2")
        MTRetToSupGrid.Grid.Columns("VAT").Visible = slctVat
        MTRetToSupGrid.Grid.Columns("VAT").ShowInColumnChooser = slctVat
        If Not slctVat Then
            CE_VATSumma.EditValue = 0D
        End If
        VATTypeValidate(CStr(e.OldValue), DD_VATType.Code)
        DirectCast(MTRetToSupGrid.Grid, DataControlBase).RefreshData()
    End Sub

    ''' <summary>
    ''' Reprices lines and rewrites both totals when the VAT type changes; an empty list returns
    ''' before anything is touched. Only lines with the VAT flag are repriced, and each repriced sum
    ''' is rounded to 2 places from the new price. Transitions not listed below, such as "3" to "4"
    ''' or a new "2" from a blank type, leave lines and totals unchanged.
    ''' </summary>
    Private Sub VATTypeValidate(ByVal VATTypeOldValue As String, ByVal VATTypeNewValue As String)
        Dim currVATSumma As Decimal = 0D
        Dim currTotalSumma As Decimal = 0D
        If MTRetToSupList.Count <= 0 Then
            Exit Sub
        End If

        Select Case VATTypeNewValue
            ' When the new type is "1" and the old one is "3" or "4", prices stay as they are and
            ' VAT is computed on each flagged sum. From any other type, the VAT amount for the old
            ' type is first taken out of each flagged price. The total is the sum of lines plus
            ' VAT.
            Case "1"
                If VATTypeOldValue = "3" OrElse VATTypeOldValue = "4" Then
                    For Each m As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                        If m.VAT Then
                            currVATSumma += BOS.CS.CalcVATAmountByType(m.Summa, "1", 2)
                        End If
                        currTotalSumma += m.Summa
                    Next
                Else
                    For Each m As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                        If m.VAT Then
                            m.Price = m.Price - BOS.CS.CalcVATAmountByType(m.Price, VATTypeOldValue, 2)
                            m.Summa = Core.DecimalExtension.RoundAs(m.Price * m.Quantity, 2)
                            currVATSumma += BOS.CS.CalcVATAmountByType(m.Summa, "1", 2)
                        End If
                        currTotalSumma += m.Summa
                    Next
                End If

                CE_VATSumma.EditValue = currVATSumma
                CE_TotalSumma.EditValue = currTotalSumma + currVATSumma

            ' When the new type is "2" and the old one is "1", "3" or "4", VAT is computed on each
            ' flagged sum before the price is raised by the type "1" VAT amount of the price. For
            ' example, with price 10, quantity 5 and a type "1" amount of v on 10, the sum goes
            ' from 50 to 5 x (10 + v), rounded to 2 places. The total is the new sum of lines,
            ' with VAT not added again.
            Case "2"
                If VATTypeOldValue = "3" OrElse VATTypeOldValue = "4" Then
                    For Each m As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                        If m.VAT Then
                            currVATSumma += BOS.CS.CalcVATAmountByType(m.Summa, "1", 2)
                            m.Price = m.Price + BOS.CS.CalcVATAmountByType(m.Price, "1", 2)
                            m.Summa = Core.DecimalExtension.RoundAs(m.Price * m.Quantity, 2)
                        End If
                        currTotalSumma += m.Summa
                    Next
                    CE_VATSumma.EditValue = currVATSumma
                    CE_TotalSumma.EditValue = currTotalSumma
                ElseIf VATTypeOldValue = "1" Then
                    For Each m As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                        If m.VAT Then
                            currVATSumma += BOS.CS.CalcVATAmountByType(m.Summa, "1", 2)
                            m.Price = m.Price + BOS.CS.CalcVATAmountByType(m.Price, "1", 2)
                            m.Summa = Core.DecimalExtension.RoundAs(m.Price * m.Quantity, 2)
                        End If
                        currTotalSumma += m.Summa
                    Next
                    CE_VATSumma.EditValue = currVATSumma
                    CE_TotalSumma.EditValue = currTotalSumma
                End If

            ' For "3" or "4" the VAT total becomes 0. Coming from "2", the old type's VAT amount
            ' is taken out of each flagged price. Coming from "1", prices stay and only the total
            ' is re-added.
            Case "3", "4"
                If VATTypeOldValue = "2" Then
                    For Each m As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                        If m.VAT Then
                            m.Price = m.Price - BOS.CS.CalcVATAmountByType(m.Price, VATTypeOldValue, 2)
                            m.Summa = Core.DecimalExtension.RoundAs(m.Price * m.Quantity, 2)
                        End If
                        currTotalSumma += m.Summa
                    Next
                    CE_VATSumma.EditValue = 0
                    CE_TotalSumma.EditValue = currTotalSumma
                ElseIf VATTypeOldValue = "1" Then
                    For Each m As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                        currTotalSumma += m.Summa
                    Next
                    CE_VATSumma.EditValue = 0
                    CE_TotalSumma.EditValue = currTotalSumma
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Recomputes both totals from the lines for the current VAT type without touching prices. For
    ''' types "1" and "2", VAT is summed over lines with a nonzero sum and the VAT flag; type "1"
    ''' adds it to the total, type "2" does not. Any other type gives VAT 0. Example: take a line of
    ''' 100.00 with VAT and one of 40.00 without. For type "1", VAT V is the type "1" amount on
    ''' 100.00 and the total is 140.00 + V; for type "2", the total is 140.00.
    ''' </summary>
    Private Sub CalcSummAndSummVAT()

        Dim currVATSumma As Decimal = 0D
        Dim currTotalSumma As Decimal = 0D

        If Core.StringExtension.Inlist(DD_VATType.Code.Trim(), "1", "2") Then
            For Each m As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                If m.Summa <> 0 AndAlso m.VAT Then
                    currVATSumma += BOS.CS.CalcVATAmountByType(m.Summa, DD_VATType.Code, 2)
                End If
                currTotalSumma += m.Summa
            Next
            CE_VATSumma.EditValue = currVATSumma
            CE_TotalSumma.EditValue = currTotalSumma
            If DD_VATType.Code.Trim() = "1" Then
                CE_TotalSumma.EditValue = CType(CE_TotalSumma.EditValue, Decimal) + CType(CE_VATSumma.EditValue, Decimal)
            End If
        Else
            For Each m As MTReturnToSupplierGE.MTRetToSupSpecificationRow In MTRetToSupList
                currTotalSumma += m.Summa
            Next
            CE_TotalSumma.EditValue = currTotalSumma
            CE_VATSumma.EditValue = 0D
        End If

    End Sub

End Class
