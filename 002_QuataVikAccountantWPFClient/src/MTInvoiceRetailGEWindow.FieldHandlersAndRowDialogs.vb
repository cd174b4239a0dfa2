' Handles the field and grid events of the retail invoice window, keeping header controls, the
' specification rows and the visible layout in step with each other. Choosing a storage, supplier
' address or buyer looks the record up and copies its details into the header, and choosing a
' storage can also rewrite the storage of the specification rows. The shipping type, transport
' type and shipping-cost handlers call each other in a fixed order, so the transport-type logic
' always has the last word on which shipping fields are shown. Grid handlers validate the document
' date first, then add rows directly or through the party selection dialog, advancing maxRowId by
' however many rows were added.
Imports System.Linq
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core.UI.GE.GE
Imports QuataVik.Core.GE
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail

Partial Public Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceRetailGE)

#Region "Controls event handlers"
    'Склад
    Private Sub DD_Storage_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        ' Nothing happens for a blank storage code, so clearing the field leaves the header and
        ' the rows untouched.
        If Not String.IsNullOrWhiteSpace(DD_Storage.Code) Then
            ' Header details are only filled in from the storage on a document not yet saved, so
            ' opening a saved document does not overwrite its stored addresses.
            If Not Doc.StoredInDb Then 'Новый документ
                Dim storage As StoragesRow = Main.BOS.Cache.Storages().GetStorageByCode(DD_Storage.Code, True)
                If storage IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(storage.Address) Then
                        DDC_SupplyerBusinessAddress.Text = storage.Address
                        TE_ShippingAddressStart.Text = DDC_SupplyerBusinessAddress.Text
                        ' When the address is present the responsible person is copied even if it
                        ' is blank; the next line copies it on its own when there is no address.
                        TE_SubmittPerson.Text = storage.Response
                    End If
                    If Not String.IsNullOrWhiteSpace(storage.Response) Then TE_SubmittPerson.Text = storage.Response
                End If
            End If
            ' Rows are rewritten unless the user declines the question below.
            Dim changeStorageValues As Boolean = True
            ' Asks only when at least one item row (type "1") already holds a different, non-blank
            ' storage. Example: rows with "A" and "" and a new code "B" trigger the question
            ' because of "A"; rows with only "" or "B" do not.
            If (From row In MTInvoicesRetailList Where row.ItemType = "1" And row.Storage.Trim <> "" And row.Storage.Trim <> DD_Storage.Code.Trim).Select(Function(row) row.Storage).Count > 0 Then
                ' No is the default button, so just pressing Enter keeps the existing row
                ' storages.
                If UI.MessageBox.Show(BusinessObjects.Resources.Resources.ChangeStorageValues, BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then changeStorageValues = False
            End If
            ' Every item row is set, including rows with a blank storage; other item types keep
            ' their own storage.
            If changeStorageValues Then 'смена значений склада в строках спецификации
                For Each row In MTInvoicesRetailList
                    If row.ItemType = "1" Then
                        row.Storage = DD_Storage.Code
                    End If
                Next
                ' Refresh so the grid shows the storage values that were changed directly on the
                ' row objects.
                MTInvoiceRetailGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The key value is treated as a storage code. Unlike the storage handler, this fills the
    ''' fields on saved documents too and copies the address and responsible person even when they
    ''' are blank.
    ''' </summary>
    Private Sub DDC_SupplyerBusinessAddress_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_SupplyerBusinessAddress.EditKeyValueChanged
        If KeyValue IsNot Nothing Then
            Dim storage As StoragesRow = Main.BOS.Cache.Storages().GetStorageByCode(CType(KeyValue, String), True)
            If storage IsNot Nothing Then
                DDC_SupplyerBusinessAddress.Text = storage.Address
                TE_ShippingAddressStart.Text = DDC_SupplyerBusinessAddress.Text
                TE_SubmittPerson.Text = storage.Response
            End If
        End If
    End Sub

    'кнопка "вставить следующий номер документа"
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        ' Selects the inserted number so the user can type over it straight away.
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Вставка следующего номера документа
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        ' Takes the number from the application parameters; any uniqueness check is left to that
        ' parameter.
        BE_DocNum.EditValue = Main.BOS.Params.MTInvoiceRetailNumber
    End Sub

    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        ' Saves the selected code into DocParams each time the field changes.
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    Private Sub DD_Buyer_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Buyer.EditValueChanged
        ' The fields are filled only when a code is present and passes validation; a non-blank
        ' code that fails validation goes to the clearing branch as well.
        If Not String.IsNullOrWhiteSpace(DD_Buyer.Code) AndAlso DD_Buyer.DoValidate Then
            ' The partner is loaded by its code; the object is only read to copy its properties
            ' into the header.
            Dim buyer As New Partner(Main.BOS, DD_Buyer.Code, True)
            ' Read-only name and tax code fields keep their current text rather than being
            ' overwritten.
            If Not TE_BuyerName.IsReadOnly Then TE_BuyerName.Text = buyer.Caption
            'Юридический адрес
            TE_BuyerLegalAddress.Text = buyer.Address
            'адрес для заполнения заголовка
            CB_BuyerBusinessAddress.Text = buyer.BusinessAddress
            'адрес для заполнения заголовка
            CB_BuyerBusinessAddress.ItemsSource = (From row In buyer.PartnerBusinessAddresses Select row.Caption)
            'Предпочтительный адрес доставки(разгрузки)
            If CType(CB_ShippingAddressEnd.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible AndAlso Not CB_ShippingAddressEnd.IsReadOnly Then
                ' The delivery address is prefilled only while its layout item is shown and
                ' editable, which DD_ShippingType_EditValueChanged controls.
                CB_ShippingAddressEnd.Text = buyer.BusinessAddress
            End If
            ' Both address combos use the same list of business address captions.
            CB_ShippingAddressEnd.ItemsSource = CB_BuyerBusinessAddress.ItemsSource
            'Нерезидент
            CEC_BuyerForeign.IsChecked = buyer.Foreign
            'Предпочитительный расчетный счет
            DD_BuyerSettlAcc.Code = buyer.DefaultSettlementAccount
            'Расчетные счета покупателя
            DD_BuyerSettlAcc.dataView = New PartnerAccountsInBankDataView(buyer.PartID)
            ' Like the name, the tax code is copied only when the field is editable.
            If Not TE_BuyerTaxCode.IsReadOnly Then TE_BuyerTaxCode.Text = buyer.TaxCode
            CB_BuyerMngPost.EditValue = buyer.ManagerPost
            TE_BuyerMngName.Text = buyer.ManagerFIO
            CB_BuyerChiefAccPost.EditValue = buyer.ChiefaccPost
            TE_BuyerChiefAccName.Text = buyer.ChiefaccFIO
            'договор
            TE_Contract.Text = buyer.Contract
            ' The contract and its date come from the partner card, as does the sale discount on
            ' the next line.
            DC_ContractDate.EditValue = buyer.ContractDate
            'процент скидки
            CE_DiscountPercent.EditValue = buyer.SaleDiscountPercent
            ' Drops the reference to the partner.
            buyer = Nothing
        Else
            ' The foreign flag, contract, contract date, discount percent and chief accountant
            ' name are left unchanged in this branch.
            If Not TE_BuyerName.IsReadOnly Then TE_BuyerName.Text = ""
            'Юридический адрес
            TE_BuyerLegalAddress.Text = ""
            'адрес для заполнения заголовка
            CB_BuyerBusinessAddress.Text = ""
            ' No buyer means no address list for either combo.
            CB_BuyerBusinessAddress.ItemsSource = Nothing
            ' The same visibility and editability check as in the fill branch decides whether the
            ' delivery address is cleared.
            If CType(CB_ShippingAddressEnd.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible AndAlso Not CB_ShippingAddressEnd.IsReadOnly Then
                CB_ShippingAddressEnd.Text = ""
            End If
            CB_ShippingAddressEnd.ItemsSource = Nothing
            'Предпочитительный расчетный счет
            DD_BuyerSettlAcc.Code = ""
            If Not TE_BuyerTaxCode.IsReadOnly Then TE_BuyerTaxCode.Text = ""
            CB_BuyerMngPost.EditValue = ""
            TE_BuyerMngName.Text = ""
            CB_BuyerChiefAccPost.EditValue = ""
            ' -1 is passed in place of a partner id when there is no buyer.
            DD_BuyerSettlAcc.dataView = New PartnerAccountsInBankDataView(-1)
        End If
        ' Runs in both branches so the account list always follows the current buyer code.
        BindPartnerSyntAccDataView()
    End Sub

    ''' <summary>
    ''' Switches the buyer account list between two filters on leaf accounts: all partner ident
    ''' types when there is no buyer, and PartnerIdent only when one is chosen.
    ''' </summary>
    Private Sub BindPartnerSyntAccDataView()
        If String.IsNullOrWhiteSpace(DD_Buyer.Code) Then
            DD_BuyerSyntAcc.dataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, "", Main.BOS.NCC, False, True)
        Else
            DD_BuyerSyntAcc.dataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.PartnerIdent, "", Main.BOS.NCC, False, True)
        End If
        ' Revalidates the current account against the new list.
        DD_BuyerSyntAcc.DoValidate()
    End Sub

    Private Sub DD_ShippingType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_ShippingType.EditValueChanged
        ' Code "4" hides the delivery address but, unlike "3", keeps the transport fields.
        Dim visByerAdd As Boolean = (DD_ShippingType.Code = "4")
        'самовывоз
        Dim withoutBuyerAdd As Boolean = (DD_ShippingType.Code = "3")

        ' Codes "3" and "4" hide the delivery address and clear its text.
        Dim withoutBuyerAddrAndExpeditor As Boolean = (withoutBuyerAdd OrElse visByerAdd)
        If withoutBuyerAddrAndExpeditor Then
            CType(CB_ShippingAddressEnd.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
            CB_ShippingAddressEnd.Text = ""
        Else
            CType(CB_ShippingAddressEnd.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
        End If
        ' Code "3" (self-pickup) hides the transport type, start date and start time and clears
        ' their values.
        If withoutBuyerAdd Then 'самовывоз'
            CType(DD_TransportType.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
            CType(DC_ShippingStartDate.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
            CType(TM_ShippingStartTime.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
            DD_TransportType.Code = ""
            DC_ShippingStartDate.EditValue = Nothing
            TM_ShippingStartTime.Text = ""
        Else
            CType(DD_TransportType.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
            CType(DC_ShippingStartDate.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
            CType(TM_ShippingStartTime.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
            ' For code "2" an empty transport type defaults to "1"; a value already chosen is
            ' kept.
            If DD_ShippingType.Code = "2" AndAlso String.IsNullOrWhiteSpace(DD_TransportType.Code) Then DD_TransportType.Code = "1"
        End If
        ' Codes "1" and "3" hide the cost type here, but DD_TransportType_EditValueChanged, called
        ' below, sets its visibility again from the transport type.
        If DD_ShippingType.Code.Inlist("1", "3") Then
            CType(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
            DD_ShippingCostsType.Code = ""
        Else
            CType(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
        End If
        DD_TransportType.DoValidate()
        ' Called directly so the driver, cost type and cost sum fields follow the new shipping
        ' type even when the transport code itself did not change.
        DD_TransportType_EditValueChanged()
    End Sub

    Private Sub DD_ShippingCostsType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_ShippingCostsType.EditValueChanged
        DD_ShippingCostsType_EditValueChanged()
    End Sub

    ''' <summary>
    ''' The cost sum is shown only when the shipping type is not "3" and the transport type is "1",
    ''' "6" or "7"; the cost type code itself is not consulted. Example: shipping "2" with transport
    ''' "6" shows it, shipping "2" with transport "2" hides it and sets it to 0.
    ''' </summary>
    Private Sub DD_ShippingCostsType_EditValueChanged()
        Dim withoutAutoSum As Boolean = (DD_ShippingType.Code = "3")

        If withoutAutoSum OrElse (Not DD_TransportType.Code.Inlist("1", "6", "7")) Then
            CType(CE_ShippingCostsSumm.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
            ' Hidden sums are reset to 0 so no cost amount stays on the document.
            CE_ShippingCostsSumm.Value = 0
        Else
            CType(CE_ShippingCostsSumm.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
        End If

        ' Revalidated so any required-field state matches the new visibility.
        CE_ShippingCostsSumm.DoValidate()
    End Sub

    Private Sub CEC_DriverForeign_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CEC_DriverForeign.EditValueChanged
        ' The driver name can be typed only when the foreign driver box is checked.
        TE_DriverPerson.IsReadOnly = Not CEC_DriverForeign.IsChecked.Value
    End Sub

    Private Sub DD_TransportType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_TransportType.EditValueChanged
        DD_TransportType_EditValueChanged()
    End Sub

    Private Sub DD_TransportType_EditValueChanged()
        ' Transport codes "1", "6" and "7" show the driver and vehicle fields; any other code,
        ' including blank, hides them.
        Dim VisOnOff As Visibility = If(DD_TransportType.Code.Inlist("1", "6", "7"), Visibility.Visible, Visibility.Collapsed)
        CType(TE_DriverPerson.Parent, LayoutItemWithRequired).Visibility = VisOnOff
        CType(DDC_DriverID.Parent, LayoutItemWithRequired).Visibility = VisOnOff
        CType(CEC_DriverForeign.Parent, LayoutItemWithRequired).Visibility = VisOnOff
        CType(CB_CarNumber.Parent, LayoutItemWithRequired).Visibility = VisOnOff
        CType(TE_ShippingTrailer.Parent, LayoutItemWithRequired).Visibility = VisOnOff
        ' Hidden driver and vehicle fields are cleared so no stale values stay on the document.
        If VisOnOff = Visibility.Collapsed Then
            DDC_DriverID.Text = ""
            CEC_DriverForeign.IsChecked = False
            TE_DriverPerson.Text = ""
            CB_CarNumber.Text = ""
            TE_ShippingTrailer.Text = ""
        End If
        'стоимость доставки для постановки на проводки по документу
        If VisOnOff = Visibility.Collapsed OrElse DD_ShippingType.Code = "1" Then
            CType(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
            DD_ShippingCostsType.Code = ""
        Else
            CType(DD_ShippingCostsType.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
        End If

        ' Code "4" needs a free-text transport caption, which is then required; for any other code
        ' it is hidden, not required and cleared.
        If DD_TransportType.Code = "4" Then
            CType(TE_TransportOtherCaption.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
            TE_TransportOtherCaption.IsRequired = True
        Else
            CType(TE_TransportOtherCaption.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
            TE_TransportOtherCaption.IsRequired = False
            TE_TransportOtherCaption.Text = ""
        End If
        TE_TransportOtherCaption.DoValidate()
        DD_ShippingCostsType.DoValidate()
        ' Ends the chain by recomputing the cost sum visibility, so changing the transport type
        ' also updates that field.
        DD_ShippingCostsType_EditValueChanged()
    End Sub

    Private Sub CB_CarNumber_ClickDropDown(sender As Object, e As ComboBoxEditExtEventArgs) Handles CB_CarNumber.ClickDropDown
        ' The list is loaded on the first drop-down only. If loading fails the source stays
        ' Nothing, so the next drop-down tries again.
        If CB_CarNumber.ItemsSource Is Nothing Then

            Try
                Dim RSIdentProvider = New RSIdentityProvider(Me)
                ' The provider gets a callback to the identity provider built for this window, to
                ' use when it executes.
                Dim RSCarNumberList As List(Of String) = Main.BOS.GetRSServiceCarNumbersDataProvider(New RSIdentityCallback(AddressOf RSIdentProvider.GetRSIdentity)).Execute
                CB_CarNumber.ItemsSource = RSCarNumberList
            Catch ex As Exception
                ' Errors go to the shared handler instead of breaking the drop-down.
                Settings.ErrorHandler(ex)
            End Try

        End If
    End Sub

#End Region

#Region "Grid event handlers"

    Private Sub MTInvoiceGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles MTInvoiceRetailGrid.AddingRow
        ' A valid document date is required before any row is added; otherwise the date gets focus
        ' and the exception stops the add.
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If
        ' Item rows start with type "1" and take their storage, discount and VAT flag from the
        ' header. The party method, expense account and income account come from resources and
        ' application parameters.
        Dim row As New MTInvoiceRetail.MTInvoiceSpecificationRow(Doc)
        row.ItemType = "1"
        row.Storage = DD_Storage.Code
        row.Discount = CE_DiscountPercent.Value
        row.PartyMethod = Core.Resources.AutoSelection
        row.ExpenseSyntAcc = Main.BOS.Params.MTSaleExpenseAcc
        row.IncomeSyntAcc = Main.BOS.Params.MTRetailSaleIncomeAcc
        row.VAT = DD_VATType.Code = "1"
        ' Row ids come from the window counter and are advanced after each add, so each new row
        ' gets the next number.
        row.RowID = maxRowId
        MTInvoicesRetailList.Add(row)
        maxRowId += 1
        ' Gives the grid the index of the new last row so the cursor moves to it.
        e.rowNumber = MTInvoicesRetailList.Count - 1 'Устанавливаем курсор на только что добавленную строку
    End Sub

    Private Sub MTInvoiceRetailGrid_AddingRowWithDialog(sender As Object, e As DocumentGridAddingRowEventArgs) Handles MTInvoiceRetailGrid.AddingRowWithDialog
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If
        Dim lVAT = False
        If DD_VATType.Code = "1" Then lVAT = True
        Dim DiscountPercent As Decimal = CE_DiscountPercent.Value
        ' The dialog gets the list, the grid and the current maxRowId, and reports how many rows
        ' it added; no source row is passed when adding.
        Dim MTQWSelectPartyForm As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue.Value, DD_Storage.Code, DiscountPercent, lVAT, mUseDiscount, maxRowId, MTInvoicesRetailList, MTInvoiceRetailGrid, Nothing)
        MTQWSelectPartyForm.ShowDialog()
        Dim addedRows As Integer = MTQWSelectPartyForm.AddedRows
        ' The Integer count is tested as a Boolean, so any non-zero count counts as rows added.
        If addedRows Then
            ' Moves the counter past the rows the dialog added so later rows do not reuse their
            ' ids.
            maxRowId += addedRows
            MTInvoiceRetailGrid.Grid.RefreshData()
            ' Totals are recalculated only when something was added.
            CalcSummAndSummVAT()
        End If
    End Sub

    Private Sub MTInvoiceRetailGrid_DublicatingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles MTInvoiceRetailGrid.DublicatingRowWithDialog
        ' Nothing happens when the handle does not resolve to a specification row.
        Dim sourceRow = CType(MTInvoiceRetailGrid.Grid.GetRow(e.rowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)

        If sourceRow IsNot Nothing Then
            If Not DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If
            Dim lVAT = False
            If DD_VATType.Code = "1" Then lVAT = True
            Dim DiscountPercent As Decimal = CE_DiscountPercent.Value
            ' Same as adding with the dialog, except the chosen row is passed as the source to
            ' copy from.
            Dim MTQWSelectPartyForm As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue.Value, DD_Storage.Code, DiscountPercent, lVAT, mUseDiscount, maxRowId, MTInvoicesRetailList, MTInvoiceRetailGrid, sourceRow)
            MTQWSelectPartyForm.ShowDialog()
            Dim addedRows As Integer = MTQWSelectPartyForm.AddedRows
            If addedRows Then
                maxRowId += addedRows
                MTInvoiceRetailGrid.Grid.RefreshData()
                CalcSummAndSummVAT()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Result passes the dialog outcome back to the grid by reference.
    ''' </summary>
    Private Sub MTInvoiceRetailGrid_EditingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs, allowEdit As Boolean, ByRef Result As Boolean) Handles MTInvoiceRetailGrid.EditingRowWithDialog
        Dim sourceRow As MTInvoiceRetail.MTInvoiceSpecificationRow = CType(MTInvoiceRetailGrid.Grid.GetRow(e.rowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)
        If sourceRow IsNot Nothing Then
            If Not DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If
            Dim lVAT = False
            If DD_VATType.Code = "1" Then lVAT = True
            Dim DiscountPercent As Decimal = CE_DiscountPercent.Value
            Dim MTQSelectPartyForm As MTQWSelectPartyWindow
            ' allowEdit selects EditMode; otherwise the dialog is opened in DeleteMode with the
            ' same arguments.
            If allowEdit = True Then
                MTQSelectPartyForm = New MTQWSelectPartyWindow(DialogWindowMode.EditMode, Me, DC_Date.EditValue.Value, DD_Storage.Code, DiscountPercent, lVAT, mUseDiscount, maxRowId, MTInvoicesRetailList, MTInvoiceRetailGrid, sourceRow)
            Else
                MTQSelectPartyForm = New MTQWSelectPartyWindow(DialogWindowMode.DeleteMode, Me, DC_Date.EditValue.Value, DD_Storage.Code, DiscountPercent, lVAT, mUseDiscount, maxRowId, MTInvoicesRetailList, MTInvoiceRetailGrid, sourceRow)
            End If
            ' ShowDialog returns a nullable Boolean and its Value is taken directly.
            Result = MTQSelectPartyForm.ShowDialog().Value
            ' The grid is refreshed and totals recalculated only after a confirmed edit; in
            ' DeleteMode the result is handed back through Result with no refresh here.
            If allowEdit Then
                If Result = True Then
                    MTInvoiceRetailGrid.Grid.RefreshData()
                    CalcSummAndSummVAT()
                End If
            End If
        End If
    End Sub

#End Region

End Class
