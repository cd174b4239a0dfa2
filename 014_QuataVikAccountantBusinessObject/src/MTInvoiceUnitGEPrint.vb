' Builds a print-ready snapshot of a goods invoice. The constructor copies header data from the
' MTInvoiceUnitGE document. It fills supplier details from the BusinessObjectsServer parameters
' and buyer details from the document and the partner cache. It then turns each waybill row and
' each specification row into a grid row. Amounts are converted with CurrRate / CurrBaseRate and
' split into net, VAT and gross according to the document's VAT type code. Totals and multi-line
' total strings are computed at the end of the constructor, after all item rows exist; the two
' read-only properties render totals in words.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.GE.Common


Public Class MTInvoiceUnitGEPrint
	Public Property Supplier As InvSupplierInfo
	Public Property Buyer As InvBuyerInfo
	Public Property DocNum As String = ""
	Public Property DocDate As String = ""
	Public Property DocDateDay As String = ""
	Public Property DocDateMonthInWords As String = ""
	Public Property DocDateYear As String = ""
	Public Property Comment As String = ""
	Public Property TotalDSumm As Decimal = 0
	Public Property TotalSumm As String = ""
	Public Property TotalInvSumm As String = ""
	Public Property TotalVATSumm As Decimal = 0
	Public Property TotalSumWithVAT As Decimal = 0
	Public Property TotalExciseSumm As Decimal = 0
	Public Property Summ As Decimal = 0
	Public Property WayBillSumm As Decimal = 0
	Public Property SuppDate As DateSeparated = New DateSeparated
	Public Property WaybillNumber As String = ""
	Public Property InvoiceNumber As String = ""
	Public Property InvoiceID As String = ""
	Public Property ItemList As BindingList(Of MTInvoiceGridRow)
	Public Property WayBillList As BindingList(Of WayBillGridRow)
	Public Property Company As CompanyRequisites
	Public Property ShippingStartDateMonthInWords As String = ""
	Public Property ShippingStartDateYear As String = ""
	Private ListRow As MTInvoiceGridRow
	Private BankCode As String = ""

	''' <summary>
	''' Shipping type code/caption pairs, loaded at the start of the constructor. GetShippingType
	''' reads this list, so it must be filled before the waybill loop runs.
	''' </summary>
	Private mShippingTypes As List(Of CodeCaptionPairsRow)

	Public Sub New(ByVal Doc As MTInvoiceUnitGE, ByVal BOS As BusinessObjectsServer)
		Dim CurrRate As Decimal = 0, CurrBaseRate As Decimal = 0, SummVAT As Decimal = 0, VATType As String = ""

		ItemList = New BindingList(Of MTInvoiceGridRow)
		WayBillList = New BindingList(Of WayBillGridRow)

		Me.Supplier = New InvSupplierInfo
		Me.Buyer = New InvBuyerInfo

		mShippingTypes = BOS.GetShippingTypesDataProviderInnerDir(True, False).Execute(Nothing)

		Me.Company = New CompanyRequisites(BOS)

		Dim i As Integer
		With Doc

			Supplier.TaxCodeSeparated = New TaxCodeSeparatedClass(BOS.Params().TaxCode)

			CurrBaseRate = .CurrExChngBase
			CurrRate = .CurrExChngRate

			Me.DocNum = .DocNum.Trim

			' Comparing with Nothing tests for the default Date value. If the date is unset,
			' DocDate and its day, month and year parts stay empty strings.
			If .DocDate <> Nothing Then
				Me.DocDate = .DocDate.FormatDDMMYY()
				Me.SuppDate.DoSeparateDate(.DocDate)
				Me.DocDateDay = DateAndTime.Day(.DocDate)
				Me.DocDateMonthInWords = .DocDate.MonthName(False, True)
				Me.DocDateYear = DateAndTime.Year(.DocDate)
			End If
			Me.Comment = .Comment.Trim
			VATType = .VATType.Trim
			InvoiceNumber = .InvoiceN
			InvoiceID = .InvoiceID

			For Each WBRow As MTInvoiceUnitGE.WayBillRow In .WayBillList

				Dim item = New WayBillGridRow With {
					.ActivatedDateTime = WBRow.ActivatedDateTime,
					.ActivatedTime = WBRow.ActivatedTime,
					.CreatedDateTime = WBRow.CreatedDateTime,
					.RSWayBillState = GECommon.DecodeRSWayBillState(WBRow.RSWayBillState),
					.RSWayBillStatus = GECommon.DecodeRSGEWayBillStatus(WBRow.RSWayBillStatus),
					.ShippingStartDateTime = WBRow.ShippingStartDateTime,
					.ShippingStartTime = WBRow.ShippingStartTime,
					.ShippingType = GetShippingType(WBRow.ShippingType),
					.ShippingTypeName = WBRow.ShippingTypeName,
					.SpecField = WBRow.SpecField,
					.Summ = WBRow.Summ,
					.WayBillID = WBRow.WayBillID,
					.WayBillN = WBRow.WayBillN
				}

				With item
					If WBRow.ActivatedDate IsNot Nothing Then .ActivatedDate = WBRow.ActivatedDate.FormatDDMMYY()
					If WBRow.CreatedDate <> Nothing Then .CreatedDate = WBRow.CreatedDate.FormatDDMMYY()
					If WBRow.ShippingStartDate IsNot Nothing Then .ShippingStartDate = WBRow.ShippingStartDate.FormatDDMMYY()
				End With

				WayBillList.Add(item)
			Next

			' Month and year for the shipping start text come only from the first waybill, and
			' only when its nullable start date has a value.
			If .WayBillList.Count > 0 AndAlso .WayBillList(0).ShippingStartDate IsNot Nothing Then
				With .WayBillList(0).ShippingStartDate
					ShippingStartDateMonthInWords = CType(.Value, Date).MonthName(False, True)
					ShippingStartDateYear = DateAndTime.Year(CType(.Value, Date))
				End With
			End If

			Me.Supplier.Name = BOS.CoreParams().CompanyName
			Me.Supplier.Address = BOS.Params().CompanyAddress
			Me.Supplier.PhoneNumber = BOS.Params().Phone

			Me.Supplier.LegalAddresses = Me.Supplier.Address
			Me.Supplier.TaxPayerID = BOS.Params().TaxCode
			Me.Supplier.Name_TaxPayerID = String.Format("{0} ({1})", Me.Supplier.Name, Me.Supplier.TaxPayerID)

			Me.Buyer.Name = .BuyerName.Trim
			Me.Buyer.BusinessAddresses = .BuyerBusinessAddress.Trim

			Me.Buyer.TaxCodeSeparated = New TaxCodeSeparatedClass(.BuyerTaxCode)
			Me.Buyer.TaxPayerID = .BuyerTaxCode

			' With a buyer code, the partner is looked up by code when PartnerID is -1 and by ID
			' otherwise. FullName prefers FullCaption and falls back to Caption. If no partner is
			' found, FullName and PhoneNumber keep their defaults.
			If Not String.IsNullOrWhiteSpace(.BuyerCode) Then
				Dim pt As Directories.PartnersCacheRow = Nothing
				If .PartnerID = -1 Then
					pt = BOS.Cache.Partners().GetPartnerByCode(.BuyerCode, True)
				Else
					pt = BOS.Cache.Partners().GetPartnerByID(.PartnerID, True)
				End If

				If pt IsNot Nothing Then
					Me.Buyer.FullName = If(String.IsNullOrWhiteSpace(pt.FullCaption), pt.Caption, pt.FullCaption)
					Me.Buyer.PhoneNumber = pt.Phone
				End If
			Else
				Me.Buyer.FullName = Me.Buyer.Name
			End If
		End With
		' The specification rows are loaded explicitly before MTList is read.
		Doc.LoadMTList()
		i = 1
		For Each el As MTInvoiceRetail.MTInvoiceSpecificationRow In Doc.MTList
			ListRow = New MTInvoiceGridRow
			With ListRow
				.RowNumber = i
				.Code = el.ItemCode
				.FullNameDir = el.FullName
				.NameDir = el.ShortName
				.Name = el.ItemName
				.Quantity = el.Quantity
				.UnitBrief = el.UnitBrief
				' Document amounts are converted as amount * CurrRate / CurrBaseRate and rounded
				' to 2 places; e.g. Summa 100 with rate 5 and base 10 gives 50.
				.SumWithVAT = DecimalExtension.RoundAs((el.Summa * CurrRate) / CurrBaseRate, 2)
				' VAT type "2" treats Summa as already including VAT, so the VAT is extracted from
				' it. If CalcVATAmountByType returned 18 for Summa 118 at rate 1/1, then SumVAT is
				' 18, Summ is 100 and SumWithVAT is 118. Other types treat Summa as net and add
				' the VAT on top.
				If VATType = "2" Then
					If el.VAT Then
						SummVAT = BOS.CS().CalcVATAmountByType(el.Summa, VATType, 2)
						.SumVAT = DecimalExtension.RoundAs((SummVAT * CurrRate) / CurrBaseRate, 2)
						.Summ = DecimalExtension.RoundAs(((el.Summa - SummVAT) * CurrRate) / CurrBaseRate, 2)
					Else
						.Summ = .SumWithVAT
					End If
				Else
					.Summ = .SumWithVAT
					If el.VAT Then
						.SumVAT = DecimalExtension.RoundAs(((BOS.CS().CalcVATAmountByType(el.Summa, VATType, 2) * CurrRate) / CurrBaseRate), 2)
						.SumWithVAT += .SumVAT
					End If
				End If
				' Unit prices are rounded to 4 places. With zero quantity, Price, PriceWithVAT and
				' InvPrice keep their defaults. For type "2", PriceWithVAT is the document price
				' as is, without currency conversion.
				If .Quantity <> 0 Then
					.Price = DecimalExtension.RoundAs((.Summ / .Quantity), 4)
					If Doc.VATType = "2" Then
						.PriceWithVAT = el.Price
					Else
						.PriceWithVAT = DecimalExtension.RoundAs((.SumWithVAT / .Quantity), 4)
					End If
				End If
				' InvSumm is the converted gross for type "2" but the unconverted document Summa
				' for all other types.
				If VATType = "2" Then
					.InvSumm = .SumWithVAT
				Else
					.InvSumm = el.Summa
				End If

				If .Quantity <> 0 Then
					.InvPrice = DecimalExtension.RoundAs(.InvSumm / .Quantity, 4)
				End If

				i += 1
			End With
			ItemList.Add(ListRow)
		Next
		Me.Summ = DecimalExtension.RoundAs((Doc.Summ * CurrRate) / CurrBaseRate, 2)
		' Totals are sums of already rounded row amounts, so they can differ by rounding from the
		' converted document-level Summ.
		Me.TotalDSumm = DecimalExtension.RoundAs(ItemList.Sum(Function(ByVal row As MTInvoiceGridRow) row.Summ), 2)
		Me.TotalVATSumm = DecimalExtension.RoundAs(ItemList.Sum(Function(ByVal row As MTInvoiceGridRow) row.SumVAT), 2)
		Me.TotalSumWithVAT = DecimalExtension.RoundAs(ItemList.Sum(Function(ByVal row As MTInvoiceGridRow) row.SumWithVAT), 2)
		Me.TotalExciseSumm = DecimalExtension.RoundAs(ItemList.Sum(Function(ByVal row As MTInvoiceGridRow) row.ExciseSumm), 2)

		' TotalSumm is a multi-line string: the net total comes first. Except for VAT type "3",
		' the converted document VAT follows on a second line after a carriage return.
		Me.TotalSumm = DecimalExtension.CurrencyFormat(TotalDSumm, 16, 2)
		If VATType <> "3" Then
			Me.TotalSumm += vbCr + DecimalExtension.CurrencyFormat(DecimalExtension.RoundAs(((Doc.SummVAT * CurrRate) / CurrBaseRate), 2), 16, 2)
		End If

		' TotalInvSumm uses the unconverted document amounts, one value per line, and the layout
		' depends on VAT type. Any code other than "1" to "4" leaves it empty.
		Select Case VATType
			Case "1"
				Me.TotalInvSumm = DecimalExtension.CurrencyFormat(Doc.Summ - Doc.SummVAT, 16, 2) + vbCr +
					DecimalExtension.CurrencyFormat(Doc.SummVAT, 16, 2) + vbCr +
					DecimalExtension.CurrencyFormat(Doc.Summ, 16, 2)
			Case "2"
				Me.TotalInvSumm = DecimalExtension.CurrencyFormat(Doc.Summ, 16, 2) + vbCr +
					DecimalExtension.CurrencyFormat(Doc.SummVAT, 16, 2)
			Case "3"
				Me.TotalInvSumm = DecimalExtension.CurrencyFormat(Doc.Summ, 16, 2)
			Case "4"
				Me.TotalInvSumm = DecimalExtension.CurrencyFormat(Doc.Summ, 16, 2) + vbCr + String.Format("{0:F}", 0)
		End Select
	End Sub

	''' <summary>
	''' Amount in words with Dram and Luma units, computed as the converted document total minus the
	''' summed row VAT.
	''' </summary>
	Public ReadOnly Property SumInWordsAMD() As String
		Get
			Return DecimalExtension.STOC(Me.Summ - Me.TotalVATSumm, Resources.Resources.Dram, Resources.Resources.Luma, True, True)
		End Get
	End Property

	Public ReadOnly Property SumWithVATInWordsAMD() As String
		Get
			Return DecimalExtension.STOC(Me.Summ, Resources.Resources.Dram, Resources.Resources.Luma, True, True)
		End Get
	End Property

	''' <summary>
	''' Returns the trimmed caption of the first shipping type whose trimmed code matches, or an
	''' empty string when none match.
	''' </summary>
	Private Function GetShippingType(Code As String) As String
		Dim sht = ""
		Dim res = From Row In mShippingTypes Where Row.Code.Trim = Code.Trim
		If res.Count <> 0 Then
			sht = res(0).Caption.Trim
		End If
		Return sht
	End Function
End Class
