' Holds the state of a partial WPF window that edits a retail goods invoice business object;
' document and accounting-entry behaviour comes from POEntriesDocumentWindow. The fields hold
' editors for header data, supplier and buyer details, VAT, discounts, totals, shipping and
' transport, plus ribbon buttons, an entries control, a specification grid with its columns, and a
' tab control. Fields declared WithEvents can be wired to handlers through Handles clauses
' elsewhere in the class, and assigning a new object to such a field moves those handlers to it.
' The file only declares state and runs no logic.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Enums
Imports QuataVik.Accountant.WPFClient.CheckWindows
Imports QuataVik.Accountant.WPFClient.Enums
Imports QuataVik.Accountant.WPFClient.Linker
Imports QuataVik.Accountant.WPFClient.Staff
Imports QuataVik.Core.Helpers
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports DaisyConnector
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpo.DB
Partial Public Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of BusinessObjects.MTInvoiceRetailGE)

    ''' <summary>
    ''' WithEvents lets this editor's events be handled through Handles clauses; fields declared
    ''' without it, such as TE_ECRCheckNum, can only get handlers through AddHandler.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt

    Private WithEvents DC_Date As DateEditControl

    Private TE_ECRCheckNum As TextEditExt
    Private WithEvents DD_Buyer As DropDownControl
    Private WithEvents TE_BarCode As TextEditExt
    Private TE_Contract As TextEditExt
    Private DC_ContractDate As DateEditControl
    Private DD_CashDesk As DropDownControl
    Private DD_BuyerSyntAcc As DropDownControl
    Private DD_VATSyntAcc As DropDownControl
    Private DD_BankAcquiringAccount As DropDownControl

    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl

    Private CB_Comment As ComboBoxEditExt

    Private TE_SupplyerName As TextEditExt
    Private TE_SupplyerLegalAddress As TextEditExt
    Private WithEvents DDC_SupplyerBusinessAddress As DropDownCommentControl
    Private DD_SupplyerSettlAcc As DropDownControl

    Private TE_SupplyerTaxCode As TextEditExt

    Private CB_SupplyerMngPost As ComboBoxEditExt
    Private TE_SupplyerMngName As TextEditExt
    Private CB_SupplyerChiefAccPost As ComboBoxEditExt
    Private TE_SupplyerChiefAccName As TextEditExt

    Private TE_BuyerName As TextEditExt
    Private TE_BuyerLegalAddress As TextEditExt
    Private WithEvents CB_BuyerBusinessAddress As ComboBoxEditExt

    Private DD_BuyerSettlAcc As DropDownControl
    Private TE_BuyerTaxCode As TextEditExt

    Private CB_BuyerMngPost As ComboBoxEditExt
    Private TE_BuyerMngName As TextEditExt
    Private CB_BuyerChiefAccPost As ComboBoxEditExt
    Private TE_BuyerChiefAccName As TextEditExt
    Private TE_BuyerStateRegNum As TextEditExt
    Private CEC_BuyerForeign As CheckEditExt
    Private WithEvents DD_VATType As DropDownControl
    Private WithEvents DD_Storage As DropDownControl
    Private WithEvents CE_DiscountPercent As PopupCalcEditExt
    Private WithEvents CE_SummaPlCard As PopupCalcEditExt
    Private WithEvents BE_LoadSumm As Controls.Button
    Private CE_VATSumma As PopupCalcEditExt
    Private CE_TotalSumma As PopupCalcEditExt
    Private TE_WayBillN As TextEditExt
    Private TE_WayBillID As TextEditExt
    Private TE_InvoiceN As TextEditExt
    Private TE_InvoiceID As TextEditExt
    Private WithEvents DD_ShippingType As DropDownControl
    Private TE_ShippingAddressStart As TextEditExt
    Private CB_ShippingAddressEnd As ComboBoxEditExt
    Private WithEvents DD_TransportType As DropDownControl
    Private TE_TransportOtherCaption As TextEditExt
    Private WithEvents CEC_DriverForeign As CheckEditExt
    Private WithEvents DDC_DriverID As DropDownCommentControl
    Private TE_DriverPerson As TextEditExt
    Private WithEvents CB_CarNumber As ComboBoxEditExt
    Private TE_ShippingTrailer As TextEditExt
    Private WithEvents DD_ShippingCostsType As DropDownControl
    Private CE_ShippingCostsSumm As PopupCalcEditExt
    Private DC_ShippingStartDate As DateEditControl
    Private TM_ShippingStartTime As TimeEditControl
    Private TE_SubmittPerson As TextEditExt
    Private TE_ReceiverPerson As TextEditExt

    ''' <summary>
    ''' The ribbon items here are WithEvents, so their click events can be handled by Handles
    ''' clauses in the class.
    ''' </summary>
    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonPrintECRCheck As BarButtonItem

    Private WithEvents BarButtonSalesJournal As BarButtonItem
    Private WithEvents BarButtonMTOperJournal As BarButtonItem
    Private WithEvents BarButtonCreateBasedOnDoc As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem
    ''' <summary>
    ''' Entries control declared WithEvents, so its events can be handled by Handles clauses in the
    ''' class like the other controls.
    ''' </summary>
    Private WithEvents GLE_Entries As EntriesControl

    Private DocParams As PatternParams

    Private WithEvents MTInvoiceRetailGrid As DocumentGridControl

    Private WithEvents MTInvoiceRetailTableView As TableView

    ''' <summary>
    ''' BindingList raises ListChanged when rows are added, removed or reset, so a grid bound to it
    ''' can follow those changes. Its row type is nested in BusinessObjects.MTInvoiceRetail.
    ''' </summary>
    Private MTInvoicesRetailList As BindingList(Of BusinessObjects.MTInvoiceRetail.MTInvoiceSpecificationRow)

    ''' <summary>
    ''' Each grid column is kept in its own field, so code can reach a column directly instead of
    ''' searching the grid's column collection.
    ''' </summary>
    Private ItemTypeCol As DocumentGridColumn
    Private StorageCol As DocumentGridColumn
    Private ItemCodeCol As DocumentGridColumn
    Private ItemNameCol As DocumentGridColumn
    Private QuantityCol As DocumentGridColumn
    Private DiscountCol As DocumentGridColumn
    Private PriceCol As DocumentGridColumn
    Private InitPriceCol As DocumentGridColumn
    Private ExpAccCol As DocumentGridColumn
    Private SummaCol As DocumentGridColumn
    Private PartyCol As DocumentGridColumn


    ''' <summary>
    ''' Compile-time string constant shared by every instance of the window.
    ''' </summary>
    Private Const IncomeSyntAccName As String = "IncomeSyntAcc"


    Private Tabs As DevExpress.Xpf.Core.DXTabControl

    ''' <summary>
    ''' Integer fields start at 0 and Boolean fields at False until assigned, so
    ''' PriceListTabControlIndex and maxRowId begin at 0 and mUseDiscount at False.
    ''' </summary>
    Private PriceListTabControlIndex As Integer
    Private maxRowId As Integer
    Private mUseDiscount As Boolean

    ''' <summary>
    ''' Starts as Nothing, so calling a member on the wrapper before it is assigned raises a
    ''' NullReferenceException.
    ''' </summary>
    Private ECR As ECRConnectorWrapper = Nothing
    ''' <summary>
    ''' Declared without New, so the dictionary is Nothing until an instance is created. String keys
    ''' compare ordinally and case-sensitively unless a different comparer is passed to the
    ''' constructor.
    ''' </summary>
    Private mMTGroupsDict As Dictionary(Of String, MTGroupRow)
End Class
