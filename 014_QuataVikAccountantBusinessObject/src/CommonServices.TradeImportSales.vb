' Imports one XML sales document into either a wholesale invoice or a retail invoice, and stores
' it as a draft. For bill documents it also stores a matching cash-in document. The single method
' first chooses the document objects from the root element name. It then walks the child elements
' in document order, filling header fields, line rows, totals and type-specific fields, and
' applies defaults from the program parameters. Both stores run inside one transaction. On success
' or failure, report rows are added to the caller's list and one of the two ByRef counters is
' advanced for each document involved.
Imports QuataVik.Core
Imports QuataVik.Core.GE.Common.GECommon

Partial Public Class CommonServices
    Inherits Core.CommonServicesBase


    ''' <summary>
    ''' Reads one document element and fills RepRows with the outcome. SuccImpCount grows by one for
    ''' each stored document. MatchedCount grows by one for each document reported as not imported.
    ''' Unknown root names return at once with nothing reported or counted. Every other failure is
    ''' caught, rolled back and reported, so the caller never sees an exception from the parsing or
    ''' storing.
    ''' </summary>
    Public Sub XMLImportTradeSaleDoc6(ByVal Doc As XElement, ByVal RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Long, ByRef MatchedCount As Long)

        ' These receive the rate and rate base from GetExchangeRates, and are only used when the
        ' cash desk currency differs from the national currency.
        Dim ExchangeRate, ExchangeRateBase As Decimal

        ' The wholesale invoice object is also held in this MTInvoiceRetail-typed variable, so the
        ' shared header code below works on either kind. The kind is later told apart through
        ' DocType.
        Dim Invoice As MTInvoiceRetail = Nothing
        ' Stays Nothing unless the root is a bill. Later code uses that to decide whether a
        ' cash-in is filled, stored and reported.
        Dim cashin As CashIn = Nothing

        Try

            ' The root element name alone picks the document kind. A bill is imported as a retail
            ' invoice plus a cash-in for the part not paid by card.
            Select Case Doc.Name.LocalName
                Case "MTInvoice", "MTInvoiceGE"
                    Invoice = New MTInvoiceGE(myBOS)
                Case "MTInvoiceRetail"
                    Invoice = New MTInvoiceRetailGE(myBOS)
                Case "MTBill", "MTBillGE"
                    Invoice = New MTInvoiceRetailGE(myBOS)
                    cashin = New CashIn(myBOS)
                Case Else
                    ' Any other root name is skipped silently, with no report row and no counter
                    ' change.
                    Exit Sub

            End Select

            With Invoice

                ' Elements are handled in the order they appear, so checks that read DocType,
                ' VATType or earlier row values depend on those being set first. For example,
                ' VATType must come before Specification for the VAT totals to use it.
                For Each el As XElement In Doc.Elements
                    Select Case el.Name.LocalName

                        Case "ISN"
                            If Not String.IsNullOrWhiteSpace(el.Value) Then
                                ' An explicit identifier is carried over from the source when
                                ' present. A blank value keeps whatever identifier the new object
                                ' already has, and a malformed value throws and fails the import.
                                .OverWriteISN_OnlyForConvert = New Guid(el.Value.Trim)
                            End If
                        Case "DocumentNumber"
                            .DocNum = el.Value
                        Case "DocumentDate"
                            ' CDate uses the current culture, so the source date text must parse
                            ' under it or the document fails.
                            .DocDate = CDate(el.Value)
                        Case "ECRCheckNumber"
                            .ECRCheckNum = el.Value
                        Case "Comment"
                            .Comment = el.Value

                        Case "CurrencyCode"
                            ' Only a wholesale invoice may carry a foreign currency, and the code
                            ' must exist in the currency cache. A retail document accepts only the
                            ' national currency code and assigns nothing, because any other code
                            ' throws.
                            If .DocType = DocumentType.MTInvoiceDoc Then
                                Dim OCurr = myBOS.Cache.Currencies.GetCurrencyByCode(el.Value, True)
                                If OCurr Is Nothing Then
                                    Throw New Core.ASException(String.Format(Core.Resources.CurrMTHiNotExist, el.Value))
                                Else
                                    .CurrCode = el.Value
                                End If
                            Else
                                If el.Value = myBOS.NCC Then

                                Else
                                    Throw New Core.ASException(Resources.Resources.CurrMustBeNCC)
                                End If
                            End If
                        Case "Storage"
                            .Storage = el.Value.Trim

                        Case "CashDesk"
                            ' A blank cash desk is left unset here and is later defaulted for
                            ' retail documents. A code not found in the cache fails the whole
                            ' document.
                            If Not String.IsNullOrWhiteSpace(el.Value) Then

                                Dim Ocash = myBOS.Cache.Cashes.GetCashByCode(el.Value.Trim)
                                If Ocash Is Nothing Then
                                    Throw New Core.ASException(String.Format(Resources.Resources.InvalidCashCode, el.Value.Trim))
                                Else
                                    .Cash = Ocash.Code
                                    ' For bills, the cash-in takes the same desk and that desk's
                                    ' currency. The desk currency later decides whether a
                                    ' conversion to national currency is needed.
                                    If cashin IsNot Nothing Then
                                        cashin.CashDesk = Ocash.Code
                                        cashin.CurrCode = Ocash.Curr
                                    End If
                                End If
                            End If

                        Case "BuyerCode"
                            .BuyerCode = el.Value.Trim

                            ' Only retail documents copy buyer details from the partner directory.
                            ' Wholesale invoices get them from their own Buyer elements in the
                            ' type-specific block below. An unknown partner code is kept, and the
                            ' details are simply left empty.
                            If .DocType = DocumentType.MTInvoiceRetailDoc AndAlso Not String.IsNullOrWhiteSpace(el.Value.Trim) Then

                                Dim ptr = myBOS.Cache.Partners.GetPartnerByCode(el.Value.Trim, True)
                                If ptr IsNot Nothing Then
                                    .BuyerName = ptr.Caption
                                    .BuyerLegalAddress = ptr.Address
                                    .BuyerSettlAcc = ptr.DefaultSettlAcc
                                    .BuyerTaxCode = ptr.TaxCode
                                    .BuyerMngPost = ptr.ManagerPost
                                    .BuyerMngName = ptr.ManagerFIO
                                    .BuyerChiefAccPost = ptr.ChiefaccPost
                                    .BuyerChiefAccName = ptr.ChiefaccFIO
                                    .BuyerStateRegNum = ptr.PartStateRegister
                                    .BuyerPassport = ptr.Passport
                                End If

                            End If

                        Case "VATType"
                            ' Wholesale invoices keep the source value. Retail documents invert
                            ' it: a source "2" becomes "1", and any other value, including empty,
                            ' becomes "2". So only a source "2" turns on VAT for retail rows
                            ' further below.
                            If .DocType = DocumentType.MTInvoiceDoc Then
                                .VATType = el.Value.Trim
                            Else
                                If el.Value.Trim = "2" Then
                                    .VATType = "1"
                                Else
                                    .VATType = "2"
                                End If
                            End If

                        Case "Specification"

                            ' RowId numbers only the kept rows. With rows A, deleted B and C, A
                            ' gets 0, C gets 1, and MaxRowId ends as 2.
                            Dim RowId As Integer = 0
                            Dim SaleIncomeAcc As String = String.Empty
                            Dim RetailSaleIncomeAcc As String = String.Empty
                            ' Set when at least one kept row is a material. If none is, the header
                            ' storage is cleared after the loop.
                            Dim onStorage As Boolean = False

                            For Each row As XElement In el.Elements

                                Dim _Deleted As Boolean = False
                                ' A new row object is created for every source row, including rows
                                ' flagged as deleted. Deleted rows are simply never added to the
                                ' list.
                                Dim sp = New MTInvoiceRetail.MTInvoiceSpecificationRow(Invoice)
                                Dim mt As Directories.MaterialsCacheRow = Nothing
                                Dim srv As Directories.ServicesCacheRow = Nothing
                                Dim unt As Directories.QntUnitsRow = Nothing

                                With sp

                                    ' Row fields are also read in source order. ItemType must
                                    ' precede ItemCode for the right directory lookup, ItemCode
                                    ' must precede Unit for the unit check, and Unit must precede
                                    ' Quantity for the fraction check. Otherwise those checks are
                                    ' skipped.
                                    For Each rec As XElement In row.Elements

                                        Select Case rec.Name.LocalName
                                            Case "_Deleted"
                                                If CBool(rec.Value) = True Then
                                                    _Deleted = True
                                                End If
                                            Case "ItemType"
                                                .ItemType = rec.Value
                                            Case "Storage"
                                                .Storage = rec.Value.Trim

                                                If Not String.IsNullOrWhiteSpace(.Storage) Then
                                                    ' A storage code on the row must exist in the cache,
                                                    ' or the document fails. An empty row storage is
                                                    ' accepted without a lookup.
                                                    Dim oStor = myBOS.Cache.Storages.GetStorageByCode(.Storage, True)
                                                    If oStor Is Nothing Then
                                                        Throw New Core.ASException(String.Format(Resources.Resources.StorageNotExist, .Storage))
                                                    End If
                                                End If
                                            Case "ItemCode"
                                                .ItemCode = rec.Value.Trim

                                                ' The row type compares as text against the enum
                                                ' value. Any type other than Materials is looked up
                                                ' as a service. An unknown code leaves ItemID and
                                                ' ItemName unset without failing here.
                                                If .ItemType = CStr(InvoiceRowType.Materials) Then
                                                    mt = myBOS.Cache.Materials.GetMaterialByCode(.ItemCode, True)
                                                    If mt IsNot Nothing Then
                                                        .ItemID = mt.MTID
                                                        .ItemName = mt.Caption
                                                        .ExpenseMethod = mt.ExpenseMethod
                                                    End If
                                                    ' Materials always get automatic lot selection,
                                                    ' whatever the source says.
                                                    .PartyMethod = Core.Resources.AutoSelection
                                                Else
                                                    srv = myBOS.Cache.Services.GetServiceByCode(.ItemCode, True)
                                                    If srv IsNot Nothing Then
                                                        .ItemID = srv.ServID
                                                        .ItemName = srv.Caption
                                                    End If
                                                End If
                                            Case "Unit"
                                                If .ItemType = CStr(InvoiceRowType.Materials) Then
                                                    ' The source unit must match the directory unit of
                                                    ' the found item after trimming, or the document
                                                    ' fails. When the item was not found, no check is
                                                    ' made.
                                                    If mt IsNot Nothing AndAlso mt.Unit.Trim <> rec.Value.Trim Then
                                                        Throw New Core.ASException(String.Format(Resources.Resources.QntUnitMismatch, mt.MTCode, rec.Value.Trim, mt.Unit.Trim))
                                                    End If
                                                ElseIf .ItemType = CStr(InvoiceRowType.Services) Then
                                                    If srv IsNot Nothing AndAlso srv.Unit.Trim <> rec.Value.Trim Then
                                                        Throw New Core.ASException(String.Format(Resources.Resources.ServiceQntUnitMismatch, srv.ServCode, rec.Value.Trim, srv.Unit.Trim))
                                                    End If
                                                End If

                                                ' The unit is looked up whatever the item type. Its
                                                ' short name goes to the row, or an empty text if
                                                ' the unit is unknown. The unit object is kept for
                                                ' the quantity check that follows.
                                                unt = myBOS.Cache.QntUnits.GetQntUnitByCode(rec.Value.Trim, True)
                                                .UnitBrief = If(unt IsNot Nothing, unt.Brief, "")

                                            Case "Quantity"
                                                ' Quantities are rounded to four decimals before the
                                                ' check. With a non-fractional unit, 2.0 passes,
                                                ' while 2.5 throws for a found material or service.
                                                .Quantity = CDec(rec.Value).RoundAs(4)
                                                If unt IsNot Nothing AndAlso unt.Fraction = False Then
                                                    If CDec(.Quantity) <> Fix(.Quantity) Then
                                                        If .ItemType = CStr(InvoiceRowType.Materials) AndAlso mt IsNot Nothing Then
                                                            Throw New Core.ASException(String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, mt.MTCode))
                                                        ElseIf .ItemType = CStr(InvoiceRowType.Services) AndAlso srv IsNot Nothing Then
                                                            Throw New Core.ASException(String.Format(Resources.Resources.ServiceQntUnitHasntFractionalPart, srv.ServCode))
                                                        End If
                                                    End If
                                                End If

                                            Case "Price"
                                                ' Price keeps the initial price and DiscountPrice
                                                ' the price after discount. Both are rounded to four
                                                ' decimals, while Discount and Amount are rounded to
                                                ' two. Amount is taken as given, not recomputed from
                                                ' price and quantity.
                                                .InitPrice = CDec(rec.Value).RoundAs(4)
                                            Case "Discount"
                                                .Discount = CDec(rec.Value).RoundAs(2)
                                            Case "DiscountPrice"
                                                .Price = CDec(rec.Value).RoundAs(4)
                                            Case "Amount"
                                                .Summa = CDec(rec.Value).RoundAs(2)
                                            Case "VAT"
                                                .VAT = CBool(rec.Value)
                                        End Select

                                    Next

                                    ' Accounts and numbering are only assigned to rows that will
                                    ' be kept.
                                    If Not _Deleted Then

                                        ' For materials, the parameter accounts are the defaults,
                                        ' and each non-blank account on the material record
                                        ' overrides its own default. Services take both income
                                        ' accounts from the service's account, or empty if the
                                        ' service is not found by ID.
                                        If .ItemType = CStr(InvoiceRowType.Materials) Then

                                            onStorage = True
                                            .ExpenseSyntAcc = myBOS.Params.MTSaleExpenseAcc
                                            SaleIncomeAcc = myBOS.Params.MTSaleIncomeAcc
                                            RetailSaleIncomeAcc = myBOS.Params.MTRetailSaleIncomeAcc
                                            Dim mts = myBOS.Cache.Materials.GetMaterialByID(.ItemID, True)
                                            If mts IsNot Nothing Then
                                                If Not String.IsNullOrWhiteSpace(mts.MTSaleExpenseAcc) Then
                                                    .ExpenseSyntAcc = mts.MTSaleExpenseAcc
                                                End If

                                                If Not String.IsNullOrWhiteSpace(mts.MTSaleIncomeAcc) Then
                                                    SaleIncomeAcc = mts.MTSaleIncomeAcc
                                                End If

                                                If Not String.IsNullOrWhiteSpace(mts.MTRetailSaleIncomeAcc) Then
                                                    RetailSaleIncomeAcc = mts.MTRetailSaleIncomeAcc
                                                End If

                                            End If
                                        Else
                                            Dim srvById = myBOS.Cache.Services.GetServiceByID(.ItemID, True)
                                            SaleIncomeAcc = If(srvById Is Nothing, String.Empty, srvById.SyntAcc)
                                            RetailSaleIncomeAcc = SaleIncomeAcc
                                        End If

                                        ' The wholesale income account is used for wholesale
                                        ' invoices and the retail income account for retail
                                        ' documents. For services the two are the same.
                                        If Invoice.DocType = DocumentType.MTInvoiceDoc Then
                                            .IncomeSyntAcc = SaleIncomeAcc
                                        Else
                                            .IncomeSyntAcc = RetailSaleIncomeAcc
                                        End If

                                        .RowNum = RowId
                                        .RowID = RowId
                                    End If
                                End With

                                If Not _Deleted Then

                                    ' RowId is advanced only after the kept row was given the
                                    ' current value, which keeps numbering gap-free across deleted
                                    ' rows.
                                    RowId += 1
                                    .MTList.Add(sp)

                                    ' VAT is summed per row with two-decimal rounding, only for
                                    ' non-zero amounts marked VAT. Wholesale invoices pass their
                                    ' own type "1" or "2". Retail documents with type "1" always
                                    ' use type "5". Other type values add no VAT.
                                    If .DocType = DocumentType.MTInvoiceDoc AndAlso .VATType.Inlist({"1", "2"}) Then
                                        If sp.Summa <> 0 AndAlso sp.VAT = True Then .SummVAT += CalcVATAmountByType(sp.Summa, .VATType, 2)
                                    ElseIf .DocType = DocumentType.MTInvoiceRetailDoc AndAlso .VATType = "1" Then
                                        If sp.Summa <> 0 AndAlso sp.VAT = True Then .SummVAT += CalcVATAmountByType(sp.Summa, "5", 2)
                                    End If

                                    ' Summ collects the row amounts as given. VAT is added on top
                                    ' afterwards only in the wholesale type "1" case.
                                    .Summ += sp.Summa
                                End If
                            Next

                            ' MaxRowId equals the number of kept rows.
                            .MaxRowId = RowId

                            If onStorage = False Then .Storage = String.Empty

                            ' For a wholesale type "1" invoice, VAT is added on top of the row
                            ' amounts. If rows summing to 100 produced 18 VAT, Summ ends as 118.
                            ' For other cases Summ stays the plain row total.
                            If .DocType = DocumentType.MTInvoiceDoc AndAlso .VATType = "1" Then
                                .Summ += .SummVAT
                            End If

                    End Select

                    ' This second dispatch runs for every element, including ones already handled
                    ' above. The cast assumes that a wholesale DocType only occurs on the
                    ' MTInvoiceGE object created for MTInvoice roots.
                    If .DocType = DocumentType.MTInvoiceDoc Then
                        Dim iv As MTInvoiceGE = CType(Invoice, MTInvoiceGE)
                        Select Case el.Name.LocalName
                            Case "CurrencyExchangeRate"
                                iv.CurrExChngRate = CDec(el.Value.Trim)
                            Case "CurrencyExchangeBase"
                                iv.CurrExChngBase = CDec(el.Value.Trim)
                            Case "SupplierBusinessAddress"
                                iv.SupplierBusinessAddress = el.Value.Trim
                            ' The supplier tax code is only checked, never stored. Both it and the
                            ' tax code in the parameters must be non-empty and equal after
                            ' trimming, or the document fails.
                            Case "SupplierTaxCode"

                                If String.IsNullOrWhiteSpace(myBOS.Params.TaxCode) Then
                                    Throw New Core.ASException(Resources.Resources.OptionsTaxCodeEmpty)
                                End If

                                If String.IsNullOrWhiteSpace(el.Value.Trim) Then
                                    Throw New Core.ASException(Resources.Resources.SupplierTaxCodeEmpty)
                                End If

                                If el.Value.Trim <> myBOS.Params.TaxCode Then
                                    Throw New Core.ASException(Resources.Resources.TaxCodeMismatc)
                                End If

                            Case "SupplierSettlementAccount"
                                iv.SupplierSettlAcc = el.Value.Trim
                            Case "SupplierManagerPost"
                                iv.SupplierMngPost = el.Value.Trim
                            Case "SupplierManagerName"
                                iv.SupplierMngName = el.Value.Trim
                            Case "SupplierChiefAccountantPost"
                                iv.SupplierChiefAccPost = el.Value.Trim
                            Case "SupplierChiefAccountantName"
                                iv.SupplierChiefAccName = el.Value.Trim
                            Case "BuyerName"
                                iv.BuyerName = el.Value.Trim
                            Case "BuyerLegalAddress"
                                iv.BuyerLegalAddress = el.Value.Trim
                            Case "BuyerBusinessAddress"
                                iv.BuyerBusinessAddress = el.Value.Trim
                            Case "BuyerSettlementAccount"
                                iv.BuyerSettlAcc = el.Value.Trim
                            Case "BuyerTaxCode"
                                iv.BuyerTaxCode = el.Value.Trim
                            Case "BuyerManagerPost"
                                iv.BuyerMngPost = el.Value.Trim
                            Case "BuyerManagerName"
                                iv.BuyerMngName = el.Value.Trim
                            Case "BuyerChiefAccountantPost"
                                iv.BuyerChiefAccPost = el.Value.Trim
                            Case "BuyerChiefAccountantName"
                                iv.BuyerChiefAccName = el.Value.Trim
                            Case "BuyerStateRegisterNumber"
                                iv.BuyerStateRegNum = el.Value.Trim
                            Case "BuyerPassportNumber"
                                iv.BuyerPassport = el.Value.Trim
                            Case "BuyerForeign"
                                iv.BuyerForeign = CBool(el.Value.Trim)
                            Case "ShippingType"
                                iv.ShippingType = el.Value.Trim
                            Case "ShippingAddressStart"
                                iv.ShippingAddressStart = el.Value.Trim
                            Case "ShippingAddressEnd"
                                iv.ShippingAddressEnd = el.Value.Trim
                            Case "TransportType"
                                iv.TransportType = el.Value.Trim
                            Case "DriverForeign"
                                iv.DriverForeign = CBool(el.Value.Trim)
                            Case "DriverID"
                                iv.DriverID = el.Value.Trim
                            Case "DriverPerson"
                                iv.DriverPerson = el.Value.Trim
                            Case "CarNumber"
                                iv.CarNumber = el.Value.Trim
                            Case "ShippingTrailer"
                                iv.ShippingTrailer = el.Value.Trim
                            Case "ShippingCostsType"
                                iv.ShippingCostsType = el.Value.Trim
                            Case "ShippingCostsSumm"
                                iv.ShippingCostsSumm = CDec(el.Value.Trim)
                            Case "ShippingStartDate"
                                ' An unparsable start date is ignored rather than failing the
                                ' import, unlike DocumentDate above.
                                If IsDate(el.Value.Trim) Then iv.ShippingStartDate = CDate(el.Value.Trim)
                            Case "SubmittPerson"
                                iv.SubmittPerson = el.Value.Trim
                            Case "ReceiverPerson"
                                iv.ReceiverPerson = el.Value.Trim
                            Case "WayBillN"
                                iv.WayBillN = el.Value.Trim
                            Case "WayBillID"
                                iv.WayBillID = el.Value.Trim
                            Case "InvoiceN"
                                iv.InvoiceN = el.Value.Trim
                            Case "InvoiceID"
                                iv.InvoiceID = el.Value.Trim
                            Case "RSWayBillState"
                                ' The state and status texts are converted by the Set helpers of
                                ' this class before being stored on the invoice.
                                iv.RSWayBillState = SetRSWayBillState(el.Value.Trim)
                            Case "RSWayBillStatus"
                                iv.RSWayBillStatus = SetRSWayBillStatus(el.Value.Trim)
                            Case "RSInvoiceState"
                                iv.RSInvoiceState = SetRSInvoiceState(el.Value.Trim)
                            Case "RSInvoiceStatus"
                                iv.RSInvoiceStatus = SetRSInvoiceStatus(el.Value.Trim)
                        End Select
                    Else
                        ' Retail documents, including bills, only accept the card amount plus the
                        ' shipping and external document fields. Other names fall through without
                        ' effect.
                        Dim iv As MTInvoiceRetailGE = CType(Invoice, MTInvoiceRetailGE)
                        Select Case el.Name.LocalName
                            Case "PlasticCardAmount"
                                ' The card-paid amount is later subtracted from the total to get
                                ' the cash-in amount for bills.
                                iv.SummPlCard = CDec(el.Value.Trim)
                            Case "BuyerForeign"
                                iv.BuyerForeign = CBool(el.Value.Trim)
                            Case "ShippingType"
                                iv.ShippingType = el.Value.Trim
                            Case "ShippingAddressStart"
                                iv.ShippingAddressStart = el.Value.Trim
                            Case "ShippingAddressEnd"
                                iv.ShippingAddressEnd = el.Value.Trim
                            Case "TransportType"
                                iv.TransportType = el.Value.Trim
                            Case "DriverForeign"
                                iv.DriverForeign = CBool(el.Value.Trim)
                            Case "DriverID"
                                iv.DriverID = el.Value.Trim
                            Case "DriverPerson"
                                iv.DriverPerson = el.Value.Trim
                            Case "CarNumber"
                                iv.CarNumber = el.Value.Trim
                            Case "ShippingTrailer"
                                iv.ShippingTrailer = el.Value.Trim
                            Case "ShippingCostsType"
                                iv.ShippingCostsType = el.Value.Trim
                            Case "ShippingCostsSumm"
                                iv.ShippingCostsSumm = CDec(el.Value.Trim)
                            Case "ShippingStartDate"
                                If IsDate(el.Value.Trim) Then iv.ShippingStartDate = CDate(el.Value.Trim)
                            Case "SubmittPerson"
                                iv.SubmittPerson = el.Value.Trim
                            Case "ReceiverPerson"
                                iv.ReceiverPerson = el.Value.Trim
                            Case "WayBillN"
                                iv.WayBillN = el.Value.Trim
                            Case "WayBillID"
                                iv.WayBillID = el.Value.Trim
                            Case "InvoiceN"
                                iv.InvoiceN = el.Value.Trim
                            Case "InvoiceID"
                                iv.InvoiceID = el.Value.Trim
                            Case "RSWayBillState"
                                iv.RSWayBillState = SetRSWayBillState(el.Value.Trim)
                            Case "RSWayBillStatus"
                                iv.RSWayBillStatus = SetRSWayBillStatus(el.Value.Trim)
                            Case "RSInvoiceState"
                                iv.RSInvoiceState = SetRSInvoiceState(el.Value.Trim)
                            Case "RSInvoiceStatus"
                                iv.RSInvoiceStatus = SetRSInvoiceStatus(el.Value.Trim)
                        End Select
                    End If

                Next


                ' From here on, defaults are applied after all elements are read, so they see the
                ' final parsed values. The VAT account always comes from the parameters, whatever
                ' the source says.
                .VATSyntAcc = myBOS.Params.CrVATAccount

                ' An empty supplier account falls back to GetDefaultSettlementAccount, which is
                ' called with an empty argument.
                If String.IsNullOrWhiteSpace(.SupplierSettlAcc) Then
                    .SupplierSettlAcc = GetDefaultSettlementAccount("")
                End If
                If .DocType = DocumentType.MTInvoiceRetailDoc Then

                    ' A retail document without a cash desk gets the current user's default desk.
                    ' The bill's cash-in is not updated by this default.
                    If String.IsNullOrWhiteSpace(.Cash) Then
                        .Cash = myBOS.Params.DefaultCash(myBOS.UserId)
                    End If

                    ' For retail documents, the supplier signatories always come from the
                    ' parameters. Wholesale invoices keep the values read from their own elements.
                    .SupplierMngPost = myBOS.Params.ManagerPost
                    .SupplierMngName = myBOS.Params.ManagerName
                    .SupplierChiefAccPost = myBOS.Params.ChiefAccountantPost
                    .SupplierChiefAccName = myBOS.Params.ChiefAccountantName

                    .BuyerSyntAcc = myBOS.Params.RetailSaleDbAcc
                    .BankAcquiringAccount = myBOS.Params.DefaultBankAcquiringAccount
                Else
                    ' Wholesale invoices take the sale debit account and the deposit account from
                    ' the parameters, while retail documents take the retail debit and acquiring
                    ' accounts.
                    .BuyerSyntAcc = myBOS.Params.SaleDbAccount
                    .PrePaymentSyntAcc = myBOS.Params.GetDepositAcc
                End If

                ' The transaction begins only after parsing. The invoice and any cash-in are
                ' stored inside it, so a failure in either store rolls both back through the catch
                ' block.
                myBOS.BeginTrans()

                ' The invoice is stored as an imported draft with the import log comment.
                .Store(New StoreRequest With {.IsImported = True, .DocLogComment = Resources.Resources.ImportedFromASTradeNewLogComment, .MakeDraft = True})

                ' For a bill with Summ 150 and card amount 50, the cash-in gets 100. When the card
                ' covers the whole amount, or more, no cash-in is stored or reported as imported.
                Dim CashInSumm = Invoice.Summ - Invoice.SummPlCard
                If cashin IsNot Nothing AndAlso CashInSumm > 0 Then


                    With cashin

                        .DocDate = Invoice.DocDate
                        .DocNum = Invoice.DocNum
                        .Comment = Invoice.Comment

                        ' The payer name follows the buyer when a buyer code exists. Otherwise the
                        ' import log text stands in as the payer name.
                        .PartnerCode = Invoice.BuyerCode
                        If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                            .PayerName = Invoice.BuyerName
                        Else
                            .PayerName = Resources.Resources.ImportedFromASTradeNewLogComment
                        End If

                        .CorrSyntAcc = myBOS.Params.RetailSaleDbAcc
                        ' The basis text is built from the retail invoice short name, its trimmed
                        ' number and its date in day-month-year form.
                        .Base = Core.Resources.DocInvoiceRetailShort & " N " & Invoice.DocNum.Trim & ", " & Core.Resources.DateShort & " " & Invoice.DocDate.FormatDDMMYY
                        .Summ = CashInSumm

                        ' In national currency the amount is copied. Otherwise it is converted at
                        ' the document date: with Summ 100, rate 2.5 and base 1, SummNCC becomes
                        ' 250.00. A zero base leaves SummNCC unset.
                        If .CurrCode = myBOS.NCC Then
                            .SummNCC = .Summ
                        Else
                            myBOS.CS.GetExchangeRates(.CurrCode, .DocDate, ExchangeRate, ExchangeRateBase)
                            If ExchangeRateBase <> 0 Then
                                .SummNCC = (.Summ * ExchangeRate / ExchangeRateBase).RoundAs(2)
                            End If
                        End If

                        .Store(New StoreRequest With {.IsImported = True, .DocLogComment = Resources.Resources.ImportedFromASTradeNewLogComment, .MakeDraft = True})
                    End With

                End If

                ' Both documents are committed together before any success rows are reported, so a
                ' reported success always means a committed store.
                myBOS.CommitTrans()

                ' On success the cash-in row is reported before the invoice row, and each stored
                ' document adds one to SuccImpCount.
                If cashin IsNot Nothing AndAlso CashInSumm > 0 Then
                    RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.Yes, .Type = Core.Resources.DocCashInShort,
                               .DocNumOrCode = cashin.DocDate.FormatDDMMYY & ", " & cashin.DocNum, .Reason = ""})

                    SuccImpCount += 1
                End If

                RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.Yes, .Type = If(Invoice.DocType = DocumentType.MTInvoiceDoc, Core.Resources.DocInvoiceShort, Core.Resources.DocInvoiceRetailShort),
                           .DocNumOrCode = Invoice.DocDate.FormatDDMMYY & ", " & Invoice.DocNum, .Reason = ""})

                SuccImpCount += 1
            End With

        Catch ex As Exception

            ' Any exception from parsing, validation or storing lands here. The transaction is
            ' rolled back even when it was never begun, because the failure may have come before
            ' BeginTrans.
            myBOS.RollBackTrans()

            ' A failure reports the cash-in whenever one was created for a bill, even if its
            ' amount would not have been positive. Its number and date may still be empty at this
            ' point.
            If cashin IsNot Nothing Then
                RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.No, .Type = Core.Resources.DocCashInShort, .DocNumOrCode = cashin.DocDate.FormatDDMMYY & ", " & cashin.DocNum, .Reason = ex.Message})
                MatchedCount += 1
            End If

            ' The invoice row carries the exception message as its reason. Each document reported
            ' here adds one to MatchedCount.
            RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.No, .Type = If(Invoice.DocType = DocumentType.MTInvoiceDoc, Core.Resources.DocInvoiceShort, Core.Resources.DocInvoiceRetailShort),
                      .DocNumOrCode = Invoice.DocDate.FormatDDMMYY & ", " & Invoice.DocNum, .Reason = ex.Message})
            MatchedCount += 1


        End Try

    End Sub


End Class
