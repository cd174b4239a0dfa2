' Builds the item grid behaviour and the ribbon of a retail material invoice window. Materials
' enter through AddMTToList, which either adds one to the quantity of a matching row or appends a
' new priced row. Both AddMTToList and the duplication handler draw row IDs from the shared
' maxRowId counter, so each added row gets the next value. AddItemsToRibbon creates the journal,
' create-based-on, jump-to and ECR check buttons, most of them gated by permission checks. The
' click handlers pass the current Doc to report, document-creation, journal and printing routines.
' The create-based-on menu items call CreateNewDocumentsForMTInvoiceDoc.
Imports System.ComponentModel
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid

Partial Public Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceRetailGE)

    ''' <summary>
    ''' Adds one unit of a material to the specification list. A valid DC_Date is required first
    ''' because both the merge path and the new-row path look up the item price for that date.
    ''' Otherwise the date box gets focus and an ASException is thrown before the list changes.
    ''' </summary>
    Private Sub AddMTToList(MaterialDoc As Material)
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(QuataVik.Core.Resources.ValidateEmptyDate)
        End If

        ' A row is merged only when it has the same material, the storage currently chosen in
        ' DD_Storage, and the auto-selection party method. A row with any other party method or
        ' storage is skipped, so the same material can sit on several rows.
        For i As Integer = 0 To MTInvoicesRetailList.Count - 1
            Dim row = MTInvoicesRetailList(i)
            If MaterialDoc.MTID = row.MTID AndAlso DD_Storage.Code = row.Storage AndAlso row.PartyMethod = QuataVik.Core.Resources.AutoSelection Then
                row.Quantity += 1
                ' Prices are filled only while they are zero, so a price already set on the row
                ' survives later additions. Example: InitPrice 200 and Discount 15 give Price 200
                ' - 30 = 170 (rounded to 4 places); with Quantity 3, Summa becomes 510 (rounded to
                ' 2 places).
                If row.InitPrice = 0 Then
                    row.InitPrice = BOS.CS.GetItemPriceByDate(DC_Date.EditValue.Value, GoodsItemType.Material, "2", BOS.NCC, MaterialDoc.MTID)
                End If
                If row.Price = 0 Then
                    row.Price = (row.InitPrice - row.InitPrice * row.Discount / 100).RoundAs(4)
                End If
                row.Summa = (row.Price * row.Quantity).RoundAs(2)
                ' The list index is converted to a grid row handle before refreshing and
                ' selecting. The handle can differ from the index when the grid is sorted or
                ' grouped.
                Dim AddedRow As Integer = MTInvoiceRetailGrid.Grid.GetRowHandleByListIndex(i)
                MTInvoiceRetailGrid.Grid.RefreshRow(AddedRow)
                modDocumentWindow.SelectCellInDocGrid(MTInvoiceRetailTableView, MTInvoiceRetailGrid, AddedRow, "Quantity")
                Exit Sub
            End If
        Next

        ' No matching row exists, so a new row starts with quantity 1. Expense and income accounts
        ' fall back to the BOS.Params defaults when the material's own account is empty or
        ' whitespace.
        Dim MTInvoiceSpecificationRow = New MTInvoiceRetail.MTInvoiceSpecificationRow(Doc) With
            {
                .ItemType = 1,
                .Storage = DD_Storage.Code,
                .PartyMethod = QuataVik.Core.Resources.AutoSelection,
                .ExpenseSyntAcc = If(String.IsNullOrWhiteSpace(MaterialDoc.MTSaleExpenseAcc), BOS.Params.MTSaleExpenseAcc, MaterialDoc.MTSaleExpenseAcc),
                .IncomeSyntAcc = If(String.IsNullOrWhiteSpace(MaterialDoc.MTRetailSaleIncomeAcc), BOS.Params.MTRetailSaleIncomeAcc, MaterialDoc.MTRetailSaleIncomeAcc),
                .MTID = MaterialDoc.MTID,
                .MTCode = MaterialDoc.MTCode,
                .ItemID = MaterialDoc.MTID,
                .ItemCode = MaterialDoc.MTCode,
                .ItemName = MaterialDoc.Caption,
                .UnitBrief = MaterialDoc.UnitBrief,
                .UnitFraction = MaterialDoc.UnitFraction,
                .Quantity = 1,
                .InitPrice = BOS.CS.GetItemPriceByDate(DC_Date.EditValue.Value, GoodsItemType.Material, "2", BOS.NCC, MaterialDoc.MTID),
                .Discount = CE_DiscountPercent.Value
        }
        ' Uses the same discount formula as the merge path. Because the quantity is 1, Summa is
        ' set to the unit price.
        MTInvoiceSpecificationRow.Price = (MTInvoiceSpecificationRow.InitPrice - MTInvoiceSpecificationRow.InitPrice * MTInvoiceSpecificationRow.Discount / 100).RoundAs(4)
        MTInvoiceSpecificationRow.Summa = MTInvoiceSpecificationRow.Price
        MTInvoiceSpecificationRow.VAT = MaterialDoc.VAT
        ' The current maxRowId is taken and then incremented, so the next added or duplicated row
        ' gets a higher ID.
        MTInvoiceSpecificationRow.RowID = maxRowId
        MTInvoicesRetailList.Add(MTInvoiceSpecificationRow)
        maxRowId += 1
        Dim newRow As Integer = MTInvoiceRetailGrid.Grid.GetRowHandleByListIndex(MTInvoicesRetailList.Count - 1)
        MTInvoiceRetailGrid.Grid.RefreshRow(newRow)
        modDocumentWindow.SelectCellInDocGrid(MTInvoiceRetailTableView, MTInvoiceRetailGrid, newRow, "Quantity")
        ' Only the append path calls ConfigureButtons, because the merge path leaves the row count
        ' unchanged.
        MTInvoiceRetailGrid.ConfigureButtons()
    End Sub

    ''' <summary>
    ''' Copies the row at e.rowHandle into a new row and appends it to the list. A null row (no row
    ''' at that handle) does nothing. The copy's party method is reset: rows whose ItemType equals
    ''' the string "1" go back to auto selection, and all others get an empty value. The new list
    ''' index is returned in e.newRowNumber, and the document totals are recalculated because the
    ''' list gained a row.
    ''' </summary>
    Private Sub MTInvoiceRetailGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles MTInvoiceRetailGrid.DublicatingRow
        Dim OldRow As MTInvoiceRetail.MTInvoiceSpecificationRow = MTInvoiceRetailGrid.Grid.GetRow(e.rowHandle)
        If OldRow Is Nothing Then
            Exit Sub
        End If
        Dim newRow = New MTInvoiceRetail.MTInvoiceSpecificationRow(Doc)
        OldRow.Clone(newRow)
        With newRow
            .PartyMethod = If(.ItemType = CStr(1), QuataVik.Core.Resources.AutoSelection, "")
            .RowID = maxRowId
        End With
        MTInvoicesRetailList.Add(newRow)
        maxRowId += 1
        e.newRowNumber = MTInvoicesRetailList.Count - 1
        CalcSummAndSummVAT()
    End Sub

    ''' <summary>
    ''' F2 jumps to the barcode box, but only while it is editable.
    ''' </summary>
    Protected Overrides Sub OnF2()
        If Not TE_BarCode.IsReadOnly Then
            SetFocus(TE_BarCode, True)
        End If
    End Sub

    ''' <summary>
    ''' The report and action groups are created first because the buttons below are linked into
    ''' them. Each journal button is created even without permission but is linked only when
    ''' allowed. When allowed, it gets two links: one in the report group and one in the
    ''' BarSubItemJournals dropdown with MergeItems.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()
        AddRibbonPageGroupActions()

        BarSubItemJournals = New BarSubItem() With {
            .Content = "",
            .Glyph = Settings.GetImage("report_16.png"),
            .LargeGlyph = Settings.GetImage("report_32.png")}

        BarButtonSalesJournal = New BarButtonItem()
        Dim JournalLink As BarItemLink
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.SalesJournal, True) Then
            With BarButtonSalesJournal
                .Content = QuataVik.Core.Resources.Sales
                .Glyph = Settings.GetImage("report_16.png")
                .LargeGlyph = Settings.GetImage("report_32.png")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonSalesJournal.CreateLink)
            JournalLink = BarButtonSalesJournal.CreateLink
            JournalLink.MergeType = BarItemMergeType.MergeItems
            BarSubItemJournals.ItemLinks.Add(JournalLink)
        End If
        BarButtonMTOperJournal = New BarButtonItem()
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, True) Then


            With BarButtonMTOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Settings.GetImage("report_16.png")
                .LargeGlyph = Settings.GetImage("report_32.png")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink)
            JournalLink = BarButtonMTOperJournal.CreateLink
            JournalLink.MergeType = BarItemMergeType.MergeItems
            BarSubItemJournals.ItemLinks.Add(JournalLink)
        End If
        ' Shown when the user may work with at least one of the two target document types. The
        ' shortcut is Ctrl+Shift+Y.
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.CashInputOrder, True) OrElse
        BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTReturnFromCustomer, True) Then
            BarButtonCreateBasedOnDoc = New BarButtonItem()

            With BarButtonCreateBasedOnDoc
                .Content = QuataVik.Core.Resources.CreateBasedOnDoc
                .KeyGesture = New KeyGesture(Key.Y, ModifierKeys.Control Or ModifierKeys.Shift)
                .Glyph = Settings.GetImage("doc_based_on_16.png")
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png")
            End With
            BarManager.Items.Add(BarButtonCreateBasedOnDoc)
            RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
        End If

        ' The jump-to button is created in every case but is linked only when the all-documents
        ' journal is allowed.
        BarButtonJumpTo = New BarButtonItem()
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then

            With BarButtonJumpTo
                .Content = QuataVik.Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If

        ' The ECR check button has no permission check. Its shortcut is Ctrl+F3.
        BarButtonPrintECRCheck = New BarButtonItem()
        With BarButtonPrintECRCheck
            .Content = QuataVik.Core.Resources.ECRC
            .KeyGesture = New KeyGesture(Key.F3, ModifierKeys.Control)
            .Glyph = Settings.GetImage("action_16.png")
            .LargeGlyph = Settings.GetImage("action_32.png")
        End With
        BarManager.Items.Add(BarButtonPrintECRCheck)
        RibbonPageGroupActions.ItemLinks.Add(BarButtonPrintECRCheck.CreateLink)
        Ribbon.ToolbarItemLinks.Add(BarButtonPrintECRCheck.CreateLink)

        ' The journals dropdown goes on the toolbar after its links are filled. It is added even
        ' when neither journal was permitted.
        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink)
    End Sub

    Private Sub BarButtonSalesJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonSalesJournal.ItemClick
        ShowDocReportByISN(NavigationBarCommands.SalesJournal, Doc, False)
    End Sub

    Private Sub BarButtonMTOperJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        ShowDocReportByISN(NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    ''' <summary>
    ''' Prints only while the check number box is empty or whitespace, so a document that already
    ''' has a check number is not printed again. Any failure is passed to Settings.ErrorHandler.
    ''' </summary>
    Private Sub BarButtonPrintECRCheck_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonPrintECRCheck.ItemClick
        If String.IsNullOrWhiteSpace(TE_ECRCheckNum.Text) Then
            Try
                PrintECRCheck()
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            ' A new or modified document must be saved before others can be based on it. The
            ' prompt defaults to No, and both a refusal and a failed save end the handler without
            ' showing the menu.
            If Not Doc.StoredInDb OrElse IsChanged Then
                If MessageBox.Show(QuataVik.Core.Resources.ForActionMustSaveDoc, BusinessObjects.Common.CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                    If Not SaveDocument(False) Then
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If
            Dim Menu As New System.Windows.Controls.ContextMenu()
            Menu.FontFamily = New System.Windows.Media.FontFamily(Settings.GetFontFamily(False))
            Menu.FontSize = Settings.GetFontSize(False)

            ' Only document types whose fType is 3 or 72 get a menu item. The item's Tag keeps the
            ' fType, which the click handler casts back to DocumentType.
            Dim DocumentTypesDataTable = BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute(Nothing)
            For Each Doctype In DocumentTypesDataTable
                If Doctype.fType.Inlist(3, 72) Then
                    Dim MenuItem As New System.Windows.Controls.MenuItem()
                    MenuItem.Header = Doctype.fComment
                    MenuItem.Tag = Doctype.fType
                    AddHandler MenuItem.Click, AddressOf CreateNewDocumentsForMTInvoiceDoc
                    Menu.Items.Add(MenuItem)
                End If
            Next
            Menu.ToolTip = QuataVik.Core.Resources.NewDocuments
            ' The menu opens centred on the window with no offset.
            Menu.PlacementTarget = Me
            Menu.Placement = System.Windows.Controls.Primitives.PlacementMode.Center
            Menu.VerticalOffset = 0
            Menu.HorizontalOffset = 0
            Menu.IsOpen = True
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the document to create from the clicked item's Tag. A type not matched below does
    ''' nothing. Exceptions from creation are reported through Settings.ErrorHandler.
    ''' </summary>
    Private Sub CreateNewDocumentsForMTInvoiceDoc(sender As Object, e As System.Windows.RoutedEventArgs)

        Try

            Select Case DirectCast(DirectCast(sender, System.Windows.Controls.MenuItem).Tag, BusinessObjects.DocumentType)
                Case DocumentType.CashInDoc
                    modDocumentWindow.CreateNewCashInDocCommon(Doc, 0, 0, "")
                Case DocumentType.MTReturnFromCustomerDoc
                    modDocumentWindow.CreateNewMTReturnFromCustomerDocCommon(Doc)
            End Select
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick

        ' Opens the all-documents journal positioned on this document, with both date bounds set
        ' to the document's own date.
        JumpToDocInJournal(Doc.ISN, DocumentType.MTInvoiceRetailDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

End Class
