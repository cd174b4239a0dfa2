' Handles the barcode entry box, the specification grid, the total-sum editor and the ribbon for a
' goods and services invoice window. Pressing Enter in the barcode box resolves the text to a
' material or a service, by barcode first and then by code. The matching row in MTInvoicesList is
' then incremented, or a new priced row is appended, and the invoice sums and VAT are
' recalculated. Row duplication and new rows both take their RowID from maxRowId and then advance
' it. The ribbon part builds journal, create-based-on and jump-to buttons, each shown only when
' the user's permissions allow it.
Imports System.ComponentModel
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Docking
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Xpf.Bars
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects

Partial Public Class MTInvoiceGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceGE)
#Region "Contolir"
#End Region


    ''' <summary>
    ''' Acts only on a plain Enter, with no modifier keys, in an editable box holding non-blank
    ''' text. Every failure is raised as an ASException and routed to Settings.ErrorHandler, so the
    ''' key press never escapes this handler with an exception.
    ''' </summary>
    Private Sub TE_BarCode_KeyDown(sender As Object, e As KeyEventArgs) Handles TE_BarCode.KeyDown
        Try
            If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.None AndAlso Not TE_BarCode.IsReadOnly AndAlso Not String.IsNullOrWhiteSpace(TE_BarCode.Text) Then
                Dim MaterialDoc As Material = Nothing
                Dim ServiceDoc As Service = Nothing
                ' AndAlso short-circuits, so the service barcode lookup runs only when the
                ' material lookup returns -1. The text is treated as an item code only when both
                ' barcode lookups return -1.
                If BOS.CS.GetMaterialIDFromBarCode(TE_BarCode.Text, MaterialDoc) = -1 AndAlso BOS.CS.GetServiceIDFromBarCode(TE_BarCode.Text, ServiceDoc) = -1 Then
                    MaterialDoc = New Material(BOS, TE_BarCode.Text, False, False)
                    ' An MTID of 0 means no material has this code, so the service is tried next.
                    ' When both IDs are 0, focus returns to the box before the error is raised, so
                    ' the user can correct the text.
                    If MaterialDoc.MTID = 0 Then
                        ServiceDoc = New Service(BOS, TE_BarCode.Text, False, False)
                        If ServiceDoc.ServID = 0 Then
                            SetFocus(TE_BarCode, True)
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.BarCodeOrCodeNotExistMTOrService, TE_BarCode.Text.Trim))
                        End If
                    End If
                End If
                ' A material built from an unknown code still exists but has MTID 0. The <= 0 test
                ' skips it along with Nothing, so at most one of the two branches below adds a
                ' row.
                If MaterialDoc Is Nothing OrElse MaterialDoc.MTID <= 0 Then
                Else
                    ' Material rows are tied to a warehouse, so a filled, valid storage is
                    ' required before a material can be added. Services skip this check.
                    If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
                        SetFocus(DD_Storage, True)
                        Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Storage))
                    End If
                    If Not DD_Storage.DoValidate Then
                        SetFocus(DD_Storage, True)
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.StorageNotExist, DD_Storage.Code))
                    End If
                    ' Switches to the tab at PriceListTabControlIndex before a row is added, so
                    ' that the grid whose row is refreshed and selected is the visible one.
                    If Tabs.SelectedIndex <> PriceListTabControlIndex Then Tabs.SelectedContainer = DirectCast(Tabs.Items(PriceListTabControlIndex), DXTabItem)
                    AddMTToList(MaterialDoc)
                    ' The box is cleared only after a successful add, so a failed scan leaves the
                    ' text in place for correction.
                    TE_BarCode.Text = ""
                    CalcSummAndSummVAT()
                    CE_VATSumma.DoValidate()
                End If
                If ServiceDoc Is Nothing OrElse ServiceDoc.ServID <= 0 Then
                Else
                    If Tabs.SelectedIndex <> PriceListTabControlIndex Then Tabs.SelectedContainer = DirectCast(Tabs.Items(PriceListTabControlIndex), DXTabItem)
                    AddServiceToList(ServiceDoc)
                    TE_BarCode.Text = ""
                    CalcSummAndSummVAT()
                    CE_VATSumma.DoValidate()
                End If
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one unit of a service, either by incrementing an existing row with the same ServID or
    ''' by appending a new row. Requires a valid document date because the price is looked up by
    ''' that date.
    ''' </summary>
    Private Sub AddServiceToList(ServiceDoc As Service)
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If
        Dim PriceListKod As String
        ' The price list code is "1" when the document currency equals BOS.NCC and "3" for any
        ' other currency. The same rule is used for materials.
        If DD_CurrCode.Code = BOS.NCC Then
            PriceListKod = "1"
        Else
            PriceListKod = "3"
        End If
        For i As Integer = 0 To MTInvoicesList.Count - 1
            Dim MTInvoiceRow As MTInvoiceSpecificationRow = MTInvoicesList(i)
            If ServiceDoc.ServID = MTInvoiceRow.ServID Then
                MTInvoiceRow.Quantity += 1
                ' InitPrice and Price are fetched or derived only when still zero, so a price the
                ' user already edited on the row is kept when the same item is scanned again.
                If MTInvoiceRow.InitPrice = 0 Then
                    MTInvoiceRow.InitPrice = BOS.CS.GetItemPriceByDate(DC_Date.EditValue, 2, PriceListKod, DD_CurrCode.Code, ServiceDoc.ServID)
                End If
                If MTInvoiceRow.Price = 0 Then
                    ' For example, InitPrice 200 with Discount 15 gives 200 - 200*15/100 = 170,
                    ' rounded to 4 decimals.
                    MTInvoiceRow.Price = (MTInvoiceRow.InitPrice - MTInvoiceRow.InitPrice * MTInvoiceRow.Discount / 100).RoundAs(4)
                End If
                ' The line sum is recomputed from the possibly kept price. For example, Price 170
                ' at new Quantity 3 gives Summa 510.00, rounded to 2 decimals.
                MTInvoiceRow.Summa = (MTInvoiceRow.Price * MTInvoiceRow.Quantity).RoundAs(2)
                Dim RowHandle As Integer = MTInvoiceGrid.Grid.GetRowHandleByListIndex(i)
                MTInvoiceGrid.Grid.RefreshRow(RowHandle)
                SelectCellInDocGrid(MTInvoiceTableView, MTInvoiceGrid, RowHandle, "Quantity")
                ' Stops at the first matching row, so a service never gets a second row from a
                ' scan.
                Exit Sub
            End If
        Next i
        Dim MTInvoiceRowNew As New MTInvoiceSpecificationRow(Doc)
        ' ItemType "2" marks service rows here. The same value is passed as the item kind to
        ' GetItemPriceByDate.
        MTInvoiceRowNew.ItemType = CStr(2)
        ' The service's own account wins; BOS.Params.MTSaleIncomeAcc is the fallback when it is
        ' blank.
        If String.IsNullOrWhiteSpace(ServiceDoc.SyntAcc) Then
            MTInvoiceRowNew.IncomeSyntAcc = BOS.Params.MTSaleIncomeAcc
        Else
            MTInvoiceRowNew.IncomeSyntAcc = ServiceDoc.SyntAcc
        End If
        MTInvoiceRowNew.ServID = ServiceDoc.ServID
        MTInvoiceRowNew.ServCode = ServiceDoc.ServCode
        MTInvoiceRowNew.ItemID = ServiceDoc.ServID
        MTInvoiceRowNew.ItemCode = ServiceDoc.ServCode
        MTInvoiceRowNew.ItemName = ServiceDoc.Caption
        MTInvoiceRowNew.UnitBrief = ServiceDoc.UnitBrief
        MTInvoiceRowNew.UnitFraction = ServiceDoc.UnitFraction
        MTInvoiceRowNew.Quantity = 1
        MTInvoiceRowNew.InitPrice = BOS.CS.GetItemPriceByDate(DC_Date.EditValue, 2, PriceListKod, DD_CurrCode.Code, ServiceDoc.ServID)
        ' A new row takes the document-level discount percent from CE_DiscountPercent.
        MTInvoiceRowNew.Discount = CE_DiscountPercent.Value
        MTInvoiceRowNew.Price = (MTInvoiceRowNew.InitPrice - MTInvoiceRowNew.InitPrice * MTInvoiceRowNew.Discount / 100).RoundAs(4)
        ' Quantity is 1 here, so the sum equals the price without another rounding step.
        MTInvoiceRowNew.Summa = MTInvoiceRowNew.Price
        MTInvoiceRowNew.VAT = ServiceDoc.VAT
        ' maxRowId is used, then incremented, so each row added in this window gets a distinct
        ' RowID.
        MTInvoiceRowNew.RowID = maxRowId
        MTInvoicesList.Add(MTInvoiceRowNew)
        maxRowId += 1
        ' The new row is the last list element, so its grid handle is looked up from index Count -
        ' 1.
        Dim CurrentRowHandle As Integer = MTInvoiceGrid.Grid.GetRowHandleByListIndex(MTInvoicesList.Count - 1)
        MTInvoiceGrid.Grid.RefreshRow(CurrentRowHandle)
        SelectCellInDocGrid(MTInvoiceTableView, MTInvoiceGrid, CurrentRowHandle, "Quantity")
        ' Refreshes the grid's buttons, since the row count has just changed.
        MTInvoiceGrid.ConfigureButtons()
    End Sub

    ''' <summary>
    ''' Material counterpart of AddServiceToList. It adds ItemType "1" rows that also carry a
    ''' storage, a party method and an expense account.
    ''' </summary>
    Private Sub AddMTToList(MaterialDoc As Material)
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If
        Dim PriceListKod As String
        If DD_CurrCode.Code = BOS.NCC Then
            PriceListKod = "1"
        Else
            PriceListKod = "3"
        End If
        For i As Integer = 0 To MTInvoicesList.Count - 1
            Dim MTInvoiceRow As MTInvoiceSpecificationRow = MTInvoicesList(i)
            ' A scan merges into an existing row only if the material, the storage and the
            ' automatic party selection all match. For example, the same material scanned for
            ' another warehouse, or on a row with a manually chosen party method, gets a new row.
            If MaterialDoc.MTID = MTInvoiceRow.MTID AndAlso DD_Storage.Code = MTInvoiceRow.Storage AndAlso MTInvoiceRow.PartyMethod = Core.Resources.AutoSelection Then
                MTInvoiceRow.Quantity += 1
                If MTInvoiceRow.InitPrice = 0 Then
                    MTInvoiceRow.InitPrice = BOS.CS.GetItemPriceByDate(DC_Date.EditValue, 1, PriceListKod, DD_CurrCode.Code, MaterialDoc.MTID)
                End If
                If MTInvoiceRow.Price = 0 Then
                    MTInvoiceRow.Price = (MTInvoiceRow.InitPrice - MTInvoiceRow.InitPrice * MTInvoiceRow.Discount / 100).RoundAs(4)
                End If
                MTInvoiceRow.Summa = (MTInvoiceRow.Price * MTInvoiceRow.Quantity).RoundAs(2)
                Dim RowHandle As Integer = MTInvoiceGrid.Grid.GetRowHandleByListIndex(i)
                MTInvoiceGrid.Grid.RefreshRow(RowHandle)
                SelectCellInDocGrid(MTInvoiceTableView, MTInvoiceGrid, RowHandle, "Quantity")
                Exit Sub
            End If
        Next i
        Dim MTInvoiceRowNew As New MTInvoiceSpecificationRow(Doc)
        MTInvoiceRowNew.ItemType = CStr(1)
        MTInvoiceRowNew.Storage = DD_Storage.Code
        ' New scanned material rows always start with automatic party selection, which is what
        ' lets later scans find and merge into them.
        MTInvoiceRowNew.PartyMethod = Core.Resources.AutoSelection
        ' Both the expense and income accounts prefer the material's own sale accounts and fall
        ' back to the BOS.Params defaults when those are blank.
        If String.IsNullOrWhiteSpace(MaterialDoc.MTSaleExpenseAcc) Then
            MTInvoiceRowNew.ExpenseSyntAcc = BOS.Params.MTSaleExpenseAcc
        Else
            MTInvoiceRowNew.ExpenseSyntAcc = MaterialDoc.MTSaleExpenseAcc
        End If
        If String.IsNullOrWhiteSpace(MaterialDoc.MTSaleIncomeAcc) Then
            MTInvoiceRowNew.IncomeSyntAcc = BOS.Params.MTSaleIncomeAcc
        Else
            MTInvoiceRowNew.IncomeSyntAcc = MaterialDoc.MTSaleIncomeAcc
        End If
        MTInvoiceRowNew.MTID = MaterialDoc.MTID
        MTInvoiceRowNew.MTCode = MaterialDoc.MTCode
        MTInvoiceRowNew.ItemID = MaterialDoc.MTID
        MTInvoiceRowNew.ItemCode = MaterialDoc.MTCode
        MTInvoiceRowNew.ItemName = MaterialDoc.Caption
        MTInvoiceRowNew.UnitBrief = MaterialDoc.UnitBrief
        MTInvoiceRowNew.UnitFraction = MaterialDoc.UnitFraction
        MTInvoiceRowNew.Quantity = 1
        MTInvoiceRowNew.InitPrice = BOS.CS.GetItemPriceByDate(DC_Date.EditValue, 1, PriceListKod, DD_CurrCode.Code, MaterialDoc.MTID)
        MTInvoiceRowNew.Discount = CE_DiscountPercent.Value
        MTInvoiceRowNew.Price = (MTInvoiceRowNew.InitPrice - MTInvoiceRowNew.InitPrice * MTInvoiceRowNew.Discount / 100).RoundAs(4)
        MTInvoiceRowNew.Summa = MTInvoiceRowNew.Price
        MTInvoiceRowNew.VAT = MaterialDoc.VAT
        MTInvoiceRowNew.RowID = maxRowId
        MTInvoicesList.Add(MTInvoiceRowNew)
        maxRowId += 1
        Dim CurrentRowHandle As Integer = MTInvoiceGrid.Grid.GetRowHandleByListIndex(MTInvoicesList.Count - 1)
        MTInvoiceGrid.Grid.RefreshRow(CurrentRowHandle)
        SelectCellInDocGrid(MTInvoiceTableView, MTInvoiceGrid, CurrentRowHandle, "Quantity")
        MTInvoiceGrid.ConfigureButtons()
    End Sub

    ''' <summary>
    ''' Builds the duplicate itself and reports its list index back through e.newRowNumber, so the
    ''' grid can locate the copy.
    ''' </summary>
    Private Sub MTInvoiceGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles MTInvoiceGrid.DublicatingRow
        Dim rowquantity As MTInvoiceSpecificationRow = CType(MTInvoiceGrid.Grid.GetRow(e.rowHandle), MTInvoiceSpecificationRow)
        If rowquantity Is Nothing Then Exit Sub
        Dim newrowquantity As New MTInvoiceSpecificationRow(Doc)

        rowquantity.Clone(newrowquantity)
        ' A copy never inherits a manually chosen party: material rows ("1") are reset to
        ' automatic selection, and every other row gets an empty party method.
        newrowquantity.PartyMethod = If(newrowquantity.ItemType = CStr(1), Core.Resources.AutoSelection, "")
        newrowquantity.RowID = maxRowId
        MTInvoicesList.Add(newrowquantity)
        maxRowId += 1
        ' The copy is appended at the end of the list, so its index is Count - 1.
        e.newRowNumber = MTInvoicesList.Count - 1
        CalcSummAndSummVAT()
    End Sub

    ''' <summary>
    ''' F2 moves focus to the barcode box, unless the box is read-only.
    ''' </summary>
    Protected Overrides Sub OnF2()
        If Not TE_BarCode.IsReadOnly Then SetFocus(TE_BarCode, True)
    End Sub

    ''' <summary>
    ''' Checked only while bValidateTotalSumm is set. It lets the user adjust the total by at most 1
    ''' unit of the exchange-rate target, and puts the difference into VAT.
    ''' </summary>
    Private Sub CE_TotalSumma_EditValueChanging(sender As Object, e As EditValueChangingEventArgs)
        Dim TotalSumm As Decimal = Nothing
        Dim VATsumm As Decimal = Nothing
        If bValidateTotalSumm Then
            Try
                CalcInvoiceTotalAndVATSumm(TotalSumm, VATsumm)
                If DD_CurrExChngRate.DoValidate Then
                    ' The gap between the typed total and the computed total is scaled by
                    ' Rate/Base. For example, typed 105, computed 100, Rate 2 and Base 1 give
                    ' 5*2/1 = 10 > 1, so the edit is cancelled and the old value restored. The
                    ' check is skipped when the rate fails validation.
                    If ((Math.Abs(CDec(e.NewValue) - TotalSumm) * DD_CurrExChngRate.Rate) / DD_CurrExChngRate.Base > 1) Then
                        e.IsCancel = True
                        e.Handled = True
                        CE_TotalSumma.Value = CDec(e.OldValue)
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.BigDifference, 1D))
                    End If
                End If
                ' An accepted edit shifts the difference into VAT. For example, computed VAT 18,
                ' computed total 100 and a typed total of 100.5 give VAT 18.5.
                CE_VATSumma.Value = VATsumm + CDec(e.NewValue) - TotalSumm
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

#Region "Ribbon"
    ''' <summary>
    ''' The reports and actions groups must be created by the base class first, because the buttons
    ''' below are linked into them.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        MyBase.AddRibbonPageGroupReportes()
        MyBase.AddRibbonPageGroupActions()

        ' The journals drop-down is always created and put on the toolbar, but it holds only the
        ' journal links the user is allowed to see.
        BarSubItemJournals = New BarSubItem()
        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With
        ' Each permitted journal button gets two separate links: one in the reports page group and
        ' one inside the journals drop-down.
        BarButtonSalesJournal = New BarButtonItem()
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.SalesJournal, True) Then
            With BarButtonSalesJournal
                .Content = Core.Resources.Sales
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonSalesJournal.CreateLink)

            Dim barLink1 As BarItemLink = BarButtonSalesJournal.CreateLink
            barLink1.MergeType = CType(2, BarItemMergeType)
            BarSubItemJournals.ItemLinks.Add(barLink1)
        End If
        BarButtonMTOperJournal = New BarButtonItem()
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.MTOperationsJournal, True) Then
            With BarButtonMTOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink)

            Dim barLink1 As BarItemLink = BarButtonMTOperJournal.CreateLink
            barLink1.MergeType = CType(2, BarItemMergeType)
            BarSubItemJournals.ItemLinks.Add(barLink1)
        End If
        ' Creating documents based on this one requires either the invoice permission or the
        ' all-documents journal permission. The button exists only when one of these is granted,
        ' with Ctrl+Shift+Y as its shortcut.
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.Invoice, True) OrElse BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
            BarButtonCreateBasedOnDoc = New BarButtonItem()
            With BarButtonCreateBasedOnDoc
                .Content = Core.Resources.CreateBasedOnDoc
                .KeyGesture = New KeyGesture(Key.Y, ModifierKeys.Control Or ModifierKeys.Shift)
                .Glyph = Settings.GetImage("doc_based_on_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png", False, "")
            End With
            BarManager.Items.Add(BarButtonCreateBasedOnDoc)
            RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
        End If

        ' The jump-to button is always instantiated, but it is linked into the ribbon only with
        ' the all-documents journal permission.
        BarButtonJumpTo = New BarButtonItem()
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If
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
            ' A new document must be saved in the database, with no pending changes, before
            ' another document can be based on it. The prompt defaults to No, and nothing happens
            ' if the user declines or the save fails.
            If Not Doc.StoredInDb OrElse IsChanged Then
                Dim Result = Core.UI.MessageBox.Show(Core.Resources.ForActionMustSaveDoc, BusinessObjects.Common.CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                If Result <> MessageBoxResult.Yes Then Exit Sub
                If Not SaveDocument(False) Then Exit Sub
            End If
            Dim cMenu As New ContextMenu
            cMenu.FontFamily = New FontFamily(Settings.GetFontFamily(False))
            cMenu.FontSize = Settings.GetFontSize(False)
            ' Lists all document types, but offers only cash-in and customer-return documents.
            ' Each menu item carries its type code in Tag, which CreateNewDocuments reads back.
            Dim insert_types = BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute(Nothing)
            For Each item As BusinessObjects.DirectoriesInner.DocumentTypesRow In insert_types
                If CShort(item.fType).Inlist(DocumentType.CashInDoc, DocumentType.MTReturnFromCustomerDoc) Then
                    Dim newItem As MenuItem = New MenuItem()
                    newItem.Header = item.fComment
                    newItem.Tag = item.fType
                    AddHandler newItem.Click, AddressOf CreateNewDocuments
                    cMenu.Items.Add(newItem)
                End If
            Next
            cMenu.ToolTip = Core.Resources.NewDocuments
            ' The menu opens centred over this window rather than at the mouse pointer.
            cMenu.PlacementTarget = Me
            cMenu.Placement = Primitives.PlacementMode.Center
            cMenu.VerticalOffset = 0
            cMenu.HorizontalOffset = 0
            cMenu.IsOpen = True
            cMenu = Nothing
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the Tag set when the menu was built. Any type other than the two handled cases
    ''' does nothing.
    ''' </summary>
    Private Sub CreateNewDocuments(sender As Object, e As RoutedEventArgs)
        Try
            Select Case CType(DirectCast(sender, MenuItem).Tag, DocumentType)
                Case DocumentType.CashInDoc
                    CreateNewCashInDocCommon(Doc, 0, 0, "")
                Case DocumentType.MTReturnFromCustomerDoc
                    CreateNewMTReturnFromCustomerDocCommon(Doc)
            End Select
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the all-documents journal with a date range of just this document's date,
        ' positioned on this invoice by its ISN.
        JumpToDocInJournal(Doc.ISN, DocumentType.MTInvoiceDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub
#End Region

End Class
