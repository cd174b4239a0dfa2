' Creates and sends electronic invoices on the remote eWayBills and eInvoicing services for a
' retail invoice window, and adds materials or services to its specification grid from a scanned
' barcode or typed code. Both invoice handlers follow one sequence. They save the document if
' needed and collect at most one validation message. They then call the service and store the
' document twice inside one BOS transaction: before the remote call, and after it with the
' returned invoice fields. Finally they refresh the form. Any exception is reported and the
' document is reloaded from the database. The barcode handler resolves a material or service and
' passes it to AddMTToList or AddServiceToList, which either bump an existing row's quantity or
' append a new row numbered from maxRowId.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE.GE
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects.Resources

Partial Public Class MTInvoiceRetailGEWindow
  Inherits WPFClient.POEntriesDocumentWindow(Of MTInvoiceRetailGE)


  ''' <summary>
  ''' Takes one of two service paths. If the list holds materials (WayBill) and NotSendWayBill is
  ''' False, the invoice is created on the waybill service from the existing waybill. Otherwise the
  ''' document is serialized and stored as a new invoice on the invoicing service, optionally linked
  ''' to a waybill.
  ''' </summary>
  Protected Overrides Sub OnRSCreateInvoice()
    ' A new or edited document is saved before validating, so the checks and the service calls
    ' work on persisted data. Answering No or a failed save ends the operation with nothing
    ' changed.
    If Not Doc.StoredInDb OrElse Me.IsChanged Then
      If Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue,
                                 Core.Resources.RSCreateInvoice,
                                 MessageBoxButton.YesNo,
                                 MessageBoxImage.Question) = MessageBoxResult.No Then
        Exit Sub
      End If

      If Not SaveDocument(False) Then Exit Sub
    End If

    ' The ElseIf chain means only the first failing rule is reported; later rules are not
    ' evaluated.
    Dim ErrorStr As String = ""
    Dim NotSendWayBill As Boolean
    Dim WayBill As Boolean
    If Doc.IsDraftOrDeleted Then
      ErrorStr = Core.GE.Resources.DocumentMustBeSavedNotDraft
    ElseIf String.IsNullOrWhiteSpace(Doc.ShippingType) Then
      ErrorStr = Core.GE.Resources.ShippingTypeIsEmpty
    ElseIf Core.StringExtension.Inlist(Doc.ShippingType, "1", "4", "5") Then
      ErrorStr = Core.GE.Resources.ShippingTypeNotSupportForRS
    ElseIf Not String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
      ErrorStr = Core.GE.Resources.DocAlreadyCreateInvoice
    ElseIf Doc.BaseISN <> Nothing AndAlso
         Not Doc.BaseISN = Guid.Empty Then
      ErrorStr = String.Format(Accountant.BusinessObjects.Resources.ExistDocumentByBaseISN, Core.Resources.Invoice)
    Else
      WayBill = BOS.CS().IsExistsMaterial(Doc.MTList, NotSendWayBill)
      ' When materials are present a waybill id must already be recorded; without materials the
      ' buyer's tax code is required instead.
      If WayBill AndAlso String.IsNullOrWhiteSpace(Doc.WayBillID) Then
        ErrorStr = Core.GE.Resources.WayBillDocumentAbsentInRSGE
      ElseIf Not WayBill AndAlso
             String.IsNullOrWhiteSpace(Doc.BuyerTaxCode) Then
        ErrorStr = Core.GE.Resources.EmptyBuyerTIN
      End If

    End If
    If Not String.IsNullOrWhiteSpace(ErrorStr) Then
      Core.UI.MessageBox.Show(ErrorStr,
                        ProgramName,
                        MessageBoxButton.OK,
                        MessageBoxImage.Information)
      Exit Sub
    End If

    'show dialog window: Send Invoice? yes/no
    Dim IsAlsoSendToBuyer As Boolean = False
    ' The checkbox is forced to False, so sending to the buyer immediately is always an explicit
    ' opt-in.
    With New DialogWindow(Me)
      .Name = "CreateInvoice"
      .Caption = Core.Resources.RSCreateInvoice
      CType(.AddBooleanControl("IsAlsoSendToBuyer",
                               Core.GE.Resources.IsAlsoSendToBuyer,
                               False), DevExpress.Xpf.Editors.BaseEdit).EditValue = False
      ' Cancelling the dialog leaves the document unchanged.
      If Not .ShowDialog() Then
        Exit Sub
      Else
        IsAlsoSendToBuyer = DirectCast(.Value("IsAlsoSendToBuyer"), Boolean)
      End If
    End With

    Dim InvoiceOperationName As String = ""
    Try
      ' Initial log label; it is replaced after the service reports whether the invoice received a
      ' number.
      InvoiceOperationName = If(IsAlsoSendToBuyer, Core.GE.Resources.RSCreateInvoiceAndSendBuyer, Core.Resources.RSCreateInvoice)
      Dim RSIP As New RSIdentityProvider(Me)
      Dim Invoice As eInvoicing.Invoce
      Dim InvoiceState As Integer
      Dim RSWayBill As Core.GE.eWayBills.WayBill
      If WayBill AndAlso Not NotSendWayBill Then
        Using ws = New Core.GE.eWayBillsClient(Core.GE.eWayBillsClientBufferSize.Big, New Core.GE.RSIdentityCallback(AddressOf RSIP.GetRSIdentity))
          ws.GetUserIdentity()
          If ws.CheckServiceUser() Then
            ' The waybill is re-read by number so that one already linked to an invoice (InvoiceId
            ' > 0), or with status -2, is refused before anything is stored.
            RSWayBill = ws.LoadWayBillByNumber(Doc.WayBillN)
            If RSWayBill.InvoiceId > 0 Then
              Throw New ASException(Core.GE.Resources.DocAlreadyCreateInvoice)
            ElseIf RSWayBill.Status = -2 Then
              Throw New ASException(Core.GE.Resources.DocumentIsCanceled)
            End If
            Mouse.OverrideCursor = Cursors.Wait
            ' Both Doc.Store calls and the remote creation sit inside one transaction, which is
            ' committed only after the invoice fields are stored.
            BOS.BeginTrans()
            Doc.Store(New StoreRequest() With {.MakeDraft = Doc.IsDraft, .StoreMode = Core.StoreMode.All})
            ' The returned value is used as the new invoice id; zero or a negative value is
            ' treated as failure.
            InvoiceState = ws.CreateInvoiceFromWayBill(Doc.WayBillID)
            If InvoiceState > 0 Then
              Doc.InvoiceID = InvoiceState.ToString()
              Invoice = GetInvoice(RSIP, InvoiceState, IsAlsoSendToBuyer, False, False)
              ' InvoiceN is built as the trimmed series, followed by a space and the number when
              ' the number is positive. For example, series "AB" with number 123 gives "AB 123".
              Doc.InvoiceN = Invoice.Series.Trim()
              ' The stored state and log label follow what the service returned, not the dialog
              ' choice. A positive number marks the invoice as sent to the buyer; otherwise it is
              ' only created.
              If Invoice.Number > 0 Then
                Doc.InvoiceN = Doc.InvoiceN & " " & Invoice.Number.ToString()
                Doc.RSInvoiceState = Core.GE.Common.RSInvoiceStates.SendedToBuyerState
                InvoiceOperationName = Core.GE.Resources.RSCreateInvoiceAndSendBuyer
              Else
                Doc.RSInvoiceState = Core.GE.Common.RSInvoiceStates.CreatedState
                InvoiceOperationName = Core.Resources.RSCreateInvoice
              End If
              Doc.Store(New StoreRequest() With {.DocLogComment = InvoiceOperationName})
            Else
              Throw New ASException("UnKnown Error.")
            End If
            BOS.CommitTrans()
            Mouse.OverrideCursor = Nothing
            ' After commit the controls are reloaded from Doc and the form is marked unchanged.
            ' Controls are made read-only unless the document is a draft or deleted.
            LoadDataToControls()
            IsChanged = False
            SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
            UpdateDataViewPanel()
          End If
        End Using
      Else
        Using ws = New Core.GE.eInvoicingClient(Core.GE.eWayBillsClientBufferSize.Big, New Core.GE.RSIdentityCallback(AddressOf RSIP.GetRSIdentity))
          ws.GetUserIdentity()
          If ws.CheckServiceUser() Then
            ' Rejects documents dated in a later month. For example, on any day in March the limit
            ' is April 1, so an April 1 date is refused.
            If Doc.DocDate >= DateAdd(DateInterval.Month, 1, DateSerial(Now.Year, Now.Month, 1)) Then
              Throw New ASException(Core.GE.Resources.DocMonthCannotExceedCurrentMonth)
            End If
            ' A recorded waybill gets the same linked and status -2 checks as in the waybill path.
            If WayBill AndAlso Not String.IsNullOrWhiteSpace(Doc.WayBillID) Then
              RSWayBill = GetWayBill(RSIP, Doc.WayBillID)
              If RSWayBill.InvoiceId > 0 Then
                Throw New ASException(Core.GE.Resources.DocAlreadyCreateInvoice)
              ElseIf RSWayBill.Status = -2 Then
                Throw New ASException(Core.GE.Resources.DocumentIsCanceled)
              End If
            End If
            Mouse.OverrideCursor = Cursors.Wait
            ' The invoice is serialized before the transaction begins, so a serialization error
            ' never opens a transaction.
            Invoice = BOS.CS().SerializeOneInvoice(CType(Doc, MTInvoiceRetail), IncludeServices(RSIP, Doc, Doc.WayBillID), True, 0)

            BOS.BeginTrans()
            Doc.Store(New StoreRequest() With {.MakeDraft = Doc.IsDraft, .StoreMode = Core.StoreMode.All})
            Dim Res As eInvoicing.InvoiceStoreStatus = ws.StoreInvoice(Invoice, True)
            ' On success the new id is read from Invoice.Id after the store call.
            If Res = eInvoicing.InvoiceStoreStatus.Successed Then
              InvoiceState = Invoice.Id
              Doc.InvoiceID = InvoiceState.ToString()
              If Not String.IsNullOrWhiteSpace(Doc.WayBillID) Then
                ' The waybill id is converted with CInt, so it must hold a valid integer.
                ReferWayBillToInvoice(RSIP, CInt(Doc.WayBillID), InvoiceState)
              End If

              ' Sending is a separate status change. The re-read that follows picks up the series
              ' and number the service assigned.
              If IsAlsoSendToBuyer Then
                ws.ChangeInvoiceStatus(InvoiceState, eInvoicing.InvoiceStatus.Sent)
              End If

              Invoice = ws.GetInvoice(InvoiceState, False, False)
              Doc.InvoiceN = Invoice.Series.Trim()
              If Invoice.Number > 0 Then
                Doc.InvoiceN = Doc.InvoiceN & " " & Invoice.Number.ToString()
                Doc.RSInvoiceState = Core.GE.Common.RSInvoiceStates.SendedToBuyerState
                InvoiceOperationName = Core.GE.Resources.RSCreateInvoiceAndSendBuyer
              Else
                Doc.RSInvoiceState = Core.GE.Common.RSInvoiceStates.CreatedState
                InvoiceOperationName = Core.Resources.RSCreateInvoice
              End If
              Doc.Store(New StoreRequest() With {.DocLogComment = InvoiceOperationName})

            ElseIf Res = eInvoicing.InvoiceStoreStatus.GoodsFailed Then
              Throw New ASException("Goods failed Error")
            Else
              Throw New ASException("UnKnown Error.")
            End If
            BOS.CommitTrans()
            Mouse.OverrideCursor = Nothing
            LoadDataToControls()
            IsChanged = False
            SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
            UpdateDataViewPanel()

          End If
        End Using
      End If
    Catch ex As Exception
      ' After any failure the document is reloaded from the database by DocISN, discarding
      ' in-memory changes such as an InvoiceID already set.
      ErrorHandler(ex)
      ReLoadDocument(BOS.CS().LoadDocument(Doc.DocISN(), False))
    End Try
  End Sub


  ''' <summary>
  ''' Sends an invoice that already exists on the service. Requires a stored InvoiceID and a local
  ''' state no higher than CreatedState.
  ''' </summary>
  Protected Overrides Sub OnRSSendInvoice()
    If Not Doc.StoredInDb OrElse Me.IsChanged Then
      If Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue,
                                 Core.Resources.RSSendInvoice,
                                 MessageBoxButton.YesNo,
                                 MessageBoxImage.Question) = MessageBoxResult.No Then
        Exit Sub
      End If

      If Not SaveDocument(False) Then Exit Sub
    End If

    Dim ErrorStr As String = ""
    If Doc.IsDraftOrDeleted Then
      ErrorStr = Core.GE.Resources.DocumentMustBeSavedNotDraft
    ElseIf String.IsNullOrWhiteSpace(Doc.ShippingType) Then
      ErrorStr = Core.GE.Resources.ShippingTypeIsEmpty
    ElseIf Core.StringExtension.Inlist(Doc.ShippingType, "1", "4", "5") Then
      ErrorStr = Core.GE.Resources.ShippingTypeNotSupportForRS
    ElseIf String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
      ErrorStr = Core.GE.Resources.DocIsNotCreateInvoice
    ElseIf Doc.BaseISN <> Nothing AndAlso
         Not Doc.BaseISN = Guid.Empty Then
      ErrorStr = String.Format(Accountant.BusinessObjects.Resources.ExistDocumentByBaseISN, Core.Resources.Invoice)
    ElseIf Me.Doc.RSInvoiceState > Core.GE.Common.RSInvoiceStates.CreatedState Then
      ErrorStr = Core.GE.Resources.DocAlreadySendInvoice
    End If

    If Not String.IsNullOrWhiteSpace(ErrorStr) Then
      Core.UI.MessageBox.Show(ErrorStr,
                        ProgramName,
                        MessageBoxButton.OK,
                        MessageBoxImage.Information)
      Exit Sub
    End If

    Try
      Dim RSIP As New Core.UI.GE.GE.RSIdentityProvider(Me)
      Using ws = New Core.GE.eInvoicingClient(Core.GE.eWayBillsClientBufferSize.Big, New Core.GE.RSIdentityCallback(AddressOf RSIP.GetRSIdentity))
        ws.GetUserIdentity()
        If ws.CheckServiceUser() Then
          Dim Invoice As eInvoicing.Invoce
          Mouse.OverrideCursor = Cursors.Wait
          Dim InvoiceOperationName As String = Core.Resources.RSSendInvoice
          BOS.BeginTrans()
          Doc.Store(New StoreRequest() With {.MakeDraft = Doc.IsDraft, .StoreMode = Core.StoreMode.All})
          ' CInt fails on a non-numeric InvoiceID, and a value of zero or below raises the generic
          ' error. Both end in the catch and a reload.
          Dim IId As Integer = CInt(Doc.InvoiceID)
          If IId > 0 Then
            Invoice = ws.GetInvoice(IId, False, False)
            ' Only a remote status of 0 may be sent. Statuses 7 and -1 get their own messages, and
            ' any other nonzero status gets the not-created message.
            If Invoice Is Nothing Then
              Throw New ASException(Core.GE.Resources.InvoiceDocumentAbsentInRSGE)
            ElseIf Invoice.Status = 7 Then
              Throw New ASException(Core.GE.Resources.DocumentIsCanceled)
            ElseIf Invoice.Status = -1 Then
              Throw New ASException(Core.GE.Resources.DocumentIsDeleted)
            ElseIf Invoice.Status <> 0 Then
              Throw New ASException(Core.GE.Resources.DocumentIsNotCreatedState)
            End If

            ws.ChangeInvoiceStatus(IId, eInvoicing.InvoiceStatus.Sent)
            Invoice = ws.GetInvoice(IId, False, False)
            Doc.InvoiceN = Invoice.Series.Trim()
            ' The state moves to sent only when the re-read invoice has a positive number.
            ' Otherwise InvoiceN holds just the series and the state is left as it was.
            If Invoice.Number > 0 Then
              Doc.InvoiceN = Doc.InvoiceN & " " & Invoice.Number.ToString()
              Doc.RSInvoiceState = Core.GE.Common.RSInvoiceStates.SendedToBuyerState
            End If
            Doc.Store(New StoreRequest() With {.DocLogComment = InvoiceOperationName})

          Else
            Throw New ASException("UnKnown Error.")
          End If
          BOS.CommitTrans()
          Mouse.OverrideCursor = Nothing
          LoadDataToControls()
          IsChanged = False
          SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
          UpdateDataViewPanel()

        End If
      End Using

    Catch ex As Exception
      ErrorHandler(ex)
      ReLoadDocument(BOS.CS().LoadDocument(Doc.DocISN(), False))
    End Try
  End Sub

  ''' <summary>
  ''' Blocks editing by row kind. Rows with ItemType "2", the value AddServiceToList assigns, cannot
  ''' edit the storage, party or expense-account columns. Rows with ItemType "1" cannot edit the
  ''' item name.
  ''' </summary>
  Private Sub MTInvoiceRetailTableView_ShowingEditor(sender As Object, e As DevExpress.Xpf.Grid.ShowingEditorEventArgs) Handles MTInvoiceRetailTableView.ShowingEditor
    ' Without a row there is nothing to classify, so the editor is allowed.
    If Not e.Row Is Nothing Then
      If e.Column Is StorageCol OrElse e.Column Is PartyCol OrElse e.Column Is ExpAccCol Then
        If CType(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow).ItemType = "2" Then
          e.Cancel = True
        End If
      ElseIf e.Column Is ItemNameCol Then
        If CType(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow).ItemType = "1" Then
          e.Cancel = True
        End If
      End If
    End If
  End Sub

  Private Sub TE_BarCode_KeyDown(sender As Object, e As KeyEventArgs) Handles TE_BarCode.KeyDown

    Try
      ' Runs only for plain Enter in an editable, non-blank box; Shift+Enter and similar
      ' combinations are ignored.
      If e.Key = Key.Enter AndAlso
         Keyboard.Modifiers = ModifierKeys.None AndAlso
         Not TE_BarCode.IsReadOnly AndAlso
         Not String.IsNullOrWhiteSpace(TE_BarCode.Text) Then

        Dim MaterialDoc As Material = Nothing
        Dim ServiceDoc As Service = Nothing

        If Not BOS.CS().GetMaterialIDFromBarCode(TE_BarCode.Text, MaterialDoc) = -1 Then
        ElseIf Not BOS.CS().GetServiceIDFromBarCode(TE_BarCode.Text, ServiceDoc) = -1 Then
        Else
          MaterialDoc = New Material(BOS, TE_BarCode.Text, False, False)
          ' An MTID of zero means no material has that code, so the service lookup by code is
          ' tried next.
          If MaterialDoc.MTID = 0 Then
            ServiceDoc = New Service(BOS, TE_BarCode.Text, False, False)
            If ServiceDoc.ServID = 0 Then
              ' Focus returns to the barcode box before the error, so the user can retype straight
              ' away.
              SetFocus(TE_BarCode, True)
              Throw New ASException(
                      String.Format(Accountant.BusinessObjects.Resources.BarCodeOrCodeNotExistMTOrService,
                                    TE_BarCode.Text.Trim()))
            End If
          End If
        End If


        If MaterialDoc IsNot Nothing AndAlso MaterialDoc.MTID > 0 Then
          If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
            SetFocus(DD_Storage, True)
            Throw New ASException(
                    String.Format(Core.Resources.FieldIsEmpty,
                                  Core.Resources.Storage))
          End If
          If Not DD_Storage.DoValidate() Then
            SetFocus(DD_Storage, True)
            Throw New ASException(
                    String.Format(Accountant.BusinessObjects.Resources.StorageNotExist,
                                  DD_Storage.Code))
          End If

          ' The specification tab is selected first, so the grid that receives the row is the one
          ' on display.
          If Not Tabs.SelectedIndex = PriceListTabControlIndex Then
            Tabs.SelectedContainer = Tabs.Items(PriceListTabControlIndex)
          End If

          AddMTToList(MaterialDoc)

          ' Clearing the box and recalculating totals and VAT after each add prepares the form for
          ' the next scan.
          TE_BarCode.Text = ""
          CalcSummAndSummVAT()
          CE_VATSumma.DoValidate()
        End If

        If ServiceDoc IsNot Nothing AndAlso ServiceDoc.ServID > 0 Then
          If Not Tabs.SelectedIndex = PriceListTabControlIndex Then
            Tabs.SelectedContainer = Tabs.Items(PriceListTabControlIndex)
          End If

          AddServiceToList(ServiceDoc)

          TE_BarCode.Text = ""
          CalcSummAndSummVAT()
          CE_VATSumma.DoValidate()
        End If
      End If

    Catch ex As Exception
      ErrorHandler(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Scanning a service that is already listed increments that row instead of adding a duplicate.
  ''' The same service always maps to one row.
  ''' </summary>
  Public Sub AddServiceToList(ServiceDoc As Service)
    Dim PriceListType As String = "1"

    ' The price lookup is keyed on the document date, so a valid date is required first.
    If Not DC_Date.DoValidate() Then
      SetFocus(DC_Date, True)

      Throw New ASException(Core.Resources.ValidateEmptyDate)
    End If


    For FoundIndex As Integer = 0 To MTInvoicesRetailList.Count - 1
      With MTInvoicesRetailList(FoundIndex)
        If ServiceDoc.ServID = .ServID Then
          .Quantity += 1
          ' Only zero values are filled in, so a price edited by hand on an existing row survives
          ' a rescan.
          If .InitPrice = 0 Then
            .InitPrice = BOS.CS().GetItemPriceByDate(DC_Date.EditValue.Value,
                                                             2S,
                                                             PriceListType, BOS.NCC, ServiceDoc.ServID)
          End If
          If .Price = 0 Then
            ' Discount is a percentage rounded to 4 places. For example, InitPrice 100 with
            ' Discount 15 gives 100 - 1500/100 = 85.
            .Price = (.InitPrice - (.InitPrice * .Discount) / 100).RoundAs(4)
          End If
          ' Line total is recomputed from price and the new quantity. For example, 85 × 3 =
          ' 255.00.
          .Summa = (.Price * .Quantity).RoundAs(2)

          Dim rowHandle As Integer = MTInvoiceRetailGrid.Grid.GetRowHandleByListIndex(FoundIndex)
          MTInvoiceRetailGrid.Grid.RefreshRow(rowHandle)
          SelectCellInDocGrid(MTInvoiceRetailTableView, MTInvoiceRetailGrid, rowHandle, "Quantity")
          Exit Sub
        End If
      End With
    Next

    Dim MTIS As MTInvoiceRetail.MTInvoiceSpecificationRow = New MTInvoiceRetail.MTInvoiceSpecificationRow(Doc)
    With MTIS
      .ItemType = "2"
      ' Falls back to the retail sale income account parameter when the service has no account of
      ' its own.
      .IncomeSyntAcc = If(String.IsNullOrWhiteSpace(ServiceDoc.SyntAcc), BOS.Params.MTRetailSaleIncomeAcc, ServiceDoc.SyntAcc)
      .ServID = ServiceDoc.ServID
      .ServCode = ServiceDoc.ServCode
      .ItemID = ServiceDoc.ServID
      .ItemCode = ServiceDoc.ServCode
      .ItemName = ServiceDoc.Caption
      .UnitBrief = ServiceDoc.UnitBrief
      .UnitFraction = ServiceDoc.UnitFraction

      .Quantity = 1
      .InitPrice = BOS.CS().GetItemPriceByDate(DC_Date.EditValue.Value,
                                               2S,
                                               PriceListType, BOS.NCC, ServiceDoc.ServID)
      ' New rows take the discount currently set in the document header.
      .Discount = CE_DiscountPercent.Value
      .Price = (.InitPrice - (.InitPrice * .Discount) / 100).RoundAs(4)
      ' Quantity is 1, so the total equals the price and needs no further rounding.
      .Summa = .Price
      .VAT = ServiceDoc.VAT

      ' maxRowId is assigned, then incremented after the add, so every appended row gets a
      ' distinct RowID.
      .RowID = maxRowId
    End With

    MTInvoicesRetailList.Add(MTIS)
    maxRowId += 1

    ' The new row is the last list entry, so its handle comes from index Count - 1.
    Dim rowHandle1 As Integer = MTInvoiceRetailGrid.Grid.GetRowHandleByListIndex(MTInvoicesRetailList.Count - 1)
    MTInvoiceRetailGrid.Grid.RefreshRow(rowHandle1)
    SelectCellInDocGrid(MTInvoiceRetailTableView, MTInvoiceRetailGrid, rowHandle1, "Quantity")
    ' Grid buttons are reconfigured because the row count has just changed.
    MTInvoiceRetailGrid.ConfigureButtons()
  End Sub

End Class
