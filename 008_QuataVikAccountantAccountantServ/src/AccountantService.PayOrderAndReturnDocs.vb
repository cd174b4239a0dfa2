' These are service operations that turn incoming info objects into stored accounting documents
' and read one of them back. Each operation first opens a call context from the session id and
' sequence number. The create operations copy the caller's fields onto an exchange object and fill
' blank fields from company parameters, partner records or cached directories. They then import
' the object inside a transaction, move the stored next-number counter forward when that number
' was the one used, and return the new document's ISN as a Guid. The load operation fetches a
' document by ISN and maps its fields back into an info object, or returns Nothing when no
' document is found.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.Services
Partial Public Class AccountantService
    Implements IAccountantService

#Region "PayOrderDoc"
    ''' <summary>
    ''' Copies the caller's fields onto an exchange pay order without checking them. The document
    ''' number is the only field that gets a fallback value.
    ''' </summary>
    Function CreatePayOrderDoc(sessionId As Guid, seqNumber As Integer, PayOrderDocInfo As PayOrderDocInfo) As Guid Implements IAccountantService.CreatePayOrderDoc
        ' The Using block disposes the call context both on a normal return and when an exception
        ' leaves the method.
        Using CallContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim pt As New BusinessObjects.Exchange.PayOrd
            pt.DocumentDate = PayOrderDocInfo.DocumentDate
            pt.DocumentNumber = PayOrderDocInfo.DocumentNumber
            ' A blank or whitespace number is replaced by the stored next pay order number from
            ' the parameters, so callers may leave numbering to the service.
            If String.IsNullOrWhiteSpace(pt.DocumentNumber) Then
                pt.DocumentNumber = CallContext.BOS.Params.PayOrdNumber
            End If
            pt.CurrencyCode = PayOrderDocInfo.CurrencyCode
            pt.CorrSyntAcc = PayOrderDocInfo.CorrSyntAcc
            pt.Amount = PayOrderDocInfo.Amount
            pt.AmountNCC = PayOrderDocInfo.AmountNCC
            pt.AnalyticGroup1 = PayOrderDocInfo.AnalyticGroup1
            pt.AnalyticGroup2 = PayOrderDocInfo.AnalyticGroup2

            pt.TransactionDate = PayOrderDocInfo.TransactionDate
            pt.PartnerCode = PayOrderDocInfo.PartnerCode
            pt.PayerName = PayOrderDocInfo.PayerName
            pt.PayerSettlementAccount = PayOrderDocInfo.PayerSettlementAccount
            pt.PayerTaxCode = PayOrderDocInfo.PayerTaxCode
            pt.PaymentAim = PayOrderDocInfo.PaymentAim
            pt.ReceiverName = PayOrderDocInfo.ReceiverName
            pt.ReceiverSettlementAccount = PayOrderDocInfo.ReceiverSettlementAccount
            pt.ReceiverTaxCode = PayOrderDocInfo.ReceiverTaxCode

            pt.IsDeleted = PayOrderDocInfo.IsDeleted
            pt.IsDraft = PayOrderDocInfo.IsDraft
            pt.DocHasSystemEntries = PayOrderDocInfo.DocHasSystemEntries


            ' The commit runs only if Import returns without throwing. ImportMode.PreserveState is
            ' passed as given and its effect lives in Import.
            CallContext.BOS.BeginTrans()
            pt.Import(CallContext.BOS, ImportMode.PreserveState)
            CallContext.BOS.CommitTrans()

            ' The counter moves forward only when the saved number equals the stored next number,
            ' ignoring surrounding spaces. That happens when the fallback above supplied it or the
            ' caller sent the same value; any other caller number leaves the counter unchanged.
            ' The update runs after CommitTrans, outside the transaction.
            If CallContext.BOS.Params.PayOrdNumber.Trim = pt.DocumentNumber.Trim() Then
                CallContext.BOS.Params.PayOrdNumber = StringExtension.NextDocNum(pt.DocumentNumber, 13)
            End If
            ' ISN is held as a string on the exchange object, and Guid.Parse throws if it is not
            ' in a Guid format.
            Return Guid.Parse(pt.ISN)
        End Using
    End Function

    ''' <summary>
    ''' Reverses the create mapping, moving document fields such as DocDate, DocNum, Summ and
    ''' PayerSettlAcc onto the info object's longer names.
    ''' </summary>
    Function LoadPayOrderDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As PayOrderDocInfo Implements IAccountantService.LoadPayOrderDoc
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim doc = callContext.BOS.CS.LoadDocument(ISN, False)
            If doc IsNot Nothing Then
                ' The assignment converts the loaded document to PayOrd, so an ISN that names
                ' another kind of document fails here instead of reaching the Nothing return.
                Dim pt As BusinessObjects.PayOrd = doc

                Return New PayOrderDocInfo With {
                        .DocumentDate = pt.DocDate,
                        .DocumentNumber = pt.DocNum,
                        .CorrSyntAcc = pt.CorrSyntAcc,
                        .CurrencyCode = pt.CurrCode,
                        .Amount = pt.Summ,
                        .AmountNCC = pt.SummNCC,
                        .AnalyticGroup1 = pt.AnalyticGroup1,
                        .AnalyticGroup2 = pt.AnalyticGroup2,
                        .PartnerCode = pt.PartnerCode,
                        .PayerName = pt.PayerName,
                        .PayerSettlementAccount = pt.PayerSettlAcc,
                        .PayerTaxCode = pt.PayerTaxCode,
                        .PaymentAim = pt.PaymentAim,
                        .ReceiverName = pt.ReceiverName,
                        .ReceiverSettlementAccount = pt.ReceiverSettlAcc,
                        .ReceiverTaxCode = pt.ReceiverTaxCode,
                        .TransactionDate = pt.TransDate,
                        .ISN = pt.ISN.ToString(),
                        .IsDeleted = pt.IsDeleted,
                        .IsDraft = pt.IsDraft
                    }
            End If
            ' Reached only when LoadDocument found nothing for the ISN.
            Return Nothing
        End Using
    End Function
