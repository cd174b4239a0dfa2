' Supplies a document window for MTInvoiceGE entries on top of the generic
' POEntriesDocumentWindow, overriding the window caption, which depends on the configured
' localization, and a fixed help identifier.
#Region " Imports "

Imports QuataVik.Core.UI.GE
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Locale
Imports QuataVik.Accountant.BusinessObjects
Imports DevExpress.Xpf.Editors

#End Region

     
Partial Public Class MTInvoiceGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceGE)

#Region " UI Items "


#End Region

#Region " Toolbar items "

  
#End Region

#Region " Properties "

    Protected Overrides ReadOnly Property Caption As String
        Get
            Dim result As String
            ' Georgian localization shows the generic Invoice resource, and every other
            ' localization falls back to the MatOperRealization text.
            If QuataVik.Core.SettingsHelper.Localization = QuataVik.Core.Localizations.Georgia Then
                result = QuataVik.Core.Resources.Invoice
            Else
                result = QuataVik.Accountant.BusinessObjects.Resources.Resources.MatOperRealization
            End If
            Return result
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            ' This help identifier stays constant across localizations, unlike Caption.
            Return "Warehouse_Documents_Invoice"
        End Get
    End Property

#End Region

End Class
