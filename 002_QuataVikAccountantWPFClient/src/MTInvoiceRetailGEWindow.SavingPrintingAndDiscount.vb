' Copies the window's editors into the sales document before it is stored, reacts once storing
' finishes, supplies print templates, and applies a percent discount to the goods rows.
' FillDocument moves each control value into Doc. It then either copies hand-edited entry rows
' into the document or flags the store request to regenerate entries. AfterStore advances the
' stored next-number parameter, detaches the discount and storage change handlers, writes history
' and refreshes the data view panel. The discount handler asks for confirmation when a discount
' already affects prices, then recalculates the rows with CalculateDiscount and the totals with
' CalcSummAndSummVAT.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.DocTemplateReports
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Ribbon

Partial Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceRetailGE)

    ''' <summary>
    ''' Fills Doc from the controls. The StoreRequest is touched only to ask for entry regeneration
    ''' when the entries were not edited by hand.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)

        With Doc

            .DocNum = BE_DocNum.Text
            .ECRCheckNum = TE_ECRCheckNum.Text

            ' An empty date editor clears DocDate rather than leaving the previous value.
            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue
            Else
                .DocDate = Nothing
            End If

            .BuyerCode = DD_Buyer.Code

            .Contract = TE_Contract.Text

            .ContractDate = DC_ContractDate.EditValue

            .Cash = DD_CashDesk.Code
            .BuyerSyntAcc = DD_BuyerSyntAcc.Code
            .VATSyntAcc = DD_VATSyntAcc.Code
            .BankAcquiringAccount = DD_BankAcquiringAccount.Code

            ' Analytic groups are copied only up to ParamAnalyticsCount: 0 copies neither, 1
            ' copies only group 1, and 2 copies both.
            If Doc.ParamAnalyticsCount <> 0 Then
                Doc.AnalyticGroup1 = DD_AnalyticGroup1.Code
                If Doc.ParamAnalyticsCount = 2 Then
                    Doc.AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If

            Doc.Comment = CB_Comment.Text

            .MaxRowId = maxRowId

            .SupplierBusinessAddress = DDC_SupplyerBusinessAddress.Text

            .SupplierSettlAcc = DD_SupplyerSettlAcc.Code
            .SupplierMngPost = CB_SupplyerMngPost.EditValue
            .SupplierMngName = TE_SupplyerMngName.Text
            .SupplierChiefAccPost = CB_SupplyerChiefAccPost.EditValue
            .SupplierChiefAccName = TE_SupplyerChiefAccName.Text

            .BuyerName = TE_BuyerName.Text
            .BuyerLegalAddress = TE_BuyerLegalAddress.Text
            .BuyerBusinessAddress = CB_BuyerBusinessAddress.Text
            .BuyerSettlAcc = DD_BuyerSettlAcc.Code
            .BuyerTaxCode = TE_BuyerTaxCode.Text
            .BuyerMngPost = CB_BuyerMngPost.EditValue
            .BuyerMngName = TE_BuyerMngName.Text
            .BuyerChiefAccPost = CB_BuyerChiefAccPost.EditValue
            .BuyerChiefAccName = TE_BuyerChiefAccName.Text
            ' The state registration number is copied only under the Armenian localization.
            ' Otherwise Doc keeps whatever value it already had.
            If SettingsHelper.Localization = Localizations.Armenia Then
                .BuyerStateRegNum = TE_BuyerStateRegNum.Text
            End If

            ' MTList is cleared before refilling from the grid's list, so rows deleted in the grid
            ' do not stay in the document.
            .MTList.Clear()
            For Each Row In MTInvoicesRetailList
                .MTList.Add(Row)
            Next

            .VATType = DD_VATType.Code
            .Storage = DD_Storage.Code

            .Discount = CE_DiscountPercent.Value
            .Summ = CE_TotalSumma.Value
            .SummVAT = CE_VATSumma.Value
            .SummPlCard = CE_SummaPlCard.Value

            .WayBillN = TE_WayBillN.Text
            .WayBillID = TE_WayBillID.Text
            .InvoiceN = TE_InvoiceN.Text
            .InvoiceID = TE_InvoiceID.Text
            .ShippingType = DD_ShippingType.Code

            .ShippingAddressStart = TE_ShippingAddressStart.Text
            .ShippingAddressEnd = CB_ShippingAddressEnd.Text

            .TransportType = DD_TransportType.Code

            .TransportOtherCaption = TE_TransportOtherCaption.Text
            .DriverForeign = CEC_DriverForeign.IsChecked
            .DriverID = DDC_DriverID.Text
            .DriverPerson = TE_DriverPerson.Text
            .CarNumber = CB_CarNumber.Text
            .ShippingTrailer = TE_ShippingTrailer.Text
            .ShippingCostsType = DD_ShippingCostsType.Code
            .ShippingCostsSumm = CE_ShippingCostsSumm.Value
            ' The start time is kept as text and also merged into ShippingStartDate when a time
            ' was typed.
            If DC_ShippingStartDate.EditValue IsNot Nothing Then
                .ShippingStartDate = DC_ShippingStartDate.EditValue
                .ShippingStartTime = TM_ShippingStartTime.Text
                ' "  :  " is the time mask with nothing entered. Example: date 5 March and time
                ' "09:45" give Left "09" as hour 9 and Right "45" as minute 45, with seconds 0.
                If Not String.IsNullOrWhiteSpace(.ShippingStartTime) AndAlso .ShippingStartTime <> "  :  " Then
                    .ShippingStartDate = New DateTime(.ShippingStartDate.Value.Year, .ShippingStartDate.Value.Month, .ShippingStartDate.Value.Day, Strings.Left(.ShippingStartTime, 2), Strings.Right(.ShippingStartTime, 2), 0)
                End If
            Else
                ' Without a start date the time text is cleared too, so a time never survives
                ' without its date.
                .ShippingStartDate = Nothing
                .ShippingStartTime = ""
            End If
            .SubmittPerson = TE_SubmittPerson.Text
            .ReceiverPerson = TE_ReceiverPerson.Text

            .BuyerForeign = CEC_BuyerForeign.IsChecked

            'Փաստաթղթի օպերացիաների հաշվառում
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                'Փաստաթղթի մուտքագրումը տեղի է ունեցել
                'ձեռքով կատարվող խմբագրման ժամանակ
                'կամ փաստաթղթի բացվելուց հետո առաջին մուտքագրման ժամանակ
                'Օպերացիաների տողերի նոր ցուցակի սահմանում
                .SetNewEntryList()
                For Each entry In GLE_Entries.EntriesRows
                    'Օպերացիաների տողերի ցուցակի գեներացումը GLE_Entries կառավարման տարրից
                    'փաստաթղթի EntriesList ցուցակի ձևավորում
                    .AddNewEntry(entry)
                Next
            Else
                'Օպերացիաները գեներացված են ոչ թե ձեռքով խմբագրումից հետո
                'Փաստաթղթի գրառման ժամանակ անհրաժեշտ է գեներացնել օպերացիաները նորից
                sr.RegenerateEntries = True
            End If

            'Փաստաթղթի լրացուցիչ հատկությունները
            If .HasExtension Then
                ' Extension properties are filled only for documents reporting HasExtension.
                FillExtension()
            End If

        End With

    End Sub

    ''' <summary>
    ''' Runs after a successful store, whether the document is new or existing.
    ''' </summary>
    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc

            'Համարները զրոյացման, ամսաթվով կախումից զատելու դեպքում թվառաջացնները լրացնելու համար
            If Main.BOS.Params.MTInvoiceRetailNumber.Trim = .DocNum.Trim() Then
                ' Both numbers are trimmed, so padding does not prevent the match. Saving under
                ' any other number leaves the parameter unchanged, and the next number is built
                ' with length gLenDocNum.
                Main.BOS.Params.MTInvoiceRetailNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If

            ' From here on, changes to the discount percent or the storage no longer run their
            ' handlers in this window unless they are attached again.
            RemoveHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged

            RemoveHandler DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged

            'Գրանցում պատմության մեջ
            WriteInHistory()

            ' Keeps the list view that opened this document in step with the stored record.
            UpdateDataViewPanel()

        End With

        ' The journal and jump buttons become usable only once the document has been stored.
        BarButtonMTOperJournal.IsEnabled = True
        BarButtonSalesJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Shows the entries control's message for its current row in the status bar.
    ''' </summary>
    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Regenerates entries without storing the document. The control is reloaded only when
    ''' regeneration reports success.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    'Ձեռքով կատարվող խմբագրման ժամանակ փաստաթղթի օպերացիաների տողերի լրացում
    'գրանցված օպերացիաների տողերի ցուցակից
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        ' Replaces the control's rows with the document's stored entries, discarding unsaved
        ' manual edits in the control.
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    Private Sub UpdateDataViewPanel()
        ' When no panel with dvpID is found, nothing is refreshed.
        Dim dvp As DataViewPanel = QuataVik.Core.UI.Settings.HostingEnvironment().FindDataViewPanel(dvpID)
        If dvp IsNot Nothing Then
            dvp.Update(Doc.ISN, True)
        End If
    End Sub

    ''' <summary>
    ''' Maps a document field name to the control that edits it. Any name not listed returns
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "Buyer"
                Return DD_Buyer
            Case "CashDesk"
                Return DD_CashDesk
            Case "BuyerSyntAcc"
                Return DD_BuyerSyntAcc
            Case "VATSyntAcc"
                Return DD_VATSyntAcc
            Case "BankAcquiringAccount"
                Return DD_BankAcquiringAccount
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "MTList"
                Return MTInvoiceRetailGrid
            Case "EntriesEngine"
                Return GLE_Entries
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub onPrintPreview(ByVal template As PrintTemplate, ByVal mode As PrintMode)
        ' PartnerID is set to -1 before previewing a document that is unsaved, a draft or deleted.
        If Not Doc.StoredInDb OrElse Doc.IsDraftOrDeleted Then
            Doc.PartnerID = -1
        End If
        PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Printing is allowed even for a document not yet stored.
    ''' </summary>
    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As System.Collections.Generic.List(Of PrintTemplate)
        ' Uses the same cache key and arguments as DefaultPrintTemplate.
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(20, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(20, "")
    End Function

    ''' <summary>
    ''' Acts only when the new value is present and numerically differs from the old one, and only
    ''' while there are rows. Values are compared as decimals, so 5 and 5.00 count as equal.
    ''' </summary>
    Private Sub CE_DiscountPercent_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        If e.NewValue IsNot Nothing AndAlso (e.OldValue Is Nothing OrElse CDec(e.NewValue.ToString()) <> CDec(e.OldValue.ToString)) AndAlso MTInvoicesRetailList.Count > 0 Then
            ' A missing old value converts to 0. Confirmation is asked when the old discount was
            ' non-zero or any row price already differs from its initial price; otherwise the
            ' discount is applied silently. The dialog defaults to No.
            If CDec(e.OldValue) <> 0 OrElse GetDiscountUse() Then
                If QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Core.Resources.ComfirmDiscountChange), QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                    CalculateDiscount(CE_DiscountPercent.EditValue)
                    CalcSummAndSummVAT()
                    MTInvoiceRetailGrid.Grid.RefreshData()
                Else
                    'չեղարկում
                    RemoveHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
                    ' The handler is detached while the old value is restored, so restoring does
                    ' not re-enter this handler and ask again.
                    CE_DiscountPercent.Value = CDec(e.OldValue)
                    CE_DiscountPercent.DoValidate()
                    AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
                End If
            Else
                CalculateDiscount(CE_DiscountPercent.EditValue)
                CalcSummAndSummVAT()
                MTInvoiceRetailGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Absolute differences are summed so that opposite deviations cannot cancel out. Example: rows
    ''' at (InitPrice 100, Price 90) and (50, 50) give 10, so the result is True.
    ''' </summary>
    Private Function GetDiscountUse() As Boolean
        'Բաղադրիչի գների և բաղադրյալի գնի տարբերության գումարային արժեքը (պետք է լինի 0)
        Dim DiffSumma As Decimal = 0

        For Each row In MTInvoicesRetailList
            DiffSumma += Math.Abs(row.InitPrice - row.Price)
        Next
        Return DiffSumma <> 0
    End Function

    ''' <summary>
    ''' Prices are always recomputed from InitPrice, so a new percent replaces the old one instead
    ''' of compounding. Example: InitPrice 200 at 15% gives Price 170 (rounded to 4 places), and
    ''' quantity 3 gives Summa 510 (rounded to 2 places).
    ''' </summary>
    Private Sub CalculateDiscount(ByVal DiscountPercent As Decimal)
        For Each row In MTInvoicesRetailList
            row.Discount = DiscountPercent
            row.Price = (row.InitPrice * (100 - DiscountPercent) / 100).RoundAs(4)
            row.Summa = (row.Price * row.Quantity).RoundAs(2)
        Next
    End Sub

End Class
