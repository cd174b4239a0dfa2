' Adds to the invoice document window two commands that register the document as an invoice with
' the remote invoicing service and later mark it sent, plus two editor handlers that fill buyer
' and driver fields. Both commands follow one order: save the document if it is new or edited, run
' a validation chain into a message, then open a service client. Next they open a local
' transaction, store the document, call the service, and store the returned invoice id, series,
' number and state. They commit and refresh the window. On any exception the error is shown and
' the document is reloaded from the database.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraReports.UI
Imports QuataVik.Core.UI.GE.GE
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.eInvoicing
Imports QuataVik.Core.GE.eWayBills
Imports QuataVik.Core.GE.Common

Partial Public Class MTInvoiceGEWindow
	Inherits POEntriesDocumentWindow(Of MTInvoiceGE)

	''' <summary>
	''' Registers the invoice by one of two routes: from the existing waybill on the service, or by
	''' serializing the document and storing it directly.
	''' </summary>
	Protected Overrides Sub OnRSCreateInvoice()
		Dim wts As Boolean = False
		Dim wt As Boolean
		Dim MsgStr As String = ""
		' The document is saved first because the later steps store it again and, on failure,
		' reload it from the database.
		If Not Doc.StoredIndb OrElse IsChanged Then
			If MessageBox.Show(QuataVik.Core.Resources.SaveAndContinue, QuataVik.Core.Resources.RSCreateInvoice, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit Sub
			If Not SaveDocument(False) Then Exit Sub
		End If
		' Only the first failing rule of this ElseIf chain is reported; MsgStr stays empty only
		' when every rule passes.
		If Doc.IsDraftOrDeleted Then
			MsgStr = QUATAVIK.Core.GE.Resources.DocumentMustBeSavedNotDraft
		ElseIf String.IsNullOrWhiteSpace(Doc.ShippingType) Then
			MsgStr = QUATAVIK.Core.GE.Resources.ShippingTypeIsEmpty
		ElseIf Doc.ShippingType.Inlist(GEConst.ShippingTypes.InternalShipping, GEConst.ShippingTypes.Reversion, GEConst.ShippingTypes.Distribution) Then
			MsgStr = QUATAVIK.Core.GE.Resources.ShippingTypeNotSupportForRS
		ElseIf Not String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
			MsgStr = QUATAVIK.Core.GE.Resources.DocAlreadyCreateInvoice
		ElseIf Doc.BaseISN <> Nothing AndAlso Doc.BaseISN <> Guid.Empty Then
			MsgStr = String.Format(QUATAVIK.Accountant.BusinessObjects.Resources.Resources.ExistDocumentByBaseISN, QUATAVIK.Core.Resources.Invoice)
		ElseIf Doc.VATType = "1" Then
			MsgStr = QUATAVIK.Core.GE.Resources.InvalidVATType
		ElseIf Doc.Summ = 0 Then
			MsgStr = QuataVik.Core.Resources.ValidateAmountGTZero
		Else
			' wt is set when the item list holds material or fixed assets; such documents need a
			' waybill id, the others a buyer tax code. wts goes to the same call and, together
			' with wt, picks the route below.
			wt = Main.BOS.CS().ExistsMaterialOrFA(Doc.MTList, wts)
			If wt AndAlso String.IsNullOrWhiteSpace(Doc.WayBillID) Then
				MsgStr = QUATAVIK.Core.GE.Resources.WayBillDocumentAbsentInRSGE
			ElseIf Not wt AndAlso String.IsNullOrWhiteSpace(Doc.BuyerTaxCode) Then
				MsgStr = QUATAVIK.Core.GE.Resources.EmptyBuyerTIN
			End If
		End If
		If String.IsNullOrWhiteSpace(MsgStr) Then
			Dim IsALsoSendToBuyer As Boolean = False
			Dim CreateInvoiceWin As New DialogWindow(Me) With {.Name = "CreateInvoice", .Caption = QuataVik.Core.Resources.RSCreateInvoice}
			' Cancelling this dialog ends the command before any service call is made.
			CreateInvoiceWin.AddBooleanControl("IsAlsoSendToBuyer", QUATAVIK.Core.GE.Resources.IsAlsoSendToBuyer, False).EditValue = False
			If CreateInvoiceWin.ShowDialog <> True Then Exit Sub
			IsALsoSendToBuyer = CreateInvoiceWin.Value("IsAlsoSendToBuyer")
			CreateInvoiceWin = Nothing
			Try
				Dim msgStr2 As String = ""
				Dim provider As New RSIdentityProvider(Me)
				' Waybill route: the service builds the invoice from the waybill, and this block
				' exits the method on its own.
				If wt AndAlso Not wts Then
					Using client = New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf provider.GetRSIdentity)
						client.GetUserIdentity()
						If Not client.CheckServiceUser() Then Exit Sub
						Dim wb As eWayBills.WayBill = modDocumentWindow.GetWayBill(provider, Doc.WayBillID)
						' A waybill already linked to an invoice is refused, and status -2 is
						' reported with the canceled-document message.
						If wb.InvoiceId > 0 Then Throw New ASException(QUATAVIK.Core.GE.Resources.DocAlreadyCreateInvoice)
						If wb.Status = -2 Then Throw New ASException(QUATAVIK.Core.GE.Resources.DocumentIsCanceled)
						Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
						' The transaction opens before the first store, so the document and the
						' invoice data written after the service call are committed together.
						Main.BOS.BeginTrans()
						Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
						Dim id As Integer = client.CreateInvoiceFromWayBill(CInt(Doc.WayBillID))
						If id > 0 Then
							Doc.InvoiceID = id.ToString
							' The invoice is read back to obtain its series and number; the
							' send-to-buyer choice is passed along here.
							Dim invoice As eInvoicing.Invoce = modDocumentWindow.GetInvoice(provider, id, IsALsoSendToBuyer, False, False)
							' InvoiceN becomes the trimmed series, plus a space and the number
							' when the number is positive, e.g. series "AB" and number 17 give "AB
							' 17". A positive number is taken as sent to the buyer; otherwise the
							' state is Created.
							Doc.InvoiceN = invoice.Series.Trim
							If invoice.Number > 0 Then
								Doc.InvoiceN &= " " & invoice.Number.ToString
								Doc.RSInvoiceState = RSInvoiceStates.SendedToBuyerState
								msgStr2 = QUATAVIK.Core.GE.Resources.RSCreateInvoiceAndSendBuyer
							Else
								Doc.RSInvoiceState = RSInvoiceStates.CreatedState
								msgStr2 = QuataVik.Core.Resources.RSCreateInvoice
							End If
							Doc.Store(New StoreRequest With {.DocLogComment = msgStr2})
						Else
							Throw New ASException("UnKnown Error.")
						End If
						Main.BOS.CommitTrans()
						Mouse.OverrideCursor = Nothing
						LoadDataToControls()
						IsChanged = False
						SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
						UpdateDataViewPanel()
					End Using
					Exit Sub
				End If
				Using client = New eInvoicingClient(eWayBillsClientBufferSize.Big, AddressOf provider.GetRSIdentity)
					client.GetUserIdentity()
					If Not client.CheckServiceUser() Then Exit Sub
					' The first day of the current month plus one month is the first day of next
					' month. So on the 15th of a month, any document dated from the 1st of the
					' following month onward is refused.
					If CDate(Doc.DocDate) >= DateAdd(DateInterval.Month, 1, DateSerial(Now.Year, Now.Month, 1)) Then Throw New ASException(QUATAVIK.Core.GE.Resources.DocMonthCannotExceedCurrentMonth)
					If wt AndAlso Not String.IsNullOrWhiteSpace(Doc.WayBillID) Then
						Dim wb As eWayBills.WayBill = modDocumentWindow.GetWayBill(provider, Doc.WayBillID)
						If wb.InvoiceId > 0 Then Throw New ASException(QUATAVIK.Core.GE.Resources.DocAlreadyCreateInvoice)
						If wb.Status = -2 Then Throw New ASException(QUATAVIK.Core.GE.Resources.DocumentIsCanceled)
					End If
					Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
					Dim id As Integer
					' The invoice is serialized before the transaction begins, including services
					' selected against the waybill id.
					Dim invoice As eInvoicing.Invoce = Main.BOS.CS.SerializeOneInvoice(Doc, False, modDocumentWindow.IncludeServices(provider, Doc, Doc.WayBillID), 0)
					Main.BOS.BeginTrans()
					Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All}) 'Store prior to storing in webService.
					' Success needs both a Successed status and no Errors on the invoice; the
					' service fills invoice.Id on that path.
					Dim sense As eInvoicing.InvoiceStoreStatus = client.StoreInvoice(invoice, True)
					If sense = eInvoicing.InvoiceStoreStatus.Successed AndAlso invoice.Errors Is Nothing Then
						id = invoice.Id
						Doc.InvoiceID = id.ToString
						If Not String.IsNullOrWhiteSpace(Doc.WayBillID) Then
							' When a waybill exists, it is linked to the new invoice so the
							' service ties the two together.
							modDocumentWindow.ReferWayBillToInvoice(provider, CInt(Doc.WayBillID), id)
						End If
						If IsALsoSendToBuyer Then
							client.ChangeInvoiceStatus(id, eInvoicing.InvoiceStatus.Sent)
						End If
						' The invoice is fetched again after the optional status change, because
						' series and number are read from the service copy.
						invoice = client.GetInvoice(id, False, False)
						Doc.InvoiceN = invoice.Series.Trim
						If invoice.Number > 0 Then
							Doc.InvoiceN &= " " & invoice.Number.ToString
							Doc.RSInvoiceState = RSInvoiceStates.SendedToBuyerState
							msgStr2 = QUATAVIK.Core.GE.Resources.RSCreateInvoiceAndSendBuyer
						Else
							Doc.RSInvoiceState = RSInvoiceStates.CreatedState
							msgStr2 = QuataVik.Core.Resources.RSCreateInvoice
						End If
						Doc.Store(New StoreRequest With {.DocLogComment = msgStr2})
					ElseIf sense = eInvoicing.InvoiceStoreStatus.Failed Then
						Throw New ASException("Goods failed Error")
					Else
						Throw New ASException("UnKnown Error.")
					End If
				End Using
				' The commit runs after the client is disposed, and only when no exception left
				' the Using block.
				Main.BOS.CommitTrans()
				Mouse.OverrideCursor = Nothing
				LoadDataToControls()
				IsChanged = False
				SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
				UpdateDataViewPanel()
			Catch ex As Exception
				ErrorHandler(ex)
				' Reloading discards in-memory changes such as an InvoiceID set before the
				' failure, so the window matches the database.
				ReLoadDocument(Main.BOS.CS().LoadDocument(Doc.DocISN, False))
			End Try
		Else
			MessageBox.Show(MsgStr, QuataVik.Accountant.BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
		End If
	End Sub

	''' <summary>
	''' Switches an already created invoice to Sent, provided the service still holds it as a Draft.
	''' </summary>
	Protected Overrides Sub OnRSSendInvoice()
		Dim MsgStr As String = ""
		If Not Doc.StoredIndb OrElse IsChanged Then
			If MessageBox.Show(QuataVik.Core.Resources.SaveAndContinue, QuataVik.Core.Resources.RSSendInvoice, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit Sub
			If Not SaveDocument(False) Then Exit Sub
		End If
		If Doc.IsDraftOrDeleted Then
			MsgStr = QUATAVIK.Core.GE.Resources.DocumentMustBeSavedNotDraft
		ElseIf String.IsNullOrWhiteSpace(Doc.ShippingType) Then
			MsgStr = QUATAVIK.Core.GE.Resources.ShippingTypeIsEmpty
		ElseIf Doc.ShippingType.Inlist(GEConst.ShippingTypes.InternalShipping, GEConst.ShippingTypes.Reversion, GEConst.ShippingTypes.Distribution) Then
			MsgStr = QUATAVIK.Core.GE.Resources.ShippingTypeNotSupportForRS
		ElseIf String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
			MsgStr = QUATAVIK.Core.GE.Resources.DocIsNotCreateInvoice
		ElseIf Doc.BaseISN <> Nothing AndAlso Doc.BaseISN <> Guid.Empty Then
			MsgStr = String.Format(QUATAVIK.Accountant.BusinessObjects.Resources.Resources.ExistDocumentByBaseISN, QUATAVIK.Core.Resources.Invoice)
		ElseIf CInt(Doc.RSInvoiceState) > 1 Then
			MsgStr = QUATAVIK.Core.GE.Resources.DocAlreadySendInvoice
		End If
		If String.IsNullOrWhiteSpace(MsgStr) Then
			Try
				Dim provider As New RSIdentityProvider(Me)
				Using client = New eInvoicingClient(eWayBillsClientBufferSize.Big, AddressOf provider.GetRSIdentity)
					client.GetUserIdentity()
					If Not client.CheckServiceUser() Then Exit Sub
					Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
					Dim msgStr2 As String = QuataVik.Core.Resources.RSSendInvoice
					Main.BOS.BeginTrans()
					Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
					' Validation guarantees InvoiceID is not blank; text that is not numeric
					' throws here and is handled by the Catch.
					Dim id As Integer = CInt(Doc.InvoiceID)
					If id > 0 Then
						Dim invoice As eInvoicing.Invoce = client.GetInvoice(id, False, False)
						If invoice Is Nothing Then
							Throw New ASException(QUATAVIK.Core.GE.Resources.InvoiceDocumentAbsentInRSGE)
						ElseIf invoice.Status = eInvoicing.InvoiceStatus.Canceled Then
							Throw New ASException(QUATAVIK.Core.GE.Resources.DocumentIsCanceled)
						ElseIf invoice.Status = eInvoicing.InvoiceStatus.Deleted Then
							Throw New ASException(QUATAVIK.Core.GE.Resources.DocumentIsDeleted)
						ElseIf invoice.Status <> eInvoicing.InvoiceStatus.Draft Then
							Throw New ASException(QUATAVIK.Core.GE.Resources.DocumentIsNotCreatedState)
						Else
							client.ChangeInvoiceStatus(id, eInvoicing.InvoiceStatus.Sent)
							invoice = client.GetInvoice(id, False, False)
							Doc.InvoiceN = invoice.Series.Trim
							' Unlike creation, a zero number leaves RSInvoiceState unchanged, but
							' the send is still logged through the stored comment.
							If invoice.Number > 0 Then
								Doc.InvoiceN = Doc.InvoiceN & " " & invoice.Number.ToString
								Doc.RSInvoiceState = RSInvoiceStates.SendedToBuyerState
							End If
							Doc.Store(New StoreRequest With {.DocLogComment = msgStr2})
						End If
					Else
						Throw New ASException("UnKnown Error.")
					End If
					Main.BOS.CommitTrans()
					Mouse.OverrideCursor = Nothing
					LoadDataToControls()
					IsChanged = False
					SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
					UpdateDataViewPanel()
				End Using
			Catch ex As Exception
				ErrorHandler(ex)
				ReLoadDocument(Main.BOS.CS().LoadDocument(Doc.DocISN, False))
			End Try

		Else
			MessageBox.Show(MsgStr, QuataVik.Accountant.BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
		End If
	End Sub

	''' <summary>
	''' Looks up the buyer name for a validated, non-blank tax code. A lookup error is shown but
	''' does not stop the handler, and the name is written only when the service returns non-blank
	''' text.
	''' </summary>
	Private Sub TE_BuyerTaxCode_MagicClick() Handles TE_BuyerTaxCode.MagicClick
		If TE_BuyerTaxCode.DoValidate() AndAlso Not String.IsNullOrWhiteSpace(TE_BuyerTaxCode.Text) Then
			Dim s As String = ""
			Dim provider As New RSIdentityProvider(Me)
			Try
				Using cProxy As eWayBillsClient = New eWayBillsClient(eWayBillsClientBufferSize.Small, AddressOf provider.GetRSIdentity)
					s = cProxy.GetNameFromTIN(TE_BuyerTaxCode.Text)
				End Using
			Catch ex As Exception
				ErrorHandler(ex)
			End Try
			If Not String.IsNullOrWhiteSpace(s) Then
				TE_BuyerName.EditValue = s
				TE_BuyerName.DoValidate()
			End If
		End If
	End Sub

	''' <summary>
	''' Fills the foreign flag and person name from the partner cache entry whose tax code equals
	''' the driver editor text; when nothing matches, the fields keep their values.
	''' </summary>
	Private Sub DDC_DriverID_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DDC_DriverID.EditValueChanged
		Dim row As PartnersCacheRow = Main.BOS.CS().GetPartnerByTaxCode(DDC_DriverID.Text)
		If row IsNot Nothing Then
			CEC_DriverForeign.IsChecked = row.Foreign
			TE_DriverPerson.Text = row.Caption
		End If
	End Sub

End Class
