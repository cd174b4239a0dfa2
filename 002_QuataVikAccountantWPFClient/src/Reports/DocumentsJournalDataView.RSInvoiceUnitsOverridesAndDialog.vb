' Sends selected tax-invoice documents of the journal to the eInvoicing service and fills in the
' partial journal view's overrides and parameter dialog. RSCreateInvoiceUnitInner and
' RSSendInvoiceUnitInner take a list of documents and give each one its own local transaction.
' They write the invoice ID, number and state back to the document and to every linked waybill
' document, add a message for each rejected or failed document to the shared report viewer, and
' add the success count to the caller's counter. The remaining overrides supply drop-down keys and
' values, the transactions panel and the child-documents window, while the nested dialog builds
' the filter controls from the view's report-type flags.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceGE
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.InvoiceRowEngine
Imports QuataVik.Accountant.BusinessObjects.POEngine
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core.UI.GE.GE
Imports System.Windows.Controls
Imports QuataVik.Core.GE
Imports QuataVik.Accountant.WPFClient.Documents
Imports System.Windows.Input
Imports eInvoicing
Imports System.Windows
Imports QuataVik.Core.UI.GE

Namespace Reports
Partial Class DocumentsJournalDataView
    Inherits DataView(Of DocumentsJournalDataProvider.DataRow, BusinessObjectsServer)

#Region "Overrides"

