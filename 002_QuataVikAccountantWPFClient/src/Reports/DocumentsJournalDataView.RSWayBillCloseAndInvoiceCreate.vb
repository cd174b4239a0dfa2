' Handles the journal's actions that close RS waybills and create RS invoices for selected
' documents, plus a helper that pushes corrected waybill data for a move document. Each action
' gathers documents from the focused row or from the multi-selection. It then filters them in
' place with a Check function that shows its own messages, and talks to the service through one
' eWayBillsClient. Per document, the local record is stored inside a BOS transaction before the
' remote call, and stored again with a log comment after success. Failures from all documents
' collect in one EnumerateErrorsReportViewer, created on first use and passed by reference, while
' successes go into a ByRef counter used for the final summary.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports.DocumentsJournalDataProvider
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.GE.eWayBills
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE.GE
Imports System.Windows.Input

Namespace Reports
    Partial Public Class DocumentsJournalDataView
        Inherits QuataVik.Core.UI.DataView(Of DataRow, BusinessObjectsServer)

#Region "RS Export, UpDate"

        ''' <summary>
        ''' Pushes the local move document's data onto its RS waybill. The waybill is loaded by the
        ''' document's number, adjusted by CorrectWayBillForMTMove, stamped with the client's UnId
        ''' as seller, and saved. A missing waybill is thrown as an ASException so it lands in the
        ''' Catch and is reported like any other failure. CountExported grows only when the save
        ''' succeeds.
        ''' </summary>
        Private Sub CorrectOneWayBillToRSGE(ByVal Doc As MTMoveGE, ByVal RSWayBillsClient As eWayBillsClient, ByRef repViewer As EnumerateErrorsReportViewer, ByRef CountExported As Integer)
            Try
                '! Загружаем ТТН из RSGE.
                Dim wayBill As WayBill = RSWayBillsClient.LoadWayBillByNumber(Doc.WayBillN)
                If wayBill Is Nothing Then Throw New QuataVik.Core.ASException(Core.GE.Resources.WayBillAbsentInRSGE)
                '! Корректируем ТТН RSGE.
                Main.BOS.CS.CorrectWayBillForMTMove(wayBill, Doc)
                wayBill.SellerUnId = RSWayBillsClient.UnId

                ' The document is stored before the remote save, so a local storage failure
                ' reaches the Catch before RS is touched. This first Store keeps the draft flag as
                ' it is and writes with StoreMode.All.
                BOS.BeginTrans()
                Doc.Store(New QuataVik.Core.StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = QuataVik.Core.StoreMode.All})
                '! Проводим корректировку ТТН в RSGE.
                Dim waybillSaveResult As WayBillSaveResult = RSWayBillsClient.SaveWayBill(wayBill)
                ' Status 0 is the only value treated as success, and the second Store only adds a
                ' log entry. Any other status records the service's ErrorMessage, but the
                ' transaction below is still committed, which keeps the first Store.
                If waybillSaveResult.Status = 0 Then
                    Doc.Store(New QuataVik.Core.StoreRequest With {.DocLogComment = Core.GE.Resources.WayBillCorrectedinRSGELogComment})
                    CountExported += 1
                Else
                    AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, waybillSaveResult.ErrorMessage, Doc)
                End If
                BOS.CommitTrans()
            Catch ex As Exception
                ' Any exception from loading, correcting, storing or saving rolls back the local
                ' changes and is reported with its message against the document.
                BOS.RollBackTrans()
                AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, ex.Message, Doc)
            End Try
        End Sub

        ''' <summary>
        ''' Closes RS waybills for retail invoices and move documents. With no multi-selection only
        ''' the focused row is used and DocsCountAtFirst stays 1; otherwise it is the selected
        ''' count. Rows of other document types are skipped here, so that count can exceed
        ''' DocList.Count; it is the number reported when nothing suitable remains.
        ''' </summary>
        Private Sub RSCloseWayBill()
            If CurrentViewPanel Is Nothing Then Exit Sub
            Dim DocList As New List(Of Document)
            Dim DocsCountAtFirst As Integer = 1
            Dim GEInvoice As MTInvoiceGE
            Dim geMTMove As MTMoveGE

            If Not CurrentViewPanel.GetSelectedAny Then
                Dim [dataRow] = CType(CurrentViewPanel.FocusedRow, DataRow)
                If [dataRow] IsNot Nothing Then
                    With [dataRow]
                        If .fDocType = DocumentType.MTInvoiceRetailDoc Then
                            GEInvoice = New MTInvoiceGE(BOS, .ISN)
                            If GEInvoice IsNot Nothing Then
                                DocList.Add(GEInvoice)
                            End If
                        ElseIf .fDocType = DocumentType.MTMoveDoc Then
                            geMTMove = New MTMoveGE(BOS, .ISN)
                            If geMTMove IsNot Nothing Then DocList.Add(geMTMove)
                        End If
                    End With
                End If
            Else
                DocsCountAtFirst = CurrentViewPanel.GetSelectedCount

                For Each [dataRow] In CurrentViewPanel.GetSelectedRows(Of DataRow)
                    If [dataRow].fDocType = DocumentType.MTInvoiceRetailDoc Then
                        GEInvoice = New MTInvoiceGE(BOS, [dataRow].ISN)
                        If GEInvoice IsNot Nothing Then
                            DocList.Add(GEInvoice)
                        End If
                    ElseIf [dataRow].fDocType = DocumentType.MTMoveDoc Then
                        geMTMove = New MTMoveGE(BOS, [dataRow].ISN)
                        If geMTMove IsNot Nothing Then DocList.Add(geMTMove)
                    End If
                Next
            End If
            ' CheckForCloseWayBills may remove entries from DocList, so the closing loop and the
            ' refresh below work on the filtered list only.
            If CheckForCloseWayBills(DocList, DocsCountAtFirst) Then
                If DocList.Count > 0 Then
                    Dim repViewer As EnumerateErrorsReportViewer = Nothing
                    Dim CountExported As Integer = CloseWayBills(DocList, repViewer)
                    ' Rows are refreshed only if at least one waybill closed. Every document left
                    ' in DocList is then refreshed, including ones that failed, and the summary
                    ' shows the number closed.
                    If CountExported > 0 Then
                        For Each Doc As Document In DocList
                            CurrentViewPanel.Update(Doc.ISN, True)
                        Next
                        MessageBox.Show(String.Format(Core.GE.Resources.DocumentsClosedCount, CountExported), QuataVik.Core.Resources.CloseWayBill, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                    End If
                    ' repViewer stays Nothing unless some document reported an error, so the error
                    ' list is shown only when it has entries.
                    If repViewer IsNot Nothing AndAlso repViewer.HasErrors Then
                        repViewer.Show(False, True)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Filters Docs in place to those with a non-blank waybill number, not draft or deleted,
        ''' and in the RS active state, and returns whether any remain. For a single document it
        ''' explains which condition failed: draft or deleted first, then a blank number, then the
        ''' state. It then returns False without reaching the count check. For several documents the
        ''' unsuitable ones are dropped without a message; with three selected, one a draft and one
        ''' not active, only one stays and True is returned.
        ''' </summary>
        Private Function CheckForCloseWayBills(ByVal Docs As List(Of Document), ByVal DocsCountAtFirst As Integer) As Boolean
            'Отбираем для корректировки ТТН только те которые не Черновики и у которых ТТН В состоянии Активирован
            Dim wayBillN As String = ""
            Dim rsWaybillState As RSWayBillStates = Nothing
            ' Callers add only retail invoices and move documents, so anything that is not a
            ' retail invoice is read here as a move document.
            If Docs.Count = 1 Then
                Dim Doc As Document = Docs(0)
                If Doc.DocType = DocumentType.MTInvoiceRetailDoc Then
                    Dim geMTInvoice As MTInvoiceRetailGE = CType(Docs(0), MTInvoiceGE)
                    wayBillN = geMTInvoice.WayBillN
                    rsWaybillState = geMTInvoice.RSWayBillState
                Else
                    Dim geMTMove As MTMoveGE = CType(Docs(0), MTMoveGE)
                    wayBillN = geMTMove.WayBillN
                    rsWaybillState = geMTMove.RSWayBillState
                End If
                If Not String.IsNullOrWhiteSpace(wayBillN) AndAlso Not Doc.IsDraftOrDeleted AndAlso rsWaybillState = RSWayBillStates.ActiveState Then
                    'Все условия выполняются
                Else
                    If Doc.IsDraftOrDeleted Then
                        MessageBox.Show(Core.GE.Resources.DocumentNotForClosingInRSGE + Chr(13) + Chr(10) +
                                        Core.GE.Resources.DocumentMustBeSavedNotDraft, QuataVik.Core.Resources.CloseWayBill)
                    Else
                        ' A blank number is reported with the must-be-activated message, while a
                        ' number whose state is not active gets the not-activated-state message.
                        If String.IsNullOrWhiteSpace(wayBillN) Then
                            MessageBox.Show(Core.GE.Resources.WayBillMustBeActivate, QuataVik.Core.Resources.CloseWayBill)
                        Else
                            MessageBox.Show(Core.GE.Resources.WayBillIsNotActivatedState, QuataVik.Core.Resources.CloseWayBill)
                        End If
                    End If
                    Return False
                End If
            Else
                'Если несколько документов то отбираем те ТТН которые могут быть закрыты.
                For I As Integer = Docs.Count - 1 To 0 Step -1
                    Dim Doc As Document = Docs(I)
                    If Doc.DocType = DocumentType.MTInvoiceRetailDoc Then
                        Dim geMTInvoice As MTInvoiceRetailGE = CType(Docs(I), MTInvoiceGE)
                        wayBillN = geMTInvoice.WayBillN
                        rsWaybillState = geMTInvoice.RSWayBillState
                    Else
                        Dim geMTMove As MTMoveGE = CType(Docs(I), MTMoveGE)
                        wayBillN = geMTMove.WayBillN
                        rsWaybillState = geMTMove.RSWayBillState
                    End If
                    If Not String.IsNullOrWhiteSpace(wayBillN) AndAlso
                       Not Doc.IsDraftOrDeleted AndAlso
                       rsWaybillState = RSWayBillStates.ActiveState Then
                        'Все условия выполняются
                    Else
                        Docs.Remove(Docs(I))
                    End If
                Next
            End If
            ' Also reached with an empty list, for example when the focused row is of another
            ' type. The message then reports DocsCountAtFirst, the number originally chosen.
            If Docs.Count = 0 Then
                MessageBox.Show(String.Format(Core.GE.Resources.SelectedDocumentsNotForClosingInRSGE, DocsCountAtFirst))
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Opens one client for the whole batch, with identity supplied through
        ''' RSIdentityProvider.GetRSIdentity, and disposes it through Using when done. Documents are
        ''' processed only if CheckServiceUser passes after GetUserIdentity; otherwise the returned
        ''' count is 0 and repViewer is left untouched. The wait cursor covers the loop and is
        ''' cleared after it.
        ''' </summary>
        Private Function CloseWayBills(ByVal DocList As List(Of Document), ByRef repViewer As EnumerateErrorsReportViewer) As Integer
            Dim CountExported As Integer = 0
            Dim identityProvider As New RSIdentityProvider
            Using RSWayBillsClient As New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf identityProvider.GetRSIdentity)
                RSWayBillsClient.GetUserIdentity()
                If RSWayBillsClient.CheckServiceUser Then
                    Mouse.OverrideCursor = Cursors.Wait
                    For Each Doc As Document In DocList
                        ' The cast picks the CloseOneWayBill overload at compile time. Both
                        ' overloads run the same steps on their own document type.
                        If Doc.DocType = DocumentType.MTInvoiceRetailDoc Then
                            CloseOneWayBill(CType(Doc, MTInvoiceGE), RSWayBillsClient, repViewer, CountExported)
                        Else
                            CloseOneWayBill(CType(Doc, MTMoveGE), RSWayBillsClient, repViewer, CountExported)
                        End If
                    Next
                    Mouse.OverrideCursor = Nothing
                End If
            End Using
            Return CountExported
        End Function

        ''' <summary>
        ''' Closes one retail invoice's waybill. The waybill is loaded by number and must exist and
        ''' have Status 1; otherwise an error is recorded and nothing is stored. Then the document
        ''' is stored and CloseWayBillByID is called with the document's waybill ID. On a result of
        ''' 1 the waybill is read again to copy delivery and close times back, before a final Store
        ''' that uses the operation name as its log comment.
        ''' </summary>
        Private Sub CloseOneWayBill(ByVal Doc As MTInvoiceGE, ByVal RSWayBillsClient As eWayBillsClient, ByRef repViewer As EnumerateErrorsReportViewer, ByRef CountExported As Integer)
            Dim RSGEOperation As String = QuataVik.Core.Resources.CloseWayBill
            Dim wayBill As WayBill

            wayBill = RSWayBillsClient.LoadWayBillByNumber(Doc.WayBillN)
            If wayBill Is Nothing Then
                AddMessageToRepViewer(repViewer, RSGEOperation,
                                      Core.GE.Resources.WayBillAbsentInRSGE, Doc)
                Exit Sub
            End If
            ' Status 1 is the only remote status accepted. The check reads the freshly loaded
            ' waybill, not the local RSWayBillState that CheckForCloseWayBills tested.
            If Not wayBill.Status = 1 Then
                AddMessageToRepViewer(repViewer, RSGEOperation,
                                      Core.GE.Resources.WayBillIsNotActivatedState, Doc)
                Exit Sub
            End If
            Try
                'Проводим Акт закрытие ТТН.
                BOS.BeginTrans()
                ' Storing before the remote close means a local failure rolls back before RS is
                ' asked to close anything.
                Doc.Store(New QuataVik.Core.StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = QuataVik.Core.StoreMode.All})

                'Проводим закрытие ТТН в RSGE.
                Dim closeWaybillResult As Integer = RSWayBillsClient.CloseWayBillByID(CInt(Doc.WayBillID))
                If closeWaybillResult = 1 Then
                    'ТТН Успешно закрыта.
                    'Загружаем ТТН из RSGE и дотягиваем, то что не вернуло AWS
                    wayBill = RSWayBillsClient.LoadWayBillByNumber(Doc.WayBillN)
                    ' The close call returns only a status, so the waybill is loaded again to get
                    ' the dates RS set. A missing delivery date leaves the shipping end fields
                    ' unchanged.
                    If wayBill.DeliveryDate.HasValue Then
                        Doc.ShippingEndDate = wayBill.DeliveryDate
                        ' The time is the last five characters of a sortable string: a value at
                        ' 14:05 formats to a string ending in T14:05, and Right keeps 14:05.
                        Doc.ShippingEndTime = Right(Format(wayBill.DeliveryDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                    End If
                    Doc.ClosedDate = wayBill.CloseDate
                    Doc.ClosedTime = Right(Format(wayBill.CloseDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                    Doc.RSWayBillState = RSWayBillStates.ClosedState
                    Doc.Store(New QuataVik.Core.StoreRequest With {.DocLogComment = RSGEOperation})
                    CountExported += 1
                Else
                    ' Any result other than 1 is reported with a fixed text, and the commit below
                    ' still keeps the first Store.
                    AddMessageToRepViewer(repViewer, RSGEOperation, "UnKnown Error.", Doc)
                End If
                BOS.CommitTrans()
            Catch ex As Exception
                BOS.RollBackTrans()
                AddMessageToRepViewer(repViewer, RSGEOperation, ex.Message, Doc)
            End Try
        End Sub

        ''' <summary>
        ''' Same steps as the retail invoice overload above, applied to a move document and its own
        ''' waybill fields.
        ''' </summary>
        Private Sub CloseOneWayBill(ByVal Doc As MTMoveGE, ByVal RSWayBillsClient As eWayBillsClient, ByRef repViewer As EnumerateErrorsReportViewer, ByRef CountExported As Integer)
            Dim RSGEOperation As String = QuataVik.Core.Resources.CloseWayBill
            Dim wayBill As WayBill

            wayBill = RSWayBillsClient.LoadWayBillByNumber(Doc.WayBillN)
            If wayBill Is Nothing Then
                AddMessageToRepViewer(repViewer, RSGEOperation,
                                      Core.GE.Resources.WayBillAbsentInRSGE, Doc)
                Exit Sub
            End If
            ' The remote status is checked again here because the local state may not match what
            ' RS currently holds.
            If Not wayBill.Status = 1 Then
                AddMessageToRepViewer(repViewer, RSGEOperation,
                                      Core.GE.Resources.WayBillIsNotActivatedState, Doc)
                Exit Sub
            End If
            Try
                'Проводим Акт закрытие ТТН.
                BOS.BeginTrans()
                Doc.Store(New QuataVik.Core.StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = QuataVik.Core.StoreMode.All})

                'Проводим закрытие ТТН в RSGE.
                Dim closeWaybillResult As Integer = RSWayBillsClient.CloseWayBillByID(CInt(Doc.WayBillID))
                If closeWaybillResult = 1 Then
                    'ТТН Успешно закрыта.
                    'Загружаем ТТН из RSGE и дотягиваем, то что не вернуло AWS
                    wayBill = RSWayBillsClient.LoadWayBillByNumber(Doc.WayBillN)
                    If wayBill.DeliveryDate.HasValue Then
                        Doc.ShippingEndDate = wayBill.DeliveryDate
                        Doc.ShippingEndTime = Right(Format(wayBill.DeliveryDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                    End If
                    Doc.ClosedDate = wayBill.CloseDate
                    Doc.ClosedTime = Right(Format(wayBill.CloseDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                    Doc.RSWayBillState = RSWayBillStates.ClosedState
                    ' With RSWayBillState set to ClosedState before this Store, a later
                    ' CheckForCloseWayBills drops the document, since it is no longer in the
                    ' active state.
                    Doc.Store(New QuataVik.Core.StoreRequest With {.DocLogComment = RSGEOperation})
                    CountExported += 1
                Else
                    AddMessageToRepViewer(repViewer, RSGEOperation, "UnKnown Error.", Doc)
                End If
                BOS.CommitTrans()
            Catch ex As Exception
                BOS.RollBackTrans()
                AddMessageToRepViewer(repViewer, RSGEOperation, ex.Message, Doc)
            End Try
        End Sub

        ''' <summary>
        ''' Creates the viewer on the first error, titled with that call's operation, so later
        ''' errors in the same run join the same list under the first title. Each entry is keyed by
        ''' the document's ISN.
        ''' </summary>
        Private Sub AddMessageToRepViewer(ByRef repViewer As EnumerateErrorsReportViewer, ByVal repViewerTitle As String, ByVal Message As String, ByVal Doc As Document)
            If repViewer Is Nothing Then
                repViewer = New EnumerateErrorsReportViewer(repViewerTitle, "ExportInvoiceToRSGE")
            End If
            repViewer.AddError(Message, Doc.ISN)
        End Sub

        ''' <summary>
        ''' Creates RS invoices for retail invoices and unit invoices, collected from the focused
        ''' row or the multi-selection as in RSCloseWayBill, with other types skipped. After one
        ''' combined check, the user is asked whether to also send to the buyer. Each group is then
        ''' exported by its own inner routine, sharing one error viewer and one counter.
        ''' </summary>
        Private Sub RSCreateInvoice()
            If CurrentViewPanel Is Nothing Then Exit Sub
            Dim TaxInvoices As New List(Of MTInvoiceGE)
            Dim InvUnit As New List(Of MTInvoiceUnitGE)
            Dim DocsCountAtFirst As Integer = 1
            Dim GEInvoices As MTInvoiceGE
            Dim GEUnitInvoices As MTInvoiceUnitGE

            If Not CurrentViewPanel.GetSelectedAny Then
                Dim [dataRow] = CType(CurrentViewPanel.FocusedRow, DataRow)
                If [dataRow] IsNot Nothing Then
                    With [dataRow]
                        If .fDocType = DocumentType.MTInvoiceRetailDoc Then
                            GEInvoices = New MTInvoiceGE(BOS, .ISN)
                            If GEInvoices IsNot Nothing Then
                                TaxInvoices.Add(GEInvoices)
                            End If
                        ElseIf .fDocType = DocumentType.MTInvoiceUnitGEDoc Then
                            GEUnitInvoices = New MTInvoiceUnitGE(BOS, .ISN)
                            If GEUnitInvoices IsNot Nothing Then
                                InvUnit.Add(GEUnitInvoices)
                            End If
                        End If
                    End With
                End If
            Else
                DocsCountAtFirst = CurrentViewPanel.GetSelectedCount
                For Each [dataRow] As DataRow In CurrentViewPanel.GetSelectedRows(Of DataRow)
                    If [dataRow].fDocType = DocumentType.MTInvoiceRetailDoc Then
                        GEInvoices = New MTInvoiceGE(BOS, [dataRow].ISN)
                        If GEInvoices IsNot Nothing Then
                            TaxInvoices.Add(GEInvoices)
                        End If
                    ElseIf [dataRow].fDocType = DocumentType.MTInvoiceUnitGEDoc Then
                        GEUnitInvoices = New MTInvoiceUnitGE(BOS, [dataRow].ISN)
                        If GEUnitInvoices IsNot Nothing Then
                            InvUnit.Add(GEUnitInvoices)
                        End If
                    End If
                Next
            End If

            ' Both groups are merged so that a single check and a single initial count cover the
            ' whole selection.
            Dim allInvoices As New List(Of Document)
            For Each Invoices As Document In TaxInvoices
                allInvoices.Add(Invoices)
            Next
            For Each UnitInvoices As Document In InvUnit
                allInvoices.Add(UnitInvoices)
            Next
            If CheckInvoicesForCreateInvoiceToRSGE(allInvoices, DocsCountAtFirst) Then
                Dim dialog As New DialogWindow(Nothing)
                dialog.Name = "CreateInvoice"
                dialog.Caption = QuataVik.Core.Resources.RSCreateInvoice
                ' Adds one checkbox that starts unticked. Its value is read back by the same key
                ' once the dialog is confirmed.
                With dialog.AddBooleanControl("IsAlsoSendToBuyer", Core.GE.Resources.IsAlsoSendToBuyer, False)
                    .EditValue = False
                End With
                If dialog.ShowDialog() Then
                    Dim IsAlsoSendToBuyer = DirectCast(dialog.Value("IsAlsoSendToBuyer"), Boolean)

                    Dim CountExportedTaxInv As Integer = 0
                    Dim repViewer As EnumerateErrorsReportViewer = Nothing

                    Dim IsEEC As Boolean
                    ' An empty group counts as success, so the refresh loop below simply has
                    ' nothing to iterate.
                    If TaxInvoices.Count = 0 Then
                        IsEEC = True
                    Else
                        ' The Boolean returned gates the row refresh. The counter and repViewer go
                        ' in by reference and carry on into the unit-invoice export.
                        IsEEC = RSCreateInvoiceInner(TaxInvoices, IsAlsoSendToBuyer, repViewer, CountExportedTaxInv)
                    End If
                    If IsEEC Then
                        'Обновляем документ из RSGE.
                        For Each Doc As Document In TaxInvoices
                            CurrentViewPanel.Update(Doc.ISN, True)
                        Next
                    End If

                    'экспорт счет фактур из Отчетности
                    Dim GEUnitIsEEC As Boolean
                    If InvUnit.Count = 0 Then
                        GEUnitIsEEC = True
                    Else
                        GEUnitIsEEC = RSCreateInvoiceUnitInner(InvUnit, IsAlsoSendToBuyer, repViewer, CountExportedTaxInv)
                    End If

                    If GEUnitIsEEC Then
                        'Обновляем документ из RSGE.
                        For Each Doc As MTInvoiceUnitGE In InvUnit
                            ' A unit invoice's linked waybill documents are refreshed through
                            ' WayBillDocISN, along with the unit invoice row itself.
                            For Each GEWayBillRow As MTInvoiceUnitGE.WayBillRow In Doc.WayBillList
                                CurrentViewPanel.Update(GEWayBillRow.WayBillDocISN, True)
                            Next
                            CurrentViewPanel.Update(Doc.ISN, True)
                        Next
                    End If

                    ' The Integer converts to Boolean, so any nonzero count from either group
                    ' shows the summary.
                    If CountExportedTaxInv Then
                        MessageBox.Show(String.Format(QuataVik.Core.Resources.TaxInvExportedCount, CountExportedTaxInv), QuataVik.Core.Resources.ExportToXmlInvoices, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                    End If
                    If repViewer IsNot Nothing AndAlso repViewer.HasErrors Then
                        repViewer.Show(False, True)
                    End If

                End If
                dialog = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Drops draft or deleted documents from TaxInvoices in place and returns whether any
        ''' remain. A single draft or deleted document gets a specific message and False. Otherwise
        ''' such documents are removed without a message, walking backwards so removals never shift
        ''' unchecked entries. If none remain, the message reports TaxInvoicesCountAtFirst, for
        ''' example 4 when four rows were selected and all were drafts.
        ''' </summary>
        Private Function CheckInvoicesForCreateInvoiceToRSGE(ByVal TaxInvoices As List(Of Document), ByVal TaxInvoicesCountAtFirst As Integer) As Boolean
            If TaxInvoices.Count = 1 AndAlso TaxInvoices(0).IsDraftOrDeleted Then
                MessageBox.Show(Core.GE.Resources.InvoiceNotForExportToRSGE + Chr(13) + Chr(10) +
                                Core.GE.Resources.DocumentMustBeSavedNotDraft, QuataVik.Core.Resources.RSCreateInvoice)
                Return False
            Else
                'Проверка для каждого из документов
                For I As Integer = TaxInvoices.Count - 1 To 0 Step -1
                    If TaxInvoices(I).IsDraftOrDeleted Then
                        TaxInvoices.Remove(TaxInvoices(I))
                    End If
                Next
            End If
            If TaxInvoices.Count = 0 Then
                MessageBox.Show(String.Format(Core.GE.Resources.SelectedInvoicesNotForExportToRSGE, TaxInvoicesCountAtFirst))
                Return False
            Else
                Return True
            End If
        End Function

#End Region

    End Class
End Namespace
