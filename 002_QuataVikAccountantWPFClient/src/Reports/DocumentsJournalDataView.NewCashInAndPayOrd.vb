' Creates cash-in and payment-order documents from the rows selected in the documents journal
' grid, and pops up small menus for choosing which new document to create. When more than one row
' is selected, each creator checks that the rows agree on document kind, partner and currency. It
' then loads every underlying document through BOS.CS.LoadDocument and totals its sum, both in the
' document currency and converted to national currency. It also builds a description text and
' hands one loaded document, the totals and the text to modDocumentWindow. With one row, the
' focused row's document goes over with zero totals and an empty text. Each method catches its
' exceptions, including its own ASException validation errors, and passes them to
' Settings.ErrorHandler.
Imports QuataVik.Accountant.BusinessObjects.Reports.DocumentsJournalDataProvider
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Grid
Imports System.Windows.Controls
Imports QuataVik.Core.Reports
Imports QuataVik.Accountant.BusinessObjects.Common
Imports DevExpress.Xpf.Docking
Imports QuataVik.Data
Imports DevExpress.Xpf.Docking.Base
Imports System.Windows.Media
Imports System.Windows
Imports DevExpress.Spreadsheet
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Common.Xls
Imports QuataVik.Core.FileSystem

Namespace Reports
    Partial Public Class DocumentsJournalDataView
        Inherits DataView(Of DataRow, BusinessObjectsServer)
        ''' <summary>
        ''' Builds a cash-in document from sales invoices (MTInvoiceDoc or MTInvoiceRetailDoc rows),
        ''' combining several selected invoices into one cash-in.
        ''' </summary>
        Private Sub CreateNewCashInDoc()
            Try
                If CurrentViewPanel Is Nothing Then Exit Sub
                ' Only a multi-row selection takes the aggregate path; a single selection uses the
                ' focused row instead.
                If CurrentViewPanel.GetSelectedCount > 1 Then
                    Dim summCashIn As Decimal = 0D
                    Dim docCurrCode As String = ""
                    Dim FA_Bank_Comment As String = ""
                    Dim PartnerSyntAcc As String = ""
                    Dim IsDiffPartner As Boolean = False
                    Dim baseDoc As MTInvoiceRetailGE = Nothing
                    Dim NationalDocCommon As Decimal = 0D

                    ' Holds the previous row's document type so that consecutive invoices of the
                    ' same type share one label in FA_Bank_Comment; before the first row it is the
                    ' enum's default value.
                    Dim docType As DocumentType
                    ' Ordering by fDocType groups rows of the same type together, which the
                    ' label-sharing in the loop relies on.
                    Dim journalDocs As IOrderedEnumerable(Of DataRow) = CurrentViewPanel.GetSelectedRows(Of DataRow).OrderBy(Function(row As DataRow) row.fDocType)
                    ' Any kind other than these two is rejected. A mix of MTInvoiceDoc and
                    ' MTInvoiceRetailDoc rows passes.
                    If (From row As DataRow In journalDocs
                        Where row.fDocType <> DocumentType.MTInvoiceDoc AndAlso row.fDocType <> DocumentType.MTInvoiceRetailDoc
                        Select row.fDocType).Distinct.Count > 0 Then
                        Throw New ASException(BusinessObjects.Resources.Resources.ErrDifferentDocTypeNotAllowedForCashIn)
                    End If

                    ' Every selected row must carry the same PartID, or the whole operation is
                    ' refused before any document is loaded.
                    If journalDocs.Select(Function(row As DataRow) row.PartID).Distinct.Count > 1 Then
                        Throw New ASException(BusinessObjects.Resources.Resources.ErrDifferentPartNotAllowedForCashIn)
                    End If

                    ' Every row must share one currency; because the selection has at least two
                    ' rows, First always finds a value here.
                    If journalDocs.Select(Function(row As DataRow) row.CurrCode).Distinct.Count > 1 Then
                        Throw New ASException(BusinessObjects.Resources.Resources.ErrDifferentCurrNotAllowedForCashIn)
                    Else
                        docCurrCode = journalDocs.Select(Function(row As DataRow) row.CurrCode).Distinct.First
                    End If
                    For Each doc As DataRow In journalDocs
                        If doc IsNot Nothing Then
                            ' baseDoc is overwritten on each pass, so the document handed to
                            ' CreateNewCashInDocCommon is the last one in the sorted order.
                            baseDoc = BOS.CS.LoadDocument(doc.fDocType, doc.ISN)
                            Dim strFA_Bank As String = If(doc.fDocType = DocumentType.MTInvoiceDoc, BusinessObjects.Resources.Resources.MatOperRealization, Core.Resources.DocInvoiceRetailShort)
                            ' The first row opens the text with its label, " N " and the trimmed
                            ' number. A later row of the same type appends only ", " and its
                            ' number, while a row of a new type appends ", ", its label and
                            ' number. Example: "A N 12, 13, B7".
                            If String.IsNullOrWhiteSpace(FA_Bank_Comment) Then
                                FA_Bank_Comment = " N " & baseDoc.DocNum.Trim
                                FA_Bank_Comment = strFA_Bank & FA_Bank_Comment
                            Else
                                FA_Bank_Comment &= ", " & If(doc.fDocType = docType, "", strFA_Bank)
                                FA_Bank_Comment &= baseDoc.DocNum
                            End If
                            docType = doc.fDocType
                            ' The first buyer synthetic account is the reference. On the first
                            ' mismatch the user is asked once; answering No leaves without
                            ' creating anything, and Yes sets IsDiffPartner so no further prompts
                            ' appear.
                            If String.IsNullOrWhiteSpace(PartnerSyntAcc) Then
                                PartnerSyntAcc = baseDoc.BuyerSyntAcc
                            ElseIf PartnerSyntAcc <> baseDoc.BuyerSyntAcc AndAlso Not IsDiffPartner Then
                                If Core.UI.MessageBox.Show(QuataVik.Accountant.BusinessObjects.Resources.Resources.ErrDifferentPartnerSyntAccMTInvoice, CommonConst.ProgramName,
                                                       MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                                IsDiffPartner = True
                            End If
                            Dim summ As Decimal = baseDoc.Summ
                            ' Sums already in the national currency (BOS.NCC) are added as they
                            ' are. Otherwise each document is converted as summ × rate / base and
                            ' rounded to 2 places before adding, e.g. 100.00 at rate 2.65, base 1
                            ' gives 265.00.
                            If docCurrCode = BOS.NCC Then
                                NationalDocCommon += summ
                            Else
                                NationalDocCommon += ((summ * baseDoc.CurrExChngRate) / baseDoc.CurrExChngBase).RoundAs(2)
                            End If
                            ' summCashIn stays in the documents' common currency, alongside the
                            ' national-currency total.
                            summCashIn += summ
                        End If
                    Next
                    modDocumentWindow.CreateNewCashInDocCommon(baseDoc, summCashIn, NationalDocCommon, FA_Bank_Comment)
                Else
                    ' With one or no selected row, the focused row (if any) is opened with zero
                    ' totals and no comment.
                    Dim curr As DataRow = CurrentViewPanel.FocusedRow
                    If curr IsNot Nothing Then modDocumentWindow.CreateNewCashInDocCommon(BOS.CS.LoadDocument(curr.fDocType, curr.ISN), 0D, 0D, "")
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Shows a context menu of the document types offered for the selected purchase rows,
        ''' limited to CashOutDoc and PayOrdDoc.
        ''' </summary>
        Private Sub ShowNewDocumentsForFAPurAndQWIncome()
            Try
                Dim menu As New System.Windows.Controls.ContextMenu
                menu.FontFamily = New FontFamily(Settings.GetFontFamily)
                menu.FontSize = Settings.GetFontSize

                ' Document types come from the inner directory provider; each matching row becomes
                ' an item whose Tag carries its fType for the click handler.
                Dim dtTypes As List(Of DocumentTypesRow) = BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT").Execute
                For Each dtTypeRow As DocumentTypesRow In dtTypes
                    ' fType is converted to Short so it can be compared with the DocumentType
                    ' values through Inlist.
                    If (CShort(dtTypeRow.fType)).Inlist(DocumentType.CashOutDoc, DocumentType.PayOrdDoc) Then
                        Dim item As New System.Windows.Controls.MenuItem
                        item.Header = dtTypeRow.fComment
                        item.Tag = dtTypeRow.fType
                        AddHandler item.Click, AddressOf CreateNewDocumentsForFAPurchase
                        menu.Items.Add(item)
                    End If
                Next
                ' The menu is opened programmatically, centred on the hosting layout manager
                ' rather than at the mouse position.
                With menu
                    .ToolTip = Core.Resources.NewDocuments
                    .PlacementTarget = Settings.HostingEnvironment.LayoutManager
                    .Placement = Primitives.PlacementMode.Center
                    .VerticalOffset = 0
                    .HorizontalOffset = 0
                    .IsOpen = True
                End With
                menu = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Click handler for the purchase menu: maps the item's Tag back to a DocumentType and
        ''' starts the matching creator, ignoring any other type.
        ''' </summary>
        Private Sub CreateNewDocumentsForFAPurchase(sender As Object, e As RoutedEventArgs)
            Try
                ' The handler is only attached to MenuItem instances, so the DirectCast holds for
                ' clicks raised by the menu built above.
                Dim tag As DocumentType = CType(DirectCast(sender, MenuItem).Tag, DocumentType)
                Select Case tag
                    Case BusinessObjects.DocumentType.CashOutDoc
                        CreateNewCashOutDoc()
                    Case BusinessObjects.DocumentType.PayOrdDoc
                        CreateNewPayOrdDoc()
                End Select
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Builds a payment order from incoming documents (MTIncomeDoc, ReceivedServiceDoc or
        ''' MTOverheadExpDoc), combining several selected rows into one order with a shared total
        ''' and an invoice reference text.
        ''' </summary>
        Private Sub CreateNewPayOrdDoc()
            Try
                If CurrentViewPanel Is Nothing Then Exit Sub
                If CurrentViewPanel.GetSelectedCount > 1 Then
                    Dim rows As List(Of DataRow) = CurrentViewPanel.GetSelectedRows(Of DataRow)()
                    Dim TotalSumm As Decimal = 0D
                    Dim NationalDocCommon As Decimal = 0D
                    Dim _MTIncome As MTIncome = Nothing
                    Dim _ReceivedService As ReceivedService = Nothing
                    Dim _MTOverheadExp As MTOverheadExp = Nothing
                    Dim PartID As Integer = 0
                    Dim docCurrCode As String = ""
                    Dim InvoiceNumber As String = ""
                    Dim PartnerSyntAcc As String = ""
                    Dim IsDiffPartner As Boolean = False
                    ' Info is a mutable anonymous object reused for every row. An MTOverheadExp
                    ' row sets no PartnerSyntAcc, so it keeps the previous row's value, or "" when
                    ' it is the first row.
                    Dim Info = (New With {.PartnerSyntAcc = "", .InvoiceNumber = "", .InvoiceDate = CType(Nothing, DateTime?), .Summ = 0D, .VATType = "", .CurrExChngRate = 0D, .CurrExChngBase = 0D, .SummVAT = 0D})

                    ' Any row whose type is outside the three incoming kinds rejects the whole
                    ' selection.
                    If (From row As DataRow In rows
                        Where row.fDocType <> DocumentType.MTIncomeDoc AndAlso row.fDocType <> DocumentType.ReceivedServiceDoc AndAlso row.fDocType <> DocumentType.MTOverheadExpDoc
                        Select row.fDocType).Distinct.Count > 0 Then
                        Throw New ASException(BusinessObjects.Resources.Resources.ErrDifferentDocTypeNotAllowedForPayOrd)
                    End If
                    If (From row As DataRow In rows Select row.CurrCode).Distinct.Count > 1 Then
                        Throw New ASException(BusinessObjects.Resources.Resources.ErrDifferentCurrNotAllowedForPayOrd)
                    Else
                        docCurrCode = (From row As DataRow In rows Select row.CurrCode).Distinct.First
                    End If
                    ' Rows keep selection order here; the last loaded document of each kind is the
                    ' one kept in _MTIncome, _ReceivedService or _MTOverheadExp.
                    For Each row In rows
                        If row IsNot Nothing Then
                            ' PartID 0 counts as "not yet set", so a row with PartID 0 is never
                            ' compared, and the next row's PartID becomes the reference.
                            If PartID = 0 Then
                                PartID = row.PartID
                            ElseIf PartID <> row.PartID Then
                                Throw New ASException(BusinessObjects.Resources.Resources.ErrDifferentPartNotAllowedForPayOrd)
                            End If
                            Select Case row.fDocType
                                Case DocumentType.MTIncomeDoc
                                    _MTIncome = BOS.CS.LoadDocument(row.fDocType, row.ISN)
                                    With _MTIncome
                                        Info.PartnerSyntAcc = .PartnerSyntAcc : Info.InvoiceNumber = .InvoiceNumber : Info.InvoiceDate = .InvoiceDate
                                        Info.Summ = .Summ : Info.SummVAT = .SummVAT : Info.VATType = .VATType : Info.CurrExChngRate = .CurrExChngRate : Info.CurrExChngBase = .CurrExChngBase
                                    End With
                                Case DocumentType.ReceivedServiceDoc
                                    _ReceivedService = BOS.CS.LoadDocument(row.fDocType, row.ISN)
                                    With _ReceivedService
                                        Info.PartnerSyntAcc = .PartnerSyntAcc : Info.InvoiceNumber = .InvoiceNumber : Info.InvoiceDate = .InvoiceDate
                                        Info.Summ = .Summ : Info.SummVAT = .SummVAT : Info.VATType = .VATType : Info.CurrExChngRate = .CurrExChngRate : Info.CurrExChngBase = .CurrExChngBase
                                    End With
                                Case DocumentType.MTOverheadExpDoc
                                    _MTOverheadExp = BOS.CS.LoadDocument(row.fDocType, row.ISN)
                                    With _MTOverheadExp
                                        Info.InvoiceNumber = .InvoiceNumber : Info.InvoiceDate = .InvoiceDate
                                        Info.Summ = .Summ : Info.SummVAT = .SummVAT : Info.VATType = .VATType : Info.CurrExChngRate = .CurrExChngRate : Info.CurrExChngBase = .CurrExChngBase
                                    End With
                            End Select

                            ' Same one-time confirmation as for cash-in. An empty
                            ' Info.PartnerSyntAcc leaves the reference unset, so the next
                            ' non-empty account becomes the reference without a prompt.
                            If String.IsNullOrWhiteSpace(PartnerSyntAcc) Then
                                PartnerSyntAcc = Info.PartnerSyntAcc
                            ElseIf PartnerSyntAcc <> Info.PartnerSyntAcc AndAlso Not IsDiffPartner Then
                                If Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ErrDifferentPartnerSyntAcc, CommonConst.ProgramName,
                                                       MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                                IsDiffPartner = True
                            End If
                            ' The first invoice number is wrapped in the AccordanceWithInvoices
                            ' format; later ones are appended as ", number". Each number is
                            ' followed by ", " DateShort and the date when one exists. Rows
                            ' without an invoice number add nothing.
                            If String.IsNullOrWhiteSpace(InvoiceNumber) Then
                                If Not String.IsNullOrWhiteSpace(Info.InvoiceNumber) Then
                                    InvoiceNumber = String.Format(Core.Resources.AccordanceWithInvoices, Info.InvoiceNumber)
                                    If Info.InvoiceDate.HasValue Then InvoiceNumber &= ", " & Core.Resources.DateShort & " " & Info.InvoiceDate.FormatDDMMYY
                                End If
                            Else
                                If Not String.IsNullOrWhiteSpace(Info.InvoiceNumber) Then
                                    InvoiceNumber &= ", " & Info.InvoiceNumber
                                    If Info.InvoiceDate.HasValue Then InvoiceNumber &= ", " & Core.Resources.DateShort & " " & Info.InvoiceDate.FormatDDMMYY
                                End If
                            End If
                            Dim summ As Decimal = Info.Summ
                            ' When VATType is "1" the VAT is added on top, e.g. Summ 1000 and
                            ' SummVAT 180 give 1180, which then feeds both totals.
                            If Info.VATType = "1" Then summ += Info.SummVAT
                            If docCurrCode = BOS.NCC Then
                                NationalDocCommon += summ
                            Else
                                ' Foreign-currency sums are converted and rounded per document, so
                                ' the national total can differ slightly from converting TotalSumm
                                ' once.
                                NationalDocCommon += ((summ * Info.CurrExChngRate) / Info.CurrExChngBase).RoundAs(2)
                            End If
                            TotalSumm += summ
                        End If
                    Next
                    ' The base document is chosen by kind, not by order: an MTIncome is preferred,
                    ' then a ReceivedService, then an MTOverheadExp.
                    If _MTIncome IsNot Nothing Then
                        modDocumentWindow.CreateNewPayOrdDocCommon(_MTIncome, TotalSumm, NationalDocCommon, InvoiceNumber)
                    ElseIf _ReceivedService IsNot Nothing Then
                        modDocumentWindow.CreateNewPayOrdDocCommon(_ReceivedService, TotalSumm, NationalDocCommon, InvoiceNumber)
                    ElseIf _MTOverheadExp IsNot Nothing Then
                        modDocumentWindow.CreateNewPayOrdDocCommon(_MTOverheadExp, TotalSumm, NationalDocCommon, InvoiceNumber)
                    End If
                Else
                    ' With one or no selected row, the focused row's document (if any) is opened
                    ' with zero totals and an empty invoice text.
                    Dim curr As DataRow = CurrentViewPanel.FocusedRow
                    If curr IsNot Nothing Then modDocumentWindow.CreateNewPayOrdDocCommon(BOS.CS.LoadDocument(curr.fDocType, curr.ISN), 0D, 0D, "")
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Shows a context menu offering MTInvoiceDoc and MTOverheadExpDoc types, built the same
        ''' way as the purchase menu.
        ''' </summary>
        Private Sub ShowNewDocumentsForMTInvoice()
            Try
                Dim menu As New System.Windows.Controls.ContextMenu
                menu.FontFamily = New FontFamily(Settings.GetFontFamily)
                menu.FontSize = Settings.GetFontSize

                Dim dtTypes As List(Of DocumentTypesRow) = BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT").Execute
                For Each dtTypeRow As DocumentTypesRow In dtTypes
                    If (CShort(dtTypeRow.fType)).Inlist(DocumentType.MTInvoiceDoc, DocumentType.MTOverheadExpDoc) Then
                        Dim item As New System.Windows.Controls.MenuItem
                        item.Header = dtTypeRow.fComment
                        item.Tag = dtTypeRow.fType
                        ' Clicks are routed to CreateNewDocumentsForMTInvoiceDoc, which receives
                        ' the item's fType through Tag.
                        AddHandler item.Click, AddressOf CreateNewDocumentsForMTInvoiceDoc
                        menu.Items.Add(item)
                    End If
                Next
                With menu
                    .ToolTip = Core.Resources.NewDocuments
                    .PlacementTarget = Settings.HostingEnvironment.LayoutManager
                    .Placement = Primitives.PlacementMode.Center
                    .VerticalOffset = 0
                    .HorizontalOffset = 0
                    .IsOpen = True
                End With
                menu = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub
    End Class
End Namespace
