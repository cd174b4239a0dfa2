' Code-behind for the customer return window that sets up the form for a new document, the form
' after a save and the edit and view modes, and derives the VAT and total sums from the item rows.
' OnNew, OnNewAfterSave and OnEdit each finish by attaching the total, discount and storage change
' handlers, after their values are loaded, so those loads are not seen by these handlers.
' CalcSummAndSummVAT writes its results into CE_VATSumma and CE_TotalSumma, while
' CalcInvoiceTotalAndVATSumm gives the same figures back through ByRef parameters without touching
' any editor. OnView loads the document and then makes every editor and the item grid read-only.
Imports System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Partial Public Class MTReturnFromCustomerWindow
    Inherits POEntriesDocumentWindow(Of QuataVik.Accountant.BusinessObjects.MTReturnFromCustomer)
#Region "controls"

#End Region
#Region "Load/Save/Delete"
#End Region
#Region "Init Document"
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        ' The document counts as coming from MT only when Doc.MTList has rows and it is not based
        ' on a sales journal; only in that case are the default storage and accounts skipped.
        Dim bFromMTI As Boolean = Doc.MTList.Count <> 0 AndAlso Not BasedOnSalesJournal
        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)
        LoadDataToControls(bFromMTI)
        DC_Date.EditValue = Settings.HostingEnvironment().CurrentDate
        DC_ShippingStartDate.EditValue = Settings.HostingEnvironment().CurrentDate
        ' Only the "HH:mm" part is kept: a time of 09:05 formats as "...T09:05", and the rightmost
        ' five characters give "09:05".
        TM_ShippingStartTime.EditValue = Strings.Right(Format(Now(), "yyyy-MM-ddTHH:mm"), 5)

        SetNextDocumentNumber()
        If Not bFromMTI Then
            If FillAccountsFromParams Then
                Dim DefaultStorageCode As String = BOS.Params.DefaultStorage(BOS.UserId)
                ' A blank default storage leaves whatever storage code is already set.
                If Not String.IsNullOrWhiteSpace(DefaultStorageCode) Then
                    DD_Storage.Code = DefaultStorageCode
                End if
                DD_VATSyntAcc.Code = BOS.Params.CrVATAccount
                Dim BuyerSyntAcc As String = BOS.Params.SaleDbAccount
                If Not String.IsNullOrWhiteSpace(BuyerSyntAcc) Then
                    DD_BuyerSyntAcc.Code = BuyerSyntAcc
                End if
            End if
            ' Supplier details are filled only when the item list is still empty.
            If MTRetFromCustList.Count = 0  Then
                FillSupplierRekvizits()
            End if
        End If
        ' The currency handler runs only when the document date equals the current date, and it
        ' runs with IsProcessingLoadDataToControls set to True.
        If Doc.DocDate = Settings.HostingEnvironment().CurrentDate Then
            IsProcessingLoadDataToControls = True
            DD_CurrCodeValueChanged()
            IsProcessingLoadDataToControls = False
        End If
        AddHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging
        AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        AddHandler DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged
    End Sub

    Protected Overrides Sub OnNewAfterSave()
        ' A fresh document is created before the base call, so the base class works with the new
        ' document and not with the saved one.
        Doc = New MTReturnFromCustomer(BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        MTRetFromCustList.Clear()
        maxRowId = 0
        CE_VATSumma.EditValue = 0D
        CE_TotalSumma.EditValue = 0D
        DDC_BaseDocument.Text = String.Empty
        TE_WayBillN.Text = String.Empty
        TE_WayBillID.Text = String.Empty
        TE_InvoiceN.Text = String.Empty
        TE_InvoiceID.Text = String.Empty

        If Not String.IsNullOrWhiteSpace(TM_ShippingStartTime.Text) Then
            ' The start time is refreshed only when the editor shows text other than "  :  ".
            If TM_ShippingStartTime.Text <> "  :  " Then
                TM_ShippingStartTime.EditValue = Strings.Right(Format(Now(), "yyyy-MM-ddTHH:mm"), 5)
            End If
        End If

        SetReadOnlyOnEditOnNewAfterSave(False)
        ' The exchange rate can be edited only when the currency differs from BOS.NCC.
        DD_CurrExChngRate.IsReadOnly = (DD_CurrCode.Code = BOS.NCC)
        AddHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging
        AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        AddHandler DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged

        GLE_Entries.EntriesRows = new BindingList(Of EntriesEngine.EntriesRow)
        GLE_Entries.cmbPatterns.Code = String.Empty
        BarButtonSalesJournal.IsEnabled  = False
        BarButtonMTOperJournal.IsEnabled  = False
        BarButtonJumpTo.IsEnabled  = False
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        DD_CurrCode.Code = BOS.NCC
        LoadDataToControls(False)
        ' Fields are editable only while the document is a draft or deleted.
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)

        ' When the document has a base document, the item type and code columns are locked and
        ' rows can't be added or duplicated, but deleting rows is still allowed.
        If BaseISN <> Guid.Empty Then
            MTRetFromCustGrid.Grid.Columns("ItemType").ReadOnly = True
            MTRetFromCustGrid.Grid.Columns("ItemCode").ReadOnly = True
            MTRetFromCustGrid.AllowAdd = False
            MTRetFromCustGrid.AllowDublicate = False
        End If
        AddHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging
        AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        AddHandler DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub
