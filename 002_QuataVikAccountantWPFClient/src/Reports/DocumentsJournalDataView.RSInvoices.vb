' Exports tax invoices and invoice units from the documents journal to the RS e-invoicing service.
' It either creates new service invoices or forwards invoices that were already created to the
' buyer. RSSendInvoice gathers the focused or selected journal rows and loads them as documents,
' screens them with CheckInvoicesForSendToRSGE, then hands invoices to RSSendInvoiceInner and
' invoice units to RSSendInvoiceUnitInner. The inner routines validate each document, store it
' locally inside a BOS transaction around the service call, and store it again with the service's
' invoice ID, number and state. Per-document failures go into an error report viewer passed ByRef,
' and successes are added to a shared ByRef counter so the caller can report one total.
Imports QuataVik.Accountant.BusinessObjects.Reports.DocumentsJournalDataProvider
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.GE.Common
Imports QuataVik.Accountant.BusinessObjects
Namespace Reports
Partial Public Class DocumentsJournalDataView
    Inherits DataView(Of DataRow, BusinessObjectsServer)

#Region "RSIntegration"
    ''' <summary>
    ''' Creates a service invoice for each MTInvoiceGE that passes validation and has no InvoiceID
    ''' yet, either from its waybill or by serializing the document, and optionally forwards it to
    ''' the buyer. Returns True only if this call created at least one invoice; CountExported is
    ''' increased rather than overwritten, so counts from several calls add up.
    ''' </summary>
    Private Function RSCreateInvoiceInner(TaxInvoices As List(Of MTInvoiceGE),
                                          IsAlsoSendToBuyer As Boolean,
                                          ByRef repViewer As EnumerateErrorsReportViewer,
                                          ByRef CountExported As Integer) As Boolean

        ' Counts invoices created by this call only; it is added to CountExported at the end.
        Dim _countExported As Integer = 0
        ' Supplies the credentials that both service clients request through the GetRSIdentity
        ' callback.
        Dim IDProvider As New Core.UI.GE.GE.RSIdentityProvider

        Dim RSinvState As eInvoicing.InvoiceStoreStatus
        Dim wayBill As Core.GE.eWayBills.WayBill
        Dim invoice As eInvoicing.Invoce
        Dim operatioName As String = ""
        Dim OperationDescription As String
        Dim hasServices As Boolean = False
        Dim invoiceID As Integer

        ' The waybills client serves the whole batch; documents that are serialized instead open a
        ' second, invoicing client for each document below.
        Using client As New Core.GE.eWayBillsClient(Core.GE.eWayBillsClientBufferSize.Big, AddressOf IDProvider.GetRSIdentity)
            client.GetUserIdentity()
            ' When the service user check fails, nothing is processed, no messages are added and
            ' the method returns False.
            If client.CheckServiceUser() Then
                Windows.Input.Mouse.OverrideCursor = Windows.Input.Cursors.Wait
                OperationDescription = ""
                ' Label under which every message for this batch is listed in the report viewer.
                operatioName = If(IsAlsoSendToBuyer,
                                  Core.GE.Resources.RSCreateInvoiceAndSendBuyer,
                                  Core.Resources.RSCreateInvoice)
                ' First day of the next month; documents dated on or after it are refused.
                ' Example: run on 15 March, maxDocDate is 1 April, so a document dated 31 March
                ' passes and one dated 1 April is rejected.
                Dim maxDocDate As Date = DateAdd(DateInterval.Month, 1, DateSerial(Now.Year, Now.Month, 1))
                For Each TaxInvoice In TaxInvoices
                    ' The returned value together with hasServices chooses between creating the
                    ' invoice from the waybill and serializing the document. hasServices is
                    ' declared outside the loop and set to False only once.
                    Dim invoiceHasServices As Boolean = BOS.CS.ExistsMaterialOrFA(TaxInvoice.MTList, hasServices)
                    ' The checks run in order; the first one that fails records a message and
                    ' skips the document, so later checks are not evaluated.
                    If String.IsNullOrWhiteSpace(TaxInvoice.ShippingType) Then
                        AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.ShippingTypeIsEmpty, TaxInvoice)
                    ElseIf TaxInvoice.ShippingType.Inlist(CStr(1), CStr(4), CStr(5)) Then
                        AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.ShippingTypeNotSupportForRS, TaxInvoice)
                    ElseIf Not String.IsNullOrWhiteSpace(TaxInvoice.InvoiceID) Then
                        AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.DocAlreadyCreateInvoice, TaxInvoice)
                    ElseIf TaxInvoice.BaseISN <> Nothing AndAlso TaxInvoice.BaseISN <> Guid.Empty Then
                        AddMessageToRepViewer(repViewer, operatioName, String.Format(BusinessObjects.Resources.Resources.ExistDocumentByBaseISN, Core.Resources.Invoice), TaxInvoice)
                    ElseIf TaxInvoice.VATType = "1" Then
                        AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.InvalidVATType, TaxInvoice)
                    ElseIf Not invoiceHasServices AndAlso String.IsNullOrWhiteSpace(TaxInvoice.BuyerTaxCode) Then
                        AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.EmptyBuyerTIN, TaxInvoice)
                    Else
                        ' In this branch the invoice is created at the service from the waybill.
                        ' The waybill is looked up by WayBillID, which creation also uses.
                        If invoiceHasServices AndAlso Not hasServices Then
                            ' The waybill path needs a WayBillID to look up the waybill on the
                            ' service.
                            If String.IsNullOrWhiteSpace(TaxInvoice.WayBillID) Then
                                AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.WayBillDocumentAbsentInRSGE, TaxInvoice)
                            Else
                                ' The waybill is refused if it already has an invoice (InvoiceId
                                ' above 0) or its status is -2.
                                wayBill = GetWayBill(IDProvider, TaxInvoice.WayBillID)
                                If wayBill.InvoiceId > 0 Then
                                    AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.DocAlreadyCreateInvoice, TaxInvoice)
                                ElseIf wayBill.Status = -2 Then
                                    AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.DocumentIsCanceled, TaxInvoice)
                                Else
                                    ' The local store, the service call and the second store share
                                    ' one transaction. Any exception rolls it back and becomes a
                                    ' report message, so one failing document does not stop the
                                    ' batch.
                                    Try
                                        BOS.BeginTrans()
                                        ' Stores the document first, keeping its draft flag, so it
                                        ' is saved locally before the service call.
                                        TaxInvoice.Store(New StoreRequest With {
                                                         .MakeDraft = TaxInvoice.IsDraft,
                                                         .StoreMode = StoreMode.All
                                                         })
                                        ' A result of 0 or less is treated as failure; the
                                        ' transaction is still committed, keeping only the first
                                        ' store.
                                        invoiceID = client.CreateInvoiceFromWayBill(CInt(TaxInvoice.WayBillID))
                                        If invoiceID > 0 Then
                                            TaxInvoice.InvoiceID = invoiceID.ToString
                                            ' Reads the new invoice back to get its series and
                                            ' number.
                                            invoice = GetInvoice(IDProvider, invoiceID, IsAlsoSendToBuyer, False, False)
                                            ' InvoiceN becomes the trimmed series, followed by a
                                            ' space and the number when the number is positive.
                                            ' Example: series "EA " and number 123 give "EA 123"
                                            ' and SendedToBuyerState, while number 0 leaves "EA"
                                            ' and CreatedState.
                                            TaxInvoice.InvoiceN = invoice.Series.Trim
                                            If invoice.Number > 0 Then
                                                TaxInvoice.InvoiceN = TaxInvoice.InvoiceN + " " + invoice.Number.ToString()
                                                TaxInvoice.RSInvoiceState = RSInvoiceStates.SendedToBuyerState
                                                OperationDescription = Core.GE.Resources.RSCreateInvoiceAndSendBuyer
                                            Else
                                                TaxInvoice.RSInvoiceState = RSInvoiceStates.CreatedState
                                                OperationDescription = Core.Resources.RSCreateInvoice
                                            End If
                                            ' The second store records the service ID, number and
                                            ' state, and writes OperationDescription to the
                                            ' document log.
                                            TaxInvoice.Store(New StoreRequest With {
                                                             .DocLogComment = OperationDescription
                                                             })
                                            _countExported = _countExported + 1
                                        Else
                                            AddMessageToRepViewer(repViewer, operatioName, "UnKnown Error.", TaxInvoice)
                                        End If
                                        BOS.CommitTrans()
                                    Catch ex As Exception
                                        BOS.RollBackTrans()
                                        AddMessageToRepViewer(repViewer, operatioName, ex.Message, TaxInvoice)
                                    End Try
                                End If
                            End If
                        Else
                            ' Cleared by the waybill checks below so that serialization is skipped
                            ' without adding a second message.
                            Dim continueEnabled As Boolean = True
                            ' Here the document is serialized; a WayBillID is still required when
                            ' the MT list check returned True.
                            If invoiceHasServices AndAlso String.IsNullOrWhiteSpace(TaxInvoice.WayBillID) Then
                                AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.WayBillDocumentAbsentInRSGE, TaxInvoice)
                            Else
                                ' Opened for each document and disposed in the Finally block
                                ' whatever happens inside.
                                Dim clientInvoice As New Core.GE.eInvoicingClient(Core.GE.eWayBillsClientBufferSize.Big, AddressOf IDProvider.GetRSIdentity)
                                Try
                                    clientInvoice.GetUserIdentity()
                                    ' If this client's service user check fails, the document is
                                    ' skipped without a message.
                                    If clientInvoice.CheckServiceUser Then
                                        Try
                                            ' Uses the first-of-next-month limit computed before
                                            ' the loop.
                                            If TaxInvoice.DocDate >= maxDocDate Then
                                                AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.DocMonthCannotExceedCurrentMonth, TaxInvoice)
                                            Else
                                                ' Same waybill checks as the waybill path; on
                                                ' success the waybill is later linked to the new
                                                ' invoice.
                                                If invoiceHasServices AndAlso Not String.IsNullOrWhiteSpace(TaxInvoice.WayBillID) Then
                                                    wayBill = GetWayBill(IDProvider, TaxInvoice.WayBillID)
                                                    If wayBill.InvoiceId > 0 Then
                                                        AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.DocAlreadyCreateInvoice, TaxInvoice)
                                                        continueEnabled = False
                                                    ElseIf wayBill.Status = -2 Then
                                                        AddMessageToRepViewer(repViewer, operatioName, Core.GE.Resources.DocumentIsCanceled, TaxInvoice)
                                                        continueEnabled = False
                                                    End If
                                                End If
                                                If continueEnabled Then
                                                    ' Builds the service invoice object before the
                                                    ' transaction starts; the third argument is computed
                                                    ' by IncludeServices from the document and its
                                                    ' WayBillID.
                                                    invoice = BOS.CS.SerializeOneInvoice(TaxInvoice, False, IncludeServices(IDProvider, TaxInvoice, TaxInvoice.WayBillID), 0)
                                                    BOS.BeginTrans()
                                                    TaxInvoice.Store(New StoreRequest With {
                                                                     .MakeDraft = TaxInvoice.IsDraft,
                                                                     .StoreMode = StoreMode.All
                                                                     })
                                                    ' Only Successed counts as created. GoodsFailed and
                                                    ' any other status add a message, and the
                                                    ' transaction is still committed with only the first
                                                    ' store.
                                                    RSinvState = clientInvoice.StoreInvoice(invoice, True)
                                                    If RSinvState = eInvoicing.InvoiceStoreStatus.Successed Then
                                                        ' The Id is read from the same invoice object that
                                                        ' was passed to StoreInvoice.
                                                        invoiceID = invoice.Id
                                                        TaxInvoice.InvoiceID = invoiceID.ToString
                                                        If Not String.IsNullOrWhiteSpace(TaxInvoice.WayBillID) Then
                                                            ' Links the waybill to the new invoice on the
                                                            ' service when the document has one.
                                                            ReferWayBillToInvoice(IDProvider, CInt(TaxInvoice.WayBillID), invoiceID)
                                                        End If
                                                        If IsAlsoSendToBuyer Then
                                                            ' The status change comes before the read-back, so
                                                            ' the series and number read below are taken after
                                                            ' forwarding.
                                                            clientInvoice.ChangeInvoiceStatus(invoiceID, eInvoicing.InvoiceStatus.Forwarded)
                                                        End If
                                                        ' Same series and number handling as the waybill
                                                        ' path: a positive number means SendedToBuyerState,
                                                        ' otherwise CreatedState.
                                                        invoice = clientInvoice.GetInvoice(invoiceID, False, False)
                                                        TaxInvoice.InvoiceN = invoice.Series.Trim
                                                        If invoice.Number > 0 Then
                                                            TaxInvoice.InvoiceN = TaxInvoice.InvoiceN + " " + invoice.Number.ToString()
                                                            TaxInvoice.RSInvoiceState = RSInvoiceStates.SendedToBuyerState
                                                            OperationDescription = Core.GE.Resources.RSCreateInvoiceAndSendBuyer
                                                        Else
                                                            TaxInvoice.RSInvoiceState = RSInvoiceStates.CreatedState
                                                            OperationDescription = Core.Resources.RSCreateInvoice
                                                        End If
                                                        TaxInvoice.Store(New StoreRequest With {
                                                                         .DocLogComment = OperationDescription
                                                                         })
                                                        _countExported = _countExported + 1
                                                    ElseIf RSinvState = eInvoicing.InvoiceStoreStatus.GoodsFailed Then
                                                        AddMessageToRepViewer(repViewer, operatioName, "Goods failed Error", TaxInvoice)
                                                    Else
                                                        AddMessageToRepViewer(repViewer, operatioName, "UnKnown Error.", TaxInvoice)
                                                    End If
                                                    BOS.CommitTrans()
                                                End If
                                            End If
                                        Catch ex As Exception
                                            BOS.RollBackTrans()
                                            AddMessageToRepViewer(repViewer, operatioName, ex.Message, TaxInvoice)
                                        End Try
                                    End If
                                Finally
                                    ' Disposes through IDisposable, so the per-document client is
                                    ' released even when the checks or the service call throw.
                                    If clientInvoice IsNot Nothing Then
                                        DirectCast(clientInvoice, IDisposable).Dispose()
                                    End If
                                End Try
                            End If
                        End If
                    End If
                Next
                ' Restores the default cursor after the batch; this line runs only when the loop
                ' completes.
                Windows.Input.Mouse.OverrideCursor = Nothing
            End If
        End Using
        CountExported = CountExported + _countExported
        Return _countExported <> 0
    End Function

    ''' <summary>
    ''' Sends the focused journal row, or all selected rows, to the service by forwarding their
    ''' existing service invoices to the buyer. Rows of types other than MTInvoiceDoc and
    ''' MTInvoiceUnitGEDoc are ignored. Afterwards the affected journal rows are refreshed, and a
    ''' summary and an error report are shown.
    ''' </summary>
    Private Sub RSSendInvoice()

        If Main.CurrentViewPanel IsNot Nothing Then

            Dim TaxInvoice As MTInvoiceGE
            Dim InvoiceUnit As MTInvoiceUnitGE
            Dim TaxInvoices As New List(Of MTInvoiceGE)
            Dim InvoiceUnits As New List(Of MTInvoiceUnitGE)
            ' Number of rows the user picked, including rows of other types; it is used only in
            ' the message shown when none of them qualifies.
            Dim TaxInvoicesCount As Integer = 1
            ' With no multi-selection, only the focused row is used.
            If Not Main.CurrentViewPanel.GetSelectedAny Then
                Dim row As DataRow = CType(Main.CurrentViewPanel.FocusedRow, DataRow)
                If row IsNot Nothing Then
                    Dim docRow As DataRow = row
                    If docRow.fDocType = DocumentType.MTInvoiceDoc Then
                        TaxInvoice = New MTInvoiceGE(BOS, docRow.ISN)
                        If TaxInvoice IsNot Nothing Then TaxInvoices.Add(TaxInvoice)
                    ElseIf docRow.fDocType = DocumentType.MTInvoiceUnitGEDoc Then
                        InvoiceUnit = New MTInvoiceUnitGE(BOS, docRow.ISN)
                        If InvoiceUnit IsNot Nothing Then InvoiceUnits.Add(InvoiceUnit)
                    End If
                    docRow = Nothing
                End If
            Else
                ' With a selection, every selected row is considered and the count is the
                ' selection size.
                TaxInvoicesCount = Main.CurrentViewPanel.GetSelectedCount
                Dim rows = Main.CurrentViewPanel.GetSelectedRows(Of DataRow)()
                For Each docRow As DataRow In rows
                    If docRow.fDocType = DocumentType.MTInvoiceDoc Then
                        TaxInvoice = New MTInvoiceGE(BOS, docRow.ISN)
                        If TaxInvoice IsNot Nothing Then TaxInvoices.Add(TaxInvoice)
                    ElseIf docRow.fDocType = DocumentType.MTInvoiceUnitGEDoc Then
                        InvoiceUnit = New MTInvoiceUnitGE(BOS, docRow.ISN)
                        If InvoiceUnit IsNot Nothing Then InvoiceUnits.Add(InvoiceUnit)
                    End If
                    docRow = Nothing
                Next
            End If
            ' Both kinds are merged into one Document list so they can be screened together.
            Dim TaxInvs As New List(Of Document)
            For Each taxInv As Document In TaxInvoices
                TaxInvs.Add(taxInv)
            Next
            For Each taxInv As Document In InvoiceUnits
                TaxInvs.Add(taxInv)
            Next

            ' Screening works on TaxInvs; the two typed lists below are passed to the inner
            ' routines as loaded, and those routines check each document themselves.
            If CheckInvoicesForSendToRSGE(TaxInvs, TaxInvoicesCount) Then
                ' Starts as Nothing and is shared ByRef by both inner calls, so messages from
                ' invoices and invoice units end up in one report.
                Dim repViewer As EnumerateErrorsReportViewer = Nothing
                Dim CountExported As Integer = 0

                ' Rows are refreshed only when at least one invoice was sent; then every loaded
                ' invoice row is refreshed.
                If TaxInvoices.Count <> 0 AndAlso RSSendInvoiceInner(TaxInvoices, repViewer, CountExported) Then
                    For Each sentInvoice In TaxInvoices
                        Main.CurrentViewPanel.Update(sentInvoice.ISN, True)
                    Next
                End If
                ' For invoice units, each referenced waybill document row is refreshed as well as
                ' the unit's own row.
                If InvoiceUnits.Count <> 0 AndAlso RSSendInvoiceUnitInner(InvoiceUnits, repViewer, CountExported) Then
                    For Each sentUnit In InvoiceUnits
                        For Each item In sentUnit.WayBillList
                            Main.CurrentViewPanel.Update(item.WayBillDocISN, True)
                        Next
                        Main.CurrentViewPanel.Update(sentUnit.ISN, True)
                    Next
                End If
                ' One total covers both invoices and invoice units.
                If (CountExported <> 0) Then
                    MessageBox.Show(
                        String.Format(Core.Resources.TaxInvExportedCount, CountExported),
                        Core.Resources.ExportToXmlInvoices,
                        Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information
                    )
                End If
                ' The Nothing check covers a batch in which no message was recorded.
                If repViewer IsNot Nothing AndAlso repViewer.HasErrors Then repViewer.Show(False, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Screens documents before sending: each must be saved (not draft or deleted) and must already
    ''' carry a service InvoiceID. A single document that fails gets a specific message and False.
    ''' In a list of several, failing documents are removed without a message, and False is returned
    ''' only if none remain.
    ''' </summary>
    Private Function CheckInvoicesForSendToRSGE(TaxInvoices As List(Of Document), ByVal TaxInvoicesCountAtFirst As Integer) As Boolean
        ' Holds the document's InvoiceID, which is read according to its type below.
        Dim WayBillID As String = ""
        If (TaxInvoices.Count = 1) Then
            Dim doc As Document = TaxInvoices.Item(0)
            If doc.IsDraftOrDeleted Then
                MessageBox.Show(
                    Core.GE.Resources.InvoiceNotForExportToRSGE + vbNewLine + Core.GE.Resources.DocumentMustBeSavedNotDraft,
                    Core.Resources.RSSendInvoice
                )
                Return False
            Else
                ' Anything that is not an MTInvoiceDoc is cast to MTInvoiceUnitGE, matching the
                ' two types RSSendInvoice loads.
                If TaxInvoices.Item(0).DocType = DocumentType.MTInvoiceDoc Then
                    WayBillID = DirectCast(TaxInvoices.Item(0), MTInvoiceGE).InvoiceID
                Else
                    WayBillID = DirectCast(TaxInvoices.Item(0), MTInvoiceUnitGE).InvoiceID
                End If
                If String.IsNullOrWhiteSpace(WayBillID) Then
                    MessageBox.Show(
                        Core.GE.Resources.InvoiceNotForExportToRSGE + vbNewLine + Core.GE.Resources.DocIsNotCreateInvoice,
                        Core.Resources.RSSendInvoice
                    )
                    Return False
                End If
            End If
        Else
            For I As Integer = TaxInvoices.Count - 1 To 0 Step -1
                Dim doc As Document = TaxInvoices.Item(I)
                If TaxInvoices.Item(I).DocType = DocumentType.MTInvoiceDoc Then
                    WayBillID = DirectCast(TaxInvoices.Item(I), MTInvoiceGE).InvoiceID
                Else
                    WayBillID = DirectCast(TaxInvoices.Item(I), MTInvoiceUnitGE).InvoiceID
                End If
                If doc.IsDraftOrDeleted OrElse String.IsNullOrWhiteSpace(WayBillID) Then
                    TaxInvoices.Remove(TaxInvoices.Item(I))
                End If
            Next
        End If
        ' Example: three selected rows that are all drafts leave an empty list, and the message is
        ' formatted with 3.
        If TaxInvoices.Count = 0 Then
            MessageBox.Show(String.Format(Core.GE.Resources.SelectedInvoicesNotForExportToRSGE, TaxInvoicesCountAtFirst))
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Forwards service invoices that were already created to the buyer. Each MTInvoiceGE must have
    ''' an InvoiceID and an RSInvoiceState not above 1, and its service invoice must be in status 0;
    ''' the status is then changed to Forwarded and the document is stored with the returned series
    ''' and number. Returns True only if this call forwarded at least one invoice, adding its count
    ''' to CountExported.
    ''' </summary>
    Private Function RSSendInvoiceInner(TaxInvoices As List(Of MTInvoiceGE),
                                        ByRef repViewer As EnumerateErrorsReportViewer,
                                        ByRef CountExported As Integer) As Boolean

        Dim _CountExported As Integer = 0
        Dim IDProvider As New Core.UI.GE.GE.RSIdentityProvider

        Dim invoince1 As eInvoicing.Invoce
        Dim OperationDescription As String
        Dim invoiceID As Integer

        Using client As New Core.GE.eInvoicingClient(Core.GE.eWayBillsClientBufferSize.Big, AddressOf IDProvider.GetRSIdentity)
            client.GetUserIdentity()
            ' As in RSCreateInvoiceInner, a failed service user check skips the whole batch
            ' without messages.
            If client.CheckServiceUser Then
                Windows.Input.Mouse.OverrideCursor = Windows.Input.Cursors.Wait
                OperationDescription = Core.Resources.RSSendInvoice
                ' The checks run in order; the first one that fails records a message and skips
                ' the document.
                For Each taxInvoice In TaxInvoices
                    If String.IsNullOrWhiteSpace(taxInvoice.ShippingType) Then
                        AddMessageToRepViewer(repViewer, OperationDescription, Core.GE.Resources.ShippingTypeIsEmpty, taxInvoice)
                    ElseIf taxInvoice.ShippingType.Inlist(CStr(1), CStr(4), CStr(5)) Then
                        AddMessageToRepViewer(repViewer, OperationDescription, Core.GE.Resources.ShippingTypeNotSupportForRS, taxInvoice)
                    ElseIf String.IsNullOrWhiteSpace(taxInvoice.InvoiceID) Then
                        AddMessageToRepViewer(repViewer, OperationDescription, Core.GE.Resources.DocIsNotCreateInvoice, taxInvoice)
                    ElseIf taxInvoice.BaseISN <> Nothing AndAlso taxInvoice.BaseISN <> Guid.Empty Then
                        AddMessageToRepViewer(repViewer, OperationDescription, String.Format(BusinessObjects.Resources.Resources.ExistDocumentByBaseISN, Core.Resources.Invoice), taxInvoice)
                    ElseIf taxInvoice.RSInvoiceState > 1 Then
                        AddMessageToRepViewer(repViewer, OperationDescription, Core.GE.Resources.DocAlreadySendInvoice, taxInvoice)
                    Else
                        ' The store, status change and second store run inside one transaction; an
                        ' exception rolls it back and is reported, and the loop continues with the
                        ' next document.
                        Try
                            BOS.BeginTrans()
                            taxInvoice.Store(New StoreRequest With {
                                             .MakeDraft = taxInvoice.IsDraft,
                                             .StoreMode = StoreMode.All
                                             })
                            ' A non-numeric InvoiceID makes CInt throw, which is caught, rolled
                            ' back and reported like any other error.
                            invoiceID = CInt(taxInvoice.InvoiceID)
                            If invoiceID > 0 Then
                                ' Only a service invoice in status 0 is forwarded. Nothing, 7, -1
                                ' and any other non-zero status each get their own message, and
                                ' the transaction is still committed with only the first store.
                                invoince1 = client.GetInvoice(invoiceID, False, False)
                                If invoince1 Is Nothing Then
                                    AddMessageToRepViewer(repViewer, OperationDescription, Core.GE.Resources.InvoiceDocumentAbsentInRSGE, taxInvoice)
                                ElseIf invoince1.Status = 7 Then
                                    AddMessageToRepViewer(repViewer, OperationDescription, Core.GE.Resources.DocumentIsCanceled, taxInvoice)
                                ElseIf invoince1.Status = -1 Then
                                    AddMessageToRepViewer(repViewer, OperationDescription, Core.GE.Resources.DocumentIsDeleted, taxInvoice)
                                ElseIf invoince1.Status <> 0 Then
                                    AddMessageToRepViewer(repViewer, OperationDescription, Core.GE.Resources.DocumentIsNotCreatedState, taxInvoice)
                                Else
                                    client.ChangeInvoiceStatus(invoiceID, eInvoicing.InvoiceStatus.Forwarded)
                                    ' Read back after forwarding to get the series and number.
                                    invoince1 = client.GetInvoice(invoiceID, False, False)
                                    taxInvoice.InvoiceN = invoince1.Series.Trim
                                    ' With a number of 0 the state is left unchanged, yet the
                                    ' document is still stored and counted.
                                    If invoince1.Number > 0 Then
                                        taxInvoice.InvoiceN = taxInvoice.InvoiceN + " " + invoince1.Number.ToString()
                                        taxInvoice.RSInvoiceState = RSInvoiceStates.SendedToBuyerState
                                    End If
                                    taxInvoice.Store(New StoreRequest With {
                                                     .DocLogComment = OperationDescription
                                                     })
                                    _CountExported = _CountExported + 1
                                End If
                            Else
                                AddMessageToRepViewer(repViewer, OperationDescription, "UnKnown Error.", taxInvoice)
                            End If
                            BOS.CommitTrans()
                        Catch ex As Exception
                            BOS.RollBackTrans()
                            AddMessageToRepViewer(repViewer, OperationDescription, ex.Message, taxInvoice)
                        End Try
                    End If
                Next
                ' Restores the default cursor; this line runs only when the loop completes.
                Windows.Input.Mouse.OverrideCursor = Nothing
            End If
        End Using
        CountExported = CountExported + _CountExported
        Return _CountExported <> 0
    End Function

#End Region

End Class
End Namespace
