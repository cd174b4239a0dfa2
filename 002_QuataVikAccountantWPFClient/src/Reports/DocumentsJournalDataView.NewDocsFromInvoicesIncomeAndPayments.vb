' Adds journal commands that open a new document based on the selected journal entries, such as
' cash-out, payment-order, return, move and expense documents. The Show methods build a WPF
' context menu from the document-type directory, keep only the types allowed for the source
' document, store each item's DocumentType in its Tag and open the menu over the hosting layout
' manager. A click reaches a dispatcher that reads the Tag and calls a CreateNew method. That
' method takes the focused journal row, loads its full document through BOS.CS().LoadDocument and
' hands it to a modDocumentWindow routine. CreateNewCashOutDoc can also merge several selected
' rows into one cash-out document after checking their type, currency, part and partner account.
' Exceptions thrown in the dispatch path are caught by the handlers' Try blocks and passed to
' Settings.ErrorHandler.
Imports System.Windows
Imports QuataVik.Accountant.WPFClient.Controls
Imports QuataVik.Core
Imports QuataVik.Core.Data
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Controls
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.ModuleReports
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraReports.UI
Imports QuataVik.Core.UI.GE
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.NavBar

Namespace Reports

    Partial Public Class DocumentsJournalDataView
        Inherits QuataVik.Core.UI.DataView(Of DocumentsJournalDataProvider.DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' Click handler for menu items whose Tag holds a DocumentType. The double cast throws if
        ''' sender is not a MenuItem or the Tag is not a DocumentType, and the Catch passes that to
        ''' Settings.ErrorHandler. A Tag other than the two listed falls through and nothing
        ''' happens.
        ''' </summary>
        Private Sub CreateNewDocumentsForMTInvoiceDoc(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            Try
                Select Case CType(CType(sender, System.Windows.Controls.MenuItem).Tag, DocumentType)
                    Case DocumentType.CashInDoc : CreateNewCashInDoc()
                    Case DocumentType.MTReturnFromCustomerDoc : CreateNewMTReturnFromCustomerDoc()
                End Select
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Works only on the focused row, so nothing happens when there is no view panel or no
        ''' focused journal row. The row's fDocType and ISN identify which stored document is loaded
        ''' in full and used as the source of the new return.
        ''' </summary>
        Private Sub CreateNewMTReturnFromCustomerDoc()
            If CurrentViewPanel IsNot Nothing Then
                Dim Row = TryCast(CurrentViewPanel.FocusedRow(), DocumentsJournalDataProvider.DataRow)
                If Row IsNot Nothing Then modDocumentWindow.CreateNewMTReturnFromCustomerDocCommon(BOS.CS().LoadDocument(Row.fDocType, Row.ISN, False))
            End If
        End Sub

#Region "ShowNewDocumentsForMTIncomeDoc"
        Private Sub ShowNewDocumentsForMTIncomeDoc()
            Try
                Dim NewDocCMenu As New System.Windows.Controls.ContextMenu
                ' Font family and size come from Settings instead of the menu's defaults.
                NewDocCMenu.FontFamily = New System.Windows.Media.FontFamily(Settings.GetFontFamily(False))
                NewDocCMenu.FontSize = Settings.GetFontSize(False)
                ' The document-type directory is read each time the menu is shown. Each returned
                ' row supplies an item's caption (fComment) and its DocumentType (fType).
                Dim providerDocType = BOS.Data().GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False)
                Dim RowsDocType As List(Of DocumentTypesRow) = providerDocType.Execute(Nothing)
                For Each RowDocType In RowsDocType
                    ' Only these nine types become items. They appear in the order the directory
                    ' returns them, not the order listed here, and a type absent from the
                    ' directory gets no item.
                    If RowDocType.fType.Inlist(DocumentType.PayOrdDoc, DocumentType.MTOverheadExpDoc, DocumentType.MTImportDeclarationDoc, DocumentType.MTReturnToSupplierDoc, DocumentType.MTMoveDoc, DocumentType.CashOutDoc, DocumentType.MTExpenseDoc, DocumentType.MTInvoiceDoc, DocumentType.MTInvoiceRetailDoc) Then
                        Dim NewDocMenuItem = New System.Windows.Controls.MenuItem()
                        NewDocMenuItem.Header = RowDocType.fComment
                        ' The Tag carries the type to CreateNewDocumentsForMTIncomeDoc, which
                        ' switches on it to choose what to create.
                        NewDocMenuItem.Tag = RowDocType.fType
                        AddHandler NewDocMenuItem.Click, New RoutedEventHandler(AddressOf CreateNewDocumentsForMTIncomeDoc)
                        NewDocCMenu.Items.Add(NewDocMenuItem)
                    End If
                Next
                NewDocCMenu.ToolTip = QuataVik.Core.Resources.NewDocuments
                ' Centre placement over the layout manager with zero offsets puts the menu in the
                ' middle of that area instead of at the mouse pointer.
                NewDocCMenu.PlacementTarget = Settings.HostingEnvironment().LayoutManager
                NewDocCMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Center
                NewDocCMenu.VerticalOffset = 0
                NewDocCMenu.HorizontalOffset = 0
                ' Opening the menu is all this method does. The actual creation happens later, in
                ' the Click handler of whichever item the user picks.
                NewDocCMenu.IsOpen = True
                ' Clearing the local only drops this method's reference; the open menu stays
                ' displayed by WPF.
                NewDocCMenu = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Dispatcher for the menu built by ShowNewDocumentsForMTIncomeDoc, with one case for each
        ''' type in that menu's filter. Adding a type to the filter also needs a case here, or
        ''' clicking that item does nothing.
        ''' </summary>
        Private Sub CreateNewDocumentsForMTIncomeDoc(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            Try
                Select Case CType(CType(sender, System.Windows.Controls.MenuItem).Tag, DocumentType)
                    Case DocumentType.MTOverheadExpDoc : CreateNewMTOverHeadExp() 'ПО
                    Case DocumentType.MTImportDeclarationDoc : CreateNewMTImportDeclaration() 'ИД
                    Case DocumentType.MTReturnToSupplierDoc : CreateNewMTRetToSupOnMTIncome() 'ОПП
                    Case DocumentType.PayOrdDoc : CreateNewPayOrdDoc()
                    Case DocumentType.MTMoveDoc : CreateNewMTMoveBasedOnMTIncome()
                    ' With more than one row selected, CreateNewCashOutDoc merges all of them;
                    ' otherwise it works from the focused row only.
                    Case DocumentType.CashOutDoc : CreateNewCashOutDoc()
                    Case DocumentType.MTExpenseDoc : CreateNewMTExpenseDoc()
                    Case DocumentType.MTInvoiceDoc : CreateNewMTInvoiceDoc()
                    Case DocumentType.MTInvoiceRetailDoc : CreateNewMTInvoiceRetailDoc()
                End Select
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Single-row creator: the focused row is loaded as a full document and passed to
        ''' modDocumentWindow. With no panel or no focused row the call is skipped silently.
        ''' </summary>
        Private Sub CreateNewMTOverHeadExp()
            If CurrentViewPanel IsNot Nothing Then
                Dim Row = TryCast(CurrentViewPanel.FocusedRow(), DocumentsJournalDataProvider.DataRow)
                If Row IsNot Nothing Then
                    modDocumentWindow.CreateNewMTOverHeadExpDocCommon(BOS.CS().LoadDocument(Row.fDocType, Row.ISN, False))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same focused-row pattern, with the loaded document as the basis of an import
        ''' declaration.
        ''' </summary>
        Private Sub CreateNewMTImportDeclaration()
            If CurrentViewPanel IsNot Nothing Then
                Dim Row = TryCast(CurrentViewPanel.FocusedRow(), DocumentsJournalDataProvider.DataRow)
                If Row IsNot Nothing Then
                    modDocumentWindow.CreateNewMTImportDeclarationDocCommon(BOS.CS().LoadDocument(Row.fDocType, Row.ISN, False))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same focused-row pattern, with the loaded document as the basis of a move document.
        ''' </summary>
        Private Sub CreateNewMTMoveBasedOnMTIncome()
            If CurrentViewPanel IsNot Nothing Then
                Dim Row = TryCast(CurrentViewPanel.FocusedRow(), DocumentsJournalDataProvider.DataRow)
                If Row IsNot Nothing Then
                    modDocumentWindow.CreateNewMTMoveDocCommon(BOS.CS().LoadDocument(Row.fDocType, Row.ISN, False))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same focused-row pattern, with the loaded document as the basis of a return to supplier.
        ''' </summary>
        Private Sub CreateNewMTRetToSupOnMTIncome()
            If CurrentViewPanel IsNot Nothing Then
                Dim Row = TryCast(CurrentViewPanel.FocusedRow(), DocumentsJournalDataProvider.DataRow)
                If Row IsNot Nothing Then
                    modDocumentWindow.CreateNewMTReturnToSupplierDocCommon(BOS.CS().LoadDocument(Row.fDocType, Row.ISN, False))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same focused-row pattern, with the loaded document passed to
        ''' CreateNewFAOFFWriteOffDocCommon.
        ''' </summary>
        Private Sub CreateNewFAOFFWriteOffDoc()
            If CurrentViewPanel IsNot Nothing Then
                Dim Row = TryCast(CurrentViewPanel.FocusedRow(), DocumentsJournalDataProvider.DataRow)
                If Row IsNot Nothing Then
                    modDocumentWindow.CreateNewFAOFFWriteOffDocCommon(BOS.CS().LoadDocument(Row.fDocType, Row.ISN, False))
                End If
            End If
        End Sub
#End Region

#Region "ShowNewDocumentsForReceivedServDoc"
        ''' <summary>
        ''' Offers only payment-order and cash-out items, and both route to
        ''' CreateNewPayOrdAndCashOutDocuments.
        ''' </summary>
        Private Sub ShowNewDocumentsForReceivedServDoc()
            Try
                Dim NewDocCMenu As New System.Windows.Controls.ContextMenu
                NewDocCMenu.FontFamily = New System.Windows.Media.FontFamily(Settings.GetFontFamily(False))
                NewDocCMenu.FontSize = Settings.GetFontSize(False)
                Dim providerDocType = BOS.Data().GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False)
                Dim RowsDocType As List(Of DocumentTypesRow) = providerDocType.Execute(Nothing)
                For Each RowDocType In RowsDocType
                    If RowDocType.fType.Inlist(DocumentType.PayOrdDoc, DocumentType.CashOutDoc) Then
                        Dim NewDocMenuItem = New System.Windows.Controls.MenuItem()
                        NewDocMenuItem.Header = RowDocType.fComment
                        NewDocMenuItem.Tag = RowDocType.fType
                        AddHandler NewDocMenuItem.Click, New RoutedEventHandler(AddressOf CreateNewPayOrdAndCashOutDocuments)
                        NewDocCMenu.Items.Add(NewDocMenuItem)
                    End If
                Next

                NewDocCMenu.ToolTip = QuataVik.Core.Resources.NewDocuments
                NewDocCMenu.PlacementTarget = Settings.HostingEnvironment().LayoutManager
                NewDocCMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Center
                NewDocCMenu.VerticalOffset = 0
                NewDocCMenu.HorizontalOffset = 0
                NewDocCMenu.IsOpen = True
                NewDocCMenu = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        '   PayOrd и WGPayment
        Private Sub ShowNewDocumentsForWGPayments()
            ' Unlike the other menus, captions here come from resource strings rather than the
            ' directory's fComment. Also, one directory row can produce more than one item.
            Try
                Dim NewDocCMenu As New System.Windows.Controls.ContextMenu
                NewDocCMenu.FontFamily = New System.Windows.Media.FontFamily(Settings.GetFontFamily(False))
                NewDocCMenu.FontSize = Settings.GetFontSize(False)
                Dim providerDocType = BOS.Data().GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False)
                Dim RowsDocType As List(Of DocumentTypesRow) = providerDocType.Execute(Nothing)
                Dim NewDocMenuItem As System.Windows.Controls.MenuItem
                For Each RowDocType In RowsDocType
                    ' A cash-out row yields two items that carry the same Tag but have different
                    ' handlers. The general item goes to CreateNewPayOrdAndCashOutDocuments and
                    ' the per-employee item goes to CreateCashOutDocsByEmpl, so the handler, not
                    ' the Tag, decides which action runs.
                    If RowDocType.fType = DocumentType.CashOutDoc Then
                        NewDocMenuItem = New System.Windows.Controls.MenuItem()
                        NewDocMenuItem.Header = QuataVik.Accountant.BusinessObjects.Resources.Resources.CashOutDocGeneral
                        NewDocMenuItem.Tag = RowDocType.fType
                        AddHandler NewDocMenuItem.Click, New RoutedEventHandler(AddressOf CreateNewPayOrdAndCashOutDocuments)
                        NewDocCMenu.Items.Add(NewDocMenuItem)

                        ' The shared variable is given a fresh MenuItem, so this caption gets its
                        ' own item and handler.
                        NewDocMenuItem = New System.Windows.Controls.MenuItem()
                        NewDocMenuItem.Header = QuataVik.Accountant.BusinessObjects.Resources.Resources.CashOutDocsByEmpl
                        NewDocMenuItem.Tag = RowDocType.fType
                        AddHandler NewDocMenuItem.Click, New RoutedEventHandler(AddressOf CreateCashOutDocsByEmpl)
                        NewDocCMenu.Items.Add(NewDocMenuItem)
                    ElseIf RowDocType.fType = DocumentType.PayOrdDoc Then
                        NewDocMenuItem = New System.Windows.Controls.MenuItem()
                        NewDocMenuItem.Header = QuataVik.Accountant.BusinessObjects.Resources.Resources.PaymentOrdersByEmpl
                        NewDocMenuItem.Tag = RowDocType.fType
                        AddHandler NewDocMenuItem.Click, New RoutedEventHandler(AddressOf CreatePaymentOrdersByEmpl)
                        NewDocCMenu.Items.Add(NewDocMenuItem)
                    End If
                Next

                NewDocCMenu.ToolTip = QuataVik.Core.Resources.NewDocuments
                NewDocCMenu.PlacementTarget = Settings.HostingEnvironment().LayoutManager
                NewDocCMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Center
                NewDocCMenu.VerticalOffset = 0
                NewDocCMenu.HorizontalOffset = 0
                NewDocCMenu.IsOpen = True
                NewDocCMenu = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub
#End Region

#Region "ShowNewDocumentsForReturnFromCustGEDoc"
        ''' <summary>
        ''' Offers the same two choices as the received-service menu and routes them through the
        ''' same dispatcher.
        ''' </summary>
        Private Sub ShowNewDocumentsForReturnFromCustGEDoc()
            Try
                Dim NewDocCMenu As New System.Windows.Controls.ContextMenu
                NewDocCMenu.FontFamily = New System.Windows.Media.FontFamily(Settings.GetFontFamily(False))
                NewDocCMenu.FontSize = Settings.GetFontSize(False)
                Dim providerDocType = BOS.Data().GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False)
                Dim RowsDocType As List(Of DocumentTypesRow) = providerDocType.Execute(Nothing)
                For Each RowDocType In RowsDocType
                    If RowDocType.fType.Inlist(DocumentType.PayOrdDoc, DocumentType.CashOutDoc) Then
                        Dim NewDocMenuItem = New System.Windows.Controls.MenuItem()
                        NewDocMenuItem.Header = RowDocType.fComment
                        NewDocMenuItem.Tag = RowDocType.fType
                        AddHandler NewDocMenuItem.Click, New RoutedEventHandler(AddressOf CreateNewPayOrdAndCashOutDocuments)
                        NewDocCMenu.Items.Add(NewDocMenuItem)
                    End If
                Next

                NewDocCMenu.ToolTip = QuataVik.Core.Resources.NewDocuments
                NewDocCMenu.PlacementTarget = Settings.HostingEnvironment().LayoutManager
                NewDocCMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Center
                NewDocCMenu.VerticalOffset = 0
                NewDocCMenu.HorizontalOffset = 0
                NewDocCMenu.IsOpen = True
                NewDocCMenu = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Shared dispatcher for the payment-order and cash-out items; any other Tag value does
        ''' nothing. Validation errors thrown by CreateNewCashOutDoc are caught here and reported.
        ''' </summary>
        Private Sub CreateNewPayOrdAndCashOutDocuments(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            Try
                Select Case CType(CType(sender, System.Windows.Controls.MenuItem).Tag, DocumentType)
                    Case DocumentType.PayOrdDoc : CreateNewPayOrdDoc()
                    Case DocumentType.CashOutDoc : CreateNewCashOutDoc()
                End Select
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        Private Sub CreateNewCashOutDoc()
            If CurrentViewPanel IsNot Nothing Then
                ' More than one selected row switches to merge mode, which builds one cash-out
                ' document from all of them. With one row or none selected, the Else branch uses
                ' only the focused row.
                If CurrentViewPanel.GetSelectedCount() > 1 Then
                    Dim Rows = CurrentViewPanel.GetSelectedRows(Of DocumentsJournalDataProvider.DataRow)()
                    Dim DocSummTotal As Decimal = 0
                    Dim DocPartID As Integer = 0
                    '	Док. ион. активов
                    Dim Doc1IA As MTIncome = Nothing
                    '	Док. ион.услуг
                    Dim Doc2IU As ReceivedService = Nothing
                    '	Док. накладных расходов
                    Dim Doc3NR As MTOverheadExp = Nothing
                    Dim CurrCode As String = ""
                    Dim InvoiceNumber As String = ""
                    Dim SumInForeignCurr As Decimal = 0
                    Dim PrevPartnerSyntAcc As String = ""
                    ' A mutable anonymous-type record reused for each row as it is processed. Any
                    ' field a row's document does not overwrite keeps the value from the previous
                    ' row. InvoiceDate is a nullable Date so a missing date can be detected.
                    Dim PrevValueV2 = New With {.PartnerSyntAcc = "", .InvoiceNumber = "", .InvoiceDate = CType(Nothing, Date?), .Summ = 0D, .VATType = "", .CurrExChngRate = 0D, .CurrExChngBase = 0D, .SummVAT = 0D}

                    ' Any selected row whose type is not MTIncome, ReceivedService or
                    ' MTOverheadExp stops the whole operation before any document is loaded.
                    If Rows.Where(Function(row) row.fDocType <> DocumentType.MTIncomeDoc AndAlso row.fDocType <> DocumentType.ReceivedServiceDoc AndAlso row.fDocType <> DocumentType.MTOverheadExpDoc).Select(Function(row) row.fDocType).Distinct.Count > 0 Then
                        Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.ErrDifferentDocTypeNotAllowedForMTIncomeCashOut)
                    End If
                    ' All rows must share one currency. For example, two rows in one currency and
                    ' one row in another give two distinct codes and raise the error. When there
                    ' is a single code, it becomes the currency of the new document.
                    If Rows.Select(Function(row) row.CurrCode).Distinct.Count > 1 Then
                        Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.ErrDifferentCurrNotAllowedForMTIncomeCashOut)
                    Else
                        CurrCode = Rows.Select(Function(row) row.CurrCode).Distinct.First
                    End If

                    Dim DifferentPartnerSyntAcc = False
                    ' Null entries in the selection are skipped and add nothing to the totals or
                    ' to the invoice text.
                    For Each CurrentRow As DocumentsJournalDataProvider.DataRow In Rows
                        If CurrentRow IsNot Nothing Then
                            ' A DocPartID of 0 means no part has been fixed yet. The first row
                            ' with a non-zero PartID sets it, and any later row with a different
                            ' PartID aborts the operation with an error.
                            If DocPartID = 0 Then
                                DocPartID = CurrentRow.PartID
                            ElseIf DocPartID <> CurrentRow.PartID Then
                                Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.ErrDifferentPartNotAllowedForMTIncomeCashOut)
                            End If

                            ' Each row's document is loaded in full. The typed variable for that
                            ' kind keeps only the last document of that kind, and that document
                            ' later becomes the basis of the new cash-out.
                            Select Case CurrentRow.fDocType
                                Case DocumentType.MTIncomeDoc
                                    Doc1IA = BOS.CS().LoadDocument(CurrentRow.fDocType, CurrentRow.ISN, False)
                                    With Doc1IA
                                        PrevValueV2.PartnerSyntAcc = .PartnerSyntAcc
                                        PrevValueV2.InvoiceNumber = .InvoiceNumber
                                        PrevValueV2.InvoiceDate = .InvoiceDate
                                        PrevValueV2.Summ = .Summ
                                        PrevValueV2.SummVAT = .SummVAT
                                        PrevValueV2.VATType = .VATType
                                        PrevValueV2.CurrExChngRate = .CurrExChngRate
                                        PrevValueV2.CurrExChngBase = .CurrExChngBase
                                    End With
                                Case DocumentType.ReceivedServiceDoc
                                    Doc2IU = BOS.CS().LoadDocument(CurrentRow.fDocType, CurrentRow.ISN, False)
                                    With Doc2IU
                                        PrevValueV2.PartnerSyntAcc = .PartnerSyntAcc
                                        PrevValueV2.InvoiceNumber = .InvoiceNumber
                                        PrevValueV2.InvoiceDate = .InvoiceDate
                                        PrevValueV2.Summ = .Summ
                                        PrevValueV2.SummVAT = .SummVAT
                                        PrevValueV2.VATType = .VATType
                                        PrevValueV2.CurrExChngRate = .CurrExChngRate
                                        PrevValueV2.CurrExChngBase = .CurrExChngBase
                                    End With
                                ' Overhead-expense documents do not supply a partner account.
                                ' PrevValueV2.PartnerSyntAcc therefore keeps the last value set by
                                ' an earlier row, or stays empty if no earlier row set it.
                                Case DocumentType.MTOverheadExpDoc
                                    Doc3NR = BOS.CS().LoadDocument(CurrentRow.fDocType, CurrentRow.ISN, False)
                                    With Doc3NR
                                        PrevValueV2.InvoiceNumber = .InvoiceNumber
                                        PrevValueV2.InvoiceDate = .InvoiceDate
                                        PrevValueV2.Summ = .Summ
                                        PrevValueV2.SummVAT = .SummVAT
                                        PrevValueV2.VATType = .VATType
                                        PrevValueV2.CurrExChngRate = .CurrExChngRate
                                        PrevValueV2.CurrExChngBase = .CurrExChngBase
                                    End With
                            End Select

                            ' The first non-blank partner account becomes the reference and is
                            ' never replaced, so every later row is compared to it, not to the row
                            ' just before. On the first mismatch the user is asked once. Answering
                            ' No (the default) leaves the method without creating anything;
                            ' answering Yes sets the flag so no further questions are asked.
                            If String.IsNullOrWhiteSpace(PrevPartnerSyntAcc) Then
                                PrevPartnerSyntAcc = PrevValueV2.PartnerSyntAcc
                            ElseIf PrevPartnerSyntAcc <> PrevValueV2.PartnerSyntAcc AndAlso Not DifferentPartnerSyntAcc Then
                                If QuataVik.Core.UI.MessageBox.Show(QuataVik.Accountant.BusinessObjects.Resources.Resources.ErrDifferentPartnerSyntAccMTIncome, QuataVik.Accountant.BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                                    Exit Sub
                                Else
                                    DifferentPartnerSyntAcc = True
                                End If
                            End If

                            ' Builds the basis text. The first row with an invoice number starts
                            ' it from the AccordanceWithInvoices template, and later rows append
                            ' ", number". A date, when present, adds ", " + DateShort + the date
                            ' formatted by FormatDDMMYY. For example, invoice A1 with a date
                            ' followed by B2 without one gives the filled template, then the date
                            ' part, then ", B2". Rows without an invoice number add nothing.
                            If String.IsNullOrWhiteSpace(InvoiceNumber) Then
                                If Not String.IsNullOrWhiteSpace(PrevValueV2.InvoiceNumber) Then
                                    InvoiceNumber = String.Format(QuataVik.Core.Resources.AccordanceWithInvoices, PrevValueV2.InvoiceNumber)
                                    If PrevValueV2.InvoiceDate Is Nothing Then
                                    Else
                                        InvoiceNumber += ", " + QuataVik.Core.Resources.DateShort + " " + PrevValueV2.InvoiceDate.FormatDDMMYY
                                    End If
                                End If
                            Else
                                If Not String.IsNullOrWhiteSpace(PrevValueV2.InvoiceNumber) Then
                                    InvoiceNumber += ", " + PrevValueV2.InvoiceNumber
                                    If PrevValueV2.InvoiceDate Is Nothing Then
                                    Else
                                        InvoiceNumber += ", " + QuataVik.Core.Resources.DateShort + " " + PrevValueV2.InvoiceDate.FormatDDMMYY
                                    End If
                                End If
                            End If

                            ' The row's gross amount is Summ, plus SummVAT only when VATType is
                            ' "1". For example, Summ 100 and SummVAT 20 give 120 with type "1" and
                            ' 100 with any other type.
                            Dim FinalSum As Decimal = 0
                            FinalSum = PrevValueV2.Summ
                            If PrevValueV2.VATType = "1" Then
                                FinalSum += PrevValueV2.SummVAT
                            End If

                            ' When the common currency equals BOS.NCC(), the amount is added
                            ' unchanged. Otherwise it is multiplied by the rate, divided by the
                            ' base and rounded to 2 places for each row before summing; for
                            ' example, 120 at rate 3.5 and base 1 gives 420.00. A zero
                            ' CurrExChngBase raises a division error, which reaches
                            ' Settings.ErrorHandler through the calling handler.
                            If CurrCode = BOS.NCC() Then
                                SumInForeignCurr += FinalSum
                            Else
                                SumInForeignCurr += (FinalSum * PrevValueV2.CurrExChngRate / PrevValueV2.CurrExChngBase).RoundAs(2)
                            End If

                            ' DocSummTotal adds the unconverted gross amounts, so the two totals
                            ' differ whenever conversion was applied.
                            DocSummTotal += FinalSum
                        End If
                    Next

                    '   Создаем документ в зависимости от его типа
                    If Doc1IA IsNot Nothing Then
                        '   Док. ион. активов
                        modDocumentWindow.CreateNewCashOutDocCommon(Doc1IA, CurrCode, DocSummTotal, SumInForeignCurr, InvoiceNumber)
                    ElseIf Doc2IU IsNot Nothing Then
                        '   Док. ион. услуг
                        modDocumentWindow.CreateNewCashOutDocCommon(Doc2IU, CurrCode, DocSummTotal, SumInForeignCurr, InvoiceNumber)
                    ElseIf Doc3NR IsNot Nothing Then
                        '   Док. накладных расходов
                        modDocumentWindow.CreateNewCashOutDocCommon(Doc3NR, CurrCode, DocSummTotal, SumInForeignCurr, InvoiceNumber)
                    End If
                Else
                    ' Single-row mode: the focused row's document is loaded and passed with the
                    ' row's own currency, zero for both totals and an empty invoice text.
                    Dim Row = TryCast(CurrentViewPanel.FocusedRow(), DocumentsJournalDataProvider.DataRow)
                    If Row IsNot Nothing Then
                        modDocumentWindow.CreateNewCashOutDocCommon(BOS.CS().LoadDocument(Row.fDocType, Row.ISN, False), Row.CurrCode, 0, 0, "")
                    End If
                End If
            End If
        End Sub

    End Class

End Namespace
