' Specializes the generic document window for MTInvoiceRetailGE records, overriding only the title
' text and the help key; all other behaviour comes from the base class.
Imports System.Windows
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports QuataVik.Accountant.BusinessObjects
Imports DevExpress.Data
Imports DevExpress.Xpo
Partial Public Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of BusinessObjects.MTInvoiceRetailGE)

    Protected Overrides ReadOnly Property Caption As String
        Get
            ' The title is read from the shared Core resources rather than hard-coded.
            Return QuataVik.Core.Resources.DocInvoiceRetail
        End Get
    End Property
    Public Overrides ReadOnly Property HelpID As String
        Get
            ' A fixed string key, so renaming it changes the help identifier this window reports.
            Return "Warehouse_Documents_RetailSale"
        End Get
    End Property
End Class
