' Models an invoice document that groups several waybill documents, which point back to it through
' their fBASEISN column. Its own scalar fields travel through FillBody/ParseBody and through a
' fixed-width SpecField string that GettingIdentifiersFromCodes builds and
' GettingCodesFromIdentifiers parses. Load reads the linked waybills straight from the DOCUMENTS
' table, and LoadMTList must be called after it to merge their item rows into MTList. Store and
' Delete keep the invoice ID registration in step, Delete also unlinks the waybills, and
' PrepareToExport returns the invoice followed by one record per waybill.
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.GE.Common
Imports System.Data.SqlClient
Imports QuataVik.Core.Exchange

Public Class MTInvoiceUnitGE
	Inherits Document

#Region " Constructor "

	Public Sub New(BOS As BusinessObjectsServer)
		Me.New(BOS, Guid.Empty)
	End Sub

	''' <summary>
	''' Guid.Empty gives a new unsaved document; any other value loads at once, which also fills
	''' WayBillList.
	''' </summary>
	Public Sub New(BOS As BusinessObjectsServer, mISN As Guid)
		MyBase.New(BOS, True, "")
		If mISN <> Guid.Empty Then
			Load(mISN)
		End If
	End Sub

#End Region


#Region "Properties"

	''' <summary>
	''' Both default to 1, so the conversion amount * rate / base changes nothing until they are
	''' set; Load and LoadMTList divide by CurrExChngBase when the currency differs from BOS.NCC(),
	''' so it must not be zero.
	''' </summary>
	Public Property CurrExChngRate As Decimal = 1
	Public Property CurrExChngBase As Decimal = 1
	Public Property SummVAT As Decimal
	Public Property BuyerCode As String = ""
	Public Property BuyerTaxCode As String = ""
	Public Property BuyerName As String = ""
	Public Property BuyerBusinessAddress As String = ""
	Public Property RSInvoiceState As RSInvoiceStates
	Public Property RSInvoiceStatus As RSInvoiceStatuses
	Public Property InvoiceN As String = ""
	Public Property InvoiceID As String = ""


	''' <summary>
	''' Filled by Load; MTList stays empty until LoadMTList is called.
	''' </summary>
	Public Property WayBillList As New List(Of WayBillRow)
	Public Property MTList As New List(Of MTInvoiceRetail.MTInvoiceSpecificationRow)


	''' <summary>
	''' One linked waybill; most fields are cut from its fixed-width fSPEC text, and the *Time and
	''' *DateTime strings are display text.
	''' </summary>
	Public Class WayBillRow
		Inherits DocumentGridRow
		Public Property ShippingType As String = ""
		Public Property ShippingTypeName As String = ""
		Public Property WayBillDocISN As Guid
		Public Property WayBillID As String = ""
		Public Property WayBillN As String = ""
		Public Property RSWayBillState As RSWayBillStates
		Public Property RSWayBillStatus As RSWayBillStatuses
		Public Property SpecField As String = ""

		Public Property Summ As Decimal

		Public Property CreatedDate As Date

		Public Property CreatedTime As String = ""
		Public Property CreatedDateTime As String = ""

		Public Property ActivatedDate() As Date?
		Public Property ActivatedTime As String = ""
		Public Property ActivatedDateTime As String = ""

		Public Property ShippingStartDate() As Date?
		Public Property ShippingStartTime As String = ""
		Public Property ShippingStartDateTime As String = ""

	End Class


#End Region

