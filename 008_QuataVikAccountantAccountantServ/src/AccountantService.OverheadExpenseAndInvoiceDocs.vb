' Two service calls that read and create stock documents, each inside a call context opened from
' the session id and sequence number and disposed when the call ends. The load path fetches a
' stored overhead expense document and copies it into a transfer object, turning stored codes into
' enums and its material list into specification rows. The create path builds an exchange invoice
' from the caller's data and fills blank fields from company parameters, the buyer partner record,
' the storage cache and a driver lookup. It then prices each row, totals amounts and VAT, imports
' the invoice inside a transaction and advances the stored invoice counter when that number was
' used.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.AccountSchema
Imports QuataVik.Accountant.BusinessObjects.CalcFilters
Imports QuataVik.Accountant.BusinessObjects.CalcObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.Registration
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Settings.DiagramSchema
Imports QuataVik.Accountant.BusinessObjects.Settings.DocumentSchema
Imports QuataVik.Accountant.BusinessObjects.Settings.SettingsForCalcAmortization
Imports QuataVik.Accountant.BusinessObjects.Settings.SettingsForCalcClassificationCode
Imports QuataVik.Accountant.BusinessObjects.Settings.SettingsForCalcFixedAssets
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.PartialPaymentRegistration
Imports QuataVik.Core.Services
Imports QuataVik.Core.TaxInvoiceRegistration

