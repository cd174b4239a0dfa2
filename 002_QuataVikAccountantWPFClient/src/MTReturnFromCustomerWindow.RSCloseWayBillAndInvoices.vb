' Adds the tax-service actions to the return-from-customer window: closing the linked waybill,
' correcting the linked invoice, forwarding that invoice to the buyer, and looking up a buyer name
' from a tax code. The three action overrides share one pattern. Each offers to save unsaved
' changes, runs local checks in order and shows an information message for the first that fails,
' then opens a service client with an identity callback, confirms the service user, and runs the
' remote call inside a local transaction. When the remote step succeeds, the document is stored
' again with the returned numbers, dates and state, the transaction is committed and the window is
' refreshed. Any exception goes to the shared error handler, and the document is reloaded from the
' database.
Imports System.ServiceModel
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.UI
Imports QuataVik.Core.GE.Common
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Docking
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors.Settings
Imports MessageBox = QuataVik.Core.UI.MessageBox
Imports QuataVik.Core.UI.GE
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core.GE

Partial Public Class MTReturnFromCustomerWindow
    Inherits POEntriesDocumentWindow(Of MTReturnFromCustomer)

    ''' <summary>
    ''' Closes the waybill linked to this document on the remote service and copies the service's
    ''' delivery and close times back. Local checks run in order: draft or deleted, missing waybill
    ''' number, then local state not active. The first match wins and only its message is shown.
    ''' </summary>
    Protected Overrides Sub OnRSCloseWayBill()
        Dim DocStatus As String = String.Empty
        ' A new or edited document must be saved before any remote step, so the service and the
        ' database see the same data. Declining the prompt or a failed save ends the action with
        ' no further message.
        If Doc.StoredInDb = False OrElse IsChanged = True Then
            If MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.CloseWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Return
            If Not SaveDocument(False) Then Return
        End If
        If Doc.IsDraftOrDeleted Then
            DocStatus = Core.GE.Resources.DocumentMustBeSavedNotDraft
        ElseIf String.IsNullOrWhiteSpace(Doc.WayBillN) Then
            DocStatus = Core.GE.Resources.WayBillMustBeActivate
        ElseIf Doc.RSWayBillState <> RSWayBillStates.ActiveState Then
            DocStatus = Core.GE.Resources.WayBillIsNotActivatedState
        End If
        ' An empty status means every local check passed.
        If String.IsNullOrWhiteSpace(DocStatus) Then
            Dim DocLogComment As String = Core.Resources.CloseWayBill
            Try
                Dim identityProvider As New Core.UI.GE.GE.RSIdentityProvider(Me)
                Using wayBillService As New eWayBillsClient(eWayBillsClientBufferSize.Big, New RSIdentityCallback(AddressOf identityProvider.GetRSIdentity))
                    ' Identity is obtained through the callback before the user check. When
                    ' CheckServiceUser returns False, the whole block is skipped silently and
                    ' nothing is stored.
                    wayBillService.GetUserIdentity()
                    If wayBillService.CheckServiceUser() Then
                        Mouse.OverrideCursor = Cursors.Wait
                        ' The waybill is re-read by number so the remote state is verified, not
                        ' only the local RSWayBillState. Any status other than 1 is rejected with
                        ' the same not-activated message used locally.
                        Dim convertedWayBill As eWayBills.WayBill = wayBillService.LoadWayBillByNumber(Doc.WayBillN)
                        If convertedWayBill Is Nothing Then
                            Throw New ASException(Core.GE.Resources.WayBillAbsentInRSGE)
                        Else
                            If convertedWayBill.Status <> 1 Then
                                Throw New ASException(Core.GE.Resources.WayBillIsNotActivatedState)
                            End If
                        End If
                        ' The first Store runs inside the transaction and keeps the current draft
                        ' flag, so a storage error surfaces before the remote close is sent.
                        Main.BOS.BeginTrans()
                        Doc.Store(New StoreRequest() With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                        ' Closing uses the numeric waybill ID, while loading uses the waybill
                        ' number. Any result other than 1 is raised as an error.
                        Dim closeWayBillResult As Integer = wayBillService.CloseWayBillByID(CInt(Doc.WayBillID))
                        If closeWayBillResult = 1 Then
                            ' Re-reading after closing picks up the delivery and close dates held
                            ' by the service.
                            convertedWayBill = wayBillService.LoadWayBillByNumber(Doc.WayBillN)
                            If convertedWayBill.DeliveryDate.HasValue Then
                                Doc.ShippingEndDate = convertedWayBill.DeliveryDate
                                ' Only the last five characters of the formatted value are kept,
                                ' which is HH:mm. A delivery at 14:05 formats to ...T14:05 and
                                ' stores 14:05.
                                Doc.ShippingEndTime = Right(Format(convertedWayBill.DeliveryDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                            End If
                            ' The close date and time are copied the same way. The second Store
                            ' writes the log comment together with the closed state.
                            Doc.ClosedDate = convertedWayBill.CloseDate
                            Doc.ClosedTime = Right(Format(convertedWayBill.CloseDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                            Doc.RSWayBillState = RSWayBillStates.ClosedState
                            Doc.Store(New StoreRequest() With {.DocLogComment = DocLogComment})
                        Else
                            Throw New ASException("UnKnown Error.")
                        End If
                        ' After commit, the cursor is restored, controls are reloaded from Doc,
                        ' and the changed flag is cleared so the next action does not prompt to
                        ' save. Read-only state then follows whether the document is still draft
                        ' or deleted.
                        Main.BOS.CommitTrans()
                        Mouse.OverrideCursor = Nothing
                        LoadDataToControls(False)
                        IsChanged = False
                        SetReadOnlyOnEditOnNewAfterSave(Doc.IsDraftOrDeleted = False)
                        UpdateDataViewPanel()
                    End If
                End Using 'wayBillService
            Catch ex As Exception
                ' On failure, the handler reports the error and the window reloads the stored
                ' document by its ISN, dropping in-memory changes such as a partly set state.
                Core.UI.Settings.ErrorHandler(ex)
                ReLoadDocument(Main.BOS.CS.LoadDocument(Doc.DocISN, False))
            End Try
        Else
            MessageBox.Show(DocStatus, BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    ''' <summary>
    ''' Fills the buyer name from the tax code. When the tax code validates and is not blank, the
    ''' service returns a name, which is written into the name editor and validated. A service error
    ''' is reported but does not stop the method, and a blank result leaves the current buyer name
    ''' unchanged.
    ''' </summary>
    Private Sub TE_BuyerTaxCode_MagicClick() Handles TE_BuyerTaxCode.MagicClick
        If TE_BuyerTaxCode.DoValidate AndAlso Not String.IsNullOrWhiteSpace(TE_BuyerTaxCode.Text) Then
            Dim Name = String.Empty
            Dim identityProvider As New Core.UI.GE.GE.RSIdentityProvider(Me)
            Try
                ' A small-buffer client is used for this single lookup, and Using disposes it even
                ' when the call throws.
                Using Client As New eWayBillsClient(eWayBillsClientBufferSize.Small, New RSIdentityCallback(AddressOf identityProvider.GetRSIdentity))
                    Name = Client.GetNameFromTIN(TE_BuyerTaxCode.Text)
                End Using
            Catch ex As Exception
                Core.UI.Settings.ErrorHandler(ex)
            End Try
            If Not String.IsNullOrWhiteSpace(Name) Then
                TE_BuyerName.EditValue = Name
                TE_BuyerName.DoValidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Submits a correction invoice for the base invoice document and links it to this document's
    ''' waybill. Checks run in order: draft or deleted, an invoice already recorded, no base
    ''' document, VAT type "1", and no waybill ID.
    ''' </summary>
    Protected Overrides Sub OnRSCorrectInvoice()
        Dim DocStatus As String = String.Empty
        If Doc.StoredInDb = False OrElse IsChanged = True Then
            If MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.RSCorrectInvoice, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Return
            If Not SaveDocument(False) Then Return
        End If
        If Doc.IsDraftOrDeleted Then
            DocStatus = Core.GE.Resources.DocumentMustBeSavedNotDraft
        ElseIf Not String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
            DocStatus = Core.GE.Resources.DocAlreadyCorrectedInvoice
        ElseIf (Doc.BaseISN = Nothing) OrElse (Doc.BaseISN = Guid.Empty) Then
            DocStatus = Core.GE.Resources.CorrectionNotAllowedWithoutBaseDoc
        ElseIf Doc.VATType = "1" Then
            DocStatus = Core.GE.Resources.InvalidVATType
        ElseIf String.IsNullOrWhiteSpace(Doc.WayBillID) Then
            DocStatus = Core.GE.Resources.WayBillDocumentAbsentInRSGE
        End If
        If String.IsNullOrWhiteSpace(DocStatus) Then
            Dim _IsAlsoSendToBuyer As Boolean = False
            ' The dialog asks whether the correction should also be forwarded to the buyer.
            ' Cancelling returns before any service call, and the checkbox value is read before
            ' the dialog reference is released.
            Dim Win As New DialogWindow(Me) With {.Name = "CorrectInvoice", .Caption = Core.Resources.RSCorrectInvoice}
            Win.AddBooleanControl("IsAlsoSendToBuyer", Core.GE.Resources.IsAlsoSendToBuyer, False).EditValue = False
            If Not Win.ShowDialog Then Return
            _IsAlsoSendToBuyer = DirectCast(Win.Value("IsAlsoSendToBuyer"), Boolean)
            Win = Nothing
            Try
                Dim DocLogComment As String = String.Empty
                Dim _Invoice As eInvoicing.Invoce
                Dim _WayBill As eWayBills.WayBill
                Dim _NewInvoiceID As Integer
                Dim identityProvider As New Core.UI.GE.GE.RSIdentityProvider(Me)
                Dim InvoiceService As New eInvoicingClient(eWayBillsClientBufferSize.Big, New RSIdentityCallback(AddressOf identityProvider.GetRSIdentity))
                Using InvoiceService
                    InvoiceService.GetUserIdentity()
                    If InvoiceService.CheckServiceUser Then
                        ' The base document is loaded as an invoice so that its remote InvoiceID
                        ' can be passed as the invoice being corrected.
                        Dim tempInvoice = CType(Main.BOS.CS.LoadDocument(DocumentType.MTInvoiceDoc, BaseISN, False), MTInvoiceGE)
                        ' An InvoiceId above zero on the remote waybill means it is already tied
                        ' to an invoice. Status -2 is rejected with the canceled message.
                        _WayBill = GetWayBill(identityProvider, Doc.WayBillID)
                        If _WayBill.InvoiceId > 0 Then Throw New ASException(Core.GE.Resources.DocAlreadyCorrectedInvoice)
                        If _WayBill.Status = -2 Then Throw New ASException(Core.GE.Resources.DocumentIsCanceled)
                        Mouse.OverrideCursor = Cursors.Wait
                        ' The document is serialized into the service's invoice shape before the
                        ' transaction opens.
                        _Invoice = Main.BOS.CS.SerializeOneInvoice(CType(Doc, MTInvoiceRetail), False, True, 4)
                        Main.BOS.BeginTrans()
                        Doc.Store(New StoreRequest() With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All}) 'Save Invoice before submiting One to catch any error before submit.
                        ' CorrectInvoice receives the base invoice's remote ID and the serialized
                        ' document. On success, the new ID is read from _Invoice.CorrectionID
                        ' after the call.
                        Dim Res As eInvoicing.InvoiceStoreStatus = InvoiceService.CorrectInvoice(CInt(CType(tempInvoice, MTInvoiceRetailGE).InvoiceID), _Invoice)
                        If Res = eInvoicing.InvoiceStoreStatus.Successed Then
                            _NewInvoiceID = _Invoice.CorrectionID
                            Doc.InvoiceID = _NewInvoiceID.ToString
                            If Not String.IsNullOrWhiteSpace(Doc.WayBillID) Then
                                ' The waybill is referred to the new invoice ID so the two remote
                                ' documents stay linked.
                                ReferWayBillToInvoice(identityProvider, CInt(Doc.WayBillID), _NewInvoiceID)
                            End If
                            If _IsAlsoSendToBuyer Then
                                ' The correction is forwarded only when the dialog option was
                                ' ticked.
                                InvoiceService.ChangeInvoiceStatus(_NewInvoiceID, eInvoicing.InvoiceStatus.Forwarded)
                            End If
                            ' The invoice is re-read to build InvoiceN from the trimmed series
                            ' plus the number. A number above zero sets SendedToBuyerState and the
                            ' send log comment, regardless of the checkbox. For example, series AB
                            ' with number 12 gives "AB 12", while number 0 leaves "AB" and
                            ' CreatedState.
                            _Invoice = InvoiceService.GetInvoice(_NewInvoiceID, False, False)
                            Doc.InvoiceN = _Invoice.Series.Trim
                            If _Invoice.Number > 0 Then
                                Doc.InvoiceN &= " " & _Invoice.Number.ToString
                                Doc.RSInvoiceState = RSInvoiceStates.SendedToBuyerState
                                DocLogComment = Core.GE.Resources.RSCreateInvoiceAndSendBuyer
                            Else
                                Doc.RSInvoiceState = RSInvoiceStates.CreatedState
                                DocLogComment = Core.Resources.RSCreateInvoice
                            End If
                            Doc.Store(New StoreRequest() With {.DocLogComment = DocLogComment})
                        Else
                            Throw New ASException("UnKnown Error.")
                        End If
                        Main.BOS.CommitTrans()
                        Mouse.OverrideCursor = Nothing
                        LoadDataToControls(False)
                        IsChanged = False
                        SetReadOnlyOnEditOnNewAfterSave(Doc.IsDraftOrDeleted = False)
                        UpdateDataViewPanel()
                    End If
                End Using 'InvoiceService
            Catch ex As Exception
                Core.UI.Settings.ErrorHandler(ex)
                ReLoadDocument(Main.BOS.CS.LoadDocument(Doc.DocISN, False))
            End Try
        Else
            MessageBox.Show(DocStatus, BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    ''' <summary>
    ''' Forwards an already created correction invoice to the buyer. It is blocked for drafts or
    ''' deleted documents, when no InvoiceID is stored, or when RSInvoiceState is already past
    ''' CreatedState.
    ''' </summary>
    Protected Overrides Sub OnRSSendInvoice()
        Dim DocStatus As String = String.Empty
        If Doc.StoredInDb = False OrElse IsChanged = True Then
            If MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.RSSendInvoice, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Return
            If Not SaveDocument(False) Then Return
        End If
        If Doc.IsDraftOrDeleted Then
            DocStatus = Core.GE.Resources.DocumentMustBeSavedNotDraft
        ElseIf String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
            DocStatus = Core.GE.Resources.DocIsNotCorrectedInvoice
        ElseIf Doc.RSInvoiceState > RSInvoiceStates.CreatedState Then
            DocStatus = Core.GE.Resources.DocAlreadySendInvoice
        End If
        If String.IsNullOrWhiteSpace(DocStatus) Then
            Try
                Dim identityProvider As New Core.UI.GE.GE.RSIdentityProvider(Me)
                Using InvoiceService As New eInvoicingClient(eWayBillsClientBufferSize.Big, New RSIdentityCallback(AddressOf identityProvider.GetRSIdentity))
                    InvoiceService.GetUserIdentity()
                    If InvoiceService.CheckServiceUser Then
                        Mouse.OverrideCursor = Cursors.Wait
                        Dim DocLogComment As String = Core.Resources.RSSendInvoice
                        Main.BOS.BeginTrans()
                        Doc.Store(New StoreRequest() With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                        Dim _Invoice As eInvoicing.Invoce
                        ' A non-numeric InvoiceID throws here and is handled by the catch. An ID
                        ' of zero or below reaches the unknown-error branch.
                        Dim _ID As Integer = CType(Doc.InvoiceID, Integer)
                        If _ID > 0 Then
                            _Invoice = InvoiceService.GetInvoice(_ID, False, False)
                            ' Remote status is checked in order: 7 gets the canceled message, -1
                            ' gets the deleted message, and any other value than 4 gets the
                            ' not-created message. Only status 4 proceeds to forwarding.
                            If _Invoice Is Nothing Then
                                Throw New ASException(Core.GE.Resources.InvoiceDocumentAbsentInRSGE)
                            Else
                                If _Invoice.Status = 7 Then Throw New ASException(Core.GE.Resources.DocumentIsCanceled)
                                If _Invoice.Status = -1 Then Throw New ASException(Core.GE.Resources.DocumentIsDeleted)
                                If _Invoice.Status <> 4 Then Throw New ASException(Core.GE.Resources.DocumentIsNotCreatedState)
                            End If
                            InvoiceService.ChangeInvoiceStatus(_ID, eInvoicing.InvoiceStatus.Forwarded)
                            ' After forwarding, the invoice is re-read and InvoiceN is rebuilt as
                            ' in the correction flow. The state moves to SendedToBuyerState only
                            ' when a number above zero comes back; otherwise the stored state is
                            ' left as it was.
                            _Invoice = InvoiceService.GetInvoice(_ID, False, False)
                            Doc.InvoiceN = _Invoice.Series.Trim
                            If _Invoice.Number > 0 Then
                                Doc.InvoiceN &= " " & _Invoice.Number.ToString
                                Doc.RSInvoiceState = RSInvoiceStates.SendedToBuyerState
                            End If
                            Doc.Store(New StoreRequest() With {.DocLogComment = DocLogComment})
                        Else
                            Throw New ASException("UnKnown Error.")
                        End If
                        Main.BOS.CommitTrans()
                        Mouse.OverrideCursor = Nothing
                        LoadDataToControls(False)
                        IsChanged = False
                        SetReadOnlyOnEditOnNewAfterSave(Doc.IsDraftOrDeleted = False)
                        UpdateDataViewPanel()
                    End If
                End Using 'InvoiceService
            Catch ex As Exception
                Core.UI.Settings.ErrorHandler(ex)
                ReLoadDocument(Main.BOS.CS.LoadDocument(Doc.DocISN, False))
            End Try
        Else
            MessageBox.Show(DocStatus, BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

End Class
