' Switches an invoice document window between its new, edit and view modes and fills the window's
' controls from the current Doc. OnEdit and OnView both call LoadDataToControls, which copies
' Doc's header fields, specification rows and stored entries into the controls. New and edit modes
' share SetReadOnlyOnEditOnNewAfterSave to lock or unlock fields, while view mode locks nearly
' everything itself. CalcSummAndSummVAT recomputes the totals from the rows in MTInvoicesList and
' clears bValidateTotalSumm while it writes them.
Imports System.IO.File
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Threading
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Document
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports System.Runtime.InteropServices
Imports QuataVik.Accountant
Imports DevExpress.Xpo


Partial Public Class MTInvoiceGEWindow
	Inherits POEntriesDocumentWindow(Of MTInvoiceGE)

	''' <summary>
	''' Swaps in a blank MTInvoiceGE before the base call, then clears the rows, totals and waybill
	''' and invoice identifiers. The start time is reset only when it already holds a value other
	''' than the empty mask "  :  ". Strings.Right(…, 5) on the "yyyy-MM-ddTHH:mm" text keeps just
	''' the HH:mm part.
	''' </summary>
	Protected Overrides Sub OnNewAfterSave()
		Doc = New MTInvoiceGE(Main.BOS)
		MyBase.OnNewAfterSave()
		SetNextDocumentNumber()
		MTInvoicesList.Clear()
		CE_VATSumma.EditValue = 0D
		CE_TotalSumma.EditValue = 0D
		TE_WayBillN.Text = ""
		TE_WayBillID.Text = ""
		TE_InvoiceN.Text = ""
		TE_InvoiceID.Text = ""
		If Not String.IsNullOrWhiteSpace(TM_ShippingStartTime.Text) AndAlso TM_ShippingStartTime.Text <> "  :  " Then
			TM_ShippingStartTime.EditValue = Strings.Right(Format(Now(), "yyyy-MM-ddTHH:mm"), 5)
		End If

		' Passing False unlocks the editable fields. The exchange rate stays editable only when
		' the selected currency differs from Main.BOS.NCC.
		SetReadOnlyOnEditOnNewAfterSave(False)
		DD_CurrExChngRate.IsReadOnly = (DD_CurrCode.Code = Main.BOS.NCC)
		' These handlers are attached only after the values above are reset within this method.
		AddHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging
		AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
		AddHandler DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged
		' A fresh empty entries list and a cleared pattern code keep entries from the previous
		' document from carrying over.
		GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of EntriesRow)
		GLE_Entries.cmbPatterns.Code = ""
		SetExtensionDefaultValues()
		BarButtonSalesJournal.IsEnabled = False
		BarButtonMTOperJournal.IsEnabled = False
		BarButtonJumpTo.IsEnabled = False

	End Sub

	''' <summary>
	''' The currency is set to NCC first, but LoadDataToControls then overwrites it with
	''' Doc.CurrCode. Fields stay locked unless the document is a draft or deleted.
	''' </summary>
	Protected Overrides Sub OnEdit()
		MyBase.OnEdit()
		DD_CurrCode.Code = Main.BOS.NCC
		LoadDataToControls()
		SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
		AddHandler CE_TotalSumma.EditValueChanging, AddressOf CE_TotalSumma_EditValueChanging
		AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
		AddHandler DD_Storage.EditValueChanged, AddressOf DD_Storage_EditValueChanged
		SetFocusOnActivation = BE_DocNum
		WriteInHistory()

	End Sub

	''' <summary>
	''' bValidateTotalSumm is False while both editors are assigned and set back to True afterwards.
	''' VAT is written before the total.
	''' </summary>
	Private Sub CalcSummAndSummVAT()

		Dim TotalSumm As Decimal = 0
		Dim VATSumm As Decimal = 0
		bValidateTotalSumm = False
		CalcInvoiceTotalAndVATSumm(TotalSumm, VATSumm)
		CE_VATSumma.EditValue = VATSumm
		CE_TotalSumma.EditValue = TotalSumm
		bValidateTotalSumm = True

	End Sub

	''' <summary>
	''' For VAT types "1" and "2", VAT is summed per row over rows with a nonzero Summa and the VAT
	''' flag, rounded to 2 places by CalcVATAmountByType. Type "1" adds that VAT on top of the row
	''' sum, while type "2" leaves the total as the bare sum. Example: rows 100 (VAT) and 50 (no
	''' VAT), with the VAT call returning 18 for 100. Type "1" gives VAT 18 and total 168, and type
	''' "2" gives VAT 18 and total 150. Any other type gives VAT 0 and total 150.
	''' </summary>
	Private Sub CalcInvoiceTotalAndVATSumm(ByRef TotalSumm As Decimal, ByRef VATSumm As Decimal)
		Dim VATSummTmp As Decimal = 0
		Dim SummTmp As Decimal = 0
		If DD_VATType.Code.Trim.Inlist("1", "2") Then

			For Each x As MTInvoiceSpecificationRow In MTInvoicesList
				If x.Summa <> 0 Then
					If x.VAT Then
						VATSummTmp += Main.BOS.CS.CalcVATAmountByType(x.Summa, DD_VATType.Code, 2)
					End If

				End If
				' Every row's Summa counts toward the total, whether or not it carries VAT.
				SummTmp += x.Summa
			Next

			VATSumm = VATSummTmp
			TotalSumm = SummTmp

			If DD_VATType.Code.Trim = "1" Then
				TotalSumm += VATSumm
			End If
			'- end of DD_VATType.Code.Trim.Inlist("1", "2")
		Else
			VATSumm = 0
			For Each x As MTInvoiceSpecificationRow In MTInvoicesList
				SummTmp += x.Summa
			Next
			TotalSumm = SummTmp
		End If
	End Sub

	''' <summary>
	''' LoadDataToControls fills the supplier name, tax code and legal address from company
	''' parameters. When bForB2BDocLoad is set, those three are then replaced by SupplierName,
	''' SupplierTIN and SupplierLegalAddress.
	''' </summary>
	Protected Overrides Sub OnView()
		MyBase.OnView()
		LoadDataToControls()
		If bForB2BDocLoad Then
			TE_SupplierName.Text = SupplierName
			TE_SupplierTaxCode.Text = SupplierTIN
			TE_SupplierLegalAddress.Text = SupplierLegalAddress
		End If

		BE_DocNum.IsReadOnly = True
		DC_Date.IsReadOnly = True
		DD_Buyer.IsReadOnly = True
		DD_CurrCode.IsReadOnly = True
		DD_CurrExChngRate.IsReadOnly = True
		TE_Contract.IsReadOnly = True
		DC_ContractDate.IsReadOnly = True
		DD_BuyerSyntAcc.IsReadOnly = True
		DD_PrePaymentSyntAcc.IsReadOnly = True
		DD_VATSyntAcc.IsReadOnly = True
		' ParamAnalyticsCount 0 touches no analytic group, 1 touches only group 1, and 2 touches
		' both.
		If Doc.ParamAnalyticsCount <> 0 Then
			DD_AnalyticGroup1.IsReadOnly = True
			If Doc.ParamAnalyticsCount = 2 Then
				DD_AnalyticGroup2.IsReadOnly = True
			End If
		End If

		CB_Comment.IsReadOnly = True
		DDC_SupplierBusinessAddress.IsReadOnly = True
		DD_SupplierSettlAcc.IsReadOnly = True
		CB_SupplierMngPost.IsReadOnly = True
		TE_SupplierMngName.IsReadOnly = True
		CB_SupplierChiefAccPost.IsReadOnly = True
		TE_SupplierChiefAccName.IsReadOnly = True
		TE_BuyerName.IsReadOnly = True
		TE_BuyerLegalAddress.IsReadOnly = True
		CB_BuyerBusinessAddress.IsReadOnly = True
		DD_BuyerSettlAcc.IsReadOnly = True
		TE_BuyerTaxCode.IsReadOnly = True
		CB_BuyerMngPost.IsReadOnly = True
		TE_BuyerMngName.IsReadOnly = True
		CB_BuyerChiefAccPost.IsReadOnly = True
		TE_BuyerChiefAccName.IsReadOnly = True
		CEC_BuyerForeign.IsReadOnly = True
		MTInvoiceGrid.IsReadOnly = True
		MTInvoiceGrid.AllowAdd = False
		MTInvoiceGrid.AllowDelete = False
		MTInvoiceGrid.AllowDublicate = False
		MTInvoiceGrid.AllowMoveUp = False
		MTInvoiceGrid.AllowMoveDown = False

		' PartyMethod is kept out of read-only, but typing into it is disabled, so it can only be
		' changed through its button editor.
		With MTInvoiceGrid.Grid.Columns("PartyMethod")
			.ReadOnly = False
			CType(.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
		End With

		DD_VATType.IsReadOnly = True
		DD_Storage.IsReadOnly = True
		CE_DiscountPercent.IsReadOnly = True
		TE_BarCode.IsReadOnly = True
		CE_TotalSumma.IsReadOnly = True
		CE_VATSumma.IsReadOnly = True
		GLE_Entries.IsReadOnly = True
		DD_ShippingType.IsReadOnly = True
		TE_ShippingAddressStart.IsReadOnly = True
		CB_ShippingAddressEnd.IsReadOnly = True
		DD_TransportType.IsReadOnly = True
		TE_TransportOtherCaption.IsReadOnly = True
		CEC_DriverForeign.IsReadOnly = True
		DDC_DriverID.IsReadOnly = True
		CB_CarNumber.IsReadOnly = True
		TE_ShippingTrailer.IsReadOnly = True
		DD_ShippingCostsType.IsReadOnly = True
		CE_ShippingCostsSumm.IsReadOnly = True
		DC_ShippingStartDate.IsReadOnly = True
		TM_ShippingStartTime.IsReadOnly = True
		TE_SubmittPerson.IsReadOnly = True
		TE_ReceiverPerson.IsReadOnly = True

		SetExtensionUIReadOnly(True)

	End Sub

	''' <summary>
	''' IsProcessingLoadDataToControls is True for the duration of the copy. The supplier name,
	''' legal address and tax code come from company parameters rather than from Doc.
	''' </summary>
	Private Sub LoadDataToControls()
		IsProcessingLoadDataToControls = True
		With Doc
			BE_DocNum.Text = .DocNum
			DC_Date.EditValue = .DocDate
			DD_Buyer.Code = .BuyerCode
			DD_CurrCode.Code = .CurrCode
			DD_CurrExChngRate.Rate = .CurrExChngRate
			DD_CurrExChngRate.Base = .CurrExChngBase
			TE_Contract.Text = .Contract
			DC_ContractDate.EditValue = .ContractDate
			DD_BuyerSyntAcc.Code = .BuyerSyntAcc
			DD_PrePaymentSyntAcc.Code = .PrePaymentSyntAcc
			DD_VATSyntAcc.Code = .VATSyntAcc
			If Doc.ParamAnalyticsCount <> 0 Then
				DD_AnalyticGroup1.Code = Doc.AnalyticGroup1
				If Doc.ParamAnalyticsCount = 2 Then
					DD_AnalyticGroup2.Code = Doc.AnalyticGroup2
				End If
			End If

			CB_Comment.Text = .Comment
			' MaxRowId is taken from the document along with its other fields.
			MaxRowId = .MaxRowId
			TE_SupplierName.EditValue = Main.BOS.CoreParams.CompanyName
			TE_SupplierLegalAddress.EditValue = Main.BOS.Params.CompanyAddress
			TE_SupplierTaxCode.EditValue = Main.BOS.Params.TaxCode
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

			' The list is cleared and refilled rather than replaced, so the grid is bound to the
			' same MTInvoicesList instance that the totals calculation reads.
			MTInvoicesList.Clear()
			For Each Row As MTInvoiceSpecificationRow In .MTList
				MTInvoicesList.Add(Row)
			Next
			MTInvoiceGrid.ItemsSource = MTInvoicesList
			DD_VATType.Code = .VATType
			DD_Storage.Code = .Storage
			CE_DiscountPercent.Value = .Discount
			' Discount controls are shown if either the global DiscountUse parameter or
			' GetDiscountUse() is true. mUseDiscount then drives the discount field, the Discount
			' and Price columns and their column-chooser entries.
			If Main.BOS.Params.DiscountUse OrElse GetDiscountUse() Then
				mUseDiscount = True
				CType(CE_DiscountPercent.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
			Else
				mUseDiscount = False
				CType(CE_DiscountPercent.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
			End If
			MTInvoiceGrid.Grid.Columns("Discount").Visible = mUseDiscount
			MTInvoiceGrid.Grid.Columns("Price").Visible = mUseDiscount
			DiscountCol.ShowInColumnChooser = mUseDiscount
			PriceCol.ShowInColumnChooser = mUseDiscount

			' Totals are shown exactly as stored in Summ and SummVAT and are not recalculated from
			' the rows.
			CE_TotalSumma.Value = .Summ
			CE_VATSumma.Value = .SummVAT

			TE_WayBillN.Text = .WayBillN
			TE_WayBillID.Text = .WayBillID
			TE_InvoiceN.Text = .InvoiceN
			TE_InvoiceID.Text = .InvoiceID
			DD_ShippingType.Code = .ShippingType
			TE_ShippingAddressStart.Text = .ShippingAddressStart
			CB_ShippingAddressEnd.Text = .ShippingAddressEnd
			DD_TransportType.Code = .TransportType
			TE_TransportOtherCaption.Text = .TransportOtherCaption
			DDC_DriverID.Text = .DriverID
			TE_DriverPerson.Text = .DriverPerson
			CEC_DriverForeign.IsChecked = .DriverForeign
			CB_CarNumber.Text = .CarNumber
			TE_ShippingTrailer.Text = .ShippingTrailer
			DD_ShippingCostsType.Code = .ShippingCostsType
			CE_ShippingCostsSumm.Value = .ShippingCostsSumm
			DC_ShippingStartDate.EditValue = .ShippingStartDate
			TM_ShippingStartTime.EditValue = .ShippingStartTime
			TE_SubmittPerson.Text = .SubmittPerson
			TE_ReceiverPerson.Text = .ReceiverPerson

			Dim lst As New List(Of EntriesRow)

			' Each stored entry is cloned against Doc before the list is handed to the entries
			' editor.
			For Each x As EntriesRow In .GetStoredEntriesList
				lst.Add(x.Clone(Doc))
			Next
			GLE_Entries.EntriesRows = lst
			If Doc.HasExtension Then
				LoadDataToExtensionControls()
			End If

		End With

		IsProcessingLoadDataToControls = False

	End Sub

	''' <summary>
	''' True locks the fields and False unlocks them. When locking, ExpAccCol and the column named
	''' by IncomeSyntAccName stay editable, and PartyMethod stays usable through its button in both
	''' cases.
	''' </summary>
	Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)

		DC_Date.IsReadOnly = OnEdit
		DD_Storage.IsReadOnly = OnEdit
		TE_BarCode.IsReadOnly = OnEdit
		DD_CurrCode.IsReadOnly = OnEdit
		DD_VATType.IsReadOnly = OnEdit
		CE_DiscountPercent.IsReadOnly = OnEdit
		CE_TotalSumma.IsReadOnly = OnEdit

		For Each Col In MTInvoiceGrid.Grid.Columns
			If OnEdit = True AndAlso (Col Is ExpAccCol OrElse Col.Name = IncomeSyntAccName) Then
				Col.ReadOnly = False
			Else
				Col.ReadOnly = OnEdit
			End If
		Next
		MTInvoiceGrid.AllowAdd = Not OnEdit
		MTInvoiceGrid.AllowDelete = Not OnEdit
		MTInvoiceGrid.AllowDublicate = Not OnEdit
		MTInvoiceGrid.AllowMoveUp = Not OnEdit
		MTInvoiceGrid.AllowMoveDown = Not OnEdit

		With MTInvoiceGrid.Grid.Columns("PartyMethod")
			.ReadOnly = False
			CType(.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
		End With

		' Shipping type, start date and start time are locked whenever Doc has a waybill number or
		' an invoice ID, regardless of OnEdit. For example, a blank WayBillN with a non-blank
		' InvoiceID still locks all three.
		Dim IsWayBillOrInvoice As Boolean = Not String.IsNullOrWhiteSpace(Doc.WayBillN) OrElse Not String.IsNullOrWhiteSpace(Doc.InvoiceID)
		DD_ShippingType.IsReadOnly = IsWayBillOrInvoice
		DC_ShippingStartDate.IsReadOnly = IsWayBillOrInvoice
		TM_ShippingStartTime.IsReadOnly = IsWayBillOrInvoice


	End Sub

End Class
