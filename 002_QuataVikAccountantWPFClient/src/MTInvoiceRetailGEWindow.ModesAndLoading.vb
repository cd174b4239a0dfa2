' Handles the retail goods invoice window's modes (new, new after save, edit, view) and copies the
' document's stored values into the form controls. New, edit and view first call the base handler,
' then LoadDataToControls, which reads Doc and refills the shared line list MTInvoicesRetailList
' that the grid is bound to. New documents take per-user defaults only when no lines were loaded.
' Edit and new-after-save lock or unlock editors through SetReadOnlyOnEditOnNewAfterSave, while
' view locks every editor one by one. The discount and storage change handlers are attached only
' after the controls have received their values.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings

Partial Public Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceRetailGE)

    ''' <summary>
    ''' Calls the base handler first, then loads the fresh Doc into the controls, so anything set
    ''' after the load overrides the loaded value.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of EntriesEngine.EntriesRow)
        LoadDataToControls()
        ' Set after loading, so the hosting environment's current date replaces Doc.DocDate; the
        ' Handles-bound DC_Date_EditValueChanged also passes it to DocParams.ParamDate.
        DC_Date.EditValue = QuataVik.Core.UI.Settings.HostingEnvironment.CurrentDate
        ' Numbering runs after the date is set.
        SetNextDocumentNumber()
        ' Defaults apply only when the loaded document has no lines, so a new document that
        ' already has lines keeps its loaded storage, cash desk, buyer and accounts.
        If MTInvoicesRetailList.Count = 0 Then
            ' Per-user defaults are applied only when they are not blank, so a blank setting
            ' leaves the loaded code in place.
            Dim Storage As String = Main.BOS.Params.DefaultStorage(Main.BOS.UserId)
            If Not String.IsNullOrWhiteSpace(Storage) Then
                DD_Storage.Code = Storage
            End If
            Dim CashDesk As String = Main.BOS.Params.DefaultCash(Main.BOS.UserId)
            If Not String.IsNullOrWhiteSpace(CashDesk) Then
                DD_CashDesk.Code = CashDesk
            End If
            Dim Buyer As String = Main.BOS.Params.DefaultBuyer(Main.BOS.UserId)
            If Not String.IsNullOrWhiteSpace(Buyer) Then
                DD_Buyer.Code = Buyer
            End If
            ' Unlike the per-user defaults, the VAT and acquiring accounts are assigned without a
            ' blank check.
            DD_VATSyntAcc.Code = Main.BOS.Params.CrVATAccount
            DD_BankAcquiringAccount.Code = Main.BOS.Params.DefaultBankAcquiringAccount
            FillSupplyerRekvizits()
            Dim BuyerSyntAcc As String = Main.BOS.Params.RetailSaleDbAcc
            If Not String.IsNullOrWhiteSpace(BuyerSyntAcc) Then
                DD_BuyerSyntAcc.Code = BuyerSyntAcc
            End If
        End If
        ' Attached after all values above are set, so the loading and default assignments happen
        ' before these handlers are added.
        AddHandler Me.CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        AddHandler Me.DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged

        SetExtensionDefaultValues()
    End Sub

    ''' <summary>
    ''' A new Doc is created before the base call, so the base handler works on the empty document.
    ''' LoadDataToControls is not called, so header fields such as buyer, storage and cash desk keep
    ''' the values of the document just saved, and only the fields below are reset.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New MTInvoiceRetailGE(Main.BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        ' The grid's ItemsSource is this same list instance, so clearing it also empties the grid.
        MTInvoicesRetailList.Clear()
        Me.TE_ECRCheckNum.Text = ""
        Me.CE_SummaPlCard.Value = 0
        Me.CE_VATSumma.Value = 0
        Me.CE_TotalSumma.Value = 0
        ' False unlocks the date, storage, VAT type, cash desk, discount, every grid column and
        ' row add/delete/move, whatever the saved document's lock state was.
        SetReadOnlyOnEditOnNewAfterSave(False)
        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of EntriesEngine.EntriesRow)
        GLE_Entries.cmbPatterns.Code = ""
        AddHandler Me.CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        AddHandler Me.DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged

        SetExtensionDefaultValues()
        ' The journal and jump buttons are disabled for the new, unsaved document.
        BarButtonSalesJournal.IsEnabled = False
        BarButtonMTOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Loads the stored document, then locks it depending on its status, sets focus to the document
    ''' number and attaches the change handlers.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        ' A draft or deleted document gives False and stays fully editable. A posted one gives
        ' True, which locks the header editors and every grid column except the expense and income
        ' account columns.
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        AddHandler Me.CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        AddHandler Me.DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged

        WriteInHistory()
    End Sub

    ''' <summary>
    ''' Makes every editor read-only one at a time instead of going through
    ''' SetReadOnlyOnEditOnNewAfterSave, and also disables grid editing through AllowEdit, which the
    ''' edit path never changes.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DD_Buyer.IsReadOnly = True
        TE_Contract.IsReadOnly = True
        DC_ContractDate.IsReadOnly = True
        DD_CashDesk.IsReadOnly = True
        DD_BuyerSyntAcc.IsReadOnly = True
        DD_VATSyntAcc.IsReadOnly = True
        DD_BankAcquiringAccount.IsReadOnly = True
        ' ParamAnalyticsCount 0 locks neither analytic group; 1 locks only group 1; 2 locks both.
        ' This matches which groups LoadDataToControls fills.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If

        CB_Comment.IsReadOnly = True
        DDC_SupplyerBusinessAddress.IsReadOnly = True
        DD_SupplyerSettlAcc.IsReadOnly = True
        CB_SupplyerMngPost.IsReadOnly = True
        TE_SupplyerMngName.IsReadOnly = True
        CB_SupplyerChiefAccPost.IsReadOnly = True
        TE_SupplyerChiefAccName.IsReadOnly = True
        TE_BuyerName.IsReadOnly = True
        TE_BuyerLegalAddress.IsReadOnly = True
        CB_BuyerBusinessAddress.IsReadOnly = True
        DD_BuyerSettlAcc.IsReadOnly = True
        TE_BuyerTaxCode.IsReadOnly = True
        CB_BuyerMngPost.IsReadOnly = True
        TE_BuyerMngName.IsReadOnly = True
        CB_BuyerChiefAccPost.IsReadOnly = True
        TE_BuyerChiefAccName.IsReadOnly = True
        ' The state registration number field is handled only under Georgian localization, the
        ' same condition LoadDataToControls uses.
        If SettingsHelper.Localization = Localizations.Georgia Then
            TE_BuyerStateRegNum.IsReadOnly = True
        End If

        MTInvoiceRetailGrid.IsReadOnly = True
        MTInvoiceRetailGrid.AllowAdd = False
        MTInvoiceRetailGrid.AllowEdit = False
        MTInvoiceRetailGrid.AllowDelete = False
        MTInvoiceRetailGrid.AllowDublicate = False
        MTInvoiceRetailGrid.AllowMoveUp = False
        MTInvoiceRetailGrid.AllowMoveDown = False
        ' The PartyMethod column stays non-read-only even in view mode. Turning off text editing
        ' means its button can still be used while typed input is blocked.
        Dim pmInvCol As GridColumn = MTInvoiceRetailGrid.Grid.Columns("PartyMethod")
        pmInvCol.ReadOnly = False
        DirectCast(pmInvCol.EditSettings, ButtonEditSettings).IsTextEditable = False

        DD_VATType.IsReadOnly = True
        DD_Storage.IsReadOnly = True
        CE_DiscountPercent.IsReadOnly = True
        CE_SummaPlCard.IsReadOnly = True
        TE_BarCode.IsReadOnly = True
        CE_TotalSumma.IsReadOnly = True
        CE_VATSumma.IsReadOnly = True
        GLE_Entries.IsReadOnly = True

        TE_ShippingAddressStart.IsReadOnly = True
        CB_ShippingAddressEnd.IsReadOnly = True
        DD_TransportType.IsReadOnly = True
        TE_TransportOtherCaption.IsReadOnly = True
        CEC_DriverForeign.IsReadOnly = True
        DDC_DriverID.IsReadOnly = True
        CB_CarNumber.IsReadOnly = True
        TE_ShippingTrailer.IsReadOnly = True
        CE_ShippingCostsSumm.IsReadOnly = True

        DC_ShippingStartDate.IsReadOnly = True
        TM_ShippingStartTime.IsReadOnly = True
        TE_SubmittPerson.IsReadOnly = True
        TE_ReceiverPerson.IsReadOnly = True

        SetExtensionUIReadOnly(True)
    End Sub

    ''' <summary>
    ''' Copies Doc into every control. The supplier name, legal address and tax code come from
    ''' company-wide parameters, not from the document. It also decides whether discounts are shown
    ''' and rebuilds the line list and the accounting entries.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            BE_DocNum.Text = .DocNum
            DC_Date.EditValue = .DocDate
            TE_ECRCheckNum.Text = .ECRCheckNum
            DD_Buyer.Code = .BuyerCode
            TE_Contract.Text = .Contract
            DC_ContractDate.EditValue = .ContractDate
            DD_CashDesk.Code = .Cash
            DD_BuyerSyntAcc.Code = .BuyerSyntAcc
            DD_VATSyntAcc.Code = .VATSyntAcc
            DD_BankAcquiringAccount.Code = .BankAcquiringAccount
            If Doc.ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If

            ' Supplier identity comes from global settings, so an old document shows the current
            ' company name, address and tax code.
            TE_SupplyerName.EditValue = Main.BOS.CoreParams.CompanyName
            TE_SupplyerLegalAddress.EditValue = Main.BOS.Params.CompanyAddress
            DDC_SupplyerBusinessAddress.Text = Doc.SupplierBusinessAddress
            TE_SupplyerTaxCode.EditValue = Main.BOS.Params.TaxCode

            DD_SupplyerSettlAcc.Code = .SupplierSettlAcc
            CB_SupplyerMngPost.EditValue = .SupplierMngPost
            TE_SupplyerMngName.Text = .SupplierMngName
            CB_SupplyerChiefAccPost.EditValue = .SupplierChiefAccPost
            TE_SupplyerChiefAccName.Text = .SupplierChiefAccName
            TE_BuyerName.Text = .BuyerName
            TE_BuyerLegalAddress.Text = .BuyerLegalAddress
            CB_BuyerBusinessAddress.Text = .BuyerBusinessAddress
            DD_BuyerSettlAcc.Code = .BuyerSettlAcc
            TE_BuyerTaxCode.Text = .BuyerTaxCode
            CB_BuyerMngPost.EditValue = .BuyerMngPost
            TE_BuyerMngName.Text = .BuyerMngName
            CB_BuyerChiefAccPost.EditValue = .BuyerChiefAccPost
            TE_BuyerChiefAccName.Text = .BuyerChiefAccName
            If SettingsHelper.Localization = Localizations.Georgia Then
                TE_BuyerStateRegNum.Text = .BuyerStateRegNum
            End If
            CB_Comment.Text = .Comment

            'Ë„¿»¤ Õ“… ÒÌß÷»Ë ÒÆÀ¿·
            maxRowId = .MaxRowId
            ' The shared list is cleared and refilled rather than replaced, so code holding a
            ' reference to MTInvoicesRetailList sees the loaded lines; it is then bound to the
            ' grid.
            MTInvoicesRetailList.Clear()
            For Each item In .MTList
                MTInvoicesRetailList.Add(item)
            Next
            MTInvoiceRetailGrid.ItemsSource = MTInvoicesRetailList
            DD_VATType.Code = .VATType
            DD_Storage.Code = .Storage
            CE_DiscountPercent.Value = .Discount

            ' Discounts are enabled by either the global parameter or GetDiscountUse. The result
            ' is kept in mUseDiscount for use elsewhere in the class.
            If Main.BOS.Params.DiscountUse OrElse GetDiscountUse() Then
                mUseDiscount = True
                DirectCast(CE_DiscountPercent.Parent, UI.LayoutItemWithRequired).Visibility = System.Windows.Visibility.Visible
            Else
                mUseDiscount = False
                DirectCast(CE_DiscountPercent.Parent, UI.LayoutItemWithRequired).Visibility = System.Windows.Visibility.Collapsed
            End If
            ' When discounts are off, the Discount and Price columns are hidden and also removed
            ' from the column chooser, so the user cannot bring them back.
            MTInvoiceRetailGrid.Grid.Columns("Discount").Visible = mUseDiscount
            MTInvoiceRetailGrid.Grid.Columns("Price").Visible = mUseDiscount
            DiscountCol.ShowInColumnChooser = mUseDiscount
            PriceCol.ShowInColumnChooser = mUseDiscount

            ' Totals are shown as stored in the document and are not recomputed from the lines
            ' here.
            CE_TotalSumma.Value = .Summ
            CE_VATSumma.Value = .SummVAT
            CE_SummaPlCard.Value = .SummPlCard

            TE_WayBillN.Text = Doc.WayBillN
            TE_WayBillID.Text = Doc.WayBillID
            TE_InvoiceN.Text = Doc.InvoiceN
            TE_InvoiceID.Text = Doc.InvoiceID

            DD_ShippingType.Code = Doc.ShippingType
            TE_ShippingAddressStart.Text = Doc.ShippingAddressStart
            CB_ShippingAddressEnd.Text = Doc.ShippingAddressEnd
            DD_TransportType.Code = Doc.TransportType
            TE_TransportOtherCaption.Text = Doc.TransportOtherCaption
            CEC_DriverForeign.IsChecked = Doc.DriverForeign
            DDC_DriverID.Text = Doc.DriverID
            TE_DriverPerson.Text = Doc.DriverPerson
            CB_CarNumber.Text = Doc.CarNumber
            TE_ShippingTrailer.Text = Doc.ShippingTrailer
            DD_ShippingCostsType.Code = Doc.ShippingCostsType
            CE_ShippingCostsSumm.Value = Doc.ShippingCostsSumm
            DC_ShippingStartDate.EditValue = Doc.ShippingStartDate
            TM_ShippingStartTime.EditValue = Doc.ShippingStartTime
            TE_SubmittPerson.Text = Doc.SubmittPerson
            TE_ReceiverPerson.Text = Doc.ReceiverPerson
            TE_BuyerTaxCode.Text = .BuyerTaxCode
            TE_BuyerName.Text = .BuyerName
            CB_BuyerBusinessAddress.Text = .BuyerBusinessAddress
            CEC_BuyerForeign.IsChecked = Doc.BuyerForeign

            ' Each stored entry row is passed through Clone with the current Doc, and the
            ' resulting list becomes the entries control's rows.
            Dim oEntriesRows As New List(Of EntriesEngine.EntriesRow)
            For Each oRow As EntriesEngine.EntriesRow In Doc.GetStoredEntriesList
                oEntriesRows.Add(oRow.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = oEntriesRows

            ' Extension controls are loaded only for documents that have an extension.
            If Doc.HasExtension Then
                LoadDataToExtensionControls()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Recomputes the VAT and total amounts shown from the current grid lines. Only VAT type code
    ''' "1" (after trimming) produces VAT. For example, lines of 118 with VAT and 50 without give a
    ''' total of 168, and the VAT is CalcVATAmountByType(118, "2", 2) alone. Any other VAT type
    ''' gives a VAT of 0 and the same total.
    ''' </summary>
    Private Sub CalcSummAndSummVAT()
        Dim SummVAT As Decimal = 0
        Dim Summ As Decimal = 0

        If DD_VATType.Code.Trim = "1" Then
            For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoicesRetailList
                ' Zero-amount lines and lines without the VAT flag add nothing to VAT, but every
                ' line still adds its Summa to the total.
                If row.Summa <> 0 AndAlso row.VAT Then 'ÓÂÚÊÒÒÏ„ ÒÈÈÓß„«
                    SummVAT = SummVAT + Main.BOS.CS.CalcVATAmountByType(row.Summa, "2", 2) 'ÎÉáÏ«Î· ÎÒÌ„ÁÀ ≈À
                End If
                Summ = Summ + row.Summa ' ¤‘«À‡ÚÛÓÓª„« ‘ ÎÒÌ„ÁÀ ≈À
            Next
            CE_VATSumma.EditValue = SummVAT 'ÍÉÁÚÌ„«Î· ÎÒÌ„ÁÀ ≈À
            CE_TotalSumma.EditValue = Summ 'ÓÈÔÓ‡ÂÉ≈ÀÈ ÒÈÈÓ ÔËÈà Í‘È«
        Else
            ' Without VAT type "1", the VAT field is forced to 0 regardless of the lines' VAT
            ' flags.
            CE_VATSumma.EditValue = 0
            For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoicesRetailList

                Summ = Summ + row.Summa ' ¤‘«À‡ÚÛÓÓª„« ‘ ÎÒÌ„ÁÀ ≈À
            Next

            CE_TotalSumma.EditValue = Summ 'ÓÈÔÓ‡ÂÉ≈ÀÈ ÒÈÈÓ ÔËÈà Í‘È«
        End If
    End Sub
    ' ¡× ÌÎÒ˜hË · ÚÎÒ˜hË ‡ÌÎÔÈ·Î¤À «ÆÊÈË‡√À¢ Á‘«Î ƒË„ÌÓ¿√È«Íº·« ÊÂ± ÔË„à»ƒÀÏÌ·»˜ ÈÏÂ‚
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        ' True locks header editors, all grid columns except ExpAccCol and the column named
        ' IncomeSyntAccName, and row add/delete/duplicate/move; False unlocks them all. AllowEdit
        ' is left unchanged.
        DC_Date.IsReadOnly = OnEdit
        DD_Storage.IsReadOnly = OnEdit
        TE_BarCode.IsReadOnly = OnEdit
        DD_VATType.IsReadOnly = OnEdit
        DD_CashDesk.IsReadOnly = OnEdit
        CE_DiscountPercent.IsReadOnly = OnEdit

        For Each col As GridColumn In MTInvoiceRetailGrid.Grid.Columns
            If OnEdit Then
                ' The exemption applies only when locking; when unlocking, every column, account
                ' columns included, simply becomes editable.
                If col Is ExpAccCol OrElse col.Name = IncomeSyntAccName Then
                    col.ReadOnly = False
                    Continue For
                End If
            End If
            col.ReadOnly = OnEdit

        Next
        MTInvoiceRetailGrid.AllowAdd = Not OnEdit
        MTInvoiceRetailGrid.AllowDelete = Not OnEdit
        MTInvoiceRetailGrid.AllowDublicate = Not OnEdit
        MTInvoiceRetailGrid.AllowMoveUp = Not OnEdit
        MTInvoiceRetailGrid.AllowMoveDown = Not OnEdit
        ' Applied after the loop so PartyMethod ends up not read-only in both states, with typing
        ' blocked so only its button works.
        Dim pmInvCol As GridColumn = MTInvoiceRetailGrid.Grid.Columns("PartyMethod")
        pmInvCol.ReadOnly = False
        DirectCast(pmInvCol.EditSettings, ButtonEditSettings).IsTextEditable = False

        ' Once a waybill number or invoice ID exists, the shipping type and start date and time
        ' are locked regardless of the argument. For example, WayBillN blank and InvoiceID "X"
        ' still locks them.
        Dim waybillwasinvoiced As Boolean = Not String.IsNullOrWhiteSpace(Doc.WayBillN) OrElse Not String.IsNullOrWhiteSpace(Doc.InvoiceID)
        DD_ShippingType.IsReadOnly = waybillwasinvoiced
        DC_ShippingStartDate.IsReadOnly = waybillwasinvoiced
        TM_ShippingStartTime.IsReadOnly = waybillwasinvoiced
    End Sub


    ''' <summary>
    ''' Passes the date into DocParams.ParamDate only when the editor validates and holds a value;
    ''' an invalid or cleared date leaves the previous ParamDate in place.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As System.Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate Then
            If DC_Date.EditValue IsNot Nothing Then
                DocParams.ParamDate = DC_Date.EditValue
            End If
        End If
    End Sub

End Class
