' Copies the window's controls into the MTInvoiceGE document for storing, does the follow-up work
' after a store, and sets up printing and the RS waybill and invoice permissions. FillDocument
' receives the StoreRequest and either keeps the user's manually edited entries or sets the
' request to regenerate them. AfterStore advances the shared next invoice number when it was just
' used, detaches three edit handlers, writes history and refreshes the data view panel. Print
' preview clears PartnerID for unsaved, draft or deleted documents before passing the document to
' modDocumentWindow.PrintPreview.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Core.DBCache
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Settings
Imports QuataVik.Accountant.BusinessObjects.AccReports
Imports QuataVik.Accountant.BusinessObjects.AuxilliaryClasses
Imports QuataVik.Accountant.WPFClient.Main
Imports QuataVik.Accountant.BusinessObjects.Tables
Imports Table = QuataVik.Core.Table


Partial Public Class MTInvoiceGEWindow

    Inherits POEntriesDocumentWindow(Of MTInvoiceGE)


    ''' <summary>
    ''' Writes every header, supplier, buyer, goods, shipping and driver field from its control into
    ''' Doc, then settles how accounting entries are handled for the given store request.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As QuataVik.Core.StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            ' An empty date picker is stored as Date.MinValue, so the document never keeps its
            ' previous date.
            If DC_Date.EditValue.HasValue Then .DocDate = DC_Date.EditValue Else .DocDate = Date.MinValue
            .BuyerCode = DD_Buyer.Code
            .CurrCode = DD_CurrCode.Code
            .CurrExChngRate = DD_CurrExChngRate.Rate
            .CurrExChngBase = DD_CurrExChngRate.Base
            .Contract = TE_Contract.Text
            .ContractDate = DC_ContractDate.EditValue
            .BuyerSyntAcc = DD_BuyerSyntAcc.Code
            .PrePaymentSyntAcc = DD_PrePaymentSyntAcc.Code
            .VATSyntAcc = DD_VATSyntAcc.Code
            ' With a count of 0 neither analytic group is written. With 2 both are written. Any
            ' other non-zero count writes only the first group.
            If .ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then .AnalyticGroup2 = DD_AnalyticGroup2.Code
            End If
            .Comment = CB_Comment.Text

            .MaxRowId = maxRowId

            .SupplierBusinessAddress = DDC_SupplierBusinessAddress.Text
            .SupplierSettlAcc = DD_SupplierSettlAcc.Code
            .SupplierMngPost = CB_SupplierMngPost.EditValue
            .SupplierMngName = TE_SupplierMngName.Text
            .SupplierChiefAccPost = CB_SupplierChiefAccPost.EditValue
            .SupplierChiefAccName = TE_SupplierChiefAccName.Text
            'Գնորդի տվյալներ
            .BuyerName = TE_BuyerName.Text
            .BuyerLegalAddress = TE_BuyerLegalAddress.Text
            .BuyerBusinessAddress = CB_BuyerBusinessAddress.Text
            .BuyerSettlAcc = DD_BuyerSettlAcc.Code
            .BuyerTaxCode = TE_BuyerTaxCode.Text
            .BuyerMngPost = CB_BuyerMngPost.EditValue
            .BuyerMngName = TE_BuyerMngName.Text
            .BuyerChiefAccPost = CB_BuyerChiefAccPost.EditValue
            .BuyerChiefAccName = TE_BuyerChiefAccName.Text
            .BuyerForeign = CEC_BuyerForeign.IsChecked

            'Ապրանքների գծով տողեր
            .MTList.Clear()
            For Each mtRow As BusinessObjects.MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoicesList
                .MTList.Add(mtRow)
            Next
            .VATType = DD_VATType.Code
            .Storage = DD_Storage.Code
            .Discount = CE_DiscountPercent.Value
            .Summ = CE_TotalSumma.Value
            .SummVAT = CE_VATSumma.Value

            .WayBillN = TE_WayBillN.Text
            .WayBillID = TE_WayBillID.Text
            .InvoiceN = TE_InvoiceN.Text
            .InvoiceID = TE_InvoiceID.Text
            'Փոխմտան միջոցի վեր բեռնման տվյալներ
            .ShippingType = DD_ShippingType.Code
            .ShippingAddressStart = TE_ShippingAddressStart.Text
            .ShippingAddressEnd = CB_ShippingAddressEnd.Text
            .TransportType = DD_TransportType.Code
            .TransportOtherCaption = TE_TransportOtherCaption.Text
            'Փոխմտան միջոցի և վարորդի տվյալներ
            .DriverForeign = CEC_DriverForeign.IsChecked
            .DriverID = DDC_DriverID.Text
            .DriverPerson = TE_DriverPerson.Text
            'Փոխմտան միջոցի և վարորդի տվյալներ
            .CarNumber = CB_CarNumber.Text
            .ShippingTrailer = TE_ShippingTrailer.Text
            .ShippingCostsType = DD_ShippingCostsType.Code
            .ShippingCostsSumm = CE_ShippingCostsSumm.Value
            ' The start time is merged into the start date only when the masked time field holds
            ' something other than its blank mask "  :  ". For example, date 5 March with text
            ' "14:35" becomes 5 March 14:35:00. The first two characters are the hour and the last
            ' two are the minutes.
            If Not DC_ShippingStartDate.EditValue Is Nothing Then
                .ShippingStartDate = DC_ShippingStartDate.EditValue
                .ShippingStartTime = TM_ShippingStartTime.Text
                If Not String.IsNullOrWhiteSpace(.ShippingStartTime) AndAlso .ShippingStartTime <> "  :  " Then
                    .ShippingStartDate = New Date(.ShippingStartDate.Value.Year, .ShippingStartDate.Value.Month, .ShippingStartDate.Value.Day, Strings.Left(.ShippingStartTime, 2), Right(.ShippingStartTime, 2), 0)
                End If
            Else
                ' With no start date, both the date and its time text are cleared so that no stale
                ' shipping time remains.
                .ShippingStartDate = Nothing
                .ShippingStartTime = ""
            End If

            .SubmittPerson = TE_SubmittPerson.Text
            .ReceiverPerson = TE_ReceiverPerson.Text

            ' Entries the user edited by hand replace the document's entry list row by row.
            ' Otherwise the store request is told to rebuild the entries.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                Doc.SetNewEntryList()
                For Each row As EntriesRow In GLE_Entries.EntriesRows
                    Doc.AddNewEntry(row)
                Next
            Else
                sr.RegenerateEntries = True
            End If

            If Doc.HasExtension Then FillExtension()
        End With
    End Sub

    ''' <summary>
    ''' Runs after a successful store. It updates the shared numbering parameter, the window's event
    ''' wiring, history, the data view panel and the journal buttons.
    ''' </summary>
    Protected Overrides Sub AfterStore(ByVal sr As QuataVik.Core.StoreRequest, ByVal isNewDocument As Boolean)

        With Doc

            'Լրացվում է փաստաթղթի համարը
            If BOS.Params().MTInvoiceNumber.Trim = .DocNum.Trim Then
                BOS.Params().MTInvoiceNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If

            ' After these calls, edits to the total, the discount or the storage no longer run
            ' these three handlers.
            RemoveHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging
            RemoveHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
            RemoveHandler DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged

            WriteInHistory()

            UpdateDataViewPanel()

        End With

        ' The journal and jump buttons stay disabled while the window was loaded for a B2B
        ' document.
        If Not bForB2BDocLoad Then
            BarButtonSalesJournal.IsEnabled = True
            BarButtonMTOperJournal.IsEnabled = True
            BarButtonJumpTo.IsEnabled = True
        End If

    End Sub

    Private Sub UpdateDataViewPanel()
        ' If no panel is registered under dvpID, nothing is refreshed.
        Dim dvp As DataViewPanel = HostingEnvironment().FindDataViewPanel(dvpID)
        If (Not dvp Is Nothing) Then
            dvp.Update(Doc.ISN, True)
        End If
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' The entries control is reloaded only when regeneration without storing reports success, so a
    ''' failed attempt leaves the rows on screen unchanged.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then RefreshEntriesControlFromDocument()
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps a document field name to the control that edits it, so callers can reach the right
    ''' control by name. Unknown names return Nothing. "MTList" maps to the goods grid.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date" : Return DC_Date
            Case "Buyer" : Return DD_Buyer
            Case "BuyerSyntAcc" : Return DD_BuyerSyntAcc
            Case "VATSyntAcc" : Return DD_VATSyntAcc
            Case "AnalyticGroup1" : Return DD_AnalyticGroup1
            Case "AnalyticGroup2" : Return DD_AnalyticGroup2
            Case "MTList"
                Return MTInvoiceGrid
            Case "EntriesEngine" : Return GLE_Entries
            Case Else : Return Nothing
        End Select
    End Function

    Protected Overrides Sub onPrintPreview(template As QuataVik.Core.Directories.PrintTemplate, mode As PrintMode)
        With Doc
            ' A document that is not yet in the database, or is a draft or deleted, is printed
            ' with PartnerID set to -1.
            If Not .StoredInDb OrElse .IsDraftOrDeleted Then
                .PartnerID = -1
            End If
        End With


        modDocumentWindow.PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function
    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function
    Protected Overrides Function PrintTemplates() As List(Of QuataVik.Core.Directories.PrintTemplate)
        ' Uses the same template category and arguments as DefaultPrintTemplate.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(5, "")
    End Function
    Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(5, "")
    End Function
    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' All five RS operations (activate, correct and close waybill, create and send invoice) are
    ''' allowed unconditionally for this window.
    ''' </summary>
    Protected Overrides Function AllowRSActivateWayBill() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowRSCorrectWayBill() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowRSCloseWayBill() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowRSCreateInvoice() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowRSSendInvoice() As Boolean
        Return True
    End Function

End Class