Partial Public Class AccountantService
    Implements IAccountantService

    ''' <summary>
    ''' Returns Nothing when no document is loaded for the ISN. Otherwise it returns a detached copy
    ''' whose specification has one row per material list entry, in list order.
    ''' </summary>
    Public Function LoadMTOverheadExpenseDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal ISN As Guid) As MTOverheadExpenseDocInfo Implements IAccountantService.LoadMTOverheadExpenseDoc
        ' The Using block disposes the call context on both exits, the early Return of the result
        ' and the final Return Nothing.
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            ' DirectCast passes a Nothing result through to the check below, but it throws if the
            ' loaded object is of another document type.
            Dim ovrDoc = DirectCast(callContext.BOS.CS().LoadDocument(DocumentType.MTOverheadExpDoc, ISN, False), MTOverheadExp)
            If ovrDoc IsNot Nothing Then
                Dim result As New MTOverheadExpenseDocInfo
                With result
                    .DocumentDate = ovrDoc.DocDate
                    .DocumentNumber = ovrDoc.DocNum
                    .Comment = ovrDoc.Comment
                    .CurrencyCode = ovrDoc.CurrCode
                    .CurrencyExchangeRate = ovrDoc.CurrExChngRate
                    .CurrencyExchangeBase = ovrDoc.CurrExChngBase
                    .SupplierCode = ovrDoc.SupplierCode
                    .SupplierSyntAccount = ovrDoc.SupplierSyntAcc
                    .PrePaymentAccount = ovrDoc.PrePaymentSyntAcc
                    .VATSyntAccount = ovrDoc.VATSyntAcc
                    .AnalyticGroup1 = ovrDoc.AnalyticGroup1
                    .AnalyticGroup2 = ovrDoc.AnalyticGroup2
                    .InvoiceNumber = ovrDoc.InvoiceNumber
                    .InvoiceDate = ovrDoc.InvoiceDate
                    .OverheadExpenseType = CType(ovrDoc.OverheadExpType, MTIncomeTypeEnum)
                    ' A blank stored VAT type becomes None, because converting an empty or
                    ' whitespace string to an enum with CType would throw instead of yielding a
                    ' value.
                    If String.IsNullOrWhiteSpace(ovrDoc.VATType) Then
                        .VATType = VATShortTypeEnum.None
                    Else
                        .VATType = CType(ovrDoc.VATType, VATShortTypeEnum)
                    End If
                    .Storage = ovrDoc.Storage
                    .DistributionType = CType(ovrDoc.DistrType, MTOverheadExpDistrTypeEnum)
                    ' The same blank-to-None guard as for the VAT type applies to the distribution
                    ' basis.
                    If String.IsNullOrWhiteSpace(ovrDoc.DistrSumBy) Then
                        .DistributeAmountBy = MTOverheadDistrSumByTypeEnum.None
                    Else
                        .DistributeAmountBy = CType(ovrDoc.DistrSumBy, MTOverheadDistrSumByTypeEnum)
                    End If
                    .Amount = ovrDoc.Summ
                    .AllowMTListEdit = ovrDoc.AllowMTListEdit
                    .IsDraft = ovrDoc.IsDraft
                    .IsDeleted = ovrDoc.IsDeleted
                    ' Both identifiers are sent to the client as strings, not as Guid values.
                    .BaseISN = ovrDoc.BaseISN.ToString
                    .ISN = ovrDoc.ISN.ToString
                    ' The list is always created, so a document with no materials gives an empty
                    ' specification, not Nothing.
                    .Specification = New List(Of MTOverheadExpenseSpecificationRow)
                    For Each row In ovrDoc.MTList
                        Dim rw As New MTOverheadExpenseSpecificationRow
                        rw.MTCode = row.MTCode
                        rw.Quantity = row.Quantity
                        rw.Amount = row.Summa
                        rw.DistributedAmount = row.DistributedSumma
                        rw.Account = row.SyntAcc
                        rw.IncludeInDistribution = row.Include
                        rw.Coeff = row.Coeff
                        rw.RowID = row.RowID
                        .Specification.Add(rw)
                    Next
                End With
                Return result
            End If
        End Using
        ' Reached only when the document lookup returned Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the ISN that the import assigns to the new invoice. Caller values win wherever they
    ''' are not blank, and defaults fill in the rest.
    ''' </summary>
    Public Function CreateMTInvoiceDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal MTInvoiceDocInfo As MTInvoiceGEDocInfo) As Guid Implements IAccountantService.CreateMTInvoiceDoc
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim MTInvoice = New Exchange.MTInvoiceGE
            MTInvoice.DocumentNumber = MTInvoiceDocInfo.DocumentNumber
            ' A blank number takes the stored next invoice number. The check near the end advances
            ' that counter once the invoice has been imported with it.
            If String.IsNullOrWhiteSpace(MTInvoice.DocumentNumber) Then
                MTInvoice.DocumentNumber = callContext.BOS.Params.MTInvoiceNumber
            End If
            MTInvoice.DocumentDate = MTInvoiceDocInfo.DocumentDate
            MTInvoice.BuyerCode = MTInvoiceDocInfo.BuyerCode
            MTInvoice.CurrencyCode = MTInvoiceDocInfo.CurrencyCode
            MTInvoice.CurrencyExchangeRate = MTInvoiceDocInfo.CurrencyExchangeRate
            MTInvoice.CurrencyExchangeBase = MTInvoiceDocInfo.CurrencyExchangeBase
            MTInvoice.ContractNumber = MTInvoiceDocInfo.ContractNumber
            MTInvoice.ContractDate = MTInvoiceDocInfo.ContractDate
            ' Blank buyer, prepayment and VAT accounts fall back to the accounts set in the
            ' company parameters.
            MTInvoice.BuyerSyntAccount = If(
                String.IsNullOrWhiteSpace(MTInvoiceDocInfo.BuyerSyntAccount),
                callContext.BOS.Params.SaleDbAccount,
                MTInvoiceDocInfo.BuyerSyntAccount)
            MTInvoice.PrePaymentAccount = If(
                String.IsNullOrWhiteSpace(MTInvoiceDocInfo.PrePaymentAccount),
                callContext.BOS.Params.GetDepositAcc,
                MTInvoiceDocInfo.PrePaymentAccount)
            MTInvoice.VATSyntAccount = If(
                String.IsNullOrWhiteSpace(MTInvoiceDocInfo.VATSyntAccount),
                callContext.BOS.Params.CrVATAccount,
                MTInvoiceDocInfo.VATSyntAccount)
            MTInvoice.AnalyticGroup1 = MTInvoiceDocInfo.AnalyticGroup1
            MTInvoice.AnalyticGroup2 = MTInvoiceDocInfo.AnalyticGroup2
            MTInvoice.Comment = MTInvoiceDocInfo.Comment
            MTInvoice.VATType = MTInvoiceDocInfo.VATType
            MTInvoice.Storage = MTInvoiceDocInfo.Storage
            MTInvoice.DiscountPercent = MTInvoiceDocInfo.DiscountPercent
            ' Supplier name, legal address and tax code always come from company parameters, and
            ' the caller cannot override them. Business address, settlement account and
            ' signatories can be overridden.
            MTInvoice.SupplierName = callContext.BOS.Params().CompanyName
            MTInvoice.SupplierLegalAddress = callContext.BOS.Params().CompanyAddress
            MTInvoice.SupplierBusinessAddress = If(
                String.IsNullOrWhiteSpace(MTInvoiceDocInfo.SupplierBusinessAddress),
                callContext.BOS.Params().CompanyBusAddr,
                MTInvoiceDocInfo.SupplierBusinessAddress)
            MTInvoice.SupplierSettlementAccount = If(
                String.IsNullOrWhiteSpace(MTInvoiceDocInfo.SupplierSettlementAccount),
                callContext.BOS.CS().GetDefaultSettlementAccount(""),
                MTInvoiceDocInfo.SupplierSettlementAccount)
            MTInvoice.SupplierTaxCode = callContext.BOS.Params().TaxCode
            MTInvoice.SupplierManagerPost = If(
                String.IsNullOrWhiteSpace(MTInvoiceDocInfo.SupplierManagerPost),
                callContext.BOS.Params().ManagerPost,
                MTInvoiceDocInfo.SupplierManagerPost)
            MTInvoice.SupplierManagerName = If(
                String.IsNullOrWhiteSpace(MTInvoiceDocInfo.SupplierManagerName),
                callContext.BOS.Params().ManagerName,
                MTInvoiceDocInfo.SupplierManagerName)
            MTInvoice.SupplierChiefAccountantPost = If(
                String.IsNullOrWhiteSpace(MTInvoiceDocInfo.SupplierChiefAccountantPost),
                callContext.BOS.Params().ChiefAccountantPost,
                MTInvoiceDocInfo.SupplierChiefAccountantPost)
            MTInvoice.SupplierChiefAccountantName = If(
                String.IsNullOrWhiteSpace(MTInvoiceDocInfo.SupplierChiefAccountantName),
                callContext.BOS.Params().ChiefAccountantName,
                MTInvoiceDocInfo.SupplierChiefAccountantName)
            ' Buyer details are filled only when a buyer code is given. Without one, buyer name,
            ' addresses, tax code, signatories and the foreign flag stay unset, even if the caller
            ' supplied them.
            If Not String.IsNullOrWhiteSpace(MTInvoice.BuyerCode) Then
                Dim buyerPartner = New Partner(callContext.BOS, MTInvoice.BuyerCode, True)
                ' The contract number and date were copied from the caller earlier, so the
                ' partner's contract applies only when those are blank or Nothing.
                If String.IsNullOrWhiteSpace(MTInvoice.ContractNumber) Then
                    MTInvoice.ContractNumber = buyerPartner.Contract
                End If
                If MTInvoice.ContractDate Is Nothing Then
                    MTInvoice.ContractDate = buyerPartner.ContractDate
                End If
                MTInvoice.BuyerName = If(String.IsNullOrWhiteSpace(MTInvoiceDocInfo.BuyerName), buyerPartner.Caption, MTInvoiceDocInfo.BuyerName)
                MTInvoice.BuyerLegalAddress = If(String.IsNullOrWhiteSpace(MTInvoiceDocInfo.BuyerLegalAddress), buyerPartner.Address, MTInvoiceDocInfo.BuyerLegalAddress)
                MTInvoice.BuyerBusinessAddress = If(
                    String.IsNullOrWhiteSpace(MTInvoiceDocInfo.BuyerBusinessAddress),
                    buyerPartner.BusinessAddress,
                    MTInvoiceDocInfo.BuyerBusinessAddress)
                MTInvoice.BuyerSettlementAccount = If(
                    String.IsNullOrWhiteSpace(MTInvoiceDocInfo.BuyerSettlementAccount),
                    buyerPartner.DefaultSettlementAccount,
                    MTInvoiceDocInfo.BuyerSettlementAccount)

                MTInvoice.BuyerTaxCode = If(
                    String.IsNullOrWhiteSpace(MTInvoiceDocInfo.BuyerTaxCode), buyerPartner.TaxCode, MTInvoiceDocInfo.BuyerTaxCode)
                MTInvoice.BuyerManagerPost = If(
                    String.IsNullOrWhiteSpace(MTInvoiceDocInfo.BuyerManagerPost),
                    buyerPartner.ManagerPost,
                    MTInvoiceDocInfo.BuyerManagerPost)
                MTInvoice.BuyerManagerName = If(
                    String.IsNullOrWhiteSpace(MTInvoiceDocInfo.BuyerManagerName),
                    buyerPartner.ManagerFIO,
                    MTInvoiceDocInfo.BuyerManagerName)
                MTInvoice.BuyerChiefAccountantPost = If(
                    String.IsNullOrWhiteSpace(MTInvoiceDocInfo.BuyerChiefAccountantPost),
                    buyerPartner.ChiefaccPost,
                    MTInvoiceDocInfo.BuyerChiefAccountantPost)
                MTInvoice.BuyerChiefAccountantName = If(
                    String.IsNullOrWhiteSpace(MTInvoiceDocInfo.BuyerChiefAccountantName),
                    buyerPartner.ChiefaccFIO,
                    MTInvoiceDocInfo.BuyerChiefAccountantName)
                MTInvoice.BuyerForeign = MTInvoiceDocInfo.BuyerForeign
            End If
            ' A None shipping, transport or cost type is not copied, so the invoice keeps its own
            ' default for that field.
            If MTInvoiceDocInfo.ShippingType <> ShippingTypeEnum.None Then
                MTInvoice.ShippingType = MTInvoiceDocInfo.ShippingType
            End If
            ' The start address comes from the caller first, then from the cached address of the
            ' header storage, and otherwise stays unset.
            If Not String.IsNullOrWhiteSpace(MTInvoiceDocInfo.ShippingAddressStart) Then
                MTInvoice.ShippingAddressStart = MTInvoiceDocInfo.ShippingAddressStart
            ElseIf Not String.IsNullOrWhiteSpace(MTInvoice.Storage) Then
                Dim storageRow = callContext.BOS.Cache.Storages.GetStorageByCode(MTInvoice.Storage, True)
                If storageRow IsNot Nothing Then
                    MTInvoice.ShippingAddressStart = storageRow.Address
                End If
            End If
            MTInvoice.ShippingAddressEnd = MTInvoiceDocInfo.ShippingAddressEnd
            If MTInvoiceDocInfo.TransportType <> TransportTypeEnum.None Then
                MTInvoice.TransportType = MTInvoiceDocInfo.TransportType
            End If
            MTInvoice.DriverForeign = MTInvoiceDocInfo.DriverForeign
            MTInvoice.DriverID = MTInvoiceDocInfo.DriverID
            ' The caller's driver name is used only for a foreign driver. In every other case the
            ' name comes from the partner whose tax code equals DriverID. A non-foreign caller
            ' name is ignored, and nothing is set when no partner matches.
            If MTInvoice.DriverForeign AndAlso Not String.IsNullOrWhiteSpace(MTInvoiceDocInfo.DriverPerson) Then
                MTInvoice.DriverPerson = MTInvoiceDocInfo.DriverPerson
            ElseIf Not String.IsNullOrWhiteSpace(MTInvoice.DriverID) Then
                Dim driver = callContext.BOS.CS().GetPartnerByTaxCode(MTInvoice.DriverID)
                If driver IsNot Nothing Then
                    MTInvoice.DriverPerson = driver.Caption
                End If
            End If
            MTInvoice.CarNumber = MTInvoiceDocInfo.CarNumber
            MTInvoice.ShippingTrailer = MTInvoiceDocInfo.ShippingTrailer
            If MTInvoiceDocInfo.ShippingCostsType <> ShippingCostsTypeEnum.None Then
                MTInvoice.ShippingCostsType = MTInvoiceDocInfo.ShippingCostsType
            End If
            MTInvoice.ShippingCostsSumm = MTInvoiceDocInfo.ShippingCostsSumm
            MTInvoice.ShippingStartDate = MTInvoiceDocInfo.ShippingStartDate
            MTInvoice.SubmittPerson = MTInvoiceDocInfo.SubmittPerson
            MTInvoice.ReceiverPerson = MTInvoiceDocInfo.ReceiverPerson
            MTInvoice.WayBillN = MTInvoiceDocInfo.WayBillN
            MTInvoice.WayBillID = MTInvoiceDocInfo.WayBillID
            MTInvoice.InvoiceN = MTInvoiceDocInfo.InvoiceN
            MTInvoice.InvoiceID = MTInvoiceDocInfo.InvoiceID
            MTInvoice.UnitInvoiceISN = MTInvoiceDocInfo.UnitInvoiceISN
            MTInvoice.RSWayBillState = MTInvoiceDocInfo.RSWayBillState
            MTInvoice.RSWayBillStatus = MTInvoiceDocInfo.RSWayBillStatus
            MTInvoice.RSInvoiceState = MTInvoiceDocInfo.RSInvoiceState
            MTInvoice.RSInvoiceStatus = MTInvoiceDocInfo.RSInvoiceStatus

            MTInvoice.IsDraft = MTInvoiceDocInfo.IsDraft
            MTInvoice.IsDeleted = MTInvoiceDocInfo.IsDeleted
            MTInvoice.DocHasSystemEntries = MTInvoiceDocInfo.DocHasSystemEntries

            ' Totals start at zero and are built only from the specification rows below.
            MTInvoice.TotalAmount = 0
            MTInvoice.AmountVAT = 0
            MTInvoice.Specification = New List(Of Exchange.MTInvoiceSpecificationRow)
            ' These parameter accounts are the last fallback for each row's expense and income
            ' accounts.
            Dim expSyntAcc = callContext.BOS.Params.MTSaleExpenseAcc
            Dim incSyntAcc = callContext.BOS.Params.MTSaleIncomeAcc
            For Each specRow In MTInvoiceDocInfo.Specification
                ' matRow is reset on each pass, so a non-material row never takes its income
                ' account from an earlier row's material card.
                Dim matRow As Directories.MaterialsCacheRow = Nothing
                Dim row = New Exchange.MTInvoiceSpecificationRow
                row.ItemType = specRow.ItemType
                row.ItemCode = specRow.ItemCode
                row.ItemName = specRow.ItemName
                ' Quantity is rounded to 4 places. The row amount is the discounted amount rounded
                ' to 2 places.
                row.Quantity = specRow.Quantity.RoundAs(4)
                row.Amount = specRow.DiscountedAmount.RoundAs(2)
                ' Prices are derived only for a non-zero quantity, which avoids division by zero.
                ' Otherwise they keep their defaults. For example, an amount of 100, a discounted
                ' amount of 90 and a quantity of 4 give an initial price of 25 and a price of
                ' 22.5.
                If specRow.Quantity <> 0 Then
                    row.InitialPrice = (specRow.Amount / specRow.Quantity).RoundAs(4)
                    row.Price = (specRow.DiscountedAmount / specRow.Quantity).RoundAs(4)
                End If
                ' The discount percent is set only when the two prices differ and the initial
                ' price is non-zero. In the example above it is 100*(25-22.5)/25 = 10.
                If row.InitialPrice <> 0 AndAlso row.InitialPrice <> row.Price Then
                    row.Discount = (100 * (row.InitialPrice - row.Price) / row.InitialPrice).RoundAs(2)
                End If
                row.VAT = specRow.VAT
                ' Storage and expense account are set only for material rows. Any other row type
                ' gets only an income account.
                If specRow.ItemType = InvoiceRowTypeEnum.Material Then
                    matRow = callContext.BOS.Cache.Materials.GetMaterialByCode(specRow.ItemCode, True)
                    row.Storage = If(
                                       String.IsNullOrWhiteSpace(specRow.Storage),
                                       MTInvoice.Storage,
                                       specRow.Storage)
                    ' The expense account comes from the row first, then from the material card,
                    ' then from the parameter default. A material code missing from the cache goes
                    ' straight to the default.
                    row.ExpenseSyntAccount = If(
                        String.IsNullOrWhiteSpace(specRow.ExpenseSyntAccount),
                                    If(
                                       matRow Is Nothing OrElse String.IsNullOrWhiteSpace(matRow.MTSaleExpenseAcc),
                                       expSyntAcc,
                                       matRow.MTSaleExpenseAcc),
                        specRow.ExpenseSyntAccount)
                End If
                ' The income account follows the same precedence as the expense account. For
                ' non-material rows, matRow is Nothing, so a blank row value falls to the
                ' parameter default.
                row.IncomeSyntAccount = If(
                    String.IsNullOrWhiteSpace(specRow.IncomeSyntAccount),
                    If(matRow Is Nothing OrElse String.IsNullOrWhiteSpace(matRow.MTSaleIncomeAcc),
                        incSyntAcc,
                        matRow.MTSaleIncomeAcc),
                    specRow.IncomeSyntAccount)
                MTInvoice.Specification.Add(row)
                ' VAT is computed per row from the rounded row amount and summed. This happens
                ' only for rows flagged for VAT and only when the header VAT type is "1" or "2".
                If specRow.VAT Then
                    If MTInvoice.VATType = "1" OrElse MTInvoice.VATType = "2" Then
                        MTInvoice.AmountVAT += callContext.BOS.CS().CalcVATAmountByType(row.Amount, MTInvoice.VATType, 2)
                    End If
                End If
                MTInvoice.TotalAmount += row.Amount
            Next
            ' Only type "1" adds the accumulated VAT onto the total. For type "2" the VAT is
            ' recorded but the total stays the sum of row amounts. For example, rows of 90 and 10
            ' give a total of 100 under type "2", and 100 plus the VAT under type "1".
            If MTInvoice.VATType = "1" Then
                MTInvoice.TotalAmount += MTInvoice.AmountVAT.RoundAs(2)
            End If
            ' The import runs between BeginTrans and CommitTrans, so a throw from Import skips the
            ' commit and the counter update below.
            callContext.BOS.BeginTrans()
            MTInvoice.Import(callContext.BOS, Exchange.ImportMode.PreserveState)
            callContext.BOS.CommitTrans()
            ' The counter moves forward only when the imported number matches the stored one after
            ' trimming. That covers a defaulted number and a caller who passed the current counter
            ' value. Any other number leaves the counter unchanged.
            If callContext.BOS.Params.MTInvoiceNumber.Trim = MTInvoice.DocumentNumber.Trim Then
                callContext.BOS.Params.MTInvoiceNumber = MTInvoice.DocumentNumber.NextDocNum(13)
            End If
            ' The ISN is set during the import. Guid.Parse throws if it is not a valid GUID
            ' string.
            Return Guid.Parse(MTInvoice.ISN)
        End Using
    End Function

End Class