#Region "Refer Documents filter Overrides"

    ''' <summary>
    ''' Returns True when at least one document got an invoice in this call. A document's invoice
    ''' comes from its first waybill that has a waybill ID, or, failing that, is built and stored
    ''' from the document itself. Documents rejected before the transaction opens are reported and
    ''' skipped, and the loop continues with the next document.
    ''' </summary>
    Private Function RSCreateInvoiceUnitInner(TaxInvoices As List(Of MTInvoiceUnitGE), IsAlsoSendToBuyer As Boolean, ByRef repViewer As EnumerateErrorsReportViewer, ByRef CountExported As Integer) As Boolean
        ' Counts only documents whose invoice ID was obtained and written back during this call,
        ' so the return value reflects this call alone even when the caller passes in an
        ' accumulated CountExported.
        Dim CountSuccessExport = 0
        ' A single identity provider is shared by the invoicing client and each waybill client
        ' opened inside the loop, so both services are called under the same credentials callback.
        Dim RSIdentity As New RSIdentityProvider

        ' The Using block disposes the client after the loop; if CheckServiceUser fails, no
        ' document is processed or reported and the function returns False.
        Using eInvoiceClient As Core.GE.eInvoicingClient = New eInvoicingClient(Core.GE.eWayBillsClientBufferSize.Big, AddressOf RSIdentity.GetRSIdentity)
            eInvoiceClient.GetUserIdentity()
            If eInvoiceClient.CheckServiceUser() Then
                Mouse.OverrideCursor = Cursors.Wait


                Dim InvoiceStoreStatus As InvoiceStoreStatus

                Dim Invoice As Invoce
                Dim DocLogComment = ""
                ' Picks the report-viewer caption to match the requested action, so messages from
                ' this run say whether forwarding to the buyer was also asked for.
                Dim MTCaption = If(IsAlsoSendToBuyer, Core.GE.Resources.RSCreateInvoiceAndSendBuyer, Core.Resources.RSCreateInvoice)

                Dim IsAlsoWayBillExists As Boolean
                Dim IsOnlyFA As Boolean

                ' Each document is handled on its own, so one failure does not stop the rest of
                ' the batch.
                For Each objDoc As MTInvoiceUnitGE In TaxInvoices
                    Dim InvoiceId As Integer = 0
                    ' -1 means no invoice was created from a waybill; otherwise this holds the
                    ' waybill ID that was used, so the linking loop below can skip that waybill.
                    Dim jWayBillID As Integer = -1

                    ' The MT list has to be loaded before the existence check on the next line
                    ' reads objDoc.MTList.
                    objDoc.LoadMTList()
                    ' IsOnlyFA is passed to this check and read later to decide whether the
                    ' waybill route is tried at all.
                    IsAlsoWayBillExists = Main.BOS.CS.ExistsMaterialOrFA(objDoc.MTList, IsOnlyFA)

                    ' A document that already carries an invoice ID is never sent twice; it is
                    ' only reported.
                    If Not String.IsNullOrWhiteSpace(objDoc.InvoiceID) Then
                        AddMessageToRepViewer(repViewer, MTCaption, Core.GE.Resources.DocAlreadyCreateInvoice, objDoc)

                    Else
                        ' Documents whose VATType equals "1" are rejected with the InvalidVATType
                        ' message before any storing happens.
                        If objDoc.VATType = "1" Then
                            AddMessageToRepViewer(repViewer, MTCaption, Core.GE.Resources.InvalidVATType, objDoc)

                        ElseIf Not IsAlsoWayBillExists AndAlso String.IsNullOrWhiteSpace(objDoc.BuyerTaxCode) Then
                            ' A buyer tax code is required only when the document has no linked
                            ' material or FA content; with such content an empty buyer code passes
                            ' this check.
                            AddMessageToRepViewer(repViewer, MTCaption, Core.GE.Resources.EmptyBuyerTIN, objDoc)

                        Else
                            ' Any exception from the rest of the document's processing rolls back
                            ' the local transaction and records ex.Message for that document.
                            Try
                                Main.BOS.BeginTrans()
                                ' Saves the document, keeping its draft flag, inside the
                                ' transaction before anything is sent to the services.
                                objDoc.Store(New StoreRequest() With {.MakeDraft = objDoc.IsDraft, .StoreMode = StoreMode.All})
                                ' The waybill route is tried only when the content is not only FA
                                ' and at least one waybill row is linked.
                                If IsAlsoWayBillExists AndAlso Not IsOnlyFA AndAlso objDoc.WayBillList.Count > 0 Then
                                    Using eWayBillClient As eWayBillsClient = New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf RSIdentity.GetRSIdentity)
                                        eWayBillClient.GetUserIdentity()

                                        If eWayBillClient.CheckServiceUser Then
                                            For Each objWayBillRow In objDoc.WayBillList
                                                ' Only the first waybill row with a non-blank ID is
                                                ' used; Exit For stops the search once the service
                                                ' has been asked to build the invoice from it.
                                                If Not String.IsNullOrWhiteSpace(objWayBillRow.WayBillID) Then
                                                    jWayBillID = objWayBillRow.WayBillID
                                                    InvoiceId = eWayBillClient.CreateInvoiceFromWayBill(jWayBillID)
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End Using
                                End If
                                ' Reached when the waybill route was skipped or returned zero or a
                                ' negative ID; the invoice is then built from the document.
                                If InvoiceId <= 0 Then
                                    ' Reset so the linking loop below treats every waybill as not
                                    ' yet referred, since none produced this invoice.
                                    jWayBillID = -1
                                    ' Collects service lines from the linked waybills to be
                                    ' included in the serialized invoice.
                                    Dim Goods As New List(Of Good)
                                    For Each objWayBillRow In objDoc.WayBillList
                                        Dim objWaybill As MTInvoiceGE = Main.BOS.CS.LoadDocument(objWayBillRow.WayBillDocISN)
                                        ' Each waybill's services are added only when
                                        ' IncludeServices approves that waybill and its waybill
                                        ' ID.
                                        If IncludeServices(RSIdentity, objWaybill, objWayBillRow.WayBillID) Then
                                            Main.BOS.CS.AddServicesToInvoiceUnitGE(objWaybill, Goods)
                                        End If
                                    Next

                                    Invoice = Main.BOS.CS.SerializeOneInvoiceUnitGE(objDoc, Goods)
                                    ' Only a Successed status yields an ID; GoodsFailed adds its
                                    ' own message, and any other status leaves InvoiceId at zero
                                    ' so the "UnKnown Error." branch below reports it.
                                    InvoiceStoreStatus = eInvoiceClient.StoreInvoice(Invoice, True)
                                    If InvoiceStoreStatus = InvoiceStoreStatus.Successed Then
                                        InvoiceId = Invoice.Id
                                    ElseIf InvoiceStoreStatus = InvoiceStoreStatus.GoodsFailed Then
                                        AddMessageToRepViewer(repViewer, MTCaption, "Goods failed Error", objDoc)
                                    End If
                                End If

                                ' A positive ID from either route marks success; zero or below
                                ' falls to the "UnKnown Error." message.
                                If InvoiceId > 0 Then
                                    objDoc.InvoiceID = InvoiceId.ToString
                                    For Each objWayBillRow In objDoc.WayBillList
                                        ' Skips blank waybill IDs and the waybill that produced
                                        ' the invoice. Example: waybills 501 and 502, invoice
                                        ' created from 501, so jWayBillID = 501 and only 502 is
                                        ' referred to the invoice.
                                        If Not String.IsNullOrWhiteSpace(objWayBillRow.WayBillID) AndAlso jWayBillID <> CInt(objWayBillRow.WayBillID) Then
                                            ReferWayBillToInvoice(RSIdentity, objWayBillRow.WayBillID, InvoiceId)
                                        End If
                                    Next
                                    ' Forwarding is requested only when the caller asked to send
                                    ' to the buyer as well.
                                    If IsAlsoSendToBuyer Then
                                        eInvoiceClient.ChangeInvoiceStatus(InvoiceId, InvoiceStatus.Forwarded)
                                    End If
                                    ' Reads the invoice back so the series and number assigned by
                                    ' the service are saved locally.
                                    Invoice = eInvoiceClient.GetInvoice(InvoiceId, False, False)
                                    objDoc.InvoiceN = Invoice.Series.Trim()
                                    ' A positive number moves the state to SendedToBuyerState,
                                    ' otherwise to CreatedState. Example: series " AB " with
                                    ' number 123 gives InvoiceN "AB 123"; with number 0 it stays
                                    ' "AB".
                                    If Invoice.Number > 0 Then
                                        objDoc.InvoiceN += " " & Invoice.Number.ToString()
                                        objDoc.RSInvoiceState = Core.GE.Common.RSInvoiceStates.SendedToBuyerState
                                        DocLogComment = Core.GE.Resources.RSCreateInvoiceAndSendBuyer
                                    Else
                                        objDoc.RSInvoiceState = Core.GE.Common.RSInvoiceStates.CreatedState
                                        DocLogComment = Core.Resources.RSCreateInvoice
                                    End If

                                    ' Second store in the same transaction; it saves the new
                                    ' invoice ID, number and state with the log comment chosen
                                    ' above.
                                    objDoc.Store(New StoreRequest With {
                                        .DocLogComment = DocLogComment
                                    })

                                    ' Set this data to all connected with selling Waybills
                                    For Each objWayBillRow In objDoc.WayBillList
                                        Dim objWaybill As MTInvoiceGE = Main.BOS.CS.LoadDocument(objWayBillRow.WayBillDocISN)
                                        objWaybill.InvoiceID = InvoiceId.ToString()
                                        objWaybill.InvoiceN = objDoc.InvoiceN
                                        objWaybill.RSInvoiceState = objDoc.RSInvoiceState
                                        objWaybill.Store(New StoreRequest() With {.DocLogComment = DocLogComment})
                                    Next

                                    ' Counted before CommitTrans, so a failing commit still throws
                                    ' into the Catch, which rolls back and reports the document
                                    ' even though it was counted.
                                    CountSuccessExport += 1
                                Else
                                    ' The transaction is still committed in this case, so the
                                    ' first Store of the document stays saved without an invoice
                                    ' ID.
                                    AddMessageToRepViewer(repViewer, MTCaption, "UnKnown Error.", objDoc)
                                End If

                                ' Commits the document together with every waybill document
                                ' updated above as one unit.
                                Main.BOS.CommitTrans()
                            Catch ex As Exception
                                ' Rollback covers the local stores only; calls already made to the
                                ' remote services are not undone.
                                Main.BOS.RollBackTrans()
                                AddMessageToRepViewer(repViewer, MTCaption, ex.Message, objDoc)
                            End Try
                        End If
                    End If
                Next
                ' Restores the default cursor after the batch; it is only set when the service
                ' user check passed.
                Mouse.OverrideCursor = Nothing
            End If
        End Using
        ' Adds to the caller's running total. Example: 3 documents with 2 successes raises
        ' CountExported by 2 and returns True.
        CountExported += CountSuccessExport
        Return (CountSuccessExport <> 0)
    End Function

    ''' <summary>
    ''' Forwards already created invoices to the buyer, one transaction per document. It returns
    ''' True when at least one document was forwarded, and adds that count to CountExported.
    ''' </summary>
    Private Function RSSendInvoiceUnitInner(TaxInvoices As List(Of MTInvoiceUnitGE), ByRef repViewer As EnumerateErrorsReportViewer, ByRef CountExported As Integer) As Boolean
        Dim CountSuccessExport = 0
        Dim RSIdentity As New RSIdentityProvider

        Using eInvoiceClient As eInvoicingClient = New eInvoicingClient(eWayBillsClientBufferSize.Big, AddressOf RSIdentity.GetRSIdentity)
            eInvoiceClient.GetUserIdentity()
            If eInvoiceClient.CheckServiceUser Then
                Mouse.OverrideCursor = Cursors.Wait

                Dim Invoice As Invoce
                Dim DocLogComment = Core.Resources.RSSendInvoice
                Dim InvoiceId As Integer
                For Each objDoc As MTInvoiceUnitGE In TaxInvoices
                    ' A document must already have an invoice ID from the create step before it
                    ' can be forwarded.
                    If String.IsNullOrWhiteSpace(objDoc.InvoiceID) Then
                        AddMessageToRepViewer(repViewer, DocLogComment, Core.GE.Resources.DocIsNotCreateInvoice, objDoc)
                    ElseIf objDoc.RSInvoiceState > Core.GE.Common.RSInvoiceStates.CreatedState Then
                        AddMessageToRepViewer(repViewer, DocLogComment, Core.GE.Resources.DocAlreadySendInvoice, objDoc)
                    Else
                        ' Exceptions roll back this document only and record ex.Message; the loop
                        ' then moves on.
                        Try
                            Main.BOS.BeginTrans()
                            ' Saves the document, keeping its draft flag, before the remote status
                            ' is checked.
                            objDoc.Store(New StoreRequest() With {.MakeDraft = objDoc.IsDraft, .StoreMode = StoreMode.All})
                            ' Implicit conversion of the stored ID string; text that is not
                            ' numeric throws and lands in the Catch.
                            InvoiceId = objDoc.InvoiceID
                            If InvoiceId > 0 Then
                                Invoice = eInvoiceClient.GetInvoice(InvoiceId, False, False)
                                ' The remote invoice must exist and still be in Draft status;
                                ' canceled, deleted and other statuses each get their own message,
                                ' and nothing is forwarded.
                                If Invoice Is Nothing Then
                                    AddMessageToRepViewer(repViewer, DocLogComment, Core.GE.Resources.InvoiceDocumentAbsentInRSGE, objDoc)
                                ElseIf Invoice.Status = InvoiceStatus.Canceled Then
                                    AddMessageToRepViewer(repViewer, DocLogComment, Core.GE.Resources.DocumentIsCanceled, objDoc)
                                ElseIf Invoice.Status = InvoiceStatus.Deleted Then
                                    AddMessageToRepViewer(repViewer, DocLogComment, Core.GE.Resources.DocumentIsDeleted, objDoc)
                                ElseIf Invoice.Status <> InvoiceStatus.Draft Then
                                    AddMessageToRepViewer(repViewer, DocLogComment, Core.GE.Resources.DocumentIsNotCreatedState, objDoc)
                                Else
                                    ' After forwarding, the invoice is read again so the assigned
                                    ' series and number can be saved.
                                    eInvoiceClient.ChangeInvoiceStatus(InvoiceId, InvoiceStatus.Forwarded)
                                    Invoice = eInvoiceClient.GetInvoice(InvoiceId, False, False)
                                    objDoc.InvoiceN = Invoice.Series.Trim()
                                    ' When the service returns no positive number, only the series
                                    ' is stored and RSInvoiceState stays unchanged, yet the
                                    ' document still counts as sent.
                                    If Invoice.Number > 0 Then
                                        objDoc.InvoiceN += " " & Invoice.Number.ToString()
                                        objDoc.RSInvoiceState = Core.GE.Common.RSInvoiceStates.SendedToBuyerState
                                    End If

                                    objDoc.Store(New StoreRequest() With {
                                        .DocLogComment = DocLogComment
                                    })

                                    ' Set this data to all connected with selling Waybills
                                    For Each objWayBillRow In objDoc.WayBillList
                                        Dim objWaybill As MTInvoiceGE = Main.BOS.CS.LoadDocument(objWayBillRow.WayBillDocISN)
                                        objWaybill.InvoiceID = InvoiceId.ToString()
                                        objWaybill.InvoiceN = objDoc.InvoiceN
                                        objWaybill.RSInvoiceState = objDoc.RSInvoiceState
                                        objWaybill.Store(New StoreRequest() With {.DocLogComment = DocLogComment})
                                    Next

                                    ' Counted before CommitTrans; a commit failure is then caught,
                                    ' rolled back and reported, but the count is not reduced.
                                    CountSuccessExport += 1
                                End If
                            Else
                                ' Reached when the stored ID converts to zero or a negative
                                ' number; the earlier Store is still committed.
                                AddMessageToRepViewer(repViewer, DocLogComment, "UnKnown Error.", objDoc)
                            End If

                            Main.BOS.CommitTrans()
                        Catch ex As Exception
                            Main.BOS.RollBackTrans()
                            AddMessageToRepViewer(repViewer, DocLogComment, ex.Message, objDoc)
                        End Try
                    End If
                Next

                Mouse.OverrideCursor = Nothing
            End If
        End Using
        ' Same accumulation rule as the create path: the caller's total grows by this call's
        ' successes.
        CountExported += CountSuccessExport
        Return (CountSuccessExport <> 0)
    End Function

