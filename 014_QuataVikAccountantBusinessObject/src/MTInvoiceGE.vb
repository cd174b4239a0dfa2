' Extends the retail invoice document for goods shipments that carry waybill and tax-invoice
' identifiers, and uses VAT type "2". The exchange rate and its base are saved in the document
' body. The waybill and invoice numbers, IDs, states and times are packed into the fixed-width
' SpecField string and unpacked again, and several inherited fields are reused to carry the buyer
' tax code, the shipping start and the waybill state. InnerPrepareToExport maps the document and
' its rows onto an exchange object. GenerateSystemEntries builds accounting entries row by row,
' groups them by item type with a separate VAT entry per group, corrects VAT rounding against the
' document total and can add a prepayment offset entry.
Imports QuataVik.Core.GE.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports b2bClient
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.Resources
Imports QuataVik.Core.SQLExceptionHandler
Imports QuataVik.Core.Exchange

''' <summary>
''' Invoice document whose body and SpecField carry extra currency and waybill data on top of
''' MTInvoiceRetailGE.
''' </summary>
Public Class MTInvoiceGE
    Inherits MTInvoiceRetailGE

    ''' <summary>
    ''' VATType is set to "2" before any load, and GenerateSystemEntries tests for that value when
    ''' it nets VAT out of revenue. ReloadCaches runs for new and loaded documents alike.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS)

        VATType = "2"

        ' A Guid.Empty identifier means a new, unsaved document, so nothing is loaded.
        If mISN <> Guid.Empty Then
            Load(mISN)
        End If

        ReloadCaches()
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        ' Passes Guid.Empty, so this overload never loads data and only gets the VAT type and the
        ' cache reload.
        Me.New(BOS, Guid.Empty)
    End Sub

    ''' <summary>
    ''' Appends the exchange rate and its base after the base class body, under the same keys that
    ''' ParseBody reads. Renaming a key on one side only would lose the values on reload.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        MyBase.FillBody(bodyWriter)

        bodyWriter.WriteDecimal("CurExChng", CurrExChngRate)
        bodyWriter.WriteDecimal("CourseCount", CurrExChngBase)
    End Sub

    ''' <summary>
    ''' Reads back the two keys written by FillBody after the base class has parsed its own fields.
    ''' </summary>
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        MyBase.ParseBody(bodyReader)

        With bodyReader
            CurrExChngRate = .GetDecimal("CurExChng")
            CurrExChngBase = .GetDecimal("CourseCount")
        End With
    End Sub

    ''' <summary>
    ''' Unpacks the 1-based fixed-width SpecField built by GettingIdentifiersFromCodes. Chars 1–4
    ''' are single-letter codes, 5–17 WayBillN, 18–27 WayBillID, 28–40 InvoiceN, 41–50 InvoiceID,
    ''' 51–58 the activation date, 59–63 ActivatedTime and 64–68 CreatedTime, 68 characters in all.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        MyBase.GettingCodesFromIdentifiers()

        'Պատվիրատուի կողմից լրացվող տվյալներ
        Dim tmpDate As String

        ' The first, third and fourth characters are turned into status and state values by the
        ' GECommon helpers, and the second is kept as the raw shipping type.
        RSWayBillStatus = Core.GE.Common.GECommon.SetRSWayBillStatus(Left(SpecField, 1))
        ShippingType = Mid(SpecField, 2, 1)
        RSInvoiceState = Core.GE.Common.GECommon.SetRSInvoiceState(Mid(SpecField, 3, 1))
        RSInvoiceStatus = Core.GE.Common.GECommon.SetRSInvoiceStatus(Mid(SpecField, 4, 1))
        ' TrimEnd strips the padding that LeftAlign added on packing, so the identifiers come back
        ' without trailing spaces.
        WayBillN = Mid(SpecField, 5, 13).TrimEnd
        WayBillID = Mid(SpecField, 18, 10).TrimEnd
        InvoiceN = Mid(SpecField, 28, 13).TrimEnd
        InvoiceID = Mid(SpecField, 41, 10).TrimEnd

        ' A blank date slot means no activation date, so ActivatedDate keeps its value. Otherwise
        ' CDate parses the 8 characters written by FormatDDMMYY, which depends on the current
        ' culture accepting that format.
        tmpDate = Mid(SpecField, 51, 8) 'ամսաթիվ
        If String.IsNullOrWhiteSpace(tmpDate) = False Then ActivatedDate = CDate(tmpDate)

        ' Blank time slots also leave the current values untouched, so a shorter SpecField without
        ' the trailing times is tolerated.
        tmpDate = Mid(SpecField, 59, 5)
        If String.IsNullOrWhiteSpace(tmpDate) = False Then ActivatedTime = tmpDate

        tmpDate = Mid(SpecField, 64, 5)
        If String.IsNullOrWhiteSpace(tmpDate) = False Then CreatedTime = tmpDate

        ' InvoiceNumber and InvoiceDate are reused to hold the buyer tax code and the shipping
        ' start date. GettingIdentifiersFromCodes copies them back the other way.
        BuyerTaxCode = InvoiceNumber.TrimEnd
        ShippingStartDate = InvoiceDate

        If ShippingStartDate IsNot Nothing Then
            ' The time is the last five characters of the "dd/MM/yyyy HH:mm" text, so a start of
            ' 14:30 gives "14:30".
            ShippingStartTime = Right(Format(ShippingStartDate.Value, "dd/MM/yyyy HH:mm"), 5)
        End If

        ' ExportedType is reused to store the waybill state and is mapped back through
        ' SetRSWayBillState.
        RSWayBillState = Core.GE.Common.GECommon.SetRSWayBillState(ExportedType)

    End Sub

    ''' <summary>
    ''' Builds SpecField in the same order and widths that GettingCodesFromIdentifiers reads with
    ''' Mid. Any change to a width here must be matched by every offset there.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        MyBase.GettingIdentifiersFromCodes()

        SpecField = StringExtension.LeftAlign(RSWayBillStatus, 1) & StringExtension.LeftAlign(ShippingType, 1) & StringExtension.LeftAlign(RSInvoiceState, 1) & StringExtension.LeftAlign(RSInvoiceStatus, 1) & StringExtension.LeftAlign(WayBillN, 13) & StringExtension.LeftAlign(WayBillID, 10) & StringExtension.LeftAlign(InvoiceN, 13) & StringExtension.LeftAlign(InvoiceID, 10)

        If ActivatedDate Is Nothing = False Then
            ' The date is written in its 8-character slot so that the times that follow start at
            ' position 59.
            SpecField &= StringExtension.LeftAlign(ActivatedDate.FormatDDMMYY, 8)
        Else
            ' With no activation date the slot is still filled with 8 blanks, which keeps the time
            ' offsets fixed and lets the reader skip the date.
            SpecField &= StringExtension.LeftAlign("", 8)
        End If

        SpecField = SpecField & StringExtension.LeftAlign(ActivatedTime, 5) & StringExtension.LeftAlign(CreatedTime, 5)

        ' Mirrors the field reuse in GettingCodesFromIdentifiers, so the inherited columns carry
        ' tax code, start date and waybill state when saved.
        InvoiceNumber = BuyerTaxCode
        InvoiceDate = ShippingStartDate
        ExportedType = RSWayBillState
    End Sub

    Friend Overrides Function Clone() As Document
        ' The constructor without an identifier gives a fresh, unloaded instance with VAT type "2"
        ' for CopyDoc to fill.
        Dim newMTInvoiceGE = New MTInvoiceGE(Me.BOS)

        CopyDoc(newMTInvoiceGE)

        ' The currency code, rate and base are copied explicitly after CopyDoc, so the clone keeps
        ' the same conversion used in GenerateSystemEntries.
        newMTInvoiceGE.CurrCode = CurrCode
        newMTInvoiceGE.CurrExChngRate = CurrExChngRate
        newMTInvoiceGE.CurrExChngBase = CurrExChngBase

        Return newMTInvoiceGE
    End Function

    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        ' A document that has a base identifier cannot be deleted while
        ' ExistsBaseDocForMTInvoiceGE reports a linked base document for it. An ASException is
        ' raised instead of calling the base delete.
        If BaseISN <> Nothing AndAlso BaseISN <> Guid.Empty AndAlso BOS.CS.ExistsBaseDocForMTInvoiceGE(BaseISN, IsFullDelete) Then
            Throw New ASException(String.Format(Resources.Resources.ExistDocumentByBaseISN, QuataVik.Core.Resources.Invoice))
        Else
            MyBase.Delete(IsFullDelete)
        End If
    End Sub

    ''' <summary>
    ''' Wraps the single exchange object from InnerPrepareToExport in a one-element array, the shape
    ''' the overridden export expects.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim result As Exchange.MTInvoiceGE
        result = InnerPrepareToExport()
        Return New ExchangeBase() {result}
    End Function

    ''' <summary>
    ''' Copies header, party, shipping and waybill fields onto a new exchange object, then turns
    ''' each row into a specification row. It adds identifiers, draft and entry state, manual
    ''' entries and attachments.
    ''' </summary>
    Protected Friend Function InnerPrepareToExport() As Exchange.MTInvoiceGE
        Dim result As Exchange.MTInvoiceGE
        result = New Exchange.MTInvoiceGE
        With result
            'Փաստաթղթի ելքային մասը
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .Comment = Comment

            '1.Փաստաթղթի ընդհանուր դաշտերի լրացումը
            .CurrencyCode = CurrCode
            .CurrencyExchangeRate = CurrExChngRate
            .CurrencyExchangeBase = CurrExChngBase
            .ContractNumber = Contract
            .ContractDate = ContractDate
            .BuyerCode = BuyerCode

            '1.1 Վճարման տվյալների լրացումը
            .BuyerSyntAccount = BuyerSyntAcc
            .BuyerForeign = BuyerForeign
            .VATSyntAccount = VATSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2

            '1.2 Վաճառողի տվյալների լրացումը
            .SupplierBusinessAddress = SupplierBusinessAddress
            .SupplierSettlementAccount = SupplierSettlAcc
            .SupplierManagerPost = SupplierMngPost
            .SupplierManagerName = SupplierMngName
            .SupplierChiefAccountantPost = SupplierChiefAccPost
            .SupplierChiefAccountantName = SupplierChiefAccName

            '1.3 Գնորդի տվյալները
            .BuyerName = BuyerName
            .BuyerBusinessAddress = BuyerBusinessAddress
            .BuyerLegalAddress = BuyerLegalAddress
            .BuyerSettlementAccount = BuyerSettlAcc
            ' BuyerTaxCode is the value that GettingCodesFromIdentifiers takes from InvoiceNumber.
            .BuyerTaxCode = BuyerTaxCode
            .BuyerManagerPost = BuyerMngPost
            .BuyerManagerName = BuyerMngName
            .BuyerChiefAccountantPost = BuyerChiefAccPost
            .BuyerChiefAccountantName = BuyerChiefAccName
            .VATType = VATType
            .Storage = Storage

            '2.Ապրանքային մասի տողային տվյալներ
            .AmountVAT = SummVAT
            .TotalAmount = Summ
            .PrePaymentAccount = PrePaymentSyntAcc
            .DiscountPercent = Discount

            '3. Տրանսպորտային տվյալներ
            .ShippingType = ShippingType
            .ShippingAddressStart = ShippingAddressStart
            .ShippingAddressEnd = ShippingAddressEnd
            .TransportType = TransportType
            .DriverForeign = DriverForeign
            .DriverID = DriverID
            .DriverPerson = DriverPerson
            .CarNumber = CarNumber
            .ShippingTrailer = ShippingTrailer
            .ShippingCostsType = ShippingCostsType
            .ShippingCostsSumm = ShippingCostsSumm
            .ShippingStartDate = ShippingStartDate
            .SubmittPerson = SubmittPerson
            .ReceiverPerson = ReceiverPerson

            .WayBillN = WayBillN
            .WayBillID = WayBillID
            .InvoiceN = InvoiceN
            .InvoiceID = InvoiceID
            .RSWayBillState = RSWayBillState
            .RSWayBillStatus = RSWayBillStatus
            .RSInvoiceState = RSInvoiceState
            .RSInvoiceStatus = RSInvoiceStatus

            'Table Part
            .Specification = New List(Of Exchange.MTInvoiceSpecificationRow)
            Dim ExchangeMTInvoiceSpecificationRow As Exchange.MTInvoiceSpecificationRow
            ' Each MTList row gives one specification row in the same order. The unit goes out as
            ' UnitBrief and the row total as Amount.
            For Each MTInvoiceRow In MTList
                ExchangeMTInvoiceSpecificationRow = New Exchange.MTInvoiceSpecificationRow
                ExchangeMTInvoiceSpecificationRow.ItemType = MTInvoiceRow.ItemType
                ExchangeMTInvoiceSpecificationRow.ItemCode = MTInvoiceRow.ItemCode
                ExchangeMTInvoiceSpecificationRow.ItemName = MTInvoiceRow.ItemName
                ExchangeMTInvoiceSpecificationRow.Storage = MTInvoiceRow.Storage
                ExchangeMTInvoiceSpecificationRow.Quantity = MTInvoiceRow.Quantity
                ExchangeMTInvoiceSpecificationRow.QuantityUnit = MTInvoiceRow.UnitBrief
                ExchangeMTInvoiceSpecificationRow.InitialPrice = MTInvoiceRow.InitPrice
                ExchangeMTInvoiceSpecificationRow.Price = MTInvoiceRow.Price
                ExchangeMTInvoiceSpecificationRow.Amount = MTInvoiceRow.Summa
                ExchangeMTInvoiceSpecificationRow.ExpenseSyntAccount = MTInvoiceRow.ExpenseSyntAcc
                ExchangeMTInvoiceSpecificationRow.IncomeSyntAccount = MTInvoiceRow.IncomeSyntAcc
                ExchangeMTInvoiceSpecificationRow.VAT = MTInvoiceRow.VAT
                .Specification.Add(ExchangeMTInvoiceSpecificationRow)
            Next

            ' The base identifier is exported as UnitInvoiceISN only when one is set. Otherwise
            ' the property keeps its default.
            .ISN = ISN.ToString

            If BaseISN <> Nothing AndAlso BaseISN <> Guid.Empty Then
                .UnitInvoiceISN = BaseISN.ToString
            End If
            ' IsDraft comes from IsDraftOrDeleted, so a deleted document is also exported as a
            ' draft, and IsDeleted tells the two apart.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' True when the entry state is either of the two system-generated states, processed or
            ' draft.
            .DocHasSystemEntries = EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
            .ManualEntriesList = GetManualEntriesList()

            'Exchange.MTInvoiceGE Attachments
            .Attachments = New QuataVik.Core.Attachments.AttachmentsManager(BOS).PrepareToExport(ISN)

            If HasExtension Then
                ' Extension data is exported only when present, tagged with the fixed namespace
                ' string passed to ToExchange.
                .Extension = Extension.ToExchange("http://www.vendor.example/Accountant/6.0")
            End If
        End With

        Return result
    End Function

    ''' <summary>
    ''' Rows are split by ItemType into three groups: "1" gives expense entries plus revenue, "2"
    ''' goes to the WithVATFlag lists and any other value goes to the WithoutVATFlag lists. Each
    ''' group keeps its own VAT total in document currency (…VATVal) and in national currency
    ''' (…VatSumm) and yields at most one VAT entry. National amounts are Summa × CurrExChngRate ÷
    ''' CurrExChngBase rounded to 2 places.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim TotalVATVal As Decimal = 0
        Dim TotalVatSumm As Decimal = 0
        Dim LocalTotalVAT As Decimal = 0
        Dim PartiesSumma As List(Of MTEngine.PartyRow)
        Dim Summa As Decimal = 0

        Dim TotalEntries As New List(Of EntriesEngine.EntriesRow)
        Dim EntriesWithoutVAT As New List(Of EntriesEngine.EntriesRow)
        Dim EntriesForVATAccount As New List(Of EntriesEngine.EntriesRow)
        Dim AllEntries As New List(Of EntriesEngine.EntriesRow)

        Dim TotalVATValWithoutVATFlag As Decimal = 0
        Dim TotalVatSummWithoutVATFlag As Decimal = 0
        Dim EntriesWithoutVATFlag As New List(Of EntriesEngine.EntriesRow)
        Dim EntriesForVATAccountWithoutVATFlag As New List(Of EntriesEngine.EntriesRow)

        Dim TotalVATValWithVATFlag As Decimal = 0
        Dim TotalVatSummWithVATFlag As Decimal = 0
        Dim EntriesWithVATFlag As New List(Of EntriesEngine.EntriesRow)
        Dim EntriesForVATAccountWithVATFlag As New List(Of EntriesEngine.EntriesRow)

        Dim RowFindPredicate As MTRowFindPredicate
        Dim AcAccount As AccountsCacheRow

        Dim Analytic1Buyer As String = ""
        Dim Analytic2Buyer As String = ""

        '------------------------------------------------------------------------------------
        BOS.Cache.Accounts.ReloadIfNecessary()
        ' Analytic group codes are posted on the buyer side only when analytics are enabled and
        ' the buyer account is flagged for them. Otherwise empty strings are used.
        If ParamAnalyticsCount <> 0 Then
            If String.IsNullOrWhiteSpace(BuyerSyntAcc) = False Then
                AcAccount = BOS.Cache.Accounts.GetAccountByCode(BuyerSyntAcc, False)
                If AcAccount Is Nothing = False Then
                    If AcAccount.Analytic1 Then
                        Analytic1Buyer = AnalyticGroup1
                    End If
                    If AcAccount.Analytic2 Then
                        Analytic2Buyer = AnalyticGroup2
                    End If
                End If
            End If
        End If
        '------------------------------------------------------------------------------------

        For Each MTInvoiceRow In MTList

            Dim LocalTotalVATVal As Decimal = 0
            Dim LocalTotalWithoutVATVal As Decimal = 0

            ' VAT is netted out of the revenue entry only for VAT rows when VATType is "2". For
            ' example, a row Summa of 120 with a computed VAT of 20 at rate 400 and base 1 gives
            ' LocalTotalWithoutVATVal 8000. The revenue entry is then 48000 − 8000 = 40000
            ' national and 120 − 20 = 100 in currency.
            If MTInvoiceRow.VAT And VATType = "2" Then
                LocalTotalVATVal = BOS.CS.CalcVATAmountByType(MTInvoiceRow.Summa, VATType, 2)
                LocalTotalWithoutVATVal = (LocalTotalVATVal * CurrExChngRate / CurrExChngBase).RoundAs(2)
            End If

            '------------------------------------------------------------------------------------
            Dim Analytic1Item As String = ""
            Dim Analytic2Item As String = ""

            ' Credit-side analytics for the revenue entry come from the row's income account
            ' flags.
            If ParamAnalyticsCount <> 0 Then
                If String.IsNullOrWhiteSpace(MTInvoiceRow.IncomeSyntAcc) = False Then
                    AcAccount = BOS.Cache.Accounts.GetAccountByCode(MTInvoiceRow.IncomeSyntAcc, False)
                    If AcAccount Is Nothing = False Then
                        If AcAccount.Analytic1 Then
                            Analytic1Item = AnalyticGroup1
                        End If
                        If AcAccount.Analytic2 Then
                            Analytic2Item = AnalyticGroup2
                        End If
                    End If
                End If
            End If
            '------------------------------------------------------------------------------------

            If MTInvoiceRow.ItemType = CStr(1) Then

                ' The parties chosen for this row are found by RowID in
                ' MTExpDocSelectedPartiesList. Each one may yield an expense entry.
                RowFindPredicate = New MTRowFindPredicate(MTInvoiceRow.RowID)
                PartiesSumma = MTExpDocSelectedPartiesList.FindAll(AddressOf RowFindPredicate.FindGridRowInList)

                Dim Analytic1Expense As String = ""
                Dim Analytic2Expense As String = ""
                '------------------------------------------------------------------------------------
                If ParamAnalyticsCount <> 0 Then
                    If String.IsNullOrWhiteSpace(MTInvoiceRow.ExpenseSyntAcc) = False Then
                        AcAccount = BOS.Cache.Accounts.GetAccountByCode(MTInvoiceRow.ExpenseSyntAcc, False)
                        If AcAccount Is Nothing = False Then
                            If AcAccount.Analytic1 Then
                                Analytic1Expense = AnalyticGroup1
                            End If
                            If AcAccount.Analytic2 Then
                                Analytic2Expense = AnalyticGroup2
                            End If
                        End If
                    End If
                End If
                '------------------------------------------------------------------------------------

                For Each ExpenseSyntAccParty In PartiesSumma
                    ' Parties with a zero expense amount produce no entry.
                    If ExpenseSyntAccParty.ExpSumma <> 0 Then
                        '----------------------------------------------------------------
                        ' ԲԱԺԻՆ ՎԵՐԱԲԵՐՅԱԼ
                        If ParamAnalyticsCount <> 0 AndAlso String.IsNullOrWhiteSpace(ExpenseSyntAccParty.SyntAcc) = False Then
                            AcAccount = BOS.Cache.Accounts.GetAccountByCode(ExpenseSyntAccParty.SyntAcc, False)
                        Else
                            AcAccount = Nothing
                        End If
                        '----------------------------------------------------------------
                        TotalEntries.Add(New EntriesEngine.EntriesRow(Me) With {
                                    .SyntAccountCodeDb = MTInvoiceRow.ExpenseSyntAcc, 'Debit account code
                                    .PartCodeDb = "", 'Debit part code
                                    .Analytic1CodeDb = Analytic1Expense, 'Debit analytic 1 group code
                                    .Analytic2CodeDb = Analytic2Expense, 'Debit analytic 2 group code
                                    .CurrCodeDb = BOS.NCC, 'Debit currency code
                                    .SyntAccountCodeCr = ExpenseSyntAccParty.SyntAcc, 'Credit account code
                                    .PartCodeCr = "", 'Credit part code
                                    .Analytic1CodeCr = If(AcAccount IsNot Nothing AndAlso AcAccount.Analytic1, AnalyticGroup1, ""), 'Credit analytic 1 group code
                                    .Analytic2CodeCr = If(AcAccount IsNot Nothing AndAlso AcAccount.Analytic2, AnalyticGroup2, ""), 'Credit analytic 2 group code
                                    .CurrCodeCr = BOS.NCC, 'Credit currency code
                                    .SummNCC = ExpenseSyntAccParty.ExpSumma, 'Передаваемая сумма в нац. валюте
                                    .SummCurr = .SummNCC,
                                    .Comment = Comment,
                                    .Op = "M",
                                    .IsSystemGenerated = True})
                    End If

                Next

                ' КR: Հասույթ (դեբիտորական պարտքի աճ) /ՀԾՄ՝202 ծրագրի ՀԾՄ/
                Summa = (MTInvoiceRow.Summa * CurrExChngRate / CurrExChngBase).RoundAs(2)
                ' For goods rows a zero converted amount adds no revenue entry. The type-"2" and
                ' other branches below add their entry regardless of amount.
                If Summa <> 0 Then
                    EntriesWithoutVAT.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = BuyerSyntAcc, 'Debit account code
                            .PartCodeDb = BuyerCode,  'Debit part code
                            .Analytic1CodeDb = Analytic1Buyer,
                            .Analytic2CodeDb = Analytic2Buyer,
                            .CurrCodeDb = CurrCode,
                            .SyntAccountCodeCr = MTInvoiceRow.IncomeSyntAcc, 'Credit account code
                            .PartCodeCr = "",  'Credit part code
                            .Analytic1CodeCr = Analytic1Item,
                            .Analytic2CodeCr = Analytic2Item,
                            .CurrCodeCr = BOS.NCC,
                            .SummNCC = Summa - LocalTotalWithoutVATVal, ' Payment amount in Default currency of the system (by the date of PAYMENT)
                            .SummCurr = MTInvoiceRow.Summa - LocalTotalVATVal,
                            .Comment = Comment,
                            .Op = "M",
                            .IsSystemGenerated = True})
                End If

                ' ԱԱՀ

                If MTInvoiceRow.VAT Then
                    ' The VAT is computed again here for accumulation and counted whenever the row
                    ' is marked VAT. The national part is rounded per row, which is why totals are
                    ' reconciled after the loop.
                    LocalTotalVAT = BOS.CS.CalcVATAmountByType(MTInvoiceRow.Summa, VATType, 2)
                    Summa = (LocalTotalVAT * CurrExChngRate / CurrExChngBase).RoundAs(2)
                    TotalVATVal = TotalVATVal + LocalTotalVAT
                    TotalVatSumm = TotalVatSumm + Summa
                End If

            ElseIf MTInvoiceRow.ItemType = CStr(2) Then
                ' Same revenue entry as for goods, but with no expense postings, and it goes into
                ' the WithVATFlag list with its own VAT totals.
                Summa = (MTInvoiceRow.Summa * CurrExChngRate / CurrExChngBase).RoundAs(2)

                EntriesWithVATFlag.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = BuyerSyntAcc, 'Debit account code
                                .PartCodeDb = BuyerCode,  'Debit part code
                                .Analytic1CodeDb = Analytic1Buyer,
                                .Analytic2CodeDb = Analytic2Buyer,
                                .CurrCodeDb = CurrCode,
                                .SyntAccountCodeCr = MTInvoiceRow.IncomeSyntAcc, 'Credit account code
                                .PartCodeCr = "",  'Credit part code
                                .Analytic1CodeCr = Analytic1Item,
                                .Analytic2CodeCr = Analytic2Item,
                                .CurrCodeCr = BOS.NCC,
                                .SummNCC = Summa - LocalTotalWithoutVATVal, ' Payment amount in Default currency of the system (by the date of PAYMENT)
                                .SummCurr = MTInvoiceRow.Summa - LocalTotalVATVal,
                                .Comment = Comment,
                                .Op = "M",
                                .IsSystemGenerated = True})

                ' ԱԱՀ
                If MTInvoiceRow.VAT Then
                    LocalTotalVAT = BOS.CS.CalcVATAmountByType(MTInvoiceRow.Summa, VATType, 2)
                    Summa = (LocalTotalVAT * CurrExChngRate / CurrExChngBase).RoundAs(2)
                    TotalVATValWithVATFlag = TotalVATValWithVATFlag + LocalTotalVAT
                    TotalVatSummWithVATFlag = TotalVatSummWithVATFlag + Summa
                End If
            Else
                ' Any other ItemType is handled like "2" but kept in separate WithoutVATFlag lists
                ' and totals.
                Summa = (MTInvoiceRow.Summa * CurrExChngRate / CurrExChngBase).RoundAs(2)

                EntriesWithoutVATFlag.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = BuyerSyntAcc, 'Debit account code
                                .PartCodeDb = BuyerCode,  'Debit part code
                                .Analytic1CodeDb = Analytic1Buyer,
                                .Analytic2CodeDb = Analytic2Buyer,
                                .CurrCodeDb = CurrCode,
                                .SyntAccountCodeCr = MTInvoiceRow.IncomeSyntAcc, 'Credit account code
                                .PartCodeCr = "",  'Credit part code
                                .Analytic1CodeCr = Analytic1Item,
                                .Analytic2CodeCr = Analytic2Item,
                                .CurrCodeCr = BOS.NCC,
                                .SummNCC = Summa - LocalTotalWithoutVATVal, ' Payment amount in Default currency of the system (by the date of PAYMENT)
                                .SummCurr = MTInvoiceRow.Summa - LocalTotalVATVal,
                                .Comment = Comment,
                                .Op = "M",
                                .IsSystemGenerated = True})
                ' ԱԱՀ

                If MTInvoiceRow.VAT Then
                    LocalTotalVAT = BOS.CS.CalcVATAmountByType(MTInvoiceRow.Summa, VATType, 2)
                    Summa = (LocalTotalVAT * CurrExChngRate / CurrExChngBase).RoundAs(2)
                    TotalVATValWithoutVATFlag = TotalVATValWithoutVATFlag + LocalTotalVAT
                    TotalVatSummWithoutVATFlag = TotalVatSummWithoutVATFlag + Summa
                End If
            End If
        Next

        Dim Analytic1VAT As String = ""
        Dim Analytic2VAT As String = ""

        ' VAT account analytics are looked up only if at least one group has VAT to post.
        If TotalVatSumm <> 0 OrElse TotalVatSummWithVATFlag <> 0 OrElse TotalVatSummWithoutVATFlag <> 0 Then
            If ParamAnalyticsCount <> 0 Then
                If String.IsNullOrWhiteSpace(VATSyntAcc) = False Then
                    AcAccount = BOS.Cache.Accounts.GetAccountByCode(VATSyntAcc, False)
                    If AcAccount Is Nothing = False Then
                        If AcAccount.Analytic1 Then
                            Analytic1VAT = AnalyticGroup1
                        End If
                        If AcAccount.Analytic2 Then
                            Analytic2VAT = AnalyticGroup2
                        End If
                    End If
                End If
            End If
        End If

        ' One VAT entry per group debits the buyer in document currency and credits the VAT
        ' account in national currency, carrying that group's summed VAT.
        If TotalVatSumm <> 0 Then
            ' ԱԱՀ/ՀԾՄ/
            EntriesForVATAccount.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = BuyerSyntAcc, 'Debit account code
                        .PartCodeDb = BuyerCode,  'Debit part code
                        .Analytic1CodeDb = Analytic1Buyer,
                        .Analytic2CodeDb = Analytic2Buyer,
                        .CurrCodeDb = CurrCode,
                        .SyntAccountCodeCr = VATSyntAcc, 'Credit account code
                        .PartCodeCr = "",  'Credit part code
                        .Analytic1CodeCr = Analytic1VAT,
                        .Analytic2CodeCr = Analytic2VAT,
                        .CurrCodeCr = BOS.NCC,
                        .SummNCC = TotalVatSumm, ' Payment amount in Default currency of the system (by the date of PAYMENT)
                        .SummCurr = TotalVATVal,
                        .Comment = Comment,
                        .Op = "M",
                        .IsSystemGenerated = True})
        End If
        If TotalVatSummWithVATFlag <> 0 Then
            EntriesForVATAccountWithVATFlag.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = BuyerSyntAcc, 'Debit account code
                    .PartCodeDb = BuyerCode,  'Debit part code
                    .Analytic1CodeDb = Analytic1Buyer,
                    .Analytic2CodeDb = Analytic2Buyer,
                    .CurrCodeDb = CurrCode,
                    .SyntAccountCodeCr = VATSyntAcc, 'Credit account code
                    .PartCodeCr = "",  'Credit part code
                    .Analytic1CodeCr = Analytic1VAT,
                    .Analytic2CodeCr = Analytic2VAT,
                    .CurrCodeCr = BOS.NCC,
                    .SummNCC = TotalVatSummWithVATFlag, ' Payment amount in Default currency of the system (by the date of PAYMENT)
                    .SummCurr = TotalVATValWithVATFlag,
                    .Comment = Comment,
                    .Op = "M",
                    .IsSystemGenerated = True})
        End If

        If TotalVatSummWithoutVATFlag <> 0 Then
            EntriesForVATAccountWithoutVATFlag.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = BuyerSyntAcc, 'Debit account code
                    .PartCodeDb = BuyerCode,  'Debit part code
                    .Analytic1CodeDb = Analytic1Buyer,
                    .Analytic2CodeDb = Analytic2Buyer,
                    .CurrCodeDb = CurrCode,
                    .SyntAccountCodeCr = VATSyntAcc, 'Credit account code
                    .PartCodeCr = "",  'Credit part code
                    .Analytic1CodeCr = Analytic1VAT,
                    .Analytic2CodeCr = Analytic2VAT,
                    .CurrCodeCr = BOS.NCC,
                    .SummNCC = TotalVatSummWithoutVATFlag, ' Payment amount in Default currency of the system (by the date of PAYMENT)
                    .SummCurr = TotalVATValWithoutVATFlag,
                    .Comment = Comment,
                    .Op = "M",
                    .IsSystemGenerated = True})
        End If

        ' Only the revenue and expense lists are compacted. The VAT lists hold at most one entry
        ' each and are adjusted by index below.
        CompactEntries(TotalEntries)
        CompactEntries(EntriesWithoutVAT)
        CompactEntries(EntriesWithVATFlag)
        CompactEntries(EntriesWithoutVATFlag)

        ' Per-row rounding can make the group VAT totals differ from the document's converted
        ' SummVAT. The difference goes to the first VAT entry present, checked in the order goods,
        ' type "2", other. If SummVAT converts to 100.00 with group totals of 60.01, 40.00 and 0,
        ' the goods entry becomes 100.00 − 40.00 − 0 = 60.00. The later branches subtract only the
        ' groups that can still be nonzero, so each one sets its entry to the document total minus
        ' the rest.
        If (SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2) <> TotalVatSummWithVATFlag + TotalVatSumm + TotalVatSummWithoutVATFlag Then
            If EntriesForVATAccount.Count <> 0 Then
                EntriesForVATAccount(0).SummCurr = SummVAT - TotalVATValWithVATFlag - TotalVATValWithoutVATFlag
                EntriesForVATAccount(0).SummNCC = (SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2) - TotalVatSummWithVATFlag - TotalVatSummWithoutVATFlag
            ElseIf EntriesForVATAccountWithVATFlag.Count <> 0 Then
                EntriesForVATAccountWithVATFlag(0).SummCurr = SummVAT - TotalVATValWithoutVATFlag
                EntriesForVATAccountWithVATFlag(0).SummNCC = (SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2) - TotalVatSummWithoutVATFlag
            ElseIf EntriesForVATAccountWithoutVATFlag.Count <> 0 Then
                EntriesForVATAccountWithoutVATFlag(0).SummCurr = SummVAT
                EntriesForVATAccountWithoutVATFlag(0).SummNCC = (SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2)
            End If
        End If

        'Join all the scrapes into the final *MCT* output list
        For Each TotalEntry In TotalEntries
            AllEntries.Add(TotalEntry)
        Next
        For Each WithoutVATEntry In EntriesWithoutVAT
            AllEntries.Add(WithoutVATEntry)
        Next
        For Each EntryForVATAccount In EntriesForVATAccount
            AllEntries.Add(EntryForVATAccount)
        Next
        For Each WithVATFlagEntry In EntriesWithVATFlag
            AllEntries.Add(WithVATFlagEntry)
        Next
        For Each EntryForVATAccountPlus In EntriesForVATAccountWithVATFlag
            AllEntries.Add(EntryForVATAccountPlus)
        Next
        For Each WithoutVATFlagEntry In EntriesWithoutVATFlag
            AllEntries.Add(WithoutVATFlagEntry)
        Next
        For Each EntryForVATAccountMinus In EntriesForVATAccountWithoutVATFlag
            AllEntries.Add(EntryForVATAccountMinus)
        Next

        ' A prepayment offset is considered only when both accounts are set and differ. Both must
        ' also be found in the cache and agree on Ident, either both partner-tracked or neither.
        If String.IsNullOrWhiteSpace(BuyerSyntAcc) = False AndAlso String.IsNullOrWhiteSpace(PrePaymentSyntAcc) = False AndAlso BuyerSyntAcc <> PrePaymentSyntAcc Then

            Dim AcPrePaymentAccount, AcBuyerAccount As AccountsCacheRow

            AcPrePaymentAccount = BOS.Cache.Accounts.GetAccountByCode(PrePaymentSyntAcc, False)
            AcBuyerAccount = BOS.Cache.Accounts.GetAccountByCode(BuyerSyntAcc, False)
            If AcBuyerAccount IsNot Nothing AndAlso AcPrePaymentAccount IsNot Nothing AndAlso Not (AcBuyerAccount.Ident Xor AcPrePaymentAccount.Ident) Then
                Dim PrePaymentSumm As Decimal = 0
                Dim PrePaymentSummNCC As Decimal = 0
                ' PartId stays −1 unless the prepayment account is partner-tracked and the buyer
                ' code resolves to a cached partner.
                Dim PartId As Integer = -1
                Dim Analytic1, Analytic2 As String

                Analytic1 = ""
                Analytic2 = ""

                If AcPrePaymentAccount.Ident AndAlso Not String.IsNullOrWhiteSpace(BuyerCode) Then
                    Dim Buyer As PartnersCacheRow
                    Buyer = BOS.Cache.Partners.GetPartnerByCode(BuyerCode, True)
                    If Buyer IsNot Nothing Then

                        PartId = Buyer.PartID
                    End If
                End If

                ' Analytics for the remainder lookup and the debit side follow the prepayment
                ' account's flags, but only when analytics are enabled.
                If ParamAnalyticsCount <> 0 Then
                    If AcPrePaymentAccount.Analytic1 Then
                        Analytic1 = AnalyticGroup1
                    End If
                    If AcPrePaymentAccount.Analytic2 Then
                        Analytic2 = AnalyticGroup2
                    End If
                End If

                ' A stored document that is neither draft nor deleted uses the netting variant,
                ' which also receives this document's ISN. New, draft or deleted documents use the
                ' plain remainder lookup as of DocDate.
                If StoredInDb AndAlso Not IsDraftOrDeleted Then
                    'Փաստաթուղթը արդեն գործում է տվյալների բազայում:
                    BOS.CS.GetRemByPartAndAnalyticsForAccNetting(PrePaymentSyntAcc, PartId, Analytic1, Analytic2, CurrCode, DocDate, ISN, PrePaymentSumm, PrePaymentSummNCC)
                Else
                    BOS.CS.GetRemByPartAndAnalytics(PrePaymentSyntAcc, PartId, Analytic1, Analytic2, CurrCode, DocDate, PrePaymentSumm, PrePaymentSummNCC)

                End If

                ' A negative remainder on the prepayment account is treated as an advance to
                ' offset. The entry takes the smaller of its absolute value and the invoice total
                ' in each currency. For example, a remainder of −300 against Summ 500 offsets 300,
                ' and −800 offsets 500.
                If PrePaymentSumm < 0 Then

                    ' The invoice total converted to national currency and rounded to 2 places,
                    ' used as the cap for the national amount.
                    Dim ExpSumma As Decimal = (Summ * CurrExChngRate / CurrExChngBase).RoundAs(2)

                    AllEntries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = PrePaymentSyntAcc.Trim, 'Debit account code
                                        .PartCodeDb = If(AcPrePaymentAccount.Ident, BuyerCode.Trim, ""), 'Debit part code
                                        .Analytic1CodeDb = Analytic1, 'Debit analytic 1 group code
                                        .Analytic2CodeDb = Analytic2, 'Debit analytic 2 group code
                                        .CurrCodeDb = CurrCode, 'Debit currency code
                                        .SyntAccountCodeCr = BuyerSyntAcc.Trim, 'Credit account code
                                        .PartCodeCr = If(AcBuyerAccount.Ident, BuyerCode.Trim, ""), 'Credit part code
                                        .Analytic1CodeCr = If(AcBuyerAccount.Analytic1, AnalyticGroup1, ""), 'Credit analytic 1 group code
                                        .Analytic2CodeCr = If(AcBuyerAccount.Analytic2, AnalyticGroup2, ""), 'Credit analytic 2 group code
                                        .CurrCodeCr = CurrCode, 'Credit currency code
                                        .SummNCC = If(Math.Abs(PrePaymentSummNCC) < ExpSumma, Math.Abs(PrePaymentSummNCC), ExpSumma),
                                        .SummCurr = If(Math.Abs(PrePaymentSumm) < Summ, Math.Abs(PrePaymentSumm), Summ),
                                        .Comment = Comment,
                                        .Op = "M",
                                        .IsSystemGenerated = True})
                End If

            End If
        End If

        Return AllEntries
    End Function

    ''' <summary>
    ''' Allows every attachment type on this document.
    ''' </summary>
    Public Overrides Function AttachmentsTypes() As AttachType
        Return AttachType.All
    End Function
End Class