#End Region

#Region "MTReturnFromCustomer"
    ''' <summary>
    ''' Builds a return-from-customer document in a fixed order: header and accounts, supplier
    ''' details from company parameters, buyer details from the partner record, shipping and driver
    ''' data, and then the specification rows, whose amounts also produce TotalAmount and AmountVAT.
    ''' It finishes with the same import, counter and return steps as the pay order.
    ''' </summary>
    Function CreateMTReturnFromCustomerDoc(sessionId As Guid, seqNumber As Integer, MTReturnFromCustomerDocInfo As MTReturnFromCustomerGEDocInfo) As Guid Implements IAccountantService.CreateMTReturnFromCustomerDoc
        Using CallContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim mt As New MTReturnFromCustomerGE
            mt.DocumentNumber = MTReturnFromCustomerDocInfo.DocumentNumber
            ' Numbering works as in the pay order, but uses the return-from-customer counter.
            If String.IsNullOrWhiteSpace(mt.DocumentNumber) Then
                mt.DocumentNumber = CallContext.BOS.Params.MTReturnFromCustNumber
            End If
            mt.DocumentDate = MTReturnFromCustomerDocInfo.DocumentDate

            mt.BuyerCode = MTReturnFromCustomerDocInfo.BuyerCode
            mt.CurrencyCode = MTReturnFromCustomerDocInfo.CurrencyCode
            mt.CurrencyExchangeRate = MTReturnFromCustomerDocInfo.CurrencyExchangeRate
            mt.CurrencyExchangeBase = MTReturnFromCustomerDocInfo.CurrencyExchangeBase
            mt.ContractNumber = MTReturnFromCustomerDocInfo.ContractNumber
            mt.ContractDate = MTReturnFromCustomerDocInfo.ContractDate

            ' Blank buyer and VAT accounts fall back to the company's sale debit and credit VAT
            ' accounts.
            mt.BuyerSyntAccount = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.BuyerSyntAccount),
                                                         CallContext.BOS.Params.SaleDbAccount,
                                                         MTReturnFromCustomerDocInfo.BuyerSyntAccount)
            mt.VATSyntAccount = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.VATSyntAccount),
                                                   CallContext.BOS.Params.CrVATAccount,
                                                   MTReturnFromCustomerDocInfo.VATSyntAccount)
            mt.AnalyticGroup1 = MTReturnFromCustomerDocInfo.AnalyticGroup1
            mt.AnalyticGroup2 = MTReturnFromCustomerDocInfo.AnalyticGroup2
            mt.Comment = MTReturnFromCustomerDocInfo.Comment
            mt.VATType = MTReturnFromCustomerDocInfo.VATType
            mt.Storage = MTReturnFromCustomerDocInfo.Storage


            ' The supplier name, legal address and tax code always come from company parameters
            ' and ignore any caller input. The other supplier fields below keep the caller's value
            ' unless it is blank.
            mt.SupplierName = CallContext.BOS.Params.CompanyName
            mt.SupplierLegalAddress = CallContext.BOS.Params.CompanyAddress
            mt.SupplierBusinessAddress = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.SupplierBusinessAddress),
                                                     CallContext.BOS.Params.CompanyBusAddr,
                                                     MTReturnFromCustomerDocInfo.SupplierBusinessAddress)
            ' A blank supplier settlement account is filled by the service's default settlement
            ' account lookup.
            mt.SupplierSettlementAccount = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.SupplierSettlementAccount),
                                                       CallContext.BOS.CS.GetDefaultSettlementAccount(""),
                                                       MTReturnFromCustomerDocInfo.SupplierSettlementAccount)
            mt.SupplierTaxCode = CallContext.BOS.Params.TaxCode
            mt.SupplierManagerPost = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.SupplierManagerPost),
                                                 CallContext.BOS.Params.ManagerPost,
                                                 MTReturnFromCustomerDocInfo.SupplierManagerPost)
            mt.SupplierManagerName = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.SupplierManagerName),
                                                    CallContext.BOS.Params.ManagerName,
                                                    MTReturnFromCustomerDocInfo.SupplierManagerName)
            mt.SupplierChiefAccountantPost = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.SupplierChiefAccountantPost),
                                                                CallContext.BOS.Params.ChiefAccountantPost,
                                                                MTReturnFromCustomerDocInfo.SupplierChiefAccountantPost)
            mt.SupplierChiefAccountantName = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.SupplierChiefAccountantName),
                                                            CallContext.BOS.Params.ChiefAccountantName,
                                                            MTReturnFromCustomerDocInfo.SupplierChiefAccountantName)

            ' The buyer block runs only when a buyer code is given. Without one, buyer name,
            ' addresses, accounts, tax code, BuyerForeign and the buyer officials are never
            ' assigned, even if the caller supplied them.
            If Not String.IsNullOrWhiteSpace(mt.BuyerCode) Then
                Dim buyerPartner = New BusinessObjects.Partner(CallContext.BOS, mt.BuyerCode, True)
                ' The contract number and date come from the partner only when the caller left
                ' them empty. ContractDate is nullable, so HasValue tells whether it was sent.
                If String.IsNullOrWhiteSpace(mt.ContractNumber) Then
                    mt.ContractNumber = buyerPartner.Contract
                End If
                If Not mt.ContractDate.HasValue Then
                    mt.ContractDate = buyerPartner.ContractDate
                End If
                mt.BuyerName = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.BuyerName),
                                               buyerPartner.Caption,
                                               MTReturnFromCustomerDocInfo.BuyerName)
                mt.BuyerLegalAddress = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.BuyerLegalAddress),
                                                       buyerPartner.Address,
                                                       MTReturnFromCustomerDocInfo.BuyerLegalAddress)
                mt.BuyerBusinessAddress = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.BuyerBusinessAddress),
                                                   buyerPartner.BusinessAddress,
                                                   MTReturnFromCustomerDocInfo.BuyerBusinessAddress)
                mt.BuyerSettlementAccount = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.BuyerSettlementAccount),
                                                            buyerPartner.DefaultSettlementAccount,
                                                            MTReturnFromCustomerDocInfo.BuyerSettlementAccount)
                mt.BuyerTaxCode = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.BuyerTaxCode),
                                                    buyerPartner.TaxCode,
                                                    MTReturnFromCustomerDocInfo.BuyerTaxCode)
                ' Unlike the buyer fields around it, BuyerForeign is copied as sent, with no
                ' partner fallback.
                mt.BuyerForeign = MTReturnFromCustomerDocInfo.BuyerForeign
                mt.BuyerManagerPost = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.BuyerManagerPost),
                                                      buyerPartner.ManagerPost,
                                                      MTReturnFromCustomerDocInfo.BuyerManagerPost)
                mt.BuyerManagerName = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.BuyerManagerName),
                                                     buyerPartner.ManagerFIO,
                                                     MTReturnFromCustomerDocInfo.BuyerManagerName)
                mt.BuyerChiefAccountantPost = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.BuyerChiefAccountantPost),
                                                                 buyerPartner.ChiefaccPost,
                                                                 MTReturnFromCustomerDocInfo.BuyerChiefAccountantPost)
                mt.BuyerChiefAccountantName = If(String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.BuyerChiefAccountantName),
                                                                 buyerPartner.ChiefaccFIO,
                                                                 MTReturnFromCustomerDocInfo.BuyerChiefAccountantName)
            End If

            mt.ShippingAddressStart = MTReturnFromCustomerDocInfo.ShippingAddressStart
            ' The unloading address is the caller's value, or else the address of the header
            ' storage when that storage code resolves. If neither gives a value, the field is left
            ' unset.
            If Not String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.ShippingAddressEnd) Then
                mt.ShippingAddressEnd = MTReturnFromCustomerDocInfo.ShippingAddressEnd
            ElseIf Not String.IsNullOrWhiteSpace(mt.Storage) Then
                Dim storage = CallContext.BOS.Cache.Storages.GetStorageByCode(mt.Storage, True)
                If storage IsNot Nothing Then
                    mt.ShippingAddressEnd = storage.Address
                End If
            End If
            ' None leaves the document's own default in place instead of overwriting it.
            If MTReturnFromCustomerDocInfo.TransportType <> TransportTypeEnum.None Then
                mt.TransportType = MTReturnFromCustomerDocInfo.TransportType
            End If
            mt.DriverForeign = MTReturnFromCustomerDocInfo.DriverForeign
            mt.DriverID = MTReturnFromCustomerDocInfo.DriverID
            ' A driver's name is taken from the input only for a foreign driver who has a name. In
            ' every other case, including a foreign driver with a blank name, the name comes from
            ' a partner looked up by DriverID used as a tax code. If no partner is found, it stays
            ' unset.
            If mt.DriverForeign AndAlso Not String.IsNullOrWhiteSpace(MTReturnFromCustomerDocInfo.DriverPerson) Then
                mt.DriverPerson = MTReturnFromCustomerDocInfo.DriverPerson
            ElseIf Not String.IsNullOrWhiteSpace(mt.DriverID) Then
                Dim driver = CallContext.BOS.CS.GetPartnerByTaxCode(mt.DriverID)
                If driver IsNot Nothing Then
                    mt.DriverPerson = driver.Caption
                End If
            End If

            mt.CarNumber = MTReturnFromCustomerDocInfo.CarNumber
            mt.ShippingTrailer = MTReturnFromCustomerDocInfo.ShippingTrailer
            ' As with transport type, None keeps the document default.
            If MTReturnFromCustomerDocInfo.ShippingCostsType <> ShippingCostsTypeEnum.None Then
                mt.ShippingCostsType = MTReturnFromCustomerDocInfo.ShippingCostsType
            End If
            mt.ShippingCostsSumm = MTReturnFromCustomerDocInfo.ShippingCostsSumm
            mt.ShippingStartDate = MTReturnFromCustomerDocInfo.ShippingStartDate
            mt.SubmittPerson = MTReturnFromCustomerDocInfo.SubmittPerson
            mt.ReceiverPerson = MTReturnFromCustomerDocInfo.ReceiverPerson
            mt.WayBillN = MTReturnFromCustomerDocInfo.WayBillN
            mt.WayBillID = MTReturnFromCustomerDocInfo.WayBillID
            mt.InvoiceN = MTReturnFromCustomerDocInfo.InvoiceN
            mt.InvoiceID = MTReturnFromCustomerDocInfo.InvoiceID
            mt.UnitInvoiceISN = MTReturnFromCustomerDocInfo.UnitInvoiceISN
            mt.RSWayBillState = MTReturnFromCustomerDocInfo.RSWayBillState
            mt.RSWayBillStatus = MTReturnFromCustomerDocInfo.RSWayBillStatus
            mt.RSInvoiceState = MTReturnFromCustomerDocInfo.RSInvoiceState
            mt.RSInvoiceStatus = MTReturnFromCustomerDocInfo.RSInvoiceStatus

            'ExchangeDoc fields
            mt.BaseISN = MTReturnFromCustomerDocInfo.BaseISN

            mt.IsDraft = MTReturnFromCustomerDocInfo.IsDraft
            mt.IsDeleted = MTReturnFromCustomerDocInfo.IsDeleted
            mt.DocHasSystemEntries = MTReturnFromCustomerDocInfo.DocHasSystemEntries
            ' Both totals are reset before the loop because the loop adds into them with +=.
            mt.TotalAmount = 0
            mt.AmountVAT = 0

            ' The specification is rebuilt only from the input rows. A Specification of Nothing
            ' makes the For Each throw, and an empty one leaves both totals at 0.
            mt.Specification = New List(Of MTInvoiceSpecificationRow)
            ' These parameter accounts are read once and act as the last fallback for every row.
            Dim mtSaleExpenseAcc = CallContext.BOS.Params.MTSaleExpenseAcc
            Dim mtSaleIncomeAcc = CallContext.BOS.Params.MTSaleIncomeAcc
            For Each item In MTReturnFromCustomerDocInfo.Specification
                ' This is reset for every row, so a non-material row never sees the previous row's
                ' material and its income account falls back to the parameter.
                Dim materialsRow As MaterialsCacheRow = Nothing
                Dim row = New MTInvoiceSpecificationRow
                row.ItemType = item.ItemType
                row.ItemCode = item.ItemCode
                row.ItemName = item.ItemName
                ' Quantity and amount are rounded to 4 and 2 places, but the prices below divide
                ' the unrounded input values.
                row.Quantity = item.Quantity.RoundAs(4)
                row.Amount = item.DiscountedAmount.RoundAs(2)  'f_	Amount	number	Дискон. сума
                row.CostAmount = item.CostAmount
                row.VATAmount = item.VATAmount
                ' A zero quantity skips the division, so that row keeps its default prices and,
                ' since InitialPrice stays at its default, the discount step is skipped as well.
                ' For example, Amount 100, DiscountedAmount 90 and Quantity 4 give InitialPrice 25
                ' and Price 22.5.
                If item.Quantity <> 0 Then
                    row.InitialPrice = (item.Amount / item.Quantity).RoundAs(4)
                    row.Price = (item.DiscountedAmount / item.Quantity).RoundAs(4)
                    row.CostPrice = (item.CostAmount / item.Quantity).RoundAs(4)
                End If
                ' This guard avoids dividing by zero and leaves Discount unset when no discount
                ' applies. Continuing the example, 100 * (25 - 22.5) / 25 gives Discount 10.
                If row.InitialPrice <> 0 AndAlso row.InitialPrice <> row.Price Then
                    row.Discount = (100 * (row.InitialPrice - row.Price) / row.InitialPrice).RoundAs(2)
                End If
                row.VAT = item.VAT

                ' Only material rows get a storage, an expense account and a cost account, and
                ' only they look up the material cache. Other row types leave those fields unset.
                If item.ItemType = InvoiceRowTypeEnum.Material Then
                    materialsRow = CallContext.BOS.Cache.Materials.GetMaterialByCode(item.ItemCode, True)

                    ' A row without its own storage inherits the header storage.
                    row.Storage = If(String.IsNullOrWhiteSpace(item.Storage), mt.Storage, item.Storage)
                    ' The expense account is chosen in this order: the item's account, then the
                    ' material's own sale expense account, then the company parameter.
                    row.ExpenseSyntAccount = If(String.IsNullOrWhiteSpace(item.ExpenseSyntAccount),
                                                            If(materialsRow Is Nothing OrElse String.IsNullOrWhiteSpace(materialsRow.MTSaleExpenseAcc),
                                                               mtSaleExpenseAcc,
                                                               materialsRow.MTSaleExpenseAcc),
                                                            item.ExpenseSyntAccount)
                    ' The cost account has no parameter fallback. It stays unset when both the
                    ' item account is blank and the material is not found.
                    If String.IsNullOrWhiteSpace(item.CostSyntAccount) Then
                        If materialsRow IsNot Nothing Then
                            row.CostSyntAccount = materialsRow.SyntAcc
                        End If
                    Else
                        row.CostSyntAccount = item.CostSyntAccount
                    End If
                End If
                ' The income account applies to every row type, using the same three-step order as
                ' the expense account. Non-material rows go straight to the parameter.
                row.IncomeSyntAccount = If(String.IsNullOrWhiteSpace(item.IncomeSyntAccount),
                                                       If(materialsRow Is Nothing OrElse String.IsNullOrWhiteSpace(materialsRow.MTSaleIncomeAcc),
                                                          mtSaleIncomeAcc,
                                                          materialsRow.MTSaleIncomeAcc),
                                                       item.IncomeSyntAccount)
                mt.Specification.Add(row)

                ' VAT is computed per row from row.Amount and summed, only for rows flagged
                ' VAT and only under types "1" or "2". Other types keep AmountVAT at 0.
                If item.VAT AndAlso (mt.VATType = "1" OrElse mt.VATType = "2") Then
                    mt.AmountVAT += CallContext.BOS.CS.CalcVATAmountByType(row.Amount, mt.VATType, 2)
                End If
                ' TotalAmount sums row.Amount, the discounted amount stored above.
                mt.TotalAmount += row.Amount
            Next

            ' Only VAT type "1" adds the accumulated VAT into TotalAmount. Type "2" still
            ' accumulates AmountVAT but leaves the total as the sum of row amounts.
            If mt.VATType = "1" Then
                mt.TotalAmount += mt.AmountVAT.RoundAs(2)
            End If

            ' Import and commit happen only after all rows and totals are computed, using the same
            ' transaction and PreserveState mode as the pay order.
            CallContext.BOS.BeginTrans()
            mt.Import(CallContext.BOS, ImportMode.PreserveState)
            CallContext.BOS.CommitTrans()

            ' The return counter moves forward only when the saved number equals the stored one,
            ' ignoring surrounding spaces.
            If CallContext.BOS.Params.MTReturnFromCustNumber.Trim = mt.DocumentNumber.Trim() Then
                CallContext.BOS.Params.MTReturnFromCustNumber = StringExtension.NextDocNum(mt.DocumentNumber, 13)
            End If
            ' Like the pay order, the new ISN string is parsed into the returned Guid.
            Return Guid.Parse(mt.ISN)

        End Using
    End Function

#End Region


End Class
