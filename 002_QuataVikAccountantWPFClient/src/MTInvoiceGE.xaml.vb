' Holds the field declarations of the window that edits an MTInvoiceGE document, built on
' POEntriesDocumentWindow with that business type. The fields keep references to the header,
' supplier, buyer, goods-grid and shipping editors, the journal and jump-to menu items, and a few
' state flags. No methods are declared here, so no call order or data path is set by this code.
' Each field starts as Nothing, False or zero until assigned.
Imports QuataVik.Core.UI.Documents.Entry
Imports QuataVik.Core.UI
Imports System.ComponentModel
Imports QuataVik.Core
Imports QuataVik.Core.UI.Common
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.UI.Common.Services
Imports QuataVik.Cloud.CloudClient
Imports System.ServiceModel


Partial Public Class MTInvoiceGEWindow
    Inherits POEntriesDocumentWindow(Of BusinessObjects.MTInvoiceGE)

#Region "Declaration"
    ''' <summary>
    ''' WithEvents lets methods of this class bind to these controls' events through Handles
    ''' clauses. The plain Private fields below cannot be used that way.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_Buyer As DropDownControl
    Private WithEvents TE_BarCode As TextEditExt
    Private WithEvents DD_CurrCode As DropDownControl
    Private WithEvents DD_CurrExChngRate As ExchangeRateControl
    ''' <summary>
    ''' One declaration gives all nine names the type TextEditExt.
    ''' </summary>
    Private TE_Contract, TE_SupplierName, TE_SupplierLegalAddress, TE_SupplierMngName, TE_SupplierChiefAccName, TE_BuyerName, TE_BuyerLegalAddress, TE_BuyerMngName, TE_BuyerChiefAccName As TextEditExt
    Private DC_ContractDate As DateEditControl
    Private DD_BuyerSyntAcc, DD_PrePaymentSyntAcc, DD_VATSyntAcc As DropDownControl
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private CB_Comment, CB_SupplierMngPost, CB_SupplierChiefAccPost, CB_BuyerMngPost, CB_BuyerChiefAccPost As ComboBoxEditExt
    Private WithEvents DDC_SupplierBusinessAddress As DropDownCommentControl
    Private DD_SupplierSettlAcc As DropDownControl
    Private TE_SupplierTaxCode As TextEditExt
    Private WithEvents CB_BuyerBusinessAddress As ComboBoxEditExt
    Private DD_BuyerSettlAcc As DropDownControl
    Private WithEvents TE_BuyerTaxCode As ButtonEditExt
    Private CEC_BuyerForeign As CheckEditExt
    Private WithEvents DD_VATType As DropDownControl
    Private WithEvents DD_Storage As DropDownControl
    Private WithEvents CE_DiscountPercent As PopupCalcEditExt
    Private CE_VATSumma, CE_TotalSumma As PopupCalcEditExt
    Private WithEvents GLE_Entries As EntriesControl
    Private DocParams As PatternParams
    Private WithEvents MTInvoiceGrid As DocumentGridControl
    Private WithEvents MTInvoiceTableView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' The rows are of the MTInvoiceRetail specification type, not an MTInvoiceGE type. A
    ''' BindingList raises ListChanged when items are added, removed or reset, so bound views can
    ''' follow edits.
    ''' </summary>
    Private MTInvoicesList As BindingList(Of MTInvoiceRetail.MTInvoiceSpecificationRow)

    Private ItemTypeCol, StorageCol, ItemCodeCol, ItemNameCol, QuantityCol, UnitCol, InitPriceCol, DiscountCol, PriceCol, SummaCol, VATCol, ExpAccCol, PartyCol As DocumentGridColumn
    Private TE_WayBillN, TE_WayBillID, TE_InvoiceN, TE_InvoiceID, TE_ShippingAddressStart, TE_TransportOtherCaption, TE_DriverPerson, TE_ShippingTrailer, TE_SubmittPerson, TE_ReceiverPerson As TextEditExt
    ''' <summary>
    ''' WithEvents covers every name in this statement, so all three drop-downs can take Handles
    ''' clauses.
    ''' </summary>
    Private WithEvents DD_ShippingType, DD_TransportType, DD_ShippingCostsType As DropDownControl
    Private WithEvents CEC_DriverForeign As CheckEditExt
    Private WithEvents DDC_DriverID As DropDownCommentControl
    Private WithEvents CB_CarNumber As ComboBoxEditExt
    Private CB_ShippingAddressEnd As ComboBoxEditExt
    Private CE_ShippingCostsSumm As PopupCalcEditExt
    Private DC_ShippingStartDate As DateEditControl
    Private TM_ShippingStartTime As TimeEditControl

    '### Journals ###
    Private WithEvents BarSubItemJournals As DevExpress.Xpf.Bars.BarSubItem
    Private WithEvents BarButtonSalesJournal, BarButtonMTOperJournal As DevExpress.Xpf.Bars.BarButtonItem

    '### Jump To (section with creating based on document buttons) ###
    Private WithEvents BarButtonCreateBasedOnDoc, BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem

    ''' <summary>
    ''' As a Const, this string is substituted at compile time wherever it is used.
    ''' </summary>
    Private Const IncomeSyntAccName As String = "IncomeSyntAcc"
    Private Tabs As DevExpress.Xpf.Core.DXTabControl
    Private PriceListTabControlIndex As Integer
    Private bValidateTotalSumm As Boolean
    ''' <summary>
    ''' Starts at zero because Integer fields default to zero.
    ''' </summary>
    Private maxRowId As Integer
    ''' <summary>
    ''' Explicitly initialised to False, the same value the field would get by default.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False
    Private mUseDiscount As Boolean

    ''' <summary>
    ''' Public, so code outside the class can set it before the window uses it.
    ''' </summary>
    Public bForB2BDocLoad As Boolean = False
    ''' <summary>
    ''' These public strings stay Nothing until some caller assigns them.
    ''' </summary>
    Public SupplierName, SupplierTIN, SupplierLegalAddress As String
#End Region

End Class