#End Region
#Region "CalcSummAndSummVAT"
    ''' <summary>
    ''' Under VAT type "1" the VAT is added on top of the row sums. Under type "2" the total is the
    ''' plain row sum, and the VAT is only reported. Example: rows of 100 (with VAT) and 50 (without
    ''' VAT), where the VAT computed for the 100 row is V, give a VAT sum of V in both cases, a
    ''' total of 150 + V under "1" and 150 under "2". Under any other type the VAT is 0 and the
    ''' total is 150.
    ''' </summary>
    Private Sub CalcSummAndSummVAT()
        ' bValidateTotalSumm stays False for the whole time both editors are being written, and it
        ' is set back to True only after the last write.
        bValidateTotalSumm = False
        If DD_VATType.Code.Trim.Inlist({"1", "2"}) Then
            Dim VatSumm As Decimal = 0
            Dim TotalSumm As Decimal = 0
            For Each Row In MTRetFromCustList
                ' Rows with a zero sum or without the VAT flag add nothing to the VAT, but they
                ' still count toward the total.
                If Row.Summa <> 0 AndAlso Row.VAT Then
                    VatSumm += Main.BOS.CS().CalcVATAmountByType(Row.Summa, DD_VATType.Code, 2)
                End If
                TotalSumm += Row.Summa
            Next
            CE_VATSumma.EditValue = VatSumm
            CE_TotalSumma.EditValue = TotalSumm
            If DD_VATType.Code.Trim = "1" Then
                CE_TotalSumma.EditValue = CDec(CE_TotalSumma.EditValue) + CDec(CE_VATSumma.EditValue)
            End If
        Else 'ՊՆԱ հարկային ռեժիմներ
            CE_VATSumma.EditValue = 0D
            CE_TotalSumma.EditValue = MTRetFromCustList.Sum(Function(x) x.Summa)
        End If
        bValidateTotalSumm = True
    End Sub

    ''' <summary>
    ''' Uses the same rules and sums as CalcSummAndSummVAT but returns them through the ByRef
    ''' parameters; it changes no editor and does not touch bValidateTotalSumm.
    ''' </summary>
    Private Sub CalcInvoiceTotalAndVATSumm(ByRef TotalSumm As Decimal, ByRef VATSumm As Decimal)
        If DD_VATType.Code.Trim.Inlist({"1", "2"}) Then
            Dim VatSumm_local As Decimal = 0
            Dim TotalSumm_local As Decimal = 0
            For Each Row In MTRetFromCustList
                If Row.Summa <> 0 AndAlso Row.VAT Then
                    VatSumm_local += Main.BOS.CS().CalcVATAmountByType(Row.Summa, DD_VATType.Code, 2)
                End If
                TotalSumm_local += Row.Summa
            Next
            VATSumm = VatSumm_local
            TotalSumm = TotalSumm_local
            If DD_VATType.Code.Trim = "1" Then
                TotalSumm += VATSumm
            End If
        Else 'ՊՆԱ հարկային ռեժիմներ
            VATSumm = 0
            TotalSumm = MTRetFromCustList.Sum(Function(x) x.Summa)
        End If
    End Sub
#End Region
#Region "Define View State"
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls(False)
        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DDC_BaseDocument.IsReadOnly = True
        DD_Buyer.IsReadOnly = True
        DD_CurrCode.IsReadOnly = True
        DD_CurrExChngRate.IsReadOnly = True
        TE_Contract.IsReadOnly = True
        DC_ContractDate.IsReadOnly = True
        DD_BuyerSyntAcc.IsReadOnly = True
        DD_VATSyntAcc.IsReadOnly = True
        ' Analytic groups are locked according to ParamAnalyticsCount: 0 locks neither, 2 locks
        ' both, and any other non-zero count locks only the first.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End if
        End if
        CB_Comment.IsReadOnly = True
        DDC_SupplierBusinessAddress.IsReadOnly = True
        DD_SupplierSettlAcc.IsReadOnly = True
        CB_SupplierMngPost.IsReadOnly = True
        TE_SupplierMngName.IsReadOnly = True
        CB_SupplierChiefAccPost.IsReadOnly = True
        TE_SupplierChiefAccName.IsReadOnly = True
        TE_BuyerName.IsReadOnly = True
        TE_BuyerLegalAddress.IsReadOnly = True
        CB_BuyerBusinessAddress.IsReadOnly = True
        DD_BuyerSettlAcc.IsReadOnly = True
        TE_BuyerTaxCode.IsReadOnly = True
        CB_BuyerMngPost.IsReadOnly = True
        TE_BuyerMngName.IsReadOnly = True
        CB_BuyerChiefAccPost.IsReadOnly = True
        TE_BuyerChiefAccName.IsReadOnly = True
        CEC_BuyerForeign.IsReadOnly = True
        ' Besides being read-only, the grid also has adding, deleting, duplicating and row moving
        ' turned off.
        MTRetFromCustGrid.IsReadOnly = True
        MTRetFromCustGrid.AllowAdd = False
        MTRetFromCustGrid.AllowDelete = False
        MTRetFromCustGrid.AllowDublicate = False
        MTRetFromCustGrid.AllowMoveUp = False
        MTRetFromCustGrid.AllowMoveDown = False
        DD_VATType.IsReadOnly = True
        DD_Storage.IsReadOnly = True
        CE_DiscountPercent.IsReadOnly = True
        TE_BarCode.IsReadOnly = True
        CE_TotalSumma.IsReadOnly = True
        CE_VATSumma.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
        CB_ShippingAddressStart.IsReadOnly = True
        TE_ShippingAddressEnd.IsReadOnly = True
        DD_TransportType.IsReadOnly = True
        TE_TransportOtherCaption.IsReadOnly = True
        CEC_DriverForeign.IsReadOnly = True
        DDC_DriverID.IsReadOnly = True
        CB_CarNumber.IsReadOnly = True
        TE_ShippingTrailer.IsReadOnly = True
        DD_ShippingCostsType.IsReadOnly = True
        CE_ShippingCostsSumm.IsReadOnly = True
        DC_ShippingStartDate.IsReadOnly = True
        TM_ShippingStartTime.IsReadOnly = True
        TE_SubmittPerson.IsReadOnly = True
        TE_ReceiverPerson.IsReadOnly = True
    End Sub
#End Region
End Class
