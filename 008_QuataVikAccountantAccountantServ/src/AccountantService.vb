' Converts exchange contracts into income documents and overhead expense documents for import, and
' turns a stored income document back into a contract. Each call opens a call context from
' SessionsManager with the session id and sequence number, and all document, parameter and cache
' access goes through its BOS. Create methods fill an exchange object, import it inside a
' transaction and advance the stored next document number when that number was used. The overhead
' expense method loads its base income document for the storage and row amounts, converts amounts
' by exchange rate and base, and can spread the overhead amount across rows.
Imports System.ServiceModel
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.Services
Imports System.ServiceModel.Activation
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.AccountantService.Common
Imports QuataVik.Accountant.AccountantService.Common.Contracts
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.GE.Common
Imports AccountantGE.BusinessObjects

Partial Public Class AccountantService
    Implements IAccountantService

#Region "Global Exchange"

#Region "Material Income Docs"
    ''' <summary>
    ''' Парметры Прихода от поставщика в филиал из Главной бухгалтерии
    ''' </summary>
    Public Function CreateMTIncomeDoc(ByVal sessionId As System.Guid, seqNumber As Integer, ByVal MTIncomeDocInfo As MTIncomeGEDocInfo) As System.Guid Implements IAccountantService.CreateMTIncomeDoc
        ' The exchange object is filled from the contract, with blanks replaced by session
        ' parameters, lookups or defaults, and is imported only after the whole With block has
        ' run.
        Dim MTI As New BusinessObjects.Exchange.MTIncomeGE()
        ' Using disposes the call context when the block ends, whether by return or by exception.
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            With MTI
                .DocumentNumber = MTIncomeDocInfo.DocumentNumber
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    ' A blank number takes the stored next number from Params, so the check after
                    ' import can recognise it and advance the counter.
                    .DocumentNumber = callContext.BOS.Params.MTIncomeNumber
                End If
                .DocumentDate = MTIncomeDocInfo.DocumentDate
                .Comment = MTIncomeDocInfo.Comment
                .CurrencyCode = MTIncomeDocInfo.CurrencyCode
                .CurrencyExchangeRate = MTIncomeDocInfo.CurrencyExchangeRate
                .CurrencyExchangeBase = MTIncomeDocInfo.CurrencyExchangeBase
                .Storage = MTIncomeDocInfo.Storage
                .PartnerCode = MTIncomeDocInfo.PartnerCode
                .PartnerName = MTIncomeDocInfo.PartnerName
                ' The partner name is looked up only when the caller sent a code without a name; a
                ' caller-supplied name is kept even if it differs from the directory caption.
                If String.IsNullOrWhiteSpace(.PartnerName) AndAlso
                    Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                    Dim partner = New Partner(callContext.BOS, .PartnerCode, True)
                    .PartnerName = partner.Caption
                End If
                ' A blank partner account falls back to CreditForMTAcc, and a blank prepayment
                ' account on the next line falls back to DepositMTAcc.
                .PartnerAccount = If(String.IsNullOrWhiteSpace(MTIncomeDocInfo.PartnerAccount), callContext.BOS.Params.CreditForMTAcc, MTIncomeDocInfo.PartnerAccount)
                .PrePaymentAccount = If(String.IsNullOrWhiteSpace(MTIncomeDocInfo.PrePaymentAccount), callContext.BOS.Params.DepositMTAcc, MTIncomeDocInfo.PrePaymentAccount)
                .AnalyticGroup1 = MTIncomeDocInfo.AnalyticGroup1
                .AnalyticGroup2 = MTIncomeDocInfo.AnalyticGroup2
                ' A None value leaves the object's own default in place instead of overwriting it;
                ' transport type and shipping costs type below follow the same rule.
                If MTIncomeDocInfo.ShippingType <> ShippingTypeEnum.None Then
                    .ShippingType = MTIncomeDocInfo.ShippingType
                End If
                .ShippingAddressStart = MTIncomeDocInfo.ShippingAddressStart
                .ShippingAddressEnd = MTIncomeDocInfo.ShippingAddressEnd
                If MTIncomeDocInfo.TransportType <> TransportTypeEnum.None Then
                    .TransportType = MTIncomeDocInfo.TransportType
                End If
                .DriverID = MTIncomeDocInfo.DriverID
                ' DriverID is used as a tax code to find a partner; when none is found
                ' DriverPerson stays unset and no error is raised.
                If Not String.IsNullOrWhiteSpace(.DriverID) Then
                    Dim driver = callContext.BOS.CS.GetPartnerByTaxCode(.DriverID)
                    If driver IsNot Nothing Then
                        .DriverPerson = driver.Caption
                    End If
                End If
                .CarNumber = MTIncomeDocInfo.CarNumber
                .ShippingTrailer = MTIncomeDocInfo.ShippingTrailer
                If MTIncomeDocInfo.ShippingCostsType <> ShippingCostsTypeEnum.None Then
                    .ShippingCostsType = MTIncomeDocInfo.ShippingCostsType
                End If
                .ShippingCostsSumm = MTIncomeDocInfo.ShippingCostsSumm
                .ShippingStartDate = MTIncomeDocInfo.ShippingStartDate
                .SubmittPerson = MTIncomeDocInfo.SubmitPerson
                .ReceiverPerson = MTIncomeDocInfo.ReceiverPerson
                .WayBillN = MTIncomeDocInfo.WayBillN
                .WayBillID = MTIncomeDocInfo.WayBillID
                .InvoiceN = MTIncomeDocInfo.InvoiceN
                .InvoiceID = MTIncomeDocInfo.InvoiceID
                .RSWayBillState = MTIncomeDocInfo.RSWayBillState
                .RSWayBillStatus = MTIncomeDocInfo.RSWayBillStatus
                .RSInvoiceState = MTIncomeDocInfo.RSInvoiceState
                .RSInvoiceStatus = MTIncomeDocInfo.RSInvoiceStatus
                .IncomeType = CInt(MTIncomeDocInfo.IncomeType)
                ' VATType is set only for FromSupplierWithInvoice, stored as the enum's integer in
                ' text form, e.g. "2"; for other income types it keeps its default, and the VAT
                ' check inside the row loop depends on it.
                If MTIncomeDocInfo.IncomeType = MTIncomeTypeEnum.FromSupplierWithInvoice Then
                    .VATType = CStr(CInt(MTIncomeDocInfo.VATType))
                End If
                ' AmountVAT starts at zero and is built up row by row in the loop below.
                .AmountVAT = 0
                .Specification = New List(Of BusinessObjects.Exchange.MTIncomeSpecificationRow)()
                Dim mtiRow As BusinessObjects.Exchange.MTIncomeSpecificationRow
                For Each docInfoRow In MTIncomeDocInfo.Specification
                    mtiRow = New BusinessObjects.Exchange.MTIncomeSpecificationRow()
                    mtiRow.Code = docInfoRow.MTCode
                    mtiRow.Quantity = docInfoRow.Quantity
                    mtiRow.VAT = docInfoRow.VAT
                    mtiRow.Amount = docInfoRow.Amount
                    ' Price is amount divided by quantity, rounded to 4 places, e.g. 100 / 3 gives
                    ' 33.3333; a zero quantity leaves Price unset so no division by zero occurs.
                    If docInfoRow.Quantity <> 0 Then
                        mtiRow.Price = (docInfoRow.Amount / docInfoRow.Quantity).RoundAs(4)
                    End If
                    ' A blank row account is filled from the material's SyntAcc in the cache; an
                    ' unknown material code leaves the account unset.
                    If String.IsNullOrWhiteSpace(docInfoRow.Account) Then
                        Dim mtCache = callContext.BOS.Cache.Materials().GetMaterialByCode(docInfoRow.MTCode, True)
                        If mtCache IsNot Nothing Then
                            mtiRow.Account = mtCache.SyntAcc
                        End If
                    Else
                        mtiRow.Account = docInfoRow.Account
                    End If
                    .Specification.Add(mtiRow)
                    ' VAT is added only for VAT types "1" or "2", a non-zero amount and a row
                    ' flagged VAT; each row is rounded to 2 places separately, so the total is a
                    ' sum of rounded row values.
                    If .VATType.Inlist({"1", "2"}) AndAlso
                    (docInfoRow.Amount <> 0) AndAlso docInfoRow.VAT Then
                        .AmountVAT += callContext.BOS.CS.CalcVATAmountByType(docInfoRow.Amount, .VATType, 2)
                    End If
                Next
                .IsDraft = MTIncomeDocInfo.IsDraft
                .IsDeleted = MTIncomeDocInfo.IsDeleted
                .DocHasSystemEntries = MTIncomeDocInfo.DocHasSystemEntries
            End With
            ' CommitTrans runs only after Import returns.
            callContext.BOS.BeginTrans()
            MTI.Import(callContext.BOS, ImportMode.PreserveState)
            callContext.BOS.CommitTrans()
            ' When the imported number equals the stored next number (ignoring surrounding
            ' spaces), the counter moves on with NextDocNum(13); a caller-supplied different
            ' number leaves the counter unchanged.
            If callContext.BOS.Params.MTIncomeNumber.Trim() = MTI.DocumentNumber.Trim() Then
                callContext.BOS.Params.MTIncomeNumber = MTI.DocumentNumber.NextDocNum(13)
            End If

            ' ISN is text on the exchange object; Guid.Parse throws if it is not a valid GUID.
            Return Guid.Parse(MTI.ISN)
        End Using
    End Function

    ''' <summary>
    ''' Loads the stored income document by ISN and maps it to a contract; returns Nothing when
    ''' LoadDocument finds nothing, while a document of another type makes DirectCast throw.
    ''' </summary>
    Public Function LoadMTIncomeDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As MTIncomeGEDocInfo Implements IAccountantService.LoadMTIncomeDoc
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim MTI As BusinessObjects.MTIncomeGE = DirectCast(callContext.BOS.CS().LoadDocument(DocumentType.MTIncomeDoc, ISN, False), BusinessObjects.MTIncomeGE)
            If MTI IsNot Nothing Then
                Dim MTIExportRes As New MTIncomeGEDocInfo()
                With MTIExportRes
                    .DocumentDate = MTI.DocDate
                    .DocumentNumber = MTI.DocNum
                    .Comment = MTI.Comment
                    .CurrencyCode = MTI.CurrCode
                    .CurrencyExchangeRate = MTI.CurrExChngRate
                    .CurrencyExchangeBase = MTI.CurrExChngBase
                    .Storage = MTI.Storage
                    .PartnerCode = MTI.PartnerCode
                    .PartnerName = MTI.PartnerName
                    .PartnerAccount = MTI.PartnerSyntAcc
                    .PrePaymentAccount = MTI.PrePaymentSyntAcc
                    .AnalyticGroup1 = MTI.AnalyticGroup1
                    .AnalyticGroup2 = MTI.AnalyticGroup2
                    ' Shipping type is stored as text; blank maps to None, otherwise CInt converts
                    ' it, and non-numeric text raises an InvalidCastException.
                    If String.IsNullOrWhiteSpace(MTI.ShippingType) Then
                        .ShippingType = ShippingTypeEnum.None
                    Else
                        .ShippingType = CInt(MTI.ShippingType)
                    End If
                    .ShippingAddressStart = MTI.ShippingAddressStart
                    .ShippingAddressEnd = MTI.ShippingAddressEnd
                    If String.IsNullOrWhiteSpace(MTI.TransportType) Then
                        .TransportType = TransportTypeEnum.None
                    Else
                        .TransportType = CInt(MTI.TransportType)
                    End If
                    .DriverID = MTI.DriverID
                    .DriverPerson = MTI.DriverPerson
                    .CarNumber = MTI.CarNumber
                    .ShippingTrailer = MTI.ShippingTrailer
                    If String.IsNullOrWhiteSpace(MTI.ShippingCostsType) Then
                        .ShippingCostsType = ShippingCostsTypeEnum.None
                    Else
                        .ShippingCostsType = CInt(MTI.ShippingCostsType)
                    End If
                    .ShippingCostsSumm = MTI.ShippingCostsSumm
                    .ShippingStartDate = MTI.ShippingStartDate
                    .SubmitPerson = MTI.SubmittPerson
                    .ReceiverPerson = MTI.ReceiverPerson
                    .WayBillN = MTI.WayBillN
                    .WayBillID = MTI.WayBillID
                    .InvoiceN = MTI.InvoiceN
                    .InvoiceID = MTI.InvoiceID
                    ' The four state and status values become text with ToString.
                    .RSWayBillState = MTI.RSWayBillState.ToString
                    .RSWayBillStatus = MTI.RSWayBillStatus.ToString
                    .RSInvoiceState = MTI.RSInvoiceState.ToString
                    .RSInvoiceStatus = MTI.RSInvoiceStatus.ToString
                    .IncomeType = CInt(MTI.MTIncomeType)
                    ' A blank stored VAT type leaves the contract's VATType at its default.
                    If Not String.IsNullOrWhiteSpace(MTI.VATType) Then .VATType = CInt(MTI.VATType)
                    .ISN = MTI.ISN.ToString()
                    .IsDraft = MTI.IsDraft
                    .IsDeleted = MTI.IsDeleted
                    ' Rows carry code, unit, quantity, amount, account, VAT flag and RowID; Price
                    ' is not exported, and the unit comes from the material cache, staying unset
                    ' for an unknown code.
                    .Specification = New List(Of MTIncomeSpecificationRow)()
                    Dim MTIExportSpec As MTIncomeSpecificationRow
                    For Each MTISpecRec In MTI.MTList
                        MTIExportSpec = New MTIncomeSpecificationRow
                        MTIExportSpec.MTCode = MTISpecRec.MTCode
                        Dim mtCache = callContext.BOS.Cache.Materials().GetMaterialByCode(MTISpecRec.MTCode, True)
                        If mtCache IsNot Nothing Then
                            MTIExportSpec.UnitCode = mtCache.Unit
                        End If
                        MTIExportSpec.Quantity = MTISpecRec.Quantity
                        MTIExportSpec.Amount = MTISpecRec.Summa
                        MTIExportSpec.Account = MTISpecRec.SyntAcc
                        MTIExportSpec.VAT = MTISpecRec.VAT
                        MTIExportSpec.RowID = MTISpecRec.RowID
                        .Specification.Add(MTIExportSpec)
                    Next
                End With
                Return MTIExportRes
            End If
            Return Nothing
        End Using
    End Function

#End Region

#Region "MTOverheadExpenseDoc"

    ''' <summary>
    ''' Builds an overhead expense from the contract and its base income document, optionally
    ''' distributes the amount across rows, then imports it and advances the numbering like
    ''' CreateMTIncomeDoc.
    ''' </summary>
    Public Function CreateMTOverheadExpenseDoc(ByVal sessionId As Guid, seqNumber As Integer, MTOverheadExpenseDocInfo As MTOverheadExpenseDocInfo) As Guid Implements IAccountantService.CreateMTOverheadExpenseDoc
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim MTOExpDoc As New BusinessObjects.Exchange.MTOverheadExpense()
            With MTOExpDoc
                .BaseISN = MTOverheadExpenseDocInfo.BaseISN
                .DocumentNumber = MTOverheadExpenseDocInfo.DocumentNumber
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = callContext.BOS.Params.MTOvExpNumber
                End If
                .DocumentDate = MTOverheadExpenseDocInfo.DocumentDate
                .Comment = MTOverheadExpenseDocInfo.Comment
                .CurrencyCode = MTOverheadExpenseDocInfo.CurrencyCode
                .CurrencyExchangeRate = MTOverheadExpenseDocInfo.CurrencyExchangeRate
                .CurrencyExchangeBase = MTOverheadExpenseDocInfo.CurrencyExchangeBase
                .SupplierCode = MTOverheadExpenseDocInfo.SupplierCode
                ' Blank supplier, prepayment and VAT accounts fall back to CreditForServAcc,
                ' DepositServAcc and DbVATAccount.
                .SupplierSyntAccount = If(String.IsNullOrWhiteSpace(MTOverheadExpenseDocInfo.SupplierSyntAccount), callContext.BOS.Params.CreditForServAcc, MTOverheadExpenseDocInfo.SupplierSyntAccount)
                .PrePaymentAccount = If(String.IsNullOrWhiteSpace(MTOverheadExpenseDocInfo.PrePaymentAccount), callContext.BOS.Params.DepositServAcc, MTOverheadExpenseDocInfo.PrePaymentAccount)
                .VATSyntAccount = If(String.IsNullOrWhiteSpace(MTOverheadExpenseDocInfo.VATSyntAccount), callContext.BOS.Params.DbVATAccount, MTOverheadExpenseDocInfo.VATSyntAccount)
                .AnalyticGroup1 = MTOverheadExpenseDocInfo.AnalyticGroup1
                .AnalyticGroup2 = MTOverheadExpenseDocInfo.AnalyticGroup2
                .InvoiceNumber = MTOverheadExpenseDocInfo.InvoiceNumber
                .InvoiceDate = MTOverheadExpenseDocInfo.InvoiceDate
                .OverheadExpenseType = CInt(MTOverheadExpenseDocInfo.OverheadExpenseType)
                ' VATType is set only when the expense type equals the income type value
                ' FromSupplierWithInvoice; otherwise it keeps its default, which matters for the
                ' VAT step after distribution.
                If MTOverheadExpenseDocInfo.OverheadExpenseType = MTIncomeTypeEnum.FromSupplierWithInvoice Then .VATType = CInt(MTOverheadExpenseDocInfo.VATType)
                .DistrType = CInt(MTOverheadExpenseDocInfo.DistributionType)
                ' None leaves DistrSumBy at its default; the distribution code reads the
                ' contract's DistributeAmountBy directly, not this field.
                If MTOverheadExpenseDocInfo.DistributeAmountBy <> MTOverheadDistrSumByTypeEnum.None Then
                    .DistrSumBy = CInt(MTOverheadExpenseDocInfo.DistributeAmountBy)
                End If
                .Amount = MTOverheadExpenseDocInfo.Amount
                .AllowMTListEdit = MTOverheadExpenseDocInfo.AllowMTListEdit
                ' BaseISN must parse as a GUID, and the loaded document is used at once for
                ' Storage, so the base has to resolve to an income document.
                Dim baseMTI As BusinessObjects.MTIncomeGE = DirectCast(callContext.BOS.CS().LoadDocument(Guid.Parse(.BaseISN), False), BusinessObjects.MTIncomeGE)
                .Storage = baseMTI.Storage
                .AmountVAT = 0
                .Specification = New List(Of BusinessObjects.Exchange.MTOverheadExpenseSpecificationRow)()
                Dim MTOverheadExpSpecRow As BusinessObjects.Exchange.MTOverheadExpenseSpecificationRow
                ' With AllowMTListEdit the caller's rows are used, but each row's Amount is
                ' recomputed from the base row with the same material code; otherwise every base
                ' row is copied, included in distribution and given zero distributed amount.
                If .AllowMTListEdit Then
                    For Each MTOExpSpec In MTOverheadExpenseDocInfo.Specification
                        MTOverheadExpSpecRow = New BusinessObjects.Exchange.MTOverheadExpenseSpecificationRow()
                        With MTOverheadExpSpecRow
                            .MTCode = MTOExpSpec.MTCode
                            ' Coeff comes from the material cache; for an unknown code it keeps
                            ' its default, which affects the coefficient-weighted distribution.
                            Dim mt = callContext.BOS.Cache.Materials().GetMaterialByCode(MTOverheadExpSpecRow.MTCode, True)
                            If mt IsNot Nothing Then
                                .Coeff = mt.Coeff
                            End If
                            .Quantity = MTOExpSpec.Quantity
                            ' Find returns the first base row with that code; a row with no match
                            ' keeps its default Amount.
                            Dim mtiRow = baseMTI.MTList.Find(Function(r) r.MTCode = MTOExpSpec.MTCode)
                            If mtiRow IsNot Nothing Then
                                'BalanceVAT
                                If baseMTI.VATType = "2" AndAlso mtiRow.VAT Then
                                    .Amount = (((mtiRow.Summa - callContext.BOS.CS.CalcVATAmountByType(mtiRow.Summa, "2", 2)) * MTOExpDoc.CurrencyExchangeRate) / MTOExpDoc.CurrencyExchangeBase).RoundAs(2)
                                Else
                                    ' Plain conversion is Summa times rate over base, rounded to
                                    ' 2: Summa 200, rate 3.2, base 100 gives 6.40.
                                    .Amount = ((mtiRow.Summa * MTOExpDoc.CurrencyExchangeRate) / MTOExpDoc.CurrencyExchangeBase).RoundAs(2)
                                End If
                            End If
                            .DistributedAmount = MTOExpSpec.DistributedAmount
                            .Account = MTOExpSpec.Account
                            .IncludeInDistribution = MTOExpSpec.IncludeInDistribution
                            .RowID = MTOExpSpec.RowID
                        End With
                        .Specification.Add(MTOverheadExpSpecRow)
                    Next
                ' Rows are copied from the base only when BaseISN differs from the text of
                ' Guid.Empty; with neither branch taken the specification stays empty.
                ElseIf .BaseISN <> Guid.Empty.ToString Then 'грузится из приходного и не b AllowMTListEdit
                    For Each MTIRow In baseMTI.MTList
                        MTOverheadExpSpecRow = New BusinessObjects.Exchange.MTOverheadExpenseSpecificationRow()
                        With MTOverheadExpSpecRow
                            .MTCode = MTIRow.MTCode
                            Dim mt = callContext.BOS.Cache.Materials().GetMaterialByCode(MTOverheadExpSpecRow.MTCode, True)
                            If mt IsNot Nothing Then
                                .Coeff = mt.Coeff
                            End If
                            .Quantity = MTIRow.Quantity
                            If baseMTI.VATType = "2" AndAlso MTIRow.VAT Then
                                .Amount = (((MTIRow.Summa - callContext.BOS.CS.CalcVATAmountByType(MTIRow.Summa, "2", 2)) * MTOExpDoc.CurrencyExchangeRate) / MTOExpDoc.CurrencyExchangeBase).RoundAs(2)
                            Else
                                .Amount = ((MTIRow.Summa * MTOExpDoc.CurrencyExchangeRate) / MTOExpDoc.CurrencyExchangeBase).RoundAs(2)
                            End If
                            .DistributedAmount = 0
                            .Account = MTIRow.SyntAcc
                            .IncludeInDistribution = True
                            .RowID = MTIRow.RowID
                        End With
                        .Specification.Add(MTOverheadExpSpecRow)
                    Next
                End If

                ' Automatic distribution runs only for the Automatically type with a non-zero
                ' document amount; the amount to share is converted by rate and base and rounded
                ' to 2.
                If MTOverheadExpenseDocInfo.DistributionType = MTOverheadExpDistrTypeEnum.Automatically AndAlso
                   MTOverheadExpenseDocInfo.Amount <> 0 Then
                    Dim amount = ((MTOExpDoc.Amount * MTOExpDoc.CurrencyExchangeRate) / MTOExpDoc.CurrencyExchangeBase).RoundAs(2)
                    Dim distributed As Decimal = 0
                    Dim totalSums As Decimal = 0
                    Dim totalQuantities As Decimal = 0
                    ' The first pass totals included rows: Amount for Sum, Quantity for Quantity,
                    ' and Quantity times Coeff for any other setting, None included.
                    For Each specRow In .Specification
                        If specRow.IncludeInDistribution Then
                            If MTOverheadExpenseDocInfo.DistributeAmountBy = MTOverheadDistrSumByTypeEnum.Sum Then
                                totalSums += specRow.Amount
                            ElseIf MTOverheadExpenseDocInfo.DistributeAmountBy = MTOverheadDistrSumByTypeEnum.Quantity Then
                                totalQuantities += specRow.Quantity
                            Else
                                totalQuantities += specRow.Quantity * specRow.Coeff
                            End If
                        End If
                        ' A converted amount that rounds to zero, e.g. 0.001 at rate 1, clears
                        ' every row's distributed amount.
                        If amount = 0 Then
                            specRow.DistributedAmount = 0
                        End If
                    Next
                    ' With a zero converted amount the proportional pass and the remainder
                    ' correction are both skipped.
                    If amount = 0 Then
                        distributed = totalSums
                    Else
                        ' Each included row gets its basis over the total, times the amount,
                        ' rounded to 2: sharing 100.00 by Sum across three rows of equal Amount
                        ' gives 33.33 each, 99.99 in all.
                        If totalSums <> 0 OrElse totalQuantities <> 0 Then
                            For Each specRow In .Specification
                                If specRow.IncludeInDistribution Then
                                    If MTOverheadExpenseDocInfo.DistributeAmountBy = MTOverheadDistrSumByTypeEnum.Sum Then
                                        If totalSums <> 0 Then
                                            specRow.DistributedAmount = ((specRow.Amount / totalSums) * amount).RoundAs(2)
                                        End If
                                    ElseIf MTOverheadExpenseDocInfo.DistributeAmountBy = MTOverheadDistrSumByTypeEnum.Quantity Then
                                        If totalQuantities <> 0 Then
                                            specRow.DistributedAmount = ((specRow.Quantity / totalQuantities) * amount).RoundAs(2)
                                        End If
                                    Else
                                        If totalQuantities <> 0 Then
                                            specRow.DistributedAmount = ((specRow.Quantity * specRow.Coeff / totalQuantities) * amount).RoundAs(2)
                                        End If
                                    End If
                                    distributed += specRow.DistributedAmount
                                Else
                                    ' Excluded rows are cleared so that only included rows carry a
                                    ' share.
                                    specRow.DistributedAmount = 0
                                End If
                            Next
                        Else
                            ' With all totals zero every row is cleared and distributed stays 0,
                            ' so the whole amount goes to the remainder step below.
                            For Each specRow In .Specification
                                specRow.DistributedAmount = 0
                            Next
                        End If
                        ' The rounding remainder goes to the last included row: in the three-row
                        ' example extra is 0.01 and the last row becomes 33.34; with no included
                        ' row the remainder is dropped.
                        Dim extra = amount - distributed
                        If extra <> 0 Then
                            For j = .Specification.Count - 1 To 0 Step -1
                                If .Specification(j).IncludeInDistribution Then
                                    .Specification(j).DistributedAmount += extra
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If

                ' VAT is computed only for VAT type "1", on the document Amount before conversion;
                ' for any other type AmountVAT stays at the zero set earlier.
                If MTOExpDoc.VATType.Inlist({"1"}) Then
                    .AmountVAT = callContext.BOS.CS.CalcVATAmountByType(.Amount, .VATType, 2)
                End If
                .IsDraft = MTOverheadExpenseDocInfo.IsDraft
                .IsDeleted = MTOverheadExpenseDocInfo.IsDeleted
                .DocHasSystemEntries = MTOverheadExpenseDocInfo.DocHasSystemEntries
                .RefreshNumeration = False
            End With
            ' Import runs in a transaction, and the number check afterwards advances MTOvExpNumber
            ' only when this document used the stored next number.
            callContext.BOS.BeginTrans()
            MTOExpDoc.Import(callContext.BOS, ImportMode.PreserveState)
            callContext.BOS.CommitTrans()
            If callContext.BOS.Params.MTOvExpNumber.Trim() = MTOExpDoc.DocumentNumber.Trim() Then
                callContext.BOS.Params.MTOvExpNumber = MTOExpDoc.DocumentNumber.NextDocNum(13)
            End If
            Return Guid.Parse(MTOExpDoc.ISN)
        End Using
    End Function
#End Region

#End Region
End Class
