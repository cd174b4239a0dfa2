' Runs the window for a document recording materials returned by a customer. It adds materials to
' the return specification list and keeps a typed total sum in line with the computed invoice
' total by moving the difference into VAT. It also builds ribbon items for journals, for jumping
' to the document and for creating payment or cash-out documents based on it. AddMTToList either
' raises the quantity of a matching row or appends a new priced row, then refreshes the grid and
' focuses the Quantity cell. Ribbon buttons are clicked through Handles clauses, and access checks
' decide which links are placed.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports MUI = QuataVik.Core.UI

Partial Public Class MTReturnFromCustomerWindow
    Inherits POEntriesDocumentWindow(Of MTReturnFromCustomer)
    ''' <summary>
    ''' Editor for the total sum, watched by CE_TotalSumma_EditValueChanging so that typed totals
    ''' can be checked against the computed invoice total.
    ''' </summary>
    Private CE_TotalSumma As PopupCalcEditExt
    Private TE_DriverPerson As TextEditExt
    ''' <summary>
    ''' Gates CE_TotalSumma_EditValueChanging: while False, a changed total is neither checked nor
    ''' moved into VAT.
    ''' </summary>
    Private bValidateTotalSumm As Boolean

    Private Sub AddMTToList(MaterialDoc As Material)
        ' The price lookup below reads DC_Date.EditValue.Value, so an invalid date is caught
        ' first, focused and reported by exception before any row changes.
        If Not Me.DC_Date.DoValidate() Then
            SetFocus(Me.DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If
        'Բացասական արժեքների բացման եղանակը
        Dim neg As String
        ' The value passed as the negative-value mode to GetItemPriceByDate depends only on
        ' whether the document currency is Main.BOS.NCC.
        If Me.DD_CurrCode.Code = Main.BOS.NCC Then
            neg = "1"
        Else
            neg = "3"
        End If
        ' Linear search; a row matches only on the same MTID and the currently selected storage,
        ' so the same material from another storage gets its own row.
        For i As Integer = 0 To MTRetFromCustList.Count - 1
            Dim fromInvoiceRow As MTInvoiceRetail.MTInvoiceSpecificationRow = MTRetFromCustList(i)
            If MaterialDoc.MTID = fromInvoiceRow.MTID AndAlso DD_Storage.Code = fromInvoiceRow.Storage Then
                fromInvoiceRow.Quantity += 1
                ' Prices are looked up only when still zero, so a price already on the row,
                ' including one the user typed, is kept.
                If fromInvoiceRow.InitPrice = 0 Then
                    fromInvoiceRow.InitPrice = Main.BOS.CS().GetItemPriceByDate(Me.DC_Date.EditValue.Value, 1,
                        neg, Me.DD_CurrCode.Code, MaterialDoc.MTID)
                End If
                If fromInvoiceRow.Price = 0 Then
                    ' The row's own discount is used here, not the document discount editor; e.g.
                    ' InitPrice 1000 and Discount 15 give 1000 - 150 = 850.0000.
                    fromInvoiceRow.Price = (fromInvoiceRow.InitPrice -
                       (fromInvoiceRow.InitPrice * fromInvoiceRow.Discount) / 100).RoundAs(4)
                End If
                ' Recomputed on every increment; e.g. Price 850 and Quantity 3 give Summa 2550.00.
                fromInvoiceRow.Summa = (fromInvoiceRow.Price * fromInvoiceRow.Quantity).RoundAs(2)
                ' The list index is converted to a grid row handle because the grid's row order
                ' need not match the list order.
                Dim rowId As Integer = Me.MTRetFromCustGrid.Grid.GetRowHandleByListIndex(i)
                Me.MTRetFromCustGrid.Grid.RefreshRow(rowId)
                SelectCellInDocGrid(Me.MTRetFromCustTableView, MTRetFromCustGrid, rowId, "Quantity")
                ' Leaving here prevents a new row from also being appended for a material that
                ' already matched.
                Exit Sub
            End If
        Next
        ' New rows are created against the current Doc.
        Dim fromInvoiceItem As New MTInvoiceRetail.MTInvoiceSpecificationRow(Doc)
        fromInvoiceItem.ItemType = GoodsItemType.Material
        fromInvoiceItem.Storage = DD_Storage.Code
        fromInvoiceItem.CostSyntAcc = MaterialDoc.SyntAcc
        ' The expense account comes from global parameters, while the income account comes from
        ' this window's IncomeSyntAcc.
        fromInvoiceItem.ExpenseSyntAcc = Main.BOS.Params().MTSaleExpenseAcc
        fromInvoiceItem.IncomeSyntAcc = IncomeSyntAcc
        fromInvoiceItem.MTID = MaterialDoc.MTID
        fromInvoiceItem.MTCode = MaterialDoc.MTCode
        fromInvoiceItem.ItemID = MaterialDoc.MTID
        fromInvoiceItem.ItemCode = MaterialDoc.MTCode
        ' Falls back to Caption when FullCaption is null, empty or whitespace.
        fromInvoiceItem.ItemName = If(String.IsNullOrWhiteSpace(MaterialDoc.FullCaption), MaterialDoc.Caption, MaterialDoc.FullCaption)
        fromInvoiceItem.UnitBrief = MaterialDoc.UnitBrief
        fromInvoiceItem.UnitFraction = MaterialDoc.UnitFraction
        fromInvoiceItem.Quantity = 1
        fromInvoiceItem.InitPrice = Main.BOS.CS().GetItemPriceByDate(Me.DC_Date.EditValue.Value, 1,
            neg, Me.DD_CurrCode.Code, MaterialDoc.MTID)
        ' New rows take the document-level discount from CE_DiscountPercent; later increments keep
        ' whatever discount the row holds.
        fromInvoiceItem.Discount = CE_DiscountPercent.Value
        fromInvoiceItem.Price = (fromInvoiceItem.InitPrice -
                  (fromInvoiceItem.InitPrice * fromInvoiceItem.Discount) / 100).RoundAs(4)
        ' Quantity is 1 here, so Summa equals Price rounded to 2 places.
        fromInvoiceItem.Summa = (fromInvoiceItem.Price * fromInvoiceItem.Quantity).RoundAs(2)
        fromInvoiceItem.VAT = MaterialDoc.VAT
        fromInvoiceItem.MTVAT = MaterialDoc.VAT
        ' Each new row takes the current maxRowId, which is then increased, so rows added here get
        ' rising RowID values.
        fromInvoiceItem.RowID = maxRowId
        MTRetFromCustList.Add(fromInvoiceItem)
        maxRowId += 1
        Dim lastRowId As Integer = MTRetFromCustGrid.Grid.GetRowHandleByListIndex(MTRetFromCustList.Count - 1)
        Me.MTRetFromCustGrid.Grid.RefreshRow(lastRowId)
        SelectCellInDocGrid(Me.MTRetFromCustTableView, MTRetFromCustGrid, lastRowId, "Quantity")
        ' Called after the list grows so the grid's buttons reflect the new row count.
        MTRetFromCustGrid.ConfigureButtons()
    End Sub

    Protected Overrides Sub OnF2()
        ' F2 focuses the barcode field only when it is editable.
        If Not TE_BarCode.IsReadOnly Then
            SetFocus(TE_BarCode, True)
        End If
    End Sub

    Private Sub CE_TotalSumma_EditValueChanging(sender As Object, e As EditValueChangingEventArgs)
        Dim invoiceTotalSumm As Decimal = 0
        Dim invoiceVATSumm As Decimal = 0
        If bValidateTotalSumm Then
            Try
                ' Fills both totals by reference from the current specification rows.
                Me.CalcInvoiceTotalAndVATSumm(invoiceTotalSumm, invoiceVATSumm)
                ' The difference is scaled by Rate / Base and rejected if it exceeds 1; e.g. new
                ' 10100 against 10000 at rate 400 and base 1 gives 40000, so it is rejected. If
                ' the rate fails validation, no check is made.
                If Me.DD_CurrExChngRate.DoValidate() AndAlso (Math.Abs(CDec(e.NewValue) - invoiceTotalSumm) * Me.DD_CurrExChngRate.Rate / Me.DD_CurrExChngRate.Base > 1) Then
                    e.IsCancel = True
                    e.Handled = True
                    ' Restores the old value and throws; the catch below reports the error, so VAT
                    ' is left unchanged.
                    CE_TotalSumma.Value = e.OldValue
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.BigDifference, 1D))
                End If
                ' VAT absorbs the difference; e.g. invoice VAT 1666.67, invoice total 10000 and
                ' new total 10000.50 give VAT 1667.17.
                CE_VATSumma.Value = invoiceVATSumm + CDec(e.NewValue) - invoiceTotalSumm
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

    Private Sub DDC_DriverID_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DDC_DriverID.EditValueChanged
        ' The typed driver ID is looked up as a partner tax code; with no match, the foreign flag
        ' and driver name are left as they are.
        Dim partner As BusinessObjects.Directories.PartnersCacheRow = Main.BOS.CS().GetPartnerByTaxCode(DDC_DriverID.Text)
        If partner IsNot Nothing Then
            CEC_DriverForeign.IsChecked = partner.Foreign
            TE_DriverPerson.Text = partner.Caption
        End If
    End Sub

    Private Sub AddItemsToRibbon()
        'Ռեպորտների խումբը
        AddRibbonPageGroupReportes()
        'Օպերացիաների խումբը
        AddRibbonPageGroupActions()
        'Ամսագրերի ստորակետային ցուցակ
        BarSubItemJournals = New BarSubItem With {
            .Content = String.Empty, .Glyph = Settings.GetImage("report_16.png", False, ""), .LargeGlyph = Settings.GetImage("report_32.png", False, "")}
        'Վաճառքների ամսագիր
        BarButtonSalesJournal = New BarButtonItem
        ' Each journal button is always created, so its Handles clause has an object, but it is
        ' linked into the ribbon only when this access check passes.
        If Main.BOS.CSBase().AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.SalesJournal, True) Then
            With BarButtonSalesJournal
                .Content = Core.Resources.Sales
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            ' CreateLink is called twice, giving separate links for the reports group and for the
            ' journals submenu.
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonSalesJournal.CreateLink)
            Dim barLink As BarItemLink = BarButtonSalesJournal.CreateLink
            barLink.MergeType = CType(2, BarItemMergeType)
            BarSubItemJournals.ItemLinks.Add(barLink)
        End If
        'Նյութական ակտիվների տեղաշարժում
        BarButtonMTOperJournal = New BarButtonItem
        If Main.BOS.CSBase().AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.MTOperationsJournal, True) Then
            With BarButtonMTOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink)
            Dim barLink As BarItemLink = BarButtonMTOperJournal.CreateLink
            barLink.MergeType = CType(2, BarItemMergeType)
            BarSubItemJournals.ItemLinks.Add(barLink)
        End If
        'Հիմք դոկումենտների ստեղծման կոճակը
        If Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PaymentOrder, True) OrElse
            Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.CashOutputOrder, True) Then
            ' Bound to Ctrl+Shift+Y.
            BarButtonCreateBasedOnDoc = New BarButtonItem With {
                .Content = Core.Resources.CreateBasedOnDoc, .KeyGesture = New Windows.Input.KeyGesture(Windows.Input.Key.Y, ModifierKeys.Control Or ModifierKeys.Shift),
                .Glyph = Settings.GetImage("doc_based_on_16.png", False, ""), .LargeGlyph = Settings.GetImage("doc_based_on_32.png", False, "")}
            BarManager.Items.Add(BarButtonCreateBasedOnDoc)
            RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
        End If
        BarButtonJumpTo = New BarButtonItem
        If Main.BOS.CSBase().AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If
        ' The journals submenu is added to the toolbar even when neither journal link was added to
        ' it.
        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink)
    End Sub

    Private Sub BarButtonSalesJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonSalesJournal.ItemClick
        ShowDocReportByISN(BusinessObjects.NavigationBarCommands.SalesJournal, Doc, False)
    End Sub

    Private Sub BarButtonMTOperJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        ShowDocReportByISN(BusinessObjects.NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            'Եթե փաստաթուղթը գրանցված չէ տվյալների բազայի մեջ կամ նույնիսկ գրանցված Է բայց ունի փոփոխություն, ապա զգուշացում
            If (Not Doc.StoredInDb OrElse IsChanged) AndAlso
                (MUI.MessageBox.Show(Core.Resources.ForActionMustSaveDoc,
                                    CommonConst.ProgramName,
                                    MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes OrElse
                Not Me.SaveDocument(False)) Then Exit Sub
            ' The action continues only for a saved, unchanged document; otherwise the user is
            ' asked, with No as default, and either declining or a failed SaveDocument ends the
            ' handler.
            Dim cm As New ContextMenu With {
        .FontFamily = New Media.FontFamily(Settings.GetFontFamily(False)),
        .FontSize = Settings.GetFontSize(False)}
            'Ենթածրագրերի էլեմենտի պատրաստումը
            Dim dts_provider As DataProviderBase(Of BusinessObjects.DirectoriesInner.DocumentTypesRow, BusinessObjectsServer) = Main.BOS.Data().GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False)
            Dim dts As List(Of BusinessObjects.DirectoriesInner.DocumentTypesRow) = dts_provider.Execute(Nothing)
            For Each dt As BusinessObjects.DirectoriesInner.DocumentTypesRow In dts
                ' Only payment-order and cash-out document types become menu items, and each
                ' item's Tag carries its DocumentType for CreateNewDocuments.
                If dt.fType.Inlist(DocumentType.PayOrdDoc, DocumentType.CashOutDoc) Then
                    Dim mi As New MenuItem() With {.Header = dt.fComment, .Tag = dt.fType}
                    AddHandler mi.Click, AddressOf CreateNewDocuments
                    cm.Items.Add(mi)
                End If
            Next
            cm.ToolTip = Core.Resources.NewDocuments
            ' The context menu opens centred over this window, without offset.
            cm.PlacementTarget = Me
            cm.Placement = Primitives.PlacementMode.Center
            cm.VerticalOffset = 0
            cm.HorizontalOffset = 0
            cm.IsOpen = True
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub CreateNewDocuments(sender As Object, e As RoutedEventArgs)
        Try
            ' The clicked item's Tag decides the kind of document created; any other type does
            ' nothing.
            Select Case CType(CType(sender, MenuItem).Tag, DocumentType)
                Case DocumentType.PayOrdDoc
                    ' The new document is based on Doc, with zero amounts and empty text passed.
                    CreateNewPayOrdDocCommon(Doc, 0D, 0D, "")
                Case DocumentType.CashOutDoc
                    CreateNewCashOutDocCommon(Doc, "", 0D, 0D, "")
            End Select
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Uses the document date as both ends of the journal date range, so the journal opens on
        ' that single day.
        JumpToDocInJournal(Doc.ISN, DocumentType.MTReturnFromCustomerDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub
End Class
