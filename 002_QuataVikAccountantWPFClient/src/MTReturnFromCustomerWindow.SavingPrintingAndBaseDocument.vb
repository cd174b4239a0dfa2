' This part of the customer-return window copies the editors into the document before a store, and
' updates numbering, journal buttons and the data view after a store. It also supplies the print
' settings and manages the link to a base document. FillDocument decides how the entries are
' saved: it copies them from the entries control when they were edited by hand, and otherwise asks
' the store request to rebuild them. The BaseISN property is the single point where the base link
' changes. The drop-down's events assign it, and its setter loads or clears the base document and
' may refill the document from it.
Imports System.ComponentModel
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Windows
Imports DevExpress.Xpf.Editors.Popups.Calculator
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports BaseInterfaces
Partial Public Class MTReturnFromCustomerWindow
    Inherits POEntriesDocumentWindow(Of MTReturnFromCustomer)
    ''' <summary>
    ''' The events of this drop-down drive the base link: opening it shows the documents journal, a
    ''' key change assigns BaseISN, search opens the linked document, and clear unlocks the grid.
    ''' </summary>
    Private WithEvents DDC_BaseDocument As DropDownCommentControl
    ''' <summary>
    ''' FillDocument reads the EntriesState of this control to choose between copying its rows and
    ''' regenerating the entries.
    ''' </summary>
    Private WithEvents GLE_Entries As EntriesControl

    Private DD_VATSyntAcc As DropDownControl
    Private CB_Comment As ComboBoxEditExt
    Private DD_SupplierSettlAcc As DropDownControl
    Private CB_SupplierMngPost As ComboBoxEditExt
    Private TE_SupplierMngName As TextEditExt
    Private CB_SupplierChiefAccPost As ComboBoxEditExt
    Private TE_SupplierChiefAccName As TextEditExt


    Private TE_WayBillN As TextEditExt
    Private TE_WayBillID As TextEditExt
    Private TE_InvoiceN As TextEditExt
    Private TE_InvoiceID As TextEditExt
    Private TE_TransportOtherCaption As TextEditExt
    Private TE_ShippingTrailer As TextEditExt
    Private CE_ShippingCostsSumm As PopupCalcEditExt
    Private DC_ShippingStartDate As DateEditControl
    Private TM_ShippingStartTime As TimeEditControl
    Private TE_SubmittPerson As TextEditExt
    ''' <summary>
    ''' Copies the editors into Doc before storing; the store request is touched only to ask for
    ''' entry regeneration.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As StoreRequest)
        With Doc
            .BaseISN = BaseISN
            .DocNum = BE_DocNum.Text
            ' An empty date editor is stored as DateTime.MinValue rather than leaving the previous
            ' date in place.
            If DC_Date.EditValue.HasValue Then .DocDate = DC_Date.EditValue Else .DocDate = DateTime.MinValue
            .BuyerCode = DD_Buyer.Code
            .CurrCode = DD_CurrCode.Code
            .CurrExChngRate = DD_CurrExChngRate.Rate
            .CurrExChngBase = DD_CurrExChngRate.Base
            .Contract = TE_Contract.Text
            .ContractDate = DC_ContractDate.EditValue
            .BuyerSyntAcc = DD_BuyerSyntAcc.Code
            .VATSyntAcc = DD_VATSyntAcc.Code
            ' Analytic groups are copied only up to ParamAnalyticsCount: group 1 for any non-zero
            ' count, and group 2 only when the count is exactly 2, so with a count of 1
            ' AnalyticGroup2 keeps its old value.
            If Doc.ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If Doc.ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .Comment = CB_Comment.Text
            .MaxRowId = maxRowId
            .SupplierBusinessAddress = DDC_SupplierBusinessAddress.Text

            .SupplierSettlAcc = DD_SupplierSettlAcc.Code
            .SupplierMngPost = CB_SupplierMngPost.EditValue
            .SupplierMngName = TE_SupplierMngName.Text
            .SupplierChiefAccPost = CB_SupplierChiefAccPost.EditValue
            .SupplierChiefAccName = TE_SupplierChiefAccName.Text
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

            ' The document list is cleared and refilled from the grid's list, so rows removed in
            ' the grid disappear from the document as well.
            .MTList.Clear()
            Dim row As MTInvoiceRetail.MTInvoiceSpecificationRow
            For Each row In MTRetFromCustList
                .MTList.Add(row)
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
            .ShippingAddressStart = CB_ShippingAddressStart.Text
            .ShippingAddressEnd = TE_ShippingAddressEnd.Text
            .TransportType = DD_TransportType.Code
            .TransportOtherCaption = TE_TransportOtherCaption.Text
            .DriverForeign = CEC_DriverForeign.IsChecked
            .DriverID = DDC_DriverID.Text
            .DriverPerson = TE_DriverPerson.Text

            .CarNumber = CB_CarNumber.Text
            .ShippingTrailer = TE_ShippingTrailer.Text
            .ShippingCostsType = DD_ShippingCostsType.Code
            .ShippingCostsSumm = CE_ShippingCostsSumm.Value
            ' A start time is kept only together with a start date; with no date both are cleared.
            If DC_ShippingStartDate.EditValue.HasValue Then
                .ShippingStartDate = DC_ShippingStartDate.EditValue
                .ShippingStartTime = TM_ShippingStartTime.Text
                ' Text consisting of blanks around the colon is treated as no time. Otherwise the
                ' first two characters become hours and the last two minutes, so "09:30" on a date
                ' gives 09:30:00 of that day.
                If Not String.IsNullOrWhiteSpace(.ShippingStartTime) AndAlso .ShippingStartTime <> "  :  " Then
                    .ShippingStartDate = New DateTime(.ShippingStartDate.Value.Year, .ShippingStartDate.Value.Month, .ShippingStartDate.Value.Day, CInt(Strings.Left(.ShippingStartTime, 2)), CInt(Right(.ShippingStartTime, 2)), 0)
                End If
            Else
                .ShippingStartDate = Nothing
                .ShippingStartTime = String.Empty
            End If

            .SubmittPerson = TE_SubmittPerson.Text
            .ReceiverPerson = TE_ReceiverPerson.Text

            ' Hand-edited entries replace the document's entry list row by row; in any other state
            ' the entries are rebuilt when the request is stored.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each entryRow As EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(entryRow)
                Next
            Else
                sr.RegenerateEntries = True
            End If

        End With
    End Sub

    ''' <summary>
    ''' Runs after a successful store: it advances the number counter, detaches handlers, records
    ''' history, refreshes the journal panel and enables the navigation buttons.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        With Doc
            ' The counter advances only when the saved number matches it after trimming. For
            ' example, saving under the counter's value moves it to NextDocNum with gLenDocNum
            ' length, while a hand-typed different number leaves it unchanged.
            If Main.BOS.Params.MTReturnFromCustNumber.Trim = .DocNum.Trim Then Main.BOS.Params.MTReturnFromCustNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            ' Once removed, these handlers no longer run when the total, discount or storage
            ' editors change later.
            RemoveHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging
            RemoveHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
            RemoveHandler DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged
            WriteInHistory()
            UpdateDataViewPanel()
        End With
        ' The journals and jump-to actions become available only once the document exists in
        ' storage.
        BarButtonMTOperJournal.IsEnabled = True
        BarButtonSalesJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Refreshes the data view panel registered under dvpID with this document's ISN; if the panel
    ''' can't be found, nothing happens.
    ''' </summary>
    Private Sub UpdateDataViewPanel()
        Dim panel As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
        If panel IsNot Nothing Then
            panel.Update(Doc.ISN, True)
        End If
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg

    End Sub

    ''' <summary>
    ''' Entries are regenerated without storing, and the control is reloaded from the document only
    ''' when regeneration reports success.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If

    End Sub

    ''' <summary>
    ''' The control shows the entries stored on Doc, replacing whatever rows it held.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps a field name to its editor; MTList maps to the grid, EntriesEngine to the entries
    ''' control, and any unlisted name gives Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "Buyer"
                Return DD_Buyer
            Case "BuyerSyntAcc"
                Return DD_BuyerSyntAcc
            Case "VATSyntAcc"
                Return DD_VATSyntAcc
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "MTList"
                Return MTRetFromCustGrid
            Case "EntriesEngine"
                Return GLE_Entries
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Before the preview, PartnerID is set to -1 for a document that is not yet stored or is a
    ''' draft or deleted.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(template As QuataVik.Core.Directories.PrintTemplate, mode As PrintMode)
        If Not Doc.StoredInDb OrElse Doc.IsDraftOrDeleted Then Doc.PartnerID = -1
        PrintPreview(Doc, template, mode)
    End Sub
    ''' <summary>
    ''' Printing is always allowed, even for a new document that hasn't been stored.
    ''' </summary>
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function
    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Templates come from the cached "D" template group, filtered by the document type with an
    ''' empty second key; DefaultPrintTemplate uses the same lookup.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
        Return Main.BOS _
        .Cache _
        .Templates("D") _
        .GetDocumentPrintTemplates(Doc.DocType, "")
    End Function
    Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
        Return Main.BOS _
        .Cache _
        .Templates("D") _
        .GetDocumentDefaultPrintTemplate(Doc.DocType, "")
    End Function

    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Places the documents journal dialog at the drop-down's owner and position; if the dialog is
    ''' not confirmed, the drop-down is cancelled.
    ''' </summary>
    Private Sub DDC_BaseDocument_ClickDropDown(sender As Object, e As DropDownControlEventArgs) Handles DDC_BaseDocument.ClickDropDown
        Dim dv As Reports.DocumentsJournalDataView = DirectCast(e.DataView, Reports.DocumentsJournalDataView)
        dv.DialogOwnerWindow = e.Owner
        dv.DialogTop = e.Top
        dv.DialogLeft = e.Left

        If Not e.DataView.ShowDialog(True, True) Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' A Nothing key becomes Guid.Empty, which the BaseISN setter treats as removing the base
    ''' document.
    ''' </summary>
    Private Sub DDC_BaseDocument_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_BaseDocument.EditKeyValueChanged
        BaseISN = If(KeyValue Is Nothing, Guid.Empty, CType(KeyValue, Guid))

    End Sub

    ''' <summary>
    ''' Opens the linked base document, and does nothing when no base is set.
    ''' </summary>
    Private Sub DDC_BaseDocument_BtnSearchClicked(sender As Object, KeyValue As Object) Handles DDC_BaseDocument.BtnSearchClicked
        If mBaseISN <> Guid.Empty Then
            ShowDocument(mBaseISN, Nothing, False, False, -1)
        End If
    End Sub

    ''' <summary>
    ''' Clearing empties and revalidates the key, then makes ItemType and ItemCode editable again
    ''' and re-enables adding and duplicating grid rows.
    ''' </summary>
    Private Sub BE_BaseDocumentDelete_Click(sender As Object, KeyValue As Object) Handles DDC_BaseDocument.BtnClearClicked
        DDC_BaseDocument.KeyValue = Guid.Empty
        DDC_BaseDocument.DoValidate()
        CType(MTRetFromCustGrid.Grid.Columns("ItemType"), DevExpress.Xpf.Grid.GridColumn).ReadOnly = False
        CType(MTRetFromCustGrid.Grid.Columns("ItemCode"), DevExpress.Xpf.Grid.GridColumn).ReadOnly = False
        MTRetFromCustGrid.AllowAdd = True
        MTRetFromCustGrid.AllowDublicate = True
    End Sub
    ''' <summary>
    ''' Backed by mBaseISN; FillDocument writes this value into Doc.BaseISN.
    ''' </summary>
    Private Property BaseISN As Guid
        Get
            Return mBaseISN
        End Get
        Set(value As Guid)
            ' Assigning the current value does nothing, so the same base document doesn't trigger
            ' a second reload or prompt.
            If value.CompareTo(mBaseISN) <> 0 Then
                mBaseISN = value
                If mBaseISN = Guid.Empty Then
                    BaseDocument = Nothing
                    Dim mat As MaterialsCacheRow
                    For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In MTRetFromCustList
                        ' Without a base, each material row's cost account is taken again from the
                        ' materials cache; a material missing from the cache gets an empty
                        ' account.
                        If row.ItemType = GoodsItemType.Material Then
                            mat = Main.BOS.Cache.Materials.GetMaterialByID(row.MTID, True)
                            row.CostSyntAcc = If(mat Is Nothing, String.Empty, mat.SyntAcc)
                        End If
                    Next
                Else

                    ' The base document is loaded before the question, so BaseDocument is set even
                    ' when the user answers No.
                    BaseDocument = Main.BOS.CS.LoadDocument(mBaseISN, False)

                    ' Yes is the default answer; only Yes runs CreateBasedOnDoc to fill this
                    ' document from the base.
                    If Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.FillUsingBaseQ(),
                         BusinessObjects.Common.CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                        CreateBasedOnDoc()
                    End If
                End If

            End If
        End Set
    End Property


End Class
