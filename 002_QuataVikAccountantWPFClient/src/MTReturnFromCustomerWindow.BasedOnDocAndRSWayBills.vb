' The window is filled from a base sales invoice, and its waybill is sent to or corrected in the
' remote waybill service reached through eWayBillsClient. CreateBasedOnDoc copies header, party,
' row and shipping data from BaseDocument into the controls. The BaseDocument setter shows the
' base document's description and hides cost and VAT-sum columns while a base document is set.
' OnRSActivateWayBill and OnRSCorrectWayBill both follow the same order: save if needed, validate,
' call the service, then store the document inside a BOS transaction. On any exception they reload
' the document from the database.
Imports QuataVik.Core.GE.GE
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI.GE.GE
Imports QuataVik.Accountant.BusinessObjects

Partial Public Class MTReturnFromCustomerWindow
	Inherits POEntriesDocumentWindow(Of MTReturnFromCustomer)

	''' <summary>
	''' Supplier name, address and tax code come from the company's own parameters, not from the
	''' base document. Only currency and comment are copied for every base type.
	''' </summary>
	Private Sub CreateBasedOnDoc()
		DD_CurrCode.Code = BaseDocument.CurrCode
		CB_Comment.Text = BaseDocument.Comment
		TE_SupplierName.EditValue = Main.BOS.CoreParams.CompanyName
		TE_SupplierLegalAddress.EditValue = Main.BOS.Params.CompanyAddress
		TE_SupplierTaxCode.EditValue = Main.BOS.Params.TaxCode
		' Only the two invoice types fill the remaining fields, and both are read through
		' MTInvoiceRetailGE.
		If BaseDocument.DocType = DocumentType.MTInvoiceRetailDoc OrElse BaseDocument.DocType = DocumentType.MTInvoiceDoc Then
			With CType(BaseDocument, MTInvoiceRetailGE)
				DD_Buyer.Code = .BuyerCode
				DD_CurrExChngRate.Rate = .CurrExChngRate
				DD_CurrExChngRate.Base = .CurrExChngBase
				TE_Contract.Text = .Contract
				DC_ContractDate.EditValue = .ContractDate
				DD_BuyerSyntAcc.Code = .BuyerSyntAcc
				If BaseDocument.DocType = DocumentType.MTInvoiceRetailDoc Then
					DD_VATType.Code = .VATType
				Else
					' Ժ¿○ 㴡ӗŹ
					Select Case .VATType
						Case "1"
							DD_VATType.Code = "2"
						Case "2"
							DD_VATType.Code = "3"
						Case Else
							DD_VATType.Code = "4"
					End Select
				End If
				DD_VATSyntAcc.Code = .VATSyntAcc
				DD_Storage.Code = .Storage
				' The discount is taken over only when UseDiscount is on; otherwise the rows below
				' are reset to no discount.
				If UseDiscount Then CE_DiscountPercent.EditValue = .Discount

				DDC_SupplierBusinessAddress.Text = .SupplierBusinessAddress
				DD_SupplierSettlAcc.Code = .SupplierSettlAcc
				CB_SupplierMngPost.EditValue = .SupplierMngPost
				TE_SupplierMngName.Text = .SupplierMngName
				CB_SupplierChiefAccPost.EditValue = .SupplierChiefAccPost
				TE_SupplierChiefAccName.Text = .SupplierChiefAccName
				TE_BuyerName.Text = .BuyerName
				TE_BuyerLegalAddress.Text = .BuyerLegalAddress
				CB_BuyerBusinessAddress.Text = .BuyerBusinessAddress
				DD_BuyerSettlAcc.Code = .BuyerSettlAcc
				TE_BuyerTaxCode.Text = .BuyerTaxCode
				CB_BuyerMngPost.EditValue = .BuyerMngPost
				TE_BuyerMngName.Text = .BuyerMngName
				CB_BuyerChiefAccPost.EditValue = .BuyerChiefAccPost
				TE_BuyerChiefAccName.Text = .BuyerChiefAccName
				CEC_BuyerForeign.IsChecked = .BuyerForeign

				' Rows are rebuilt only when the window is not filled from the sales journal.
				' Summary rows are skipped, and maxRowId ends as the number of rows kept. For
				' example, 5 base rows including one summary give maxRowId = 4.
				If BasedOnSalesJournal = False Then
					MTRetFromCustList.Clear()
					maxRowId = 0
					For Each mtRow In .MTList
						If mtRow.ItemType <> CType(DocRowItemTypes.Summary, String) Then
							mtRow.IncomeSyntAcc = Me.IncomeSyntAcc
							If Not UseDiscount Then
								mtRow.Discount = 0
								' Without discounts, InitPrice is set equal to Price so that each
								' row carries no discount difference.
								mtRow.InitPrice = mtRow.Price
							End If
							MTRetFromCustList.Add(mtRow)
							maxRowId += 1
						End If
					Next
					MTRetFromCustGrid.ItemsSource = MTRetFromCustList
					' Totals are copied from the base document rather than recomputed from the
					' kept rows.
					CE_TotalSumma.EditValue = .Summ
					CE_VATSumma.EditValue = .SummVAT
				End If

				' Shipping start and end addresses are crossed, and so are submitter and receiver.
				' The base document's end address becomes this document's start address.
				CB_ShippingAddressStart.Text = .ShippingAddressEnd
				TE_ShippingAddressEnd.Text = .ShippingAddressStart
				DD_TransportType.Code = .TransportType
				TE_TransportOtherCaption.Text = .TransportOtherCaption
				DDC_DriverID.Text = .DriverID
				TE_DriverPerson.Text = .DriverPerson
				CEC_DriverForeign.IsChecked = .DriverForeign
				CB_CarNumber.Text = .CarNumber
				TE_ShippingTrailer.Text = .ShippingTrailer
				DD_ShippingCostsType.Code = .ShippingCostsType
				CE_ShippingCostsSumm.Value = .ShippingCostsSumm
				TE_SubmittPerson.Text = .ReceiverPerson
				TE_ReceiverPerson.Text = .SubmittPerson
			End With
		End If
		' The flag is cleared so that a later call rebuilds the rows again.
		BasedOnSalesJournal = False
		' With item type and code read-only and adding or duplicating disabled, the grid cannot
		' gain rows or items beyond those taken from the base document.
		MTRetFromCustGrid.Grid.Columns("ItemType").ReadOnly = True
		MTRetFromCustGrid.Grid.Columns("ItemCode").ReadOnly = True
		MTRetFromCustGrid.AllowAdd = False
		MTRetFromCustGrid.AllowDublicate = False
		MTRetFromCustGrid.Grid.RefreshData()
	End Sub

	''' <summary>
	''' Setting the property also refreshes the description box and the column layout.
	''' </summary>
	Private Property BaseDocument As Document
		Get
			Return mBaseDocument
		End Get
		Set(value As Document)
			mBaseDocument = value
			Dim empty As Boolean = mBaseDocument Is Nothing
			If empty Then
				DDC_BaseDocument.Text = String.Empty
			Else
				DDC_BaseDocument.Text = Main.BOS.CS.GetDocumentDescription(mBaseDocument, DocumentDescriptionMode.TypeNum)
			End If
			' The cost account, cost price, cost sum and VAT sum columns are visible and offered
			' in the column chooser only when there is no base document. Setting Nothing clears
			' the text and shows all four.
			CostSyntAccCol.Visible = empty
			CostSyntAccCol.ShowInColumnChooser = empty
			CostPriceCol.Visible = empty
			CostPriceCol.ShowInColumnChooser = empty
			CostSummaCol.Visible = empty
			CostSummaCol.ShowInColumnChooser = empty
			VATSummaCol.Visible = empty
			VATSummaCol.ShowInColumnChooser = empty
		End Set
	End Property

	''' <summary>
	''' Each of these five overrides returns True, so every RS waybill and invoice action is enabled
	''' for this window.
	''' </summary>
	Protected Overrides Function AllowRSActivateWayBill() As Boolean
		Return True
	End Function

	Protected Overrides Function AllowRSCorrectWayBill() As Boolean
		Return True
	End Function

	Protected Overrides Function AllowRSCloseWayBill() As Boolean
		Return True
	End Function

	Protected Overrides Function AllowRSCorrectInvoice() As Boolean
		Return True
	End Function

	Protected Overrides Function AllowRSSendInvoice() As Boolean
		Return True
	End Function

	Protected Overrides Sub OnRSActivateWayBill()
		Dim err As String = String.Empty
		' A document that is not in the database or has unsaved edits must be saved first.
		' Answering No, or a failed save, ends the action.
		If Not (Doc.StoredInDb AndAlso Not IsChanged) Then
			If Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.ActivateWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit Sub
			If Not SaveDocument(False) Then Exit Sub
		End If
		' The first failing check wins. The order is: draft or deleted, waybill number already
		' set, car transport without a shipping cost type, VAT type "1", date not today, then
		' repeated item codes.
		If Doc.IsDraftOrDeleted Then
			err = Core.GE.Resources.DocumentMustBeSavedNotDraft
		ElseIf Not String.IsNullOrWhiteSpace(Doc.WayBillN) Then
			err = Core.GE.Resources.DocumentAlreadyExportedToRSGE
		ElseIf Doc.TransportType = Core.GE.Common.GEConst.TransportTypes.Cars AndAlso String.IsNullOrWhiteSpace(Doc.ShippingCostsType) Then
			err = Core.GE.Resources.ShippingCostTypeIsRequired
		ElseIf Doc.VATType = "1" Then
			err = Core.GE.Resources.InvalidVATType
		ElseIf Doc.DocDate <> DateSerial(Now.Year, Now.Month, Now.Day) Then
			err = Core.GE.Resources.DocDateIsNotCurrentDate
		Else
			err = GetRepeatedCodeErrorMessage(Doc.MTList)
		End If
		If Not String.IsNullOrWhiteSpace(err) Then
			Core.UI.MessageBox.Show(err, Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
			Exit Sub
		End If
		Dim close As Boolean = False
		Dim shippingDate As Date = Date.MinValue
		Dim msg As String
		Dim shippingTime As String
		With New Core.UI.DialogWindow(Me)
			Dim group As DevExpress.Xpf.LayoutControl.LayoutGroup
			Dim subGroup As DevExpress.Xpf.LayoutControl.LayoutGroup
			group = .AddHorizontalLayoutGroup(Nothing, , String.Empty)
			subGroup = AddLayoutGroup(group, , Orientation.Horizontal, String.Empty)
			' The shipping date defaults to ShippingStartDate, or to DocDate when that is Nothing.
			.AddDateControl(subGroup, "ShippingDate", Core.GE.Resources.ShippingStartDate, False, True, False).EditValue = If(Doc.ShippingStartDate, Doc.DocDate)
			.Name = "ActivateWayBill"
			.Caption = Core.Resources.ActivateWayBill
			With .AddTimeControl(subGroup, "ShippingTime", String.Empty, False, False, False)
				' An empty time or the blank mask "  :  " is replaced by the current time. The
				' last five characters of the formatted value give, for example, "14:05".
				If String.IsNullOrWhiteSpace(Doc.ShippingStartTime) OrElse Doc.ShippingStartTime = "  :  " Then
					.EditValue = Right(Format(Now, "yyyy-MM-ddTHH:mm"), 5)
				Else
					.EditValue = Doc.ShippingStartTime
				End If
			End With
			.AddBooleanControl("IsAlsoClose", Core.GE.Resources.IsAlsoCloseWayBill, False).EditValue = False
			' The handler runs when the dialog is validated and rejects a shipping date earlier
			' than DocDate.
			AddHandler .WindowValidation, AddressOf ParametersDialogValidation
			If Not .ShowDialog Then
				Exit Sub
			Else
				shippingDate = DirectCast(.Value("ShippingDate"), Date)
				shippingTime = DirectCast(.Value("ShippingTime"), String)
				' The chosen date is combined with the time: "09:30" gives hour 9 and minute 30,
				' with seconds set to 0.
				shippingDate = New DateTime(shippingDate.Year, shippingDate.Month, shippingDate.Day, CInt(Strings.Left(shippingTime, 2)), CInt(Right(shippingTime, 2)), 0)
				close = DirectCast(.Value("IsAlsoClose"), Boolean)
				' msg becomes the document log comment and records whether closing was also
				' requested.
				msg = If(close, Core.GE.Resources.ExportWayBillToRSGEActivateAndClose, Core.GE.Resources.ExportWayBillToRSGEActivate)
			End If
		End With
		Try
			Dim rsProvider As New RSIdentityProvider(Me)
			Using client As New eWayBillsClient(Core.GE.eWayBillsClientBufferSize.Big, AddressOf rsProvider.GetRSIdentity)
				client.GetUserIdentity()
				' When CheckServiceUser is False, nothing is sent and no message is shown.
				If client.CheckServiceUser Then
					Mouse.OverrideCursor = Cursors.Wait
					' For a domestic driver and a foreign buyer, the driver's name is looked up
					' from the driver ID.
					If Not Doc.DriverForeign AndAlso Doc.BuyerForeign Then Doc.DriverPerson = client.GetNameFromTIN(Doc.DriverID)
					Dim wayBill As Core.GE.eWayBills.WayBill = BOS.CS.SerializeOneWayBill(Doc, close, False)
					wayBill.SellerUnId = client.UnId
					' BeginDate is replaced with the date and time chosen in the dialog.
					If shippingDate <> Date.MinValue Then wayBill.BeginDate = shippingDate
					' The document is stored before SaveWayBill. Status 0 means success: the
					' waybill is reloaded by its new number, its data is copied back into Doc, and
					' Doc is stored again as OnTheWay. Any other status throws, so CommitTrans is
					' skipped and the Catch block runs.
					BOS.BeginTrans()
					Doc.Store(New Core.StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = Core.StoreMode.All})
					Dim r As Core.GE.eWayBills.WayBillSaveResult = client.SaveWayBill(wayBill)
					If r.Status = 0 Then
						wayBill = client.LoadWayBillByNumber(r.WayBillNumber)
						InheritFromRSWayBillToInvoice(wayBill, Doc, close)
						Doc.RSWayBillStatus = Core.GE.Common.RSWayBillStatuses.OnTheWay
						Doc.Store(New Core.StoreRequest With {.DocLogComment = msg})
					Else
						r.ThrowException()
					End If
					BOS.CommitTrans()
					Mouse.OverrideCursor = Nothing
					' After commit, the controls are refreshed from Doc, the change flag is
					' cleared, and the window's read-only state follows the saved document.
					LoadDataToControls(False)
					IsChanged = False
					SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
					UpdateDataViewPanel()
				End If
			End Using
		Catch ex As Exception
			' The error is shown and the document is reloaded by DocISN, which discards in-memory
			' changes made during the attempt.
			Mouse.OverrideCursor = Nothing
			Core.UI.Settings.ErrorHandler(ex)
			ReLoadDocument(BOS.CS.LoadDocument(Doc.DocISN, False))
		End Try
	End Sub

	Private Sub ParametersDialogValidation(dialog As Core.UI.DialogWindow, args As Core.UI.DialogWindowValidationArgs)
		' Throwing ASException with the field name "ShippingDate" is how this handler reports the
		' invalid date.
		If DirectCast(dialog.Value("ShippingDate"), Date) < Doc.DocDate Then Throw New Core.ASException(Core.Resources.InvalidDate, "ShippingDate")
	End Sub

	Protected Overrides Sub OnRSCorrectWayBill()
		Dim err As String = String.Empty
		If Not (Doc.StoredInDb AndAlso Not IsChanged) Then
			If Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.CorrectWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit Sub
			If Not SaveDocument(False) Then Exit Sub
		End If
		' Correction needs an existing waybill number and no InvoiceID. Unlike activation, it does
		' not require today's date.
		If Doc.IsDraftOrDeleted Then
			err = Core.GE.Resources.DocumentMustBeSavedNotDraft
		ElseIf String.IsNullOrWhiteSpace(Doc.WayBillN) Then
			err = Core.GE.Resources.DocumentNotExportedToRSGE
		ElseIf Not String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
			err = Core.GE.Resources.WayBillCantBeCorrected
		ElseIf Doc.TransportType = Core.GE.Common.GEConst.TransportTypes.Cars AndAlso String.IsNullOrWhiteSpace(Doc.ShippingCostsType) Then
			err = Core.GE.Resources.ShippingCostTypeIsRequired
		ElseIf Doc.VATType = "1" Then
			err = Core.GE.Resources.InvalidVATType
		Else
			err = GetRepeatedCodeErrorMessage(Doc.MTList)
		End If
		If Not String.IsNullOrWhiteSpace(err) Then
			Core.UI.MessageBox.Show(err, Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
			Exit Sub
		End If
		Try
			Dim rsProvider As New RSIdentityProvider(Me)
			Using client As New eWayBillsClient(Core.GE.eWayBillsClientBufferSize.Big, AddressOf rsProvider.GetRSIdentity)
				client.GetUserIdentity()
				If client.CheckServiceUser Then
					Mouse.OverrideCursor = Cursors.Wait
					' The current waybill is loaded from the service by number, and a missing one
					' aborts the correction with an error.
					Dim wayBill As Core.GE.eWayBills.WayBill = client.LoadWayBillByNumber(Doc.WayBillN)
					If wayBill Is Nothing Then Throw New Core.ASException(Core.GE.Resources.WayBillAbsentInRSGE)
					If Not Doc.DriverForeign AndAlso Doc.BuyerForeign Then Doc.DriverPerson = client.GetNameFromTIN(Doc.DriverID)
					' 㴡Ӹӈ í 
					BOS.CS.CorrectWayBill(wayBill, Doc, False)

					wayBill.SellerUnId = client.UnId
					BOS.BeginTrans()
					Doc.Store(New Core.StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = Core.StoreMode.All})
					Dim w As Core.GE.eWayBills.WayBillSaveResult = client.SaveWayBill(wayBill)
					' On success, only a log comment is stored. The waybill status is left as it
					' was and nothing is reloaded from the service.
					If w.Status = 0 Then
						Doc.Store(New Core.StoreRequest With {.DocLogComment = Core.GE.Resources.WayBillCorrectedinRSGELogComment})
					Else
						w.ThrowException()
					End If
					BOS.CommitTrans()
					Mouse.OverrideCursor = Nothing
					LoadDataToControls(False)
					IsChanged = False
					SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
					UpdateDataViewPanel()
				End If
			End Using
		Catch ex As Exception
			' The failure path matches activation: the cursor is restored, the error is reported,
			' and the document is reloaded from the database.
			Mouse.OverrideCursor = Nothing
			Core.UI.Settings.ErrorHandler(ex)
			ReLoadDocument(BOS.CS.LoadDocument(Doc.DocISN, False))
		End Try
	End Sub

End Class