#Region "Methods"

	Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
		With bodyWriter
			' Keys must match those read in ParseBody; "CourseCount" holds the exchange base.
			.WriteDecimal("CurExChng", Me.CurrExChngRate)
			.WriteDecimal("CourseCount", Me.CurrExChngBase)
			.WriteString("BuyBusAddress", Me.BuyerBusinessAddress)
			.WriteDecimal("SummVAT", Me.SummVAT)
		End With
	End Sub

	Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
		With bodyReader
			Me.CurrExChngRate = .GetDecimal("CurExChng")
			Me.CurrExChngBase = .GetDecimal("CourseCount")
			Me.BuyerBusinessAddress = .GetString("BuyBusAddress")
			Me.SummVAT = .GetDecimal("SummVAT")
		End With
	End Sub

	Protected Overrides Sub GettingCodesFromIdentifiers()
		Me.BuyerCode = modDocs.GetPartnerCodeFromPartnerID(Me.BOS, Me.PartnerID, Nothing)
		Me.BuyerName = Me.PartnerName
		' SpecField layout (1-based): positions 3 and 4 hold state and status, 28–40 the invoice
		' number and 41–50 the invoice ID, with trailing padding trimmed; it must mirror the
		' writer in GettingIdentifiersFromCodes.
		Me.RSInvoiceState = GECommon.SetRSInvoiceState(Mid(SpecField, 3, 1))
		Me.RSInvoiceStatus = GECommon.SetRSInvoiceStatus(Mid(SpecField, 4, 1))
		Me.InvoiceN = Mid(SpecField, 28, 13).TrimEnd
		Me.InvoiceID = Mid(SpecField, 41, 10).TrimEnd
		' The buyer tax code is kept in the base InvoiceNumber field.
		Me.BuyerTaxCode = Me.InvoiceNumber.TrimEnd
	End Sub

	Protected Overrides Sub GettingIdentifiersFromCodes()
		Me.PartnerID = modDocs.GetPartnerIDFromPartnerCode(Me.BOS, Me.BuyerCode, Nothing)
		Me.PartnerName = Me.BuyerName
		' Widths given to LeftAlign set the positions read back above: two blank characters,
		' state, status, 23 blank characters for positions 5–27, then InvoiceN from 28 and
		' InvoiceID from 41.
		Me.SpecField = "" _
				& "".LeftAlign(1) & "".LeftAlign(1) & CStr(Me.RSInvoiceState).LeftAlign(1) & CStr(Me.RSInvoiceStatus).LeftAlign(1) _
				& "".LeftAlign(13) _
				& "".LeftAlign(10) _
				& Me.InvoiceN.LeftAlign(13) _
				& Me.InvoiceID.LeftAlign(10)
		Me.InvoiceNumber = Me.BuyerTaxCode
	End Sub

	Public Overrides Sub Load(mISN As Guid)
		' Waybills load only while the list is empty, so calling Load again on the same instance
		' neither duplicates nor refreshes them.
		MyBase.Load(mISN)
		'Load waybills 
		If WayBillList.Count = 0 Then

			'Load list of shipping types
			Dim dictShippingTypes As New Dictionary(Of Integer, String)
			' Dictionary.Add throws if two shipping types share a code.
			For Each r In BOS.GetShippingTypesDataProviderInnerDir(True, False).Execute(Nothing)
				dictShippingTypes.Add(r.Code, r.Caption)
			Next

			Using cmd As New SqlCommand
				cmd.Connection = BOS.Connection
				' Linked waybills are the documents whose fBASEISN equals this invoice's ISN, read
				' in date and then order-number order.
				cmd.CommandText = " SELECT " _
					& "  fDATE, fISN, fEXPTYPE, fSUMM, fSPEC, fINVDATE " _
					& " FROM DOCUMENTS " _
					& " WHERE fBASEISN = @BASEISN " _
					& " ORDER BY fDATE, fORDERNUM "
				With cmd
					.Parameters.Add("@BASEISN", SqlDbType.UniqueIdentifier).Value = mISN
					Using dr = .ExecuteReader()
						Dim ord_fDATE As Integer = dr.GetOrdinal("fDATE")
						Dim ord_fISN As Integer = dr.GetOrdinal("fISN")
						Dim ord_fSUMM As Integer = dr.GetOrdinal("fSUMM")
						Dim ord_fEXPTYPE As Integer = dr.GetOrdinal("fEXPTYPE")
						Dim ord_fSPEC As Integer = dr.GetOrdinal("fSPEC")
						Dim ord_fINVDATE As Integer = dr.GetOrdinal("fINVDATE")
						Do While dr.Read
							Dim WayBillRow = New MTInvoiceUnitGE.WayBillRow
							WayBillRow.CreatedDate = dr.GetDateTime(ord_fDATE)
							WayBillRow.WayBillDocISN = dr.GetGuid(ord_fISN)
							WayBillRow.Summ = dr.GetDecimal(ord_fSUMM)
							' Foreign-currency sums become national currency: 100 at rate 2.5 and
							' base 1 gives 250.00; 100 at rate 270 and base 100 gives 270.00.
							If CurrCode <> BOS.NCC() Then
								WayBillRow.Summ = ((WayBillRow.Summ * Me.CurrExChngRate) / Me.CurrExChngBase).RoundAs(2)
							End If
							WayBillRow.RSWayBillState = GECommon.SetRSWayBillState(dr.GetString(ord_fEXPTYPE))
							WayBillRow.SpecField = dr.GetString(ord_fSPEC)
							' Waybill fSPEC layout: position 1 status, 2 shipping type code, 5–17
							' waybill number, 18–27 waybill ID, 51–58 activation date, 59–63
							' activation time, 64–68 creation time.
							WayBillRow.RSWayBillStatus = GECommon.SetRSWayBillStatus(Left(WayBillRow.SpecField, 1))
							WayBillRow.ShippingType = Mid(WayBillRow.SpecField, 2, 1)
							If Not String.IsNullOrWhiteSpace(WayBillRow.ShippingType) Then
								' On a missing code TryGetValue writes Nothing into
								' ShippingTypeName, replacing its empty default.
								dictShippingTypes.TryGetValue(WayBillRow.ShippingType, WayBillRow.ShippingTypeName)
							End If
							If Not dr.IsDBNull(ord_fINVDATE) Then
								WayBillRow.ShippingStartDate = dr.GetDateTime(ord_fINVDATE)
								If WayBillRow.ShippingStartDate.HasValue Then
									' The last five characters of "dd/MM/yyyy HH:mm" are the time,
									' e.g. "14:05".
									WayBillRow.ShippingStartTime = Right(Format(WayBillRow.ShippingStartDate.Value, "dd/MM/yyyy HH:mm"), 5)
									WayBillRow.ShippingStartDateTime = WayBillRow.ShippingStartDate.FormatDDMMYY & " " & WayBillRow.ShippingStartTime.Trim
								End If
							End If
							WayBillRow.WayBillN = Mid(WayBillRow.SpecField, 5, 13).TrimEnd
							WayBillRow.WayBillID = Mid(WayBillRow.SpecField, 18, 10).TrimEnd
							Dim tmp As String = Mid(WayBillRow.SpecField, 51, 8)
							' A blank field means not activated, leaving ActivatedDate Nothing and
							' ActivatedDateTime empty; CDate parses the text with the current
							' culture.
							If Not String.IsNullOrWhiteSpace(tmp) Then WayBillRow.ActivatedDate = CDate(tmp)
							tmp = Mid(WayBillRow.SpecField, 59, 5)
							If Not String.IsNullOrWhiteSpace(tmp) Then WayBillRow.ActivatedTime = tmp
							If WayBillRow.ActivatedDate.HasValue Then WayBillRow.ActivatedDateTime = WayBillRow.ActivatedDate.FormatDDMMYY & " " & WayBillRow.ActivatedTime.Trim
							tmp = Mid(WayBillRow.SpecField, 64, 5)
							If Not String.IsNullOrWhiteSpace(tmp) Then WayBillRow.CreatedTime = tmp
							' Always set; with no stored time the string ends in a space.
							WayBillRow.CreatedDateTime = WayBillRow.CreatedDate.FormatDDMMYY & " " & WayBillRow.CreatedTime.Trim
							Me.WayBillList.Add(WayBillRow)
						Loop
					End Using
				End With
			End Using
		End If
	End Sub

	''' <summary>
	''' Loads every linked waybill document, gathers its item rows, and merges rows that share item
	''' type, ID, code, name, storage, unit and VAT flag, summing Quantity and Summa; two rows of
	''' the same item with quantity 2/sum 10 and 3/sum 15 become one row with quantity 5/sum 25.
	''' Needs WayBillList filled by Load first.
	''' </summary>
	Public Sub LoadMTList()
		Me.MTList = New List(Of MTInvoiceRetail.MTInvoiceSpecificationRow)
		'Load list from waybill
		For Each r In Me.WayBillList
			' CType throws if a loaded waybill is not an MTInvoiceGE.
			Dim mo = CType(Me.BOS.CS().LoadDocument(r.WayBillDocISN, False), MTInvoiceGE)
			For Each rr In mo.MTList
				Me.MTList.Add(rr)
			Next
		Next
		Dim result = New List(Of MTInvoiceRetail.MTInvoiceSpecificationRow)
		result.AddRange(MTList.GroupBy(
							Function(row As MTInvoiceRetail.MTInvoiceSpecificationRow) New With {Key row.ItemType, Key row.ItemID, Key row.ItemCode, Key row.ItemName, Key row.Storage, Key row.UnitBrief, Key row.VAT},
							Function(groupKey, itemsInGroup) New With {groupKey.ItemType, groupKey.ItemID, groupKey.ItemCode, groupKey.ItemName, groupKey.Storage, groupKey.UnitBrief, groupKey.VAT, .Quantity = itemsInGroup.Sum(Function(row) row.Quantity), .Summ = itemsInGroup.Sum(Function(row) row.Summa)}) _
						.Select(Function(row) New MTInvoiceRetail.MTInvoiceSpecificationRow(Me) With {.ItemType = row.ItemType, .ItemID = row.ItemID, .ItemCode = row.ItemCode, .ItemName = row.ItemName, .Storage = row.Storage, .UnitBrief = row.UnitBrief, .VAT = row.VAT, .Quantity = row.Quantity, .Summa = row.Summ}))
		MTList = result
		' Conversion runs after merging, so each merged sum is rounded once; Summa1 gets a VAT
		' amount only for VAT rows when VATType is "1" or "2", and otherwise keeps the value the
		' row constructor gave it.
		For Each r In Me.MTList
			If CurrCode <> BOS.NCC Then
				r.Summa = ((r.Summa * Me.CurrExChngRate) / Me.CurrExChngBase).RoundAs(2)
			End If
			If r.VAT Then
				If VATType = "1" OrElse VATType = "2" Then
					r.Summa1 = BOS.CS().CalcVATAmountByType(r.Summa, VATType, 2)
				End If
			End If
		Next

	End Sub

	Friend Overrides Function Clone() As Document
		' Copying this document type is refused with an error.
		Throw New ASException(Resources.Resources.NotExistCopyForMTInvoiceUnitGE)
	End Function


	Public Overrides Sub Store(sr As StoreRequest)

		' A non-blank InvoiceID is registered before the base store; a blank one on an already
		' stored document removes any earlier registration.
		If Not String.IsNullOrWhiteSpace(Me.InvoiceID) Then
			Me.BOS.CS.StoreWayBillInvoiceIds("", Me.InvoiceID, Me)
		Else
			If Me.StoredInDb Then
				Me.BOS.CS.DeleteFromWayBillInvoiceIds(Me.ISN)
			End If
		End If

		MyBase.Store(sr)
	End Sub

	Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
		If Not String.IsNullOrWhiteSpace(Me.InvoiceID) Then
			Me.BOS.CS.DeleteFromWayBillInvoiceIds(Me.ISN)
		End If
		' Waybills are unlinked before the base delete, reusing one parameterized command for each
		' waybill.
		Me.ProcessedRemoveBaseISN()
		MyBase.Delete(IsFullDelete)
	End Sub

	Private Sub ProcessedRemoveBaseISN()
		If Me.WayBillList.Count <> 0 Then
			Using cmd As New SqlCommand
				With cmd
					.Connection = Me.BOS.Connection
					.CommandText = " UPDATE DOCUMENTS " _
					& " SET fBASEISN = Null where fISN = @ISN "
					.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier)
					For Each wayBill As WayBillRow In Me.WayBillList
						.Parameters("@ISN").Value = wayBill.WayBillDocISN
						.ExecuteNonQuery()
					Next
				End With
			End Using
		End If
	End Sub

	Public Overrides Function PrepareToExport() As ExchangeBase()
		Dim invoice As New QuataVik.Accountant.BusinessObjects.Exchange.MTInvoiceUnitGE
		With invoice
			.DocumentNumber = Me.DocNum
			.DocumentDate = Me.DocDate
			.Comment = Me.Comment
			.CurrencyCode = Me.CurrCode
			.CurrencyExchangeRate = Me.CurrExChngRate
			.CurrencyExchangeBase = Me.CurrExChngBase
			.BuyerCode = Me.BuyerCode
			.BuyerName = Me.BuyerName
			.BuyerBusinessAddress = Me.BuyerBusinessAddress
			.BuyerTaxCode = Me.BuyerTaxCode
			.VATType = Me.VATType
			.TotalAmount = Me.Summ
			.InvoiceID = Me.InvoiceID
			.InvoiceN = Me.InvoiceN
			.RSInvoiceState = CInt(Me.RSInvoiceState)
			.RSInvoiceStatus = CInt(Me.RSInvoiceStatus)
			.WayBillList = New List(Of Exchange.WayBillRow)
			Dim tmp As Exchange.WayBillRow
			For Each r In Me.WayBillList
				tmp = New Exchange.WayBillRow
				tmp.ISN = r.WayBillDocISN.ToString
				.WayBillList.Add(tmp)
			Next
			.ISN = Me.ISN.ToString
			.IsDraft = Me.IsDraftOrDeleted
			.IsDeleted = Me.IsDeleted
		End With
		Dim retVal As ExchangeBase()
		' Slot 0 holds the invoice and slots 1..n the waybills in WayBillList order, so three
		' waybills give an array of length 4; each waybill is reloaded from the database by the
		' MTInvoiceGE constructor.
		ReDim retVal(0)
		retVal(0) = invoice
		Dim i As Integer = 0
		If Me.WayBillList.Count <> 0 Then
			ReDim Preserve retVal(Me.WayBillList.Count)
			Dim doc As MTInvoiceGE
			For Each t In Me.WayBillList
				i += 1
				doc = New MTInvoiceGE(Me.BOS, t.WayBillDocISN)
				retVal(i) = FormMTInvoiceGEDocForExport(doc)
			Next
		End If
		Return retVal
	End Function

	Private Function FormMTInvoiceGEDocForExport(ByVal mMTInvoiceGE As MTInvoiceGE) As Exchange.MTInvoiceGE
		Return mMTInvoiceGE.InnerPrepareToExport
	End Function

#End Region

End Class
