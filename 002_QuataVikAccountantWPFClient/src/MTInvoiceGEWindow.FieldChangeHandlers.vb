' Keeps the invoice header and its item grid consistent when the user edits header fields. Edits
' cascade through the handlers: a shipping type change runs the transport type logic, which in
' turn runs the shipping costs logic. At each step, layout items are shown or hidden, and the
' values in hidden fields are cleared. Currency and date edits both go through
' DD_CurrCodeValueChanged to refresh the exchange rate, and both push values into DocParams. Buyer
' and currency edits both rebuild the account lists through BindPartnerSyntAccDataView. A new grid
' row needs a valid date and takes its defaults from the current header values.
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE.GE
Imports [AS] = QuataVik.Accountant.BusinessObjects
Imports ClientConst = QuataVik.Accountant.BusinessObjects.Constants

Partial Public Class MTInvoiceGEWindow
    Inherits QuataVik.Accountant.WPFClient.POEntriesDocumentWindow(Of QuataVik.Accountant.BusinessObjects.MTInvoiceGE)

    ''' <summary>
    ''' Reacts only when a storage code is set. It copies the storage's address and responsible
    ''' person into the header, then offers to move the item rows onto the new storage.
    ''' </summary>
    Private Sub DD_Storage_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        If Not String.IsNullOrWhiteSpace(DD_Storage.Code) Then

            Dim storageRow As [AS].Directories.StoragesRow = Main.BOS.Cache.Storages().GetStorageByCode(DD_Storage.Code, True)

            If storageRow IsNot Nothing Then

                ' In a single-line If, every statement after the colon belongs to the Then. So the
                ' shipping start address changes only when the storage address is non-blank, and
                ' blank storage values never overwrite what is already there.
                If Not String.IsNullOrWhiteSpace(storageRow.Address) Then DDC_SupplierBusinessAddress.Text = storageRow.Address : TE_ShippingAddressStart.Text = DDC_SupplierBusinessAddress.Text
                If Not String.IsNullOrWhiteSpace(storageRow.Response) Then TE_SubmittPerson.Text = storageRow.Response
            End If

            Dim valueChanged As Boolean = True
            ' Conflicting rows are item rows (ItemType "1") that already have a non-blank storage
            ' different from the new code. Rows with a blank storage never trigger the question.
            Dim rows = MTInvoicesList.Where(Function(row) row.ItemType = "1" And row.Storage.Trim <> "" And row.Storage.Trim <> DD_Storage.Code.Trim)

            ' The question defaults to No, and answering No leaves every row untouched. If no row
            ' conflicts, the rows are updated without asking. For example, with rows stored at ""
            ' and "S1" and a new code "S2", the "S1" row causes the prompt; answering Yes moves
            ' both rows to "S2".
            If rows.Select(Function(row) row.Storage).Count > 0 AndAlso QuataVik.Core.UI.MessageBox.Show([AS].Resources.Resources.ChangeStorageValues, [AS].Common.CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then valueChanged = False

            If valueChanged Then
                ' Overwrites every item row, not just the conflicting ones. Rows of other types
                ' keep their storage.
                For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoicesList
                    If row.ItemType = "1" Then row.Storage = DD_Storage.Code
                Next
                ' The rows are changed in place, so the grid must be refreshed to show the new
                ' values.
                MTInvoiceGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    Private Sub DD_VATType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_VATType.EditValueChanged
        ' Codes "1" and "2" are the only VAT types that show the per-row VAT column. Hiding it
        ' from the column chooser as well stops the user from bringing it back.
        Dim visible As Boolean = DD_VATType.Code.Inlist(New String() {"1", "2"})

        CType(MTInvoiceGrid.Grid.Columns.Item("VAT"), DevExpress.Xpf.Grid.GridColumn).Visible = visible
        CType(MTInvoiceGrid.Grid.Columns.Item("VAT"), DevExpress.Xpf.Grid.ColumnBase).ShowInColumnChooser = visible

        ' Totals depend on the VAT type, so they are recalculated and the VAT sum is revalidated
        ' after the column change.
        CalcSummAndSummVAT()
        CE_VATSumma.DoValidate()
    End Sub

    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged

        ' A blank, national or invalid currency locks the rate at 1 over a base of 1 and switches
        ' the column headers back to national-currency captions.
        If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse DD_CurrCode.Code = Main.BOS.NCC() OrElse Not DD_CurrCode.DoValidate() Then
            DD_CurrExChngRate.IsReadOnly = True

            InitPriceCol.Header = Core.Resources.Price
            PriceCol.Header = Core.Resources.DiscountedPrice
            SummaCol.Header = Core.Resources.Summa

            DD_CurrExChngRate.Rate = 1.0
            DD_CurrExChngRate.Base = 1.0
        Else
            ' For a foreign currency, the rate is editable only while the document is unsaved or
            ' is a draft or deleted. Because DD_CurrCodeValueChanged skips read-only rates, a
            ' saved posted document keeps its stored rate.
            DD_CurrExChngRate.IsReadOnly = Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted

            InitPriceCol.Header = Core.Resources.FCPrice
            PriceCol.Header = [AS].Resources.Resources.FCDiscountPrice
            SummaCol.Header = Core.Resources.FCSumma

            DD_CurrCodeValueChanged()
        End If
        DD_CurrExChngRate.DoValidate()
        ' The buyer account lists are filtered by currency, so they are rebuilt on every currency
        ' change.
        BindPartnerSyntAccDataView()

        ' DocParams always receives a usable currency: it falls back to the national currency when
        ' the inner code is blank or fails validation.
        DocParams.ParamCURCode = If(String.IsNullOrWhiteSpace(DD_CurrCode.InnerCodeEdit.EditValue) OrElse Not DD_CurrCode.DoValidate(), Main.BOS.NCC(), DD_CurrCode.InnerCodeEdit.EditValue)
    End Sub

    Private Sub DC_Date_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If Not DC_Date.DoValidate() Then Exit Sub
        If DC_Date.EditValue.HasValue Then
            ' Exchange rates depend on the date, so a valid new date refetches the rate before
            ' DocParams is updated.
            DD_CurrCodeValueChanged()
            DocParams.ParamDate = DC_Date.EditValue.Value
        End If
    End Sub

    Private Sub DD_CurrCodeValueChanged()
        ' Fetches a rate only for a valid foreign currency on a valid date while the rate field is
        ' editable; in every other case the displayed rate is left as it is.
        If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse DD_CurrCode.Code = Main.BOS.NCC() OrElse Not DC_Date.DoValidate() OrElse Not DD_CurrCode.DoValidate() OrElse DD_CurrExChngRate.IsReadOnly Then Exit Sub

        Dim excngRate, base As Decimal
        Try
            ' The rate and base returned for the currency and date are copied into the rate editor
            ' together, so they always belong to the same quote.
            Main.BOS.CS().GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value, excngRate, base, Nothing)
            DD_CurrExChngRate.Rate = excngRate
            DD_CurrExChngRate.Base = base
        Catch ex As Exception
            ' Failures are reported only on user edits. While a document is being loaded into the
            ' controls, an error is swallowed and the current rate stays.
            If Not IsProcessingLoadDataToControls Then Settings.ErrorHandler(ex)
        End Try

    End Sub

    Private Sub DD_ShippingType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_ShippingType.EditValueChanged
        ' Shipping type "4" hides only the end address. Type "3" also hides the transport fields
        ' and the start date and time, and it clears them so hidden values are not saved.
        Dim externalMovement As Boolean = DD_ShippingType.Code = "4"
        Dim serviceDelivery As Boolean = DD_ShippingType.Code = "3"

        If serviceDelivery OrElse externalMovement Then
            DirectCast(CB_ShippingAddressEnd.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Collapsed
            CB_ShippingAddressEnd.Text = ""
        Else
            DirectCast(CB_ShippingAddressEnd.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Visible
        End If

        If serviceDelivery Then
            DirectCast(DD_TransportType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            DirectCast(DC_ShippingStartDate.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            DirectCast(TM_ShippingStartTime.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            DD_TransportType.Code = ""
            DC_ShippingStartDate.EditValue = Nothing
            TM_ShippingStartTime.Text = ""
        Else
            DirectCast(DD_TransportType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
            DirectCast(DC_ShippingStartDate.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
            DirectCast(TM_ShippingStartTime.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible

            ' Type "2" with no transport chosen defaults the transport type to "1". An existing
            ' choice is kept.
            If DD_ShippingType.Code = "2" AndAlso
               String.IsNullOrWhiteSpace(DD_TransportType.Code) Then DD_TransportType.Code = "1"
        End If

        ' This visibility is provisional, because DD_TransportType_EditValueChanged below sets the
        ' shipping costs type visibility again from both codes.
        If DD_ShippingType.Code.Inlist(New String() {"1", "3"}) Then
            DirectCast(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            DD_ShippingCostsType.Code = ""
        Else
            DirectCast(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
        End If

        DD_TransportType.DoValidate()

        ' Called directly so the dependent fields are recomputed even when the transport code
        ' itself did not change.
        DD_TransportType_EditValueChanged()
    End Sub

    Private Sub DD_ShippingCostsType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_ShippingCostsType.EditValueChanged
        DD_ShippingCostsType_EditValueChanged()
    End Sub

    Private Sub DD_ShippingCostsType_EditValueChanged()
        ' The costs sum depends on the shipping type and the transport type, not on the costs type
        ' value. It shows only when the type is not "3" and the transport is "1", "6" or "7". A
        ' hidden sum is reset to zero so it cannot affect totals.
        If DD_ShippingType.Code = "3" OrElse
           Not DD_TransportType.Code.Inlist(New String() {"1",
                                                          "6",
                                                          "7"}) Then
            DirectCast(CE_ShippingCostsSumm.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            CE_ShippingCostsSumm.Value = 0.0000

        Else
            DirectCast(CE_ShippingCostsSumm.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
        End If

        CE_ShippingCostsSumm.DoValidate()
    End Sub

    Private Sub CEC_DriverForeign_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CEC_DriverForeign.EditValueChanged
        ' The driver's name can be typed only for a foreign driver.
        TE_DriverPerson.IsReadOnly = Not CEC_DriverForeign.IsChecked.Value
    End Sub

    Private Sub DD_TransportType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_TransportType.EditValueChanged
        DD_TransportType_EditValueChanged()
    End Sub
    Private Sub DD_TransportType_EditValueChanged()
        ' Transport codes "1", "6" and "7" are the only ones that show the driver, car and trailer
        ' fields.
        Dim transportVisibility As Visibility = If(DD_TransportType.Code.Inlist(New String() {"1",
                                                                  "6",
                                                                  "7"}), Visibility.Visible, Visibility.Collapsed)

        DirectCast(TE_DriverPerson.Parent, LayoutItemWithRequired).Visibility = transportVisibility
        DirectCast(DDC_DriverID.Parent, LayoutItemWithRequired).Visibility = transportVisibility
        DirectCast(CEC_DriverForeign.Parent, LayoutItemWithRequired).Visibility = transportVisibility
        DirectCast(CB_CarNumber.Parent, LayoutItemWithRequired).Visibility = transportVisibility
        DirectCast(TE_ShippingTrailer.Parent, LayoutItemWithRequired).Visibility = transportVisibility

        ' Hidden driver and vehicle fields are emptied, so switching transport type discards their
        ' earlier entries.
        If transportVisibility = Visibility.Collapsed Then
            DDC_DriverID.Text = ""
            CEC_DriverForeign.IsChecked = False
            TE_DriverPerson.Text = ""
            CB_CarNumber.Text = ""
            TE_ShippingTrailer.Text = ""
        End If

        ' The costs type is hidden both when the transport fields are hidden and when the shipping
        ' type is "1". For example, type "3" clears the transport code to "", and "" is not in the
        ' list, so the costs type ends up hidden and emptied.
        If transportVisibility = Visibility.Collapsed OrElse DD_ShippingType.Code = "1" Then
            DirectCast(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            DD_ShippingCostsType.Code = ""
        Else
            DirectCast(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
        End If

        ' Only transport code "4" needs the free-text caption. When hidden, it is made optional
        ' and cleared so validation does not block on a field the user cannot see.
        If DD_TransportType.Code <> "4" Then
            DirectCast(TE_TransportOtherCaption.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            TE_TransportOtherCaption.IsRequired = False
            TE_TransportOtherCaption.Text = ""
        Else
            DirectCast(TE_TransportOtherCaption.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
            TE_TransportOtherCaption.IsRequired = True
        End If

        TE_TransportOtherCaption.DoValidate()

        DD_ShippingCostsType.DoValidate()

        ' Finishes the chain by updating the costs sum for the new transport type.
        DD_ShippingCostsType_EditValueChanged()
    End Sub

    Private Sub CB_CarNumber_ClickDropDown(sender As Object, e As ComboBoxEditExtEventArgs) Handles CB_CarNumber.ClickDropDown
        ' Car numbers are fetched only on the first drop-down and then kept as the items source. A
        ' failed fetch leaves the source as Nothing, so the next click tries again.
        If CB_CarNumber.ItemsSource Is Nothing Then
            Try
                Dim identityProvider As New RSIdentityProvider(Me)
                Dim dataProvider As DataProviderBase(Of String, BusinessObjectsServerBase) = Main.BOS.GetRSServiceCarNumbersDataProvider(AddressOf identityProvider.GetRSIdentity)

                Dim carNumbers As List(Of String) = dataProvider.Execute(Nothing)
                CB_CarNumber.ItemsSource = carNumbers
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        ' Fills in the next number from the program parameters and selects it, so typing replaces
        ' it.
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = Main.BOS.Params.MTInvoiceNumber
    End Sub
    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        ' Keeps DocParams in step with the header's analytic group selections.
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub
    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    Private Sub DD_Buyer_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Buyer.EditValueChanged
        ' A valid buyer loads its partner record into the header. Otherwise the buyer fields are
        ' cleared.
        If Not String.IsNullOrWhiteSpace(DD_Buyer.Code) AndAlso DD_Buyer.DoValidate() Then
            Dim partnerRow = New Partner(Main.BOS, DD_Buyer.Code, True)
            With partnerRow
                ' Name and tax code are overwritten only under the Armenia localization or while
                ' the field is editable, so read-only values survive elsewhere.
                If SettingsHelper.Localization = Core.Localizations.Armenia OrElse Not TE_BuyerName.IsReadOnly Then TE_BuyerName.Text = .Caption
                TE_BuyerLegalAddress.Text = .Address
                CB_BuyerBusinessAddress.Text = .BusinessAddress

                CB_BuyerBusinessAddress.ItemsSource = (From row In .PartnerBusinessAddresses Select row.Caption)
                ' The end address takes the buyer's business address only when that field is
                ' visible and editable. Its suggestions always share the buyer's business address
                ' list.
                If DirectCast(CB_ShippingAddressEnd.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible AndAlso Not CB_ShippingAddressEnd.IsReadOnly Then CB_ShippingAddressEnd.Text = .BusinessAddress
                CB_ShippingAddressEnd.ItemsSource = CB_BuyerBusinessAddress.ItemsSource

                CEC_BuyerForeign.IsChecked = .Foreign

                DD_BuyerSettlAcc.Code = .DefaultSettlementAccount
                ' The settlement account choices are limited to this partner's bank accounts.
                DD_BuyerSettlAcc.DataView = New PartnerAccountsInBankDataView(.PartID)

                If SettingsHelper.Localization = Core.Localizations.Armenia OrElse Not TE_BuyerTaxCode.IsReadOnly Then TE_BuyerTaxCode.Text = .TaxCode
                CB_BuyerMngPost.EditValue = .ManagerPost
                TE_BuyerMngName.Text = .ManagerFIO
                CB_BuyerChiefAccPost.EditValue = .ChiefaccPost
                TE_BuyerChiefAccName.Text = .ChiefaccFIO
                TE_Contract.Text = .Contract
                DC_ContractDate.EditValue = .ContractDate
                ' The partner's sale discount is copied only when discounts are in use.
                If mUseDiscount Then CE_DiscountPercent.EditValue = partnerRow.SaleDiscountPercent
            End With
        Else

            If SettingsHelper.Localization = Core.Localizations.Armenia OrElse Not TE_BuyerName.IsReadOnly Then TE_BuyerName.Text = ""
            TE_BuyerLegalAddress.Text = ""
            CB_BuyerBusinessAddress.Text = ""
            CB_BuyerBusinessAddress.ItemsSource = Nothing

            If DirectCast(CB_ShippingAddressEnd.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible AndAlso Not CB_ShippingAddressEnd.IsReadOnly Then CB_ShippingAddressEnd.Text = ""
            CB_ShippingAddressEnd.ItemsSource = Nothing

            DD_BuyerSettlAcc.Code = ""

            If SettingsHelper.Localization = Core.Localizations.Armenia OrElse Not TE_BuyerTaxCode.IsReadOnly Then TE_BuyerTaxCode.Text = ""
            CB_BuyerMngPost.EditValue = ""
            TE_BuyerMngName.Text = ""
            CB_BuyerChiefAccPost.EditValue = ""
            TE_BuyerChiefAccName.Text = ""

            ' The settlement account list is rebuilt with -1 in place of a partner ID.
            DD_BuyerSettlAcc.DataView = New PartnerAccountsInBankDataView(-1)

        End If
        BindPartnerSyntAccDataView()
    End Sub

    Private Sub BindPartnerSyntAccDataView()
        ' Both lists show leaf accounts in the current currency. With a buyer they are limited to
        ' partner-identified accounts; without one, all partner ident types are listed.
        If String.IsNullOrWhiteSpace(DD_Buyer.Code) Then
            DD_BuyerSyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, "", DD_CurrCode.Code, False, True)
        Else
            DD_BuyerSyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.PartnerIdent, "", DD_CurrCode.Code, False, True)
        End If

        DD_PrePaymentSyntAcc.DataView = DD_BuyerSyntAcc.DataView

        ' The prepayment account shares the buyer's view. Both are revalidated because a current
        ' selection may fall outside the new list.
        DD_BuyerSyntAcc.DoValidate()
        DD_PrePaymentSyntAcc.DoValidate()
    End Sub

    Private Sub MTInvoiceGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles MTInvoiceGrid.AddingRow
        ' Throwing aborts the row addition after moving focus to the date, because rows cannot be
        ' priced without a date.
        If Not DC_Date.DoValidate() Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        ' The new row takes its defaults from the header: current storage, discount percent,
        ' automatic party selection, and a VAT flag matching the visible VAT column.
        MTInvoicesList.Add(New  _
        MTInvoiceRetail.MTInvoiceSpecificationRow(Doc) With {
                    .ItemType = "1",
                    .Storage = DD_Storage.Code,
                    .Discount = CE_DiscountPercent.Value,
                    .PartyMethod = Core.Resources.AutoSelection,
                    .VAT = DD_VATType.Code.Inlist(New String() {"1", "2"}),
                    .RowID = maxRowId
        })
        ' Incrementing after each use keeps RowID values distinct within this window. For example,
        ' with maxRowId 7 the row gets RowID 7 and the counter becomes 8.
        maxRowId += 1

        ' The row is appended, so its index is the last one. With 3 earlier rows, rowNumber is 3.
        e.rowNumber = MTInvoicesList.Count - 1
    End Sub
End Class