#End Region

    ''' <summary>
    ''' Opens the child-documents view for the focused journal row's ISN, and does nothing when
    ''' there is no current panel or focused row.
    ''' </summary>
    Private Sub ChildDocs()
        Dim CurrentRow As DocumentsJournalDataProvider.DataRow
        If Not Main.CurrentViewPanel Is Nothing Then
            CurrentRow = CType(Main.CurrentViewPanel.FocusedRow(), DocumentsJournalDataProvider.DataRow)
            If Not CurrentRow Is Nothing Then
                Dim ChildDocsDialog As New Reports.ChildDocsDataView(CurrentRow.ISN)
                ChildDocsDialog.Show(False, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drop-down use and key-member use share one rule: any of the four view-mode flags turns both
    ''' on.
    ''' </summary>
    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return bMTIncomeAndMTOverheadExp OrElse bInvoicesDocument OrElse bOnlyInvoices OrElse bWGPayments
        End Get
    End Property
    ''' <summary>
    ''' Limits the value column used for drop-down selection to 255 characters.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 255
    End Function
    ''' <summary>
    ''' The value and the comment shown for a row are both the row's Comment, while the key is its
    ''' ISN.
    ''' </summary>
    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
        Return Data(Index).Comment
    End Function
    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
        Return Data(Index).Comment
    End Function
    Protected Overrides ReadOnly Property KeyMemberSupported() As Boolean
        Get
            Return bMTIncomeAndMTOverheadExp OrElse bInvoicesDocument OrElse bOnlyInvoices OrElse bWGPayments
        End Get
    End Property
    Protected Overrides Function KeyMember(ByVal Index As Integer) As Object
        Return Data(Index).ISN
    End Function
    ''' <summary>
    ''' Builds the transactions panel with a grid that has no buttons and is marked read-only, while
    ''' each visible column's AllowEditing is set to True.
    ''' </summary>
    Public Overrides Function CreateTransactionsControl() As Control
        Dim EntriesControl As New EntriesControl
        Dim TransactionsGridControl As DocumentGridControl = EntriesControl.GridControlTransactions
        TransactionsGridControl.ShowButtons = False
        TransactionsGridControl.IsReadOnly = True
        For Each ColumnEdit As GridColumn In TransactionsGridControl.View.VisibleColumns
            ColumnEdit.AllowEditing = DevExpress.Utils.DefaultBoolean.True
        Next
        ' Only the local reference is cleared; the grid stays inside the returned EntriesControl.
        TransactionsGridControl = Nothing
        Return EntriesControl
    End Function
    ''' <summary>
    ''' Fills the transactions panel for the focused row. The list stays empty unless the row has an
    ''' entry state other than None or SystemGenerated_Draft and Main.BOS exists.
    ''' </summary>
    Public Overrides Sub showTransactions(ByVal showAtRight As Boolean)
        If Not Main.CurrentViewPanel Is Nothing Then
            Dim DocumentTransactions As New List(Of EntriesRow)
            Dim Row As DocumentsJournalDataProvider.DataRow = TryCast(Main.CurrentViewPanel.FocusedRow(), DocumentsJournalDataProvider.DataRow)
            If Not Row Is Nothing Then
                ' Rows that are not posted, or are system-generated drafts, show an empty grid and
                ' the server is not queried.
                If Row.EntryState <> EntryStates.None AndAlso Row.EntryState <> EntryStates.SystemGenerated_Draft Then
                    If Not Main.BOS Is Nothing Then
                        DocumentTransactions = Main.BOS.CS.GetDocumentTransactions(Row.ISN)
                    End If
                End If
            End If
            Dim TransactionsControl As EntriesControl = TryCast(Main.CurrentViewPanel.TransactionsControl, EntriesControl)
            If Not TransactionsControl Is Nothing Then
                ' The list is assigned even when empty, so rows from a previously focused document
                ' are cleared.
                TransactionsControl.GridControlTransactions.ItemsSource = DocumentTransactions
                ' Auto width is turned off when the panel sits at the right and turned on
                ' otherwise.
                If showAtRight Then
                    TransactionsControl.GridControlTransactions.View.AutoWidth = False
                Else
                    TransactionsControl.GridControlTransactions.View.AutoWidth = True
                End If
            End If

        End If
    End Sub

#End Region

#Region "DocumentsJournalShowDialog"
    Partial Private Class DocumentsJournalShowDialog
        Inherits DataViewParametersDialogWindow
        ''' <summary>
        ''' The journal view whose flags and saved parameter values decide which controls Prepare
        ''' adds.
        ''' </summary>
        Private mDataView As DocumentsJournalDataView

        Public Sub New(ByVal DataView As DocumentsJournalDataView)
            MyBase.New(DataView, DataView.DialogOwnerWindow)
            mDataView = DataView
        End Sub
        ''' <summary>
        ''' Builds the filter dialog controls. With useParamValues True each control starts from the
        ''' view's stored value, otherwise from host defaults or empty; isRefreshMode leaves out the
        ''' store-values button, the ShowDC check box and the columns tab.
        ''' </summary>
        Public Overrides Sub Prepare(ByVal useParamValues As Boolean, isRefreshMode As Boolean)
            Caption = mDataView.InnerCaption
            Name = mDataView.Name
            HelpId = mDataView.HelpID

            Dim Group As LayoutGroup = AddHorizontalLayoutGroup(Nothing)

            ' Storing default values is offered only when the dialog is opened fresh, not on
            ' refresh.
            If Not isRefreshMode Then
                AddStoreValuesButton(Group)
            End If

            ' The document date range starts from host settings unless stored values are
            ' requested, and the last flags depend on whether the view is the deleted-documents
            ' journal.
            Dim DateBegin As DateEditControl = AddDateControl(Group, "DateBegin", Core.Resources.DatePeriod, False, Not mDataView.IsDeletedDocJournal,
                                                             Not useParamValues)
            DateBegin.EditValue = If(useParamValues, mDataView.DateBegin, Settings.HostingEnvironment.DateBegin)
            Dim DateEnd As DateEditControl = AddDateControl(Group, "DateEnd", "", False, Not mDataView.IsDeletedDocJournal,
                                                           Not useParamValues)
            DateEnd.EditValue = If(useParamValues, mDataView.DateEnd, Settings.HostingEnvironment.DateEnd)
            AddSpecialDateButton(Group, DateBegin, DateEnd)

            ' The deleted-documents journal adds a removal-date range; the DateBegin and DateEnd
            ' variables are reused, and without stored values both dates start empty.
            If mDataView.IsDeletedDocJournal Then
                Group = AddHorizontalLayoutGroup(Nothing)
                DateBegin = AddDateControl(Group, "DelStartDate", Core.Resources.RemovalDatePeriod, False, False, Not useParamValues)
                DateBegin.EditValue = If(useParamValues, mDataView.DelStartDate, CType(Nothing, Date?))
                DateEnd = AddDateControl(Group, "DelEndDate", "", False, False, Not useParamValues)
                DateEnd.EditValue = If(useParamValues, mDataView.DelEndDate, CType(Nothing, Date?))
                AddSpecialDateButton(Group, DateBegin, DateEnd)
            End If

            ' The black-list view shows only the date filters, so Prepare ends here.
            If mDataView.bBlackList Then
                Return
            End If

            Dim TabControl As DXTabControl = Nothing
            Dim TabPageB As LayoutGroup = Nothing
            Dim strSelectedTypes As String
            ' Only the ALLDOCUMENT report gets a tab control; for other reports TabPageB stays
            ' Nothing and that Nothing is passed as the parent to every later Add call.
            If mDataView.mReportType = "ALLDOCUMENT" Then
                TabControl = AddTabControl(Nothing)
                TabPageB = AddTabedGroup(TabControl, Core.Resources.General)
            End If
            ' These views open at the view's saved top-left position instead of the default
            ' placement.
            If mDataView.bMTIncomeAndMTOverheadExp OrElse (mDataView.bInvoicesDocument AndAlso mDataView.mTaxInvoiceDocType = CommonConst.TaxInvoiceTypes.ReturnBase) Then
                Top = mDataView.DialogTop
                Left = mDataView.DialogLeft
                WindowStartupLocation = WindowStartupLocation.Manual
            ElseIf mDataView.bInvoicesDocument AndAlso mDataView.IsReceivedTaxInvoices Then
                ' do nothing
            ElseIf mDataView.bWGPayments OrElse mDataView.IsFASystemAmortDocs OrElse mDataView.bTransportationDocuments OrElse mDataView.IsECRCheckDocuments OrElse mDataView.IsPurchaseOrderDocs OrElse
                mDataView.IsSentInvoicesForPayment OrElse
                mDataView.IsReconciliationStatementDoc Then
                ' skip 1
            Else

                ' The document-type multi-select is added only for views that fall through every
                ' branch above; without stored values it starts with no types selected.
                strSelectedTypes = If(useParamValues, mDataView.DocType, String.Empty)
                Dim multiSelDropDownControl As MultiSelectDropDownControl = AddMultiSelectDropDownControl(TabPageB, "DocTypes", Core.Resources.TypeWord,
                                                                                                          mDataView.mDocumentTypesDataView,
                                                                                                          False, Not useParamValues)
                multiSelDropDownControl.SelectedString = strSelectedTypes
            End If
            ' The same strSelectedTypes variable is reused to hold each filter's starting code in
            ' turn.
            If mDataView.IsShowFilterByCurrCode Then
                strSelectedTypes = If(useParamValues, mDataView.CurrCode, String.Empty)
                Dim DropDownControlCurr As DropDownControl = AddDropDownControl(TabPageB, "CurrCode", Core.Resources.Curr, New CurrencyDataView(True, False), False, False, Not useParamValues)
                DropDownControlCurr.Code = strSelectedTypes
            End If


            ' The partner filter is left out for the listed document kinds; purchase orders get
            ' the same PartnerCode control next, but captioned as supplier.
            If Not mDataView.bWGDocument AndAlso Not mDataView.bWGPayments AndAlso Not mDataView.IsReceivedTaxInvoices AndAlso Not mDataView.IsFASystemAmortDocs AndAlso
                Not mDataView.bTransportationDocuments AndAlso Not mDataView.IsPurchaseOrderDocs AndAlso Not mDataView.bHRDocument Then
                strSelectedTypes = If(useParamValues, mDataView.PartnerCode, String.Empty)
                Dim DropDownControlPartner As DropDownControl = AddDropDownControl(TabPageB, "PartnerCode", Core.Resources.Partner,
                                                                               New PartnersDataView(ShowPartnersModeType.CodeCaption, True), False, False, Not useParamValues)
                DropDownControlPartner.Code = strSelectedTypes
            End If
            If mDataView.IsPurchaseOrderDocs Then
                strSelectedTypes = If(useParamValues, mDataView.PartnerCode, String.Empty)
                Dim DropDownControlPartner As DropDownControl = AddDropDownControl(TabPageB, "PartnerCode", Core.Resources.Supplier,
                                                                               New PartnersDataView(ShowPartnersModeType.CodeCaption, True), False, False, Not useParamValues)
                DropDownControlPartner.Code = strSelectedTypes
            End If
            If mDataView.IsShowFilteringByEmplID Then
                strSelectedTypes = If(useParamValues, mDataView.EmplCode, String.Empty)
                Dim DropDownControl As DropDownControl = AddDropDownControl(TabPageB, "EmplCode", Core.Resources.Employee, New EmployeesDataView(True), False, False,
                                                                               Not useParamValues)
                DropDownControl.Code = strSelectedTypes
            End If

            If mDataView.IsShowFilteringByMT Then
                strSelectedTypes = If(useParamValues, mDataView.MTCode, String.Empty)
                ' The caption depends on bQWDocument, and the extra trailing arguments are passed
                ' only for this materials drop-down.
                Dim DropDownControlPartner As DropDownControl = AddDropDownControl(TabPageB, "MTCode", If(mDataView.bQWDocument, BusinessObjects.Resources.Resources.QuickWearing,
                                                                                       BusinessObjects.Resources.Resources.MaterialValue), New MaterialsDataView(False, True), False, False,
                                                                               Not useParamValues, True, 12)
                DropDownControlPartner.Code = strSelectedTypes
            End If
            If mDataView.IsShowFilterByInvNum Then
                strSelectedTypes = If(useParamValues, mDataView.InvNumCode, String.Empty)
                Dim DropDownControlPartner As DropDownControl = AddDropDownControl(TabPageB, "InvNumCode", BusinessObjects.Resources.Resources.FAInvNum, New FAInvNumsDataView(),
                                                                                   False, False, Not useParamValues)
                DropDownControlPartner.Code = strSelectedTypes
            End If

            ' The state filter and Extended check box are hidden for the listed journal kinds.
            If Not mDataView.IsReceivedTaxInvoices AndAlso Not mDataView.IsDeletedDocJournal AndAlso Not mDataView.IsPurchaseOrderDocs AndAlso Not mDataView.IsSentInvoicesForPayment AndAlso
                Not mDataView.IsReconciliationStatementDoc AndAlso Not mDataView.bWGPayments Then
                Dim objDropDownControl As DropDownControl = AddDropDownControl(TabPageB, "DocStates", Core.Resources.State, mDataView.mDocumentStatesTypesDataView, False, False,
                                                                                Not useParamValues)
                ' Without stored values, or when the stored state is Nothing, the state defaults
                ' to DraftOrProcessedState, written as its string form.
                objDropDownControl.Code = If(useParamValues AndAlso Not mDataView.DocState Is Nothing, mDataView.DocState, CStr(DocumentStates.DraftOrProcessedState))
                If mDataView.bInvoicesDocument OrElse mDataView.bTransportationDocuments Then
                    ' The Extended option appears only for invoice and transportation document
                    ' views.
                    Dim chextended As CheckEdit = CType(AddBooleanControl(TabPageB, "Extended", Core.Resources.Extended, True, False), CheckEdit)
                    chextended.IsChecked = If(useParamValues, mDataView.Extended, False)
                End If
            End If

            ' The ShowDC check box always starts unchecked, is offered only when the view allows
            ' operations, and is never shown for received tax invoices.
            If Not isRefreshMode AndAlso mDataView.AllowOperation AndAlso Not mDataView.IsReceivedTaxInvoices Then
                Dim chDC As CheckEdit = CType(AddBooleanControl(TabPageB, "ShowDC", BusinessObjects.Resources.Resources.ShowTransactions, True, False), CheckEdit)
                chDC.IsChecked = False
            End If

            ' Column selection is offered only on the ALLDOCUMENT tab control, and only when the
            ' dialog is opened fresh.
            If mDataView.mReportType = "ALLDOCUMENT" AndAlso Not isRefreshMode Then
                AddColumnsSelectionTab(TabControl, TabPageB, Nothing)
            End If
        End Sub
    End Class

#End Region
End Class
End Namespace
