' Copies a customer-return document into this window's editors and grid, and reacts to edits of
' storage, VAT type, currency, date and transport fields. LoadDataToControls raises
' IsProcessingLoadDataToControls while it fills the controls. DD_CurrCodeValueChanged reads that
' flag so exchange-rate lookup failures during loading are not reported. The currency and date
' handlers share DD_CurrCodeValueChanged to fetch rates, and they push the chosen currency and
' date into DocParams. The transport-type handler shows, hides and clears the driver, vehicle and
' cost fields, then reruns the shipping-cost logic so that logic follows the new transport type.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports CoreResources = QuataVik.Core.Resources
Imports AccResources = QuataVik.Accountant.BusinessObjects.Resources.Resources

Partial Public Class MTReturnFromCustomerWindow
   Inherits POEntriesDocumentWindow(Of MTReturnFromCustomer)

#Region "Load data to controls"
   ''' <summary>
   ''' Handlers that run while the controls are being filled see IsProcessingLoadDataToControls as
   ''' True. isClonedDoc only stops CreateBasedOnDoc from running for a cloned document.
   ''' </summary>
   Private Sub LoadDataToControls(Optional isClonedDoc As Boolean = False)
      IsProcessingLoadDataToControls = True
      With Doc
         mBaseISN = .BaseISN
         ' An empty BaseISN means the document has no base document, so BaseDocument is cleared
         ' instead of loaded.
         If mBaseISN = Guid.Empty Then
            BaseDocument = Nothing
         Else
            BaseDocument = BOS.CS.LoadDocument(mBaseISN, False)
         End If
         BE_DocNum.Text = .DocNum
         DC_Date.EditValue = .DocDate
         DD_Buyer.Code = .BuyerCode
         DD_CurrCode.Code = .CurrCode
         DD_CurrExChngRate.Rate = .CurrExChngRate
         DD_CurrExChngRate.Base = .CurrExChngBase
         TE_Contract.Text = .Contract
         DC_ContractDate.EditValue = .ContractDate
         DD_BuyerSyntAcc.Code = .BuyerSyntAcc
         DD_VATSyntAcc.Code = .VATSyntAcc

         ' A count of 0 leaves both analytic-group editors untouched and 2 fills both. Any other
         ' non-zero count, such as 1 or 3, fills only the first group.
         If .ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.Code = .AnalyticGroup1
            If .ParamAnalyticsCount = 2 Then
               DD_AnalyticGroup2.Code = .AnalyticGroup2
            End If
         End If
         CB_Comment.Text = .Comment

         maxRowId = .MaxRowId

         ' Supplier name, legal address and tax code come from program parameters rather than from
         ' Doc, so they show the current company settings.
         TE_SupplierName.EditValue = BOS.CoreParams().CompanyName
         TE_SupplierLegalAddress.EditValue = BOS.Params().CompanyAddress
         TE_SupplierTaxCode.EditValue = BOS.Params().TaxCode

         DDC_SupplierBusinessAddress.Text = .SupplierBusinessAddress
         DD_SupplierSettlAcc.Code = .SupplierSettlAcc
         CB_SupplierMngPost.EditValue = .SupplierMngPost
         TE_SupplierMngName.Text = .SupplierMngName
         CB_SupplierChiefAccPost.EditValue = .SupplierChiefAccPost
         TE_SupplierChiefAccName.Text = .SupplierChiefAccName

         TE_BuyerName.Text = .BuyerName
         TE_BuyerLegalAddress.Text = .BuyerLegalAddress
         CB_BuyerBusinessAddress.Text = .BuyerBusinessAddress
         DD_BuyerSettlAcc.Code = .BuyerSettlAcc
         TE_BuyerTaxCode.Text = .BuyerTaxCode
         CB_BuyerMngPost.EditValue = .BuyerMngPost
         TE_BuyerMngName.Text = .BuyerMngName
         CB_BuyerChiefAccPost.EditValue = .BuyerChiefAccPost
         TE_BuyerChiefAccName.Text = .BuyerChiefAccName
         CEC_BuyerForeign.IsChecked = .BuyerForeign

         ' The bound list is cleared and refilled from Doc.MTList, then set again as the grid's
         ' ItemsSource.
         MTRetFromCustList.Clear()
         For Each row In .MTList
            MTRetFromCustList.Add(row)
         Next
         MTRetFromCustGrid.ItemsSource = MTRetFromCustList

         DD_VATType.Code = .VATType
         DD_Storage.Code = .Storage
         CE_DiscountPercent.Value = .Discount
         CE_TotalSumma.Value = .Summ
         CE_VATSumma.Value = .SummVAT

         ' The discount editor and the Discount and Price columns are shown when either the
         ' DiscountUse parameter or GetDiscountUse() is true. UseDiscount keeps that decision.
         If BOS.Params().DiscountUse OrElse GetDiscountUse() Then
            UseDiscount = True
            DirectCast(CE_DiscountPercent.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
         Else
            UseDiscount = False
            DirectCast(CE_DiscountPercent.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
         End If
         MTRetFromCustGrid.Grid.Columns("Discount").Visible = UseDiscount
         MTRetFromCustGrid.Grid.Columns("Price").Visible = UseDiscount
         DiscountCol.ShowInColumnChooser = UseDiscount
         PriceCol.ShowInColumnChooser = UseDiscount

         TE_WayBillN.Text = .WayBillN
         TE_WayBillID.Text = .WayBillID
         TE_InvoiceN.Text = .InvoiceN
         TE_InvoiceID.Text = .InvoiceID
         CB_ShippingAddressStart.Text = .ShippingAddressStart
         TE_ShippingAddressEnd.Text = .ShippingAddressEnd
         DD_TransportType.Code = .TransportType
         TE_TransportOtherCaption.Text = .TransportOtherCaption
         DDC_DriverID.Text = .DriverID
         TE_DriverPerson.Text = .DriverPerson
         CEC_DriverForeign.IsChecked = .DriverForeign
         CB_CarNumber.Text = .CarNumber
         TE_ShippingTrailer.Text = .ShippingTrailer
         DD_ShippingCostsType.Code = .ShippingCostsType
         CE_ShippingCostsSumm.Value = .ShippingCostsSumm
         DC_ShippingStartDate.EditValue = .ShippingStartDate
         TM_ShippingStartTime.EditValue = .ShippingStartTime
         TE_SubmittPerson.Text = .SubmittPerson
         TE_ReceiverPerson.Text = .ReceiverPerson

         ' Rows are built from the base document only for an unsaved document that has a base and
         ' is not a clone. A saved or cloned document keeps its own rows.
         If mBaseISN <> Guid.Empty AndAlso Not .StoredInDb AndAlso Not isClonedDoc Then
            CreateBasedOnDoc()
         End If
         ' With a base document, the row item type and code are locked and rows cannot be added or
         ' duplicated, so the grid lines stay the ones taken from the base.
         If BaseISN <> Guid.Empty Then
            MTRetFromCustGrid.Grid.Columns("ItemType").ReadOnly = True
            MTRetFromCustGrid.Grid.Columns("ItemCode").ReadOnly = True
            MTRetFromCustGrid.AllowAdd = False
            MTRetFromCustGrid.AllowDublicate = False
         End If

         Dim EntriesList As New List(Of EntriesEngine.EntriesRow)
         For Each row In .GetStoredEntriesList
            EntriesList.Add(row.Clone(Doc))
         Next
         GLE_Entries.EntriesRows = EntriesList
      End With
      IsProcessingLoadDataToControls = False
   End Sub
#End Region

#Region "Form was loaded and ready to handle user operations"
   ''' <summary>
   ''' When onEdit is True, the header editors, grid row operations and all grid columns are locked,
   ''' except ExpAccCol and the column named IncomeSyntAccName. When it is False, they are all
   ''' unlocked. The shipping start date and time follow their own rule below, whatever onEdit is.
   ''' </summary>
   Private Sub SetReadOnlyOnEditOnNewAfterSave(onEdit As Boolean)
      DC_Date.IsReadOnly = onEdit

      DDC_BaseDocument.IsReadOnly = onEdit
      DD_Storage.IsReadOnly = onEdit

      CE_DiscountPercent.IsReadOnly = onEdit
      TE_BarCode.IsReadOnly = onEdit
      DD_CurrCode.IsReadOnly = onEdit
      DD_VATType.IsReadOnly = onEdit

      For Each col As GridColumn In MTRetFromCustGrid.Grid.Columns
         If onEdit Then
            ' Continue For skips the assignment at the end of the loop, so these two columns stay
            ' editable while every other column is locked.
            If col Is ExpAccCol OrElse col.Name = IncomeSyntAccName Then
               col.ReadOnly = False
               Continue For
            End If
         End If
         col.ReadOnly = onEdit
      Next

      MTRetFromCustGrid.AllowAdd = Not onEdit
      MTRetFromCustGrid.AllowDelete = Not onEdit
      MTRetFromCustGrid.AllowDublicate = Not onEdit
      MTRetFromCustGrid.AllowMoveUp = Not onEdit
      MTRetFromCustGrid.AllowMoveDown = Not onEdit

      ' A non-blank waybill number or invoice ID locks the shipping start date and time. For
      ' example, WayBillN "" with InvoiceID "X" gives wayBill True.
      Dim wayBill As Boolean = Not String.IsNullOrWhiteSpace((Doc).WayBillN) OrElse Not String.IsNullOrWhiteSpace((Doc).InvoiceID)
      DC_ShippingStartDate.IsReadOnly = wayBill
      TM_ShippingStartTime.IsReadOnly = wayBill
   End Sub

#End Region

#Region "Shipping"
   Private Sub DD_Storage_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
      ' A blank storage code changes nothing, neither defaults nor row storages.
      If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
         Exit Sub
      End If

      ' Only an unsaved document takes defaults from the storage. A non-blank address fills both
      ' the supplier business address and the shipping end address, and a non-blank Response fills
      ' the receiver person.
      If Not Doc.StoredInDb Then
         Dim storageRow As BusinessObjects.Directories.StoragesRow = BOS.Cache.Storages().GetStorageByCode(DD_Storage.Code, True)
         If storageRow IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(storageRow.Address) Then
               DDC_SupplierBusinessAddress.Text = storageRow.Address
               TE_ShippingAddressEnd.Text = DDC_SupplierBusinessAddress.Text
            End If

            If Not String.IsNullOrWhiteSpace(storageRow.Response) Then
               TE_ReceiverPerson.Text = storageRow.Response
            End If
         End If
      End If

      ' The user is asked only when some row with ItemType "1" already has a non-blank storage
      ' that differs from the new one. The prompt defaults to No, and No keeps every row's storage
      ' unchanged.
      Dim change As Boolean = True
      If MTRetFromCustList.Any(Function(r) r.ItemType = CStr(1) _
                                  AndAlso r.Storage.Trim() <> String.Empty _
                                  AndAlso r.Storage.Trim() <> DD_Storage.Code.Trim()) Then
         If QuataVik.Core.UI.MessageBox.Show(AccResources.ChangeStorageValues, CommonConst.ProgramName(), MessageBoxButton.YesNo,
                            MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
            change = False
         End If
      End If

      ' When there is no conflict, or the user answers Yes, every ItemType "1" row takes the new
      ' storage, blank ones included. For example, rows "A" and "" with new storage "B" trigger
      ' the prompt, and Yes makes both "B". RefreshData redraws the grid.
      If change Then
         For Each row In MTRetFromCustList
            If row.ItemType = CStr(1) Then
               row.Storage = DD_Storage.Code
            End If
         Next
         MTRetFromCustGrid.Grid.RefreshData()
      End If
   End Sub
#End Region

#Region "VATType"
   Private Sub DD_VATType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
   Handles DD_VATType.EditValueChanged
      ' The VAT column is shown only for VAT type codes "1" and "2". Totals are recalculated
      ' before the VAT sum editor is revalidated, so validation checks the new value.
      Dim showVat As Boolean = StringExtension.Inlist(DD_VATType.Code, "1", "2")
      MTRetFromCustGrid.Grid.Columns("VAT").Visible = showVat
      MTRetFromCustGrid.Grid.Columns("VAT").ShowInColumnChooser = showVat
      CalcSummAndSummVAT()

      CE_VATSumma.DoValidate()
   End Sub
#End Region

#Region "Currency"
   Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
   Handles DD_CurrCode.EditValueChanged
      ' A blank, national (BOS.NCC) or invalid currency fixes the rate at 1 over base 1 and uses
      ' plain column headers. A foreign currency switches the headers to their currency variants.
      If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse DD_CurrCode.Code = BOS.NCC() OrElse Not DD_CurrCode.DoValidate Then
         DD_CurrExChngRate.IsReadOnly = True
         InitPriceCol.Header = CoreResources.Price
         PriceCol.Header = CoreResources.DiscountedPrice
         SummaCol.Header = CoreResources.Summa

         DD_CurrExChngRate.Rate = 1
         DD_CurrExChngRate.Base = 1
      Else
         ' The rate stays editable unless the document is saved and is neither a draft nor
         ' deleted. It must be set before DD_CurrCodeValueChanged, which skips the lookup when the
         ' rate editor is read-only.
         DD_CurrExChngRate.IsReadOnly = Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted
         InitPriceCol.Header = CoreResources.FCPrice
         PriceCol.Header = AccResources.FCDiscountPrice
         SummaCol.Header = CoreResources.FCSumma

         DD_CurrCodeValueChanged()
      End If
      DD_CurrExChngRate.DoValidate()

      BindPartnerSyntAccDataView()
      ' ParamCURCode falls back to the national currency when the code is blank or fails
      ' validation.
      DocParams.ParamCURCode = If(String.IsNullOrWhiteSpace(CStr(DD_CurrCode.InnerCodeEdit.EditValue)) OrElse Not DD_CurrCode.DoValidate, BOS.NCC, CStr(DD_CurrCode.InnerCodeEdit.EditValue))

   End Sub

   Private Sub DC_Date_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
   Handles DC_Date.EditValueChanged
      ' A valid, non-empty date triggers a new rate lookup for that date and then updates
      ' DocParams.ParamDate.
      If DC_Date.DoValidate() AndAlso DC_Date.EditValue.HasValue Then
         DD_CurrCodeValueChanged()
         DocParams.ParamDate = DC_Date.EditValue.Value
      End If
   End Sub

   Private Sub DD_CurrCodeValueChanged()
      ' A rate is fetched only for a valid foreign currency on a valid date with an editable rate
      ' editor. If the lookup fails, Rate and Base are left as they were.
      If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso
         DD_CurrCode.Code <> BOS.NCC() AndAlso
         DC_Date.DoValidate AndAlso
         DD_CurrCode.DoValidate AndAlso
         Not DD_CurrExChngRate.IsReadOnly Then
         Try
            Dim rate As Decimal
            Dim baseRate As Decimal
            BOS.CS.GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value, rate, baseRate)
            DD_CurrExChngRate.Rate = rate
            DD_CurrExChngRate.Base = baseRate
         Catch ex As Exception
            ' Failures while the document is loading are dropped silently. At any other time they
            ' go to Settings.ErrorHandler.
            If Not IsProcessingLoadDataToControls Then
               Settings.ErrorHandler(ex)
            End If
         End Try
      End If
   End Sub

#End Region

#Region "ShippingCosts"
   Private Sub DD_ShippingCostsType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
      Handles DD_ShippingCostsType.EditValueChanged
      ' The event handler forwards to the parameterless overload, so
      ' DD_TransportType_EditValueChanged can rerun the same logic directly.
      DD_ShippingCostsType_EditValueChanged()
   End Sub

   Private Sub DD_ShippingCostsType_EditValueChanged()
      ' The decision uses the transport type, not the cost type. Transport codes "1" and "6" show
      ' the shipping-cost sum, and any other code hides it and resets it to 0.
      If Not StringExtension.Inlist(DD_TransportType.Code, CStr(1), CStr(6)) Then
         DirectCast(CE_ShippingCostsSumm.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
         CE_ShippingCostsSumm.Value = 0
      Else
         DirectCast(CE_ShippingCostsSumm.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
      End If
      CE_ShippingCostsSumm.DoValidate()
   End Sub
   Private Sub CEC_DriverForeign_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
      Handles CEC_DriverForeign.EditValueChanged
      ' The driver person field can be typed in only when the foreign-driver box is checked.
      TE_DriverPerson.IsReadOnly = Not CEC_DriverForeign.IsChecked.Value
   End Sub

   Private Sub DD_TransportType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
      Handles DD_TransportType.EditValueChanged
      ' Transport codes "1" and "6" show the driver, vehicle and trailer fields. Any other code
      ' collapses them.
      Dim transportVisibility As Windows.Visibility = If(
         StringExtension.Inlist(DD_TransportType.Code, CStr(1), CStr(6)),
         Windows.Visibility.Visible, Windows.Visibility.Collapsed)

      DirectCast(TE_DriverPerson.Parent, LayoutItemWithRequired).Visibility = transportVisibility
      DirectCast(DDC_DriverID.Parent, LayoutItemWithRequired).Visibility = transportVisibility
      DirectCast(CEC_DriverForeign.Parent, LayoutItemWithRequired).Visibility = transportVisibility
      DirectCast(CB_CarNumber.Parent, LayoutItemWithRequired).Visibility = transportVisibility
      DirectCast(TE_ShippingTrailer.Parent, LayoutItemWithRequired).Visibility = transportVisibility

      ' Collapsed fields are also emptied, so no hidden driver or vehicle values stay on the form.
      If transportVisibility = Windows.Visibility.Collapsed Then
         DDC_DriverID.Text = String.Empty
         CEC_DriverForeign.IsChecked = False
         TE_DriverPerson.Text = String.Empty
         CB_CarNumber.Text = String.Empty
         TE_ShippingTrailer.Text = String.Empty
      End If

      ' The shipping-cost type follows the same codes, and its code is cleared when it is hidden.
      If transportVisibility = Windows.Visibility.Collapsed Then
         DirectCast(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
         DD_ShippingCostsType.Code = String.Empty
      Else
         DirectCast(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
      End If

      ' Only transport code "4" shows the "other transport" caption and makes it required. Other
      ' codes hide it, drop the requirement and clear its text, and the field is then revalidated.
      If DD_TransportType.Code <> CStr(4) Then
         DirectCast(TE_TransportOtherCaption.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
         TE_TransportOtherCaption.IsRequired = False
         TE_TransportOtherCaption.Text = String.Empty
      Else
         DirectCast(TE_TransportOtherCaption.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
         TE_TransportOtherCaption.IsRequired = True
      End If
      TE_TransportOtherCaption.DoValidate()

      DD_ShippingCostsType.DoValidate()
      ' The cost-sum logic runs last, so the sum's visibility and reset follow the transport type
      ' just applied.
      DD_ShippingCostsType_EditValueChanged()
   End Sub
#End Region
End Class
