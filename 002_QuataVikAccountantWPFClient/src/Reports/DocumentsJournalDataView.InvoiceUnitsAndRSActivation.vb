' Two journal commands act on material invoice rows, and the second also on material movement
' rows, taken from the panel's selected rows or, when nothing is selected, from its focused row.
' The first command checks that the chosen invoices agree on month, currency, rate, VAT type and
' buyer details. It then stores one unit invoice that sums them, links each invoice to it through
' BaseISN in the same transaction, and advances the stored unit number. The second command drops
' documents that already carry a waybill number or are draft or deleted, asks whether to also
' close, and sends each remaining document through eWayBillsClient. It counts the sends and
' collects errors in a report viewer. Both commands call Update on the panel for the documents
' they touched.
#Region " Imports "

Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports.DocumentsJournalDataProvider
Imports QuataVik.Core
Imports QuataVik.Core.GE
Imports QuataVik.Core.Stores
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE.GE

#End Region

Namespace Reports
    Partial Public Class DocumentsJournalDataView
        Inherits QuataVik.Core.UI.DataView(Of DataRow, BusinessObjectsServer)

#Region " Methods "
        ''' <summary>
        ''' Builds the invoice list and runs the consistency check before creation. Rows of any
        ''' other document type are skipped without notice. The selection message appears only when
        ''' no invoice remains. After a successful creation, each source invoice and the new unit
        ''' are updated in the panel so their rows show the new link.
        ''' </summary>
        Private Sub CreateNewMTInvoiceUnitGE()

            If Main.CurrentViewPanel Is Nothing Then
                Exit Sub
            End If

            Dim InvoiceGe As MTInvoiceGE
            Dim TaxInvoicesGe As New List(Of MTInvoiceGE)
            ' Stays 1 on the focused-row path, because only one row is considered there. It is
            ' used only to format the "not suitable" message.
            Dim CountOfSelected As Integer = 1

            If Not Main.CurrentViewPanel.GetSelectedAny Then
                Dim CurrentRow As DataRow = Main.CurrentViewPanel.FocusedRow
                If CurrentRow Is Nothing Then
                    Exit Sub
                End If

                With CurrentRow
                    If .fDocType = DocumentType.MTInvoiceDoc Then
                        InvoiceGe = New MTInvoiceGE(Main.BOS, .ISN)
                        If InvoiceGe IsNot Nothing Then
                            TaxInvoicesGe.Add(InvoiceGe)
                        End If
                    End If
                End With
            Else
                ' Counts every selected row, not just invoices, so the message reports what the
                ' user picked. For example, three selected rows with no invoice among them produce
                ' the message formatted with 3.
                CountOfSelected = Main.CurrentViewPanel.GetSelectedCount()
                For Each selectedRow As DataRow In Main.CurrentViewPanel.GetSelectedRows(Of DataRow)()
                    If selectedRow.fDocType = DocumentType.MTInvoiceDoc Then
                        InvoiceGe = New MTInvoiceGE(Main.BOS, selectedRow.ISN)
                        If InvoiceGe IsNot Nothing Then
                            TaxInvoicesGe.Add(InvoiceGe)
                        End If
                    End If
                Next selectedRow
            End If

            If TaxInvoicesGe.Count = 0 Then
                QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.SelectedDocsNotForCreateMTInvoiceUnitGE, CountOfSelected))
                Exit Sub
            End If

            Dim msg As String

            ' An empty or whitespace result means every check passed. Any other text is the reason
            ' for refusal and is shown as is.
            msg = CheckWayBillsForCreateMTInvoiceUnitGE(TaxInvoicesGe)
            If String.IsNullOrWhiteSpace(msg) Then
                Dim createdInvoiceGeISN As Guid

                ' createdInvoiceGeISN is filled by the callee through ByRef. The panel is
                ' refreshed only when the callee returns True.
                If CreateMTInvoiceUnitGEForWayBills(TaxInvoicesGe, createdInvoiceGeISN) Then
                    For Each curInvoice As MTInvoiceGE In TaxInvoicesGe
                        Main.CurrentViewPanel.Update(curInvoice.ISN, True)
                    Next curInvoice
                    Main.CurrentViewPanel.Update(createdInvoiceGeISN, True)
                End If
            Else
                QuataVik.Core.UI.MessageBox.Show(msg)
                Exit Sub
            End If
        End Sub

        ''' <summary>
        ''' Returns the first failure text found, or an empty string when all invoices qualify,
        ''' including for an empty list. Each invoice is first checked on its own: a material or
        ''' fixed-asset list with no waybill number, an existing InvoiceID or BaseISN link, and then
        ''' draft or deleted state. After that it is compared with the first invoice. Checking stops
        ''' at the first problem, so only one message is ever reported.
        ''' </summary>
        Private Function CheckWayBillsForCreateMTInvoiceUnitGE(ByVal TaxInvoices As List(Of MTInvoiceGE)) As String
            Dim firstDocDate As Date
            Dim firstCurrCode As String = ""
            Dim firstCurrExchngBase As Decimal = 0
            Dim firstCurrExchngRate As Decimal = 0
            Dim firstVATType As String = ""
            Dim firstBuyerCode As String = ""
            Dim firstBuyerName As String = ""
            Dim firstBuyerTaxCode As String = ""
            Dim firstBuyerBusinessAddress As String = ""

            Dim docDesc As String = ""

            For cnt As Integer = 0 To TaxInvoices.Count - 1
                With TaxInvoices(cnt)

                    docDesc = Main.BOS.CS.GetDocumentDescription(TaxInvoices(cnt), DocumentDescriptionMode.TypeDateNum)

                    ' An invoice whose list contains materials or fixed assets must already have a
                    ' waybill number before it can join a unit invoice.
                    If Main.BOS.CS.ExistsMaterialOrFA(.MTList) AndAlso String.IsNullOrWhiteSpace(.WayBillN) Then
                        Return $"{docDesc} {QuataVik.Core.GE.Resources.WayBillDocumentAbsentInRSGE}"
                    End If

                    ' A non-empty InvoiceID or BaseISN means the invoice is already tied to
                    ' another invoice. CreateMTInvoiceUnitGEForWayBills sets BaseISN, so an
                    ' invoice that was merged once is refused on a later attempt.
                    If Not String.IsNullOrWhiteSpace(.InvoiceID) OrElse
                       (.BaseISN <> Nothing AndAlso
                        .BaseISN <> Guid.Empty) Then

                        Return String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.ExistDocumentByBaseISN,
                                         QuataVik.Core.Resources.Invoice) + " " + docDesc
                    End If


                    If .IsDraftOrDeleted Then
                        If .IsDraft Then
                            Return $"{docDesc} {QuataVik.Core.GE.Resources.DocumentMustBeSavedNotDraft}"
                        Else
                            Return $"{docDesc} {QuataVik.Core.Resources.DocIsDeleted}"
                        End If
                    End If

                    ' The first invoice supplies the reference values and every later one is
                    ' compared against them. The strings are trimmed, so trailing spaces alone do
                    ' not count as a difference.
                    If cnt = 0 Then
                        firstDocDate = .DocDate
                        firstCurrCode = .CurrCode.Trim()
                        firstCurrExchngBase = .CurrExChngBase
                        firstCurrExchngRate = .CurrExchngRate
                        firstVATType = .VATType.Trim
                        firstBuyerCode = .BuyerCode.Trim
                        firstBuyerName = .BuyerName.Trim
                        firstBuyerTaxCode = .BuyerTaxCode.Trim
                        firstBuyerBusinessAddress = .BuyerBusinessAddress.Trim
                    Else
                        ' Only year and month are compared. Invoices dated the 3rd and the 28th of
                        ' one month pass, while 31 January and 1 February fail.
                        If firstDocDate.Year <> .DocDate.Year OrElse firstDocDate.Month <> .DocDate.Month Then
                            Return String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocumentHaveDifferenceRequisite, docDesc, QuataVik.Accountant.BusinessObjects.Resources.Resources.MonthYear)
                        End If
                        If firstCurrCode <> .CurrCode.Trim() Then
                            Return String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocumentHaveDifferenceRequisite, docDesc, QuataVik.Core.Resources.Curr)
                        End If
                        ' Base and rate must match exactly as decimals. Any difference, however
                        ' small, refuses the merge.
                        If firstCurrExchngBase <> .CurrExchngBase OrElse firstCurrExchngRate <> .CurrExchngRate Then
                            Return String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocumentHaveDifferenceRequisite, docDesc, QuataVik.Core.Resources.ExchangeRate)
                        End If
                        If firstVATType <> .VATType.Trim Then
                            Return String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocumentHaveDifferenceRequisite, docDesc, QuataVik.Core.Resources.AAH)
                        End If
                        ' A mismatch in either the buyer code or the buyer name is reported under
                        ' the same Buyer requisite.
                        If firstBuyerCode <> .BuyerCode.Trim OrElse firstBuyerName <> .BuyerName.Trim Then
                            Return String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocumentHaveDifferenceRequisite, docDesc, QuataVik.Core.Resources.Buyer)
                        End If
                        If firstBuyerTaxCode <> .BuyerTaxCode.Trim Then
                            Return String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocumentHaveDifferenceRequisite, docDesc, QuataVik.Core.Resources.OptionsTaxCode)
                        End If
                        If firstBuyerBusinessAddress <> .BuyerBusinessAddress.Trim Then
                            Return String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocumentHaveDifferenceRequisite, docDesc, QuataVik.Core.Resources.BusinessAddresses)
                        End If
                    End If

                End With
            Next cnt

            Return ""
        End Function

        ''' <summary>
        ''' Expects a non-empty list that has already passed CheckWayBillsForCreateMTInvoiceUnitGE.
        ''' Header fields are copied untrimmed from the first invoice, the sums are added from all
        ''' invoices, and the date is the latest invoice date. Returns True after showing a success
        ''' message. On failure it returns False once the error handler has run.
        ''' </summary>
        Private Function CreateMTInvoiceUnitGEForWayBills(ByVal TaxInvoices As List(Of MTInvoiceGE),
                                                      ByRef CreatedInvoiceUnitGEISN As Guid) As Boolean

            ' The wait cursor is cleared on both the error path and the success path before any
            ' message box appears.
            Mouse.OverrideCursor = Cursors.Wait

            With New MTInvoiceUnitGE(Main.BOS)

                Dim LastDocDate As Date
                Dim logType As String

                Dim CurInvoice As MTInvoiceGE = TaxInvoices(0)
                ' Takes the number stored in Params. That number is advanced only after the
                ' commit, so a failed attempt leaves it free for the next one.
                .DocNum = Main.BOS.Params.MTInvoiceUnitNumber
                LastDocDate = CurInvoice.DocDate
                .CurrCode = CurInvoice.CurrCode
                .CurrExchngBase = CurInvoice.CurrExchngBase
                .CurrExchngRate = CurInvoice.CurrExchngRate
                .VATType = CurInvoice.VATType
                .BuyerCode = CurInvoice.BuyerCode
                .BuyerName = CurInvoice.BuyerName
                .BuyerTaxCode = CurInvoice.BuyerTaxCode
                .BuyerBusinessAddress = CurInvoice.BuyerBusinessAddress
                .Comment = CurInvoice.Comment

                CurInvoice = Nothing

                ' Adds each invoice's Summ and SummVAT to the unit and tracks the latest date. For
                ' example, invoices dated the 5th with Summ 100 and the 20th with Summ 50 give a
                ' unit with Summ 150 dated the 20th.
                For Each tiGe As MTInvoiceGE In TaxInvoices
                    .Summ += tiGe.Summ
                    .SummVAT += tiGe.SummVAT
                    If tiGe.DocDate > LastDocDate Then
                        LastDocDate = tiGe.DocDate
                    End If
                Next tiGe

                .DocDate = LastDocDate

                logType = QuataVik.Accountant.BusinessObjects.Resources.Resources.CreatedUnitInvoiceDocument

                ' The unit and every relinked invoice are stored between BeginTrans and
                ' CommitTrans. Any exception is passed to Settings.ErrorHandler, and the method
                ' returns False.
                Try
                    Main.BOS.BeginTrans()
                    .Store(New StoreRequest)
                    ' The ISN is read after Store and written to the ByRef parameter before the
                    ' invoices are stored. If a later invoice store throws, the caller's variable
                    ' already holds this value, even though False is returned.
                    CreatedInvoiceUnitGEISN = .ISN

                    For Each tiGe As MTInvoiceGE In TaxInvoices
                        ' Points each source invoice at the new unit. This BaseISN is what the
                        ' consistency check rejects when the same invoice is chosen again.
                        tiGe.BaseISN = CreatedInvoiceUnitGEISN
                        tiGe.Store(New StoreRequest With {.DocLogComment = logType})
                    Next tiGe
                    Main.BOS.CommitTrans()
                    ' Derives the next number from the number just used, at length gLenDocNum.
                    ' This runs only after a successful commit.
                    Main.BOS.Params.MTInvoiceUnitNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
                Catch ex As Exception
                    Mouse.OverrideCursor = Nothing
                    Settings.ErrorHandler(ex)
                    Return False
                End Try

            End With

            Mouse.OverrideCursor = Nothing
            QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocumentSuccessfullyCreated, QuataVik.Core.Resources.Invoice))

            Return True
        End Function

        ''' <summary>
        ''' Collects invoices and movements and filters them through CheckWayBillsForActivateToRSGE.
        ''' It then asks in a dialog whether waybills should also be closed, with a default of no,
        ''' and passes everything to ActivateWayBillToRSGE. Rows are refreshed and a count message
        ''' is shown only when at least one waybill was activated. The error viewer is shown
        ''' whenever it holds errors.
        ''' </summary>
        Private Sub RSActivateWayBill()

            If Main.CurrentViewPanel Is Nothing Then
                Exit Sub
            End If

            Dim invoiceGe As MTInvoiceGE
            Dim moveGe As MTMoveGE
            Dim doclist As New List(Of Document)
            Dim CountOfSelected As Integer = 1

            If Not Main.CurrentViewPanel.GetSelectedAny Then
                Dim CurrentRow As DataRow = Main.CurrentViewPanel.FocusedRow
                If CurrentRow Is Nothing Then
                    Exit Sub
                End If

                With CurrentRow
                    If .fDocType = DocumentType.MTInvoiceDoc Then
                        invoiceGe = New MTInvoiceGE(Main.BOS, .ISN)
                        If invoiceGe IsNot Nothing Then
                            doclist.Add(invoiceGe)
                        End If
                    ElseIf .fDocType = DocumentType.MTMoveDoc Then
                        moveGe = New MTMoveGE(Main.BOS, .ISN)
                        If moveGe IsNot Nothing Then
                            doclist.Add(moveGe)
                        End If
                    End If
                End With
            Else
                CountOfSelected = Main.CurrentViewPanel.GetSelectedCount()
                For Each selectedRow As DataRow In Main.CurrentViewPanel.GetSelectedRows(Of DataRow)()
                    If selectedRow.fDocType = DocumentType.MTInvoiceDoc Then
                        invoiceGe = New MTInvoiceGE(Main.BOS, selectedRow.ISN)
                        If invoiceGe IsNot Nothing Then
                            doclist.Add(invoiceGe)
                        End If
                    ElseIf selectedRow.fDocType = DocumentType.MTMoveDoc Then
                        moveGe = New MTMoveGE(Main.BOS, selectedRow.ISN)
                        If moveGe IsNot Nothing Then
                            doclist.Add(moveGe)
                        End If
                    End If
                Next selectedRow
            End If

            ' For a multi-row selection the check removes unsuitable documents from doclist in
            ' place. The list sent afterwards can therefore be shorter than the one built here.
            If Not CheckWayBillsForActivateToRSGE(doclist, CountOfSelected) Then
                Exit Sub
            End If

            If doclist.Count = 0 Then
                Exit Sub
            End If

            Dim wnd = New DialogWindow(Nothing) With {.Name = "ActivateWayBill", .Caption = QuataVik.Core.Resources.ActivateWayBill}
            wnd.AddBooleanControl("IsAlsoClose", QuataVik.Core.GE.Resources.IsAlsoCloseWayBill, False)

            ' A dialog closed without a result gives Nothing, which GetValueOrDefault turns into
            ' False and so treats as a cancel.
            If Not wnd.ShowDialog().GetValueOrDefault() Then Exit Sub

            Dim isAlsoClosed As Boolean = CBool(wnd.Value("IsAlsoClose"))

            ' Passed ByRef, so the activation code may create the viewer. It can stay Nothing when
            ' no errors were recorded.
            Dim repViewer As EnumerateErrorsReportViewer = Nothing
            Dim CountOfActivatedWayBills As Integer = ActivateWayBillToRSGE(doclist, isAlsoClosed, repViewer)

            If CountOfActivatedWayBills > 0 Then
                ' Every document still in the list is refreshed, not just those whose activation
                ' succeeded.
                For Each selectedRow In doclist
                    Main.CurrentViewPanel.Update(selectedRow.ISN, True)
                Next selectedRow
                MessageBox.Show(String.Format(QuataVik.Core.GE.Resources.DocumentsExportedCount, CountOfActivatedWayBills),
                                QuataVik.Core.Resources.ActivateWayBill,
                                Windows.MessageBoxButton.OK,
                                Windows.MessageBoxImage.Information)
            End If

            ' Errors are shown even after a partial success, following the count message.
            If repViewer IsNot Nothing AndAlso
               repViewer.HasErrors Then

                repViewer.Show()

            End If

        End Sub

        ''' <summary>
        ''' Behaves differently for one document and for several. With exactly one, a waybill number
        ''' or a draft or deleted state shows a specific reason and returns False. With several,
        ''' unsuitable documents are dropped silently. An empty result shows the general message
        ''' with the original count. For example, a focused row that is neither an invoice nor a
        ''' movement leaves Docs empty, which reaches the general message formatted with 1.
        ''' </summary>
        Private Function CheckWayBillsForActivateToRSGE(ByVal Docs As List(Of Document), ByVal DocsCountAtFirst As Integer) As Boolean
            Dim msgres As String = ""
            If Docs.Count = 1 Then
                With Docs(0)
                    ' Any document that is not an invoice is cast to MTMoveGE, because the callers
                    ' add only these two types.
                    If .DocType = DocumentType.MTInvoiceDoc Then
                        msgres = DirectCast(Docs(0), MTInvoiceGE).WayBillN
                    Else
                        msgres = DirectCast(Docs(0), MTMoveGE).WayBillN
                    End If
                    If Not String.IsNullOrWhiteSpace(msgres) OrElse .IsDraftOrDeleted Then
                        If .IsDraftOrDeleted Then
                            MessageBox.Show(QuataVik.Core.GE.Resources.DocumentNotForExportToRSGE + vbNewLine + QuataVik.Core.GE.Resources.DocumentMustBeSavedNotDraft,
                                            QuataVik.Core.Resources.ActivateWayBill)
                        Else
                            MessageBox.Show(QuataVik.Core.GE.Resources.DocumentNotForExportToRSGE + vbNewLine + QuataVik.Core.GE.Resources.DocumentAlreadyExportedToRSGE,
                                            QuataVik.Core.Resources.ActivateWayBill)
                        End If
                        Return False
                    End If
                End With
            Else
                ' Runs backward so that removing an item does not shift the indices of items not
                ' yet visited.
                For i As Integer = Docs.Count - 1 To 0 Step -1
                    With Docs(i)
                        If .DocType = DocumentType.MTInvoiceDoc Then
                            msgres = DirectCast(Docs(i), MTInvoiceGE).WayBillN
                        Else
                            msgres = DirectCast(Docs(i), MTMoveGE).WayBillN
                        End If
                        If Not String.IsNullOrWhiteSpace(msgres) OrElse .IsDraftOrDeleted Then
                            Docs.Remove(Docs(i))
                        End If
                    End With
                Next i
            End If

            If Docs.Count = 0 Then
                QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Core.GE.Resources.SelectedDocumentsNotForExportToRSGE, DocsCountAtFirst))
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns how many waybills were activated. That count is raised through ByRef inside the
        ''' per-document ActivateOneWayBillToRSGE calls. Nothing is sent and 0 is returned when
        ''' CheckServiceUser fails. The client is disposed by Using on every path.
        ''' </summary>
        Private Function ActivateWayBillToRSGE(ByVal DocList As List(Of Document),
                                       ByVal IsAlsoClose As Boolean,
                                       ByRef repViewer As EnumerateErrorsReportViewer) As Integer
            Dim ActivatedWayBillCount As Integer = 0

            Dim RSIP As New RSIdentityProvider
            Using crs As New QuataVik.Core.GE.eWayBillsClient(Core.GE.eWayBillsClientBufferSize.Medium,
                                                             New Core.GE.RSIdentityCallback(AddressOf RSIP.GetRSIdentity))

                ' Fetches the identity through the RSIdentityProvider callback before the service
                ' user is checked.
                crs.GetUserIdentity()

                If crs.CheckServiceUser() Then
                    Dim ShowAdvancedSendTI As Boolean = True
                    Dim IsAdvancedSendTI As Boolean = False

                    ' Today's date without its time part, computed once, so every document in the
                    ' batch is sent with the same date even if the run crosses midnight.
                    Dim currRSDate As Date = DateSerial(Now.Year, Now.Month, Now.Day)

                    Mouse.OverrideCursor = Cursors.Wait

                    For Each doc In DocList
                        If doc.DocType = DocumentType.MTInvoiceDoc Then
                            ' The services question is asked once, at the first invoice, and the
                            ' answer applies to all later invoices. A list that holds only
                            ' movements never asks it, and IsAdvancedSendTI stays False.
                            If ShowAdvancedSendTI Then
                                IsAdvancedSendTI =
                                    (MessageBox.Show(QuataVik.Core.GE.Resources.ExportServicesToRS,
                                     QuataVik.Core.Resources.ActivateWayBill,
                                     Windows.MessageBoxButton.YesNo,
                                     Windows.MessageBoxImage.Question) = Windows.MessageBoxResult.Yes)
                                ShowAdvancedSendTI = False
                            End If
                            ActivateOneWayBillToRSGE(DirectCast(doc, MTInvoiceGE),
                                             IsAlsoClose,
                                             IsAdvancedSendTI,
                                             currRSDate,
                                             crs, repViewer, ActivatedWayBillCount)
                        Else
                            ActivateOneWayBillToRSGE(DirectCast(doc, MTMoveGE),
                                             IsAlsoClose,
                                             currRSDate,
                                             crs, repViewer, ActivatedWayBillCount)
                        End If
                    Next doc

                    Mouse.OverrideCursor = Nothing
                End If
            End Using
            ' Returns 0 when the service user check failed. Otherwise it returns the total counted
            ' by the per-document calls.
            Return ActivatedWayBillCount
        End Function

#End Region

    End Class
End Namespace
