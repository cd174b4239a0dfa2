' Holds the fields of a return-from-customer document window: editor controls, a reference to a
' base document, an income account default and a loading flag.
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports System.Windows
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid

Partial Public Class MTReturnFromCustomerWindow
    Inherits POEntriesDocumentWindow(Of BusinessObjects.MTReturnFromCustomer)

    Private DD_PrePaymentSyntAcc As DropDownControl
    Private TE_SupplierName As TextEditExt
    Private TE_SupplierLegalAddress As TextEditExt
    Private TE_SupplierTaxCode As TextEditExt

#Region "Loading"
    ''' <summary>
    ''' Starts as Guid.Empty, and mBaseDocument starts as Nothing, so neither refers to a base
    ''' document until assigned.
    ''' </summary>
    Private mBaseISN As Guid = Guid.Empty
    Private mBaseDocument As BusinessObjects.Document = Nothing


    Private Const IncomeSyntAccName As String = "IncomeSyntAcc"
    ''' <summary>
    ''' Filled from Main.BOS.Params() as each window instance is constructed.
    ''' </summary>
    Private IncomeSyntAcc As String = Main.BOS.Params().ReturnFromCustomerIncAcc

    Private IsProcessingLoadDataToControls As Boolean = False
#End Region

End Class
