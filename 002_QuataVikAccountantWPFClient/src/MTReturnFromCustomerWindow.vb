' Provides the window for a return-from-customer document by closing the generic
' POEntriesDocumentWindow base over the MTReturnFromCustomer business object. This part of the
' partial class declares event-bound DevExpress controls and bar menu items, plus two Boolean
' settings kept in backing fields. It overrides the base window's Caption with a localized
' resource string and its HelpID with an empty string.
Imports QuataVik.Accountant.WPFClient.Modules
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports AccountantBusinessObjects = QuataVik.Accountant.BusinessObjects
Imports DataBase = QuataVik.Core.GE.Database
Imports QuataVik.Core.UI.GE.Dialogs
Imports DevExpress.Xpf.Inputinfo
Imports QuataVik.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports QuataVik.Accountant.WpfClient.WpfClient
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid.Printing
Imports QuataVik.Accountant.WPFClient.Torbenia
Imports System.Windows
Imports System.Windows.Controls
Imports System.Web
Imports DevExpress.Xpf.Spreadsheet
Imports DevExpress.Xpf.Core
Imports QuataVik.Accountant.WPFClient.WpfClient.Modules
Imports DevExpress.Xpf.Bars
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet
Imports System.ComponentModel
Imports DevExpress.Xpf.Layout
Imports QuataVik.Accountant.BusinessObjects
Imports TradingOrder = QuataVik.Accountant.WPFClient.Torbenia.TradingOrder
Imports QuataVik.Accountant.BusinessObjects.FixedAssets
Imports QuataVik.Cloud.Client
Imports AccountantGE.BusinessObjects
Imports DevExpress.XtraPrinting

Partial Public Class MTReturnFromCustomerWindow
    Inherits POEntriesDocumentWindow(Of AccountantBusinessObjects.MTReturnFromCustomer)
#Region "Must Implement"

#Region "Fields"
    ''' <summary>
    ''' Declaring these WithEvents lets methods with Handles clauses receive the controls' events,
    ''' and assigning a different instance to a field moves those handlers to the new control.
    ''' </summary>
    Private WithEvents DD_TransportType As DropDownControl
    Private WithEvents CEC_DriverForeign As CheckEditExt
    Private WithEvents DDC_DriverID As DropDownCommentControl
    Private WithEvents DD_ShippingCostsType As DropDownControl
    ''' <summary>
    ''' These are DevExpress bar items: a BarSubItem that can hold a submenu, and BarButtonItems
    ''' whose clicks reach handlers through WithEvents.
    ''' </summary>
    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonSalesJournal As BarButtonItem
    Private WithEvents BarButtonMTOperJournal As BarButtonItem
    Private WithEvents BarButtonCreateBasedOnDoc As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem
#End Region

#Region "Properties"
    ''' <summary>
    ''' A plain flag that defaults to True. Setting it raises no change notification and has no
    ''' side effects, so bindings will not see later changes.
    ''' </summary>
    Private _FillAccountsFromParams As Boolean = True
    Public Property FillAccountsFromParams As Boolean
        Get
            Return _FillAccountsFromParams
        End Get
        Set(value As Boolean)
            _FillAccountsFromParams = value
        End Set
    End Property

    ''' <summary>
    ''' A class-level Dim is Private in Visual Basic, and an unset Boolean is False, so
    ''' BasedOnSalesJournal starts as False. Like FillAccountsFromParams, its setter raises no
    ''' change notification.
    ''' </summary>
    Dim _BasedOnSalesJournal As Boolean
    Public Property BasedOnSalesJournal As Boolean
        Get
            Return _BasedOnSalesJournal
        End Get
        Set(value As Boolean)
            _BasedOnSalesJournal = value
        End Set
    End Property
#End Region

#Region "Methods"

#End Region

#End Region

#Region "Inherited from Window"
    ''' <summary>
    ''' Overrides the base window's caption with the localized resource text for this document type.
    ''' </summary>
    Protected Overrides ReadOnly Property Caption As String
        Get
            Return AccountantBusinessObjects.Resources.Resources.DocMTReturnFromCustomer
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string, so this window supplies no help topic identifier.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return String.Empty
        End Get
    End Property
#End Region

End Class
