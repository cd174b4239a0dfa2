' Two session-bound service operations handle retail material invoices. LoadMTInvoiceDoc reads a
' stored document by ISN and maps it, with its specification rows, into an MTInvoiceGEDocInfo for
' the caller. CreateMTInvoiceRetailDoc does the reverse. It builds an MTInvoiceRetailGE from an
' incoming MTInvoiceRetailDocInfo, fills blank fields from company parameters, the partner
' directory and the storage and material caches, and derives row prices, discounts, VAT and
' totals. It then imports the document inside a transaction and advances the stored next-number
' parameter. Both methods open their call context from SessionsManager with the session id and
' sequence number, and the Using block disposes it on every return path.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.Licensing
Imports QuataVik.Core.Services
Imports System.ServiceModel

Partial Public Class AccountantService
    Implements IAccountantService

#Region " МТ.Накладная РОЗНИЧНАЯ "

    ''' <summary>
    ''' Returns Nothing when LoadDocument finds no document for the ISN. Otherwise it returns a
    ''' fully populated info object whose rows follow MTList order one to one.
    ''' </summary>
    Public Function LoadMTInvoiceDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal ISN As Guid) As MTInvoiceGEDocInfo Implements IAccountantService.LoadMTInvoiceDoc

        Using cc = SessionsManager.GetCallContext(sessionId, seqNumber)

            ' DirectCast throws InvalidCastException if the loaded object is not an MTInvoiceGE,
            ' so callers only get a typed result or an exception.
            Dim DBDoc = DirectCast(cc.BOS.CS.LoadDocument(DocumentType.MTInvoiceDoc, ISN, False), BusinessObjects.MTInvoiceGE)

            If DBDoc IsNot Nothing Then
                Dim resultDocInfo As New MTInvoiceGEDocInfo
                With resultDocInfo
                    .DocumentDate = DBDoc.DocDate
                    .DocumentNumber = DBDoc.DocNum
                    .BuyerCode = DBDoc.BuyerCode
                    .CurrencyCode = DBDoc.CurrCode
                    .CurrencyExchangeRate = DBDoc.CurrExChngRate
                    .CurrencyExchangeBase = DBDoc.CurrExChngBase
                    .ContractNumber = DBDoc.Contract
                    .ContractDate = DBDoc.ContractDate
                    .BuyerSyntAccount = DBDoc.BuyerSyntAcc
                    .PrePaymentAccount = DBDoc.PrePaymentSyntAcc
                    .VATSyntAccount = DBDoc.VATSyntAcc
                    .AnalyticGroup1 = DBDoc.AnalyticGroup1
                    .AnalyticGroup2 = DBDoc.AnalyticGroup2
                    .Comment = DBDoc.Comment

                    ' The supplier name, legal address and tax code are not read from the stored
                    ' document but from the current company parameters. Changing those parameters
                    ' therefore changes what older documents return, while the other supplier
                    ' fields keep their saved values.
                    .SupplierName = cc.BOS.Params.CompanyName
                    .SupplierLegalAddress = cc.BOS.Params.CompanyAddress
                    .SupplierBusinessAddress = DBDoc.SupplierBusinessAddress
                    .SupplierSettlementAccount = DBDoc.SupplierSettlAcc
                    .SupplierTaxCode = cc.BOS.Params.TaxCode
                    .SupplierManagerPost = DBDoc.SupplierMngPost
                    .SupplierManagerName = DBDoc.SupplierMngName
                    .SupplierChiefAccountantPost = DBDoc.SupplierChiefAccPost
                    .SupplierChiefAccountantName = DBDoc.SupplierChiefAccName

                    .BuyerName = DBDoc.BuyerName
                    .BuyerLegalAddress = DBDoc.BuyerLegalAddress
                    .BuyerBusinessAddress = DBDoc.BuyerBusinessAddress
                    .BuyerSettlementAccount = DBDoc.BuyerSettlAcc
                    .BuyerTaxCode = DBDoc.BuyerTaxCode
                    .BuyerForeign = DBDoc.BuyerForeign
                    .BuyerManagerPost = DBDoc.BuyerMngPost
                    .BuyerManagerName = DBDoc.BuyerMngName
                    .BuyerChiefAccountantPost = DBDoc.BuyerChiefAccPost
                    .BuyerChiefAccountantName = DBDoc.BuyerChiefAccName

                    ' VATType is stored as text (Create writes it with CStr), so this conversion
                    ' expects numeric enum text. Non-numeric text throws InvalidCastException.
                    .VATType = CType(DBDoc.VATType, VATTypeEnum)
                    .Storage = DBDoc.Storage
                    .DiscountPercent = DBDoc.Discount

                    .TotalAmount = DBDoc.Summ
                    .AmountVAT = DBDoc.SummVAT

                    ' A blank stored shipping type maps back to None. This mirrors Create, which
                    ' never writes None and leaves the field blank instead. The same pairing holds
                    ' for TransportType and ShippingCostsType below.
                    If String.IsNullOrWhiteSpace(DBDoc.ShippingType) Then
                        .ShippingType = ShippingTypeEnum.None
                    Else
                        .ShippingType = CType(DBDoc.ShippingType, ShippingTypeEnum)
                    End If
                    .ShippingAddressStart = DBDoc.ShippingAddressStart
                    .ShippingAddressEnd = DBDoc.ShippingAddressEnd
                    If String.IsNullOrWhiteSpace(DBDoc.TransportType) Then
                        .TransportType = TransportTypeEnum.None
                    Else
                        .TransportType = CType(DBDoc.TransportType, TransportTypeEnum)
                    End If
                    .DriverForeign = DBDoc.DriverForeign
                    .DriverID = DBDoc.DriverID
                    .DriverPerson = DBDoc.DriverPerson
                    .CarNumber = DBDoc.CarNumber
                    .ShippingTrailer = DBDoc.ShippingTrailer
                    If String.IsNullOrWhiteSpace(DBDoc.ShippingCostsType) Then
                        .ShippingCostsType = ShippingCostsTypeEnum.None
                    Else
                        .ShippingCostsType = CType(DBDoc.ShippingCostsType, ShippingCostsTypeEnum)
                    End If
                    .ShippingCostsSumm = DBDoc.ShippingCostsSumm
                    .ShippingStartDate = DBDoc.ShippingStartDate
                    .SubmittPerson = DBDoc.SubmittPerson
                    .ReceiverPerson = DBDoc.ReceiverPerson
                    .WayBillN = DBDoc.WayBillN
                    .WayBillID = DBDoc.WayBillID
                    .InvoiceN = DBDoc.InvoiceN
                    .InvoiceID = DBDoc.InvoiceID
                    ' The RS state and status values are handed out as text, whatever their stored
                    ' type.
                    .RSWayBillState = CStr(DBDoc.RSWayBillState)
                    .RSWayBillStatus = CStr(DBDoc.RSWayBillStatus)
                    .RSInvoiceState = CStr(DBDoc.RSInvoiceState)
                    .RSInvoiceStatus = CStr(DBDoc.RSInvoiceStatus)

                    ' UnitInvoiceISN stays unset when there is no base document, and an empty GUID
                    ' counts as no base document.
                    If Not DBDoc.BaseISN = Nothing AndAlso
                       Not DBDoc.BaseISN = Guid.Empty Then
                        .UnitInvoiceISN = DBDoc.BaseISN.ToString
                    End If
                    .ISN = DBDoc.ISN.ToString
                    .IsDraft = DBDoc.IsDraft
                    .IsDeleted = DBDoc.IsDeleted

                    Dim resultRow As InvoiceSpecificationRow
                    .Specification = New List(Of InvoiceSpecificationRow)
                    ' The 100 percent branch in Amount also avoids dividing by zero in the 100 -
                    ' Discount denominator.
                    For Each sourceRow In DBDoc.MTList
                        ' Amount rebuilds the undiscounted row amount from the stored discounted
                        ' sum and the row discount percent, rounded to 2 places. For example,
                        ' Summa 90 with Discount 10 gives 90 * 100 / 90 = 100.00. With a 100 percent
                        ' discount it is the initial price times the quantity.
                        resultRow = New InvoiceSpecificationRow With
                        {.ItemType = CType(sourceRow.ItemType, InvoiceRowTypeEnum),
                         .Storage = sourceRow.Storage,
                         .ItemCode = sourceRow.ItemCode,
                         .ItemName = sourceRow.ItemName,
                         .Quantity = sourceRow.Quantity,
                         .Amount = If(sourceRow.Discount = 100, (sourceRow.InitPrice * sourceRow.Quantity).RoundAs(2), ((sourceRow.Summa * 100) / (100 - sourceRow.Discount)).RoundAs(2)),
                         .DiscountedAmount = sourceRow.Summa,
                         .VAT = sourceRow.VAT,
                         .ExpenseSyntAccount = sourceRow.ExpenseSyntAcc,
                         .IncomeSyntAccount = sourceRow.IncomeSyntAcc}
                        .Specification.Add(resultRow)
                    Next
                End With
                ' Only reached when the document exists. The missing case falls through to the
                ' Nothing return below.
                Return resultDocInfo
            End If

            Return Nothing

        End Using

    End Function

    ''' <summary>
    ''' Returns the ISN of the newly imported document. Header totals and row prices are always
    ''' recomputed here from the specification rows. Incoming TotalAmount and AmountVAT are not
    ''' used, and a blank number or account is replaced by a configured default.
    ''' </summary>
    Public Function CreateMTInvoiceRetailDoc(sessionId As Guid, seqNumber As Integer, MTInvoiceRetailDocInfo As MTInvoiceRetailDocInfo) As Guid Implements IAccountantService.CreateMTInvoiceRetailDoc

        Using cc = SessionsManager.GetCallContext(sessionId, seqNumber)

            Dim DBDoc As New BusinessObjects.Exchange.MTInvoiceRetailGE

            With DBDoc

                .DocumentNumber = MTInvoiceRetailDocInfo.DocumentNumber
                ' A blank number takes the next retail invoice number from the parameters. The
                ' check near the end advances that parameter once the document is saved.
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = cc.BOS.Params.MTInvoiceRetailNumber
                End If
                .DocumentDate = MTInvoiceRetailDocInfo.DocumentDate
                .BuyerCode = MTInvoiceRetailDocInfo.BuyerCode
                .ContractNumber = MTInvoiceRetailDocInfo.ContractNumber
                .ContractDate = MTInvoiceRetailDocInfo.ContractDate
                ' A blank buyer account falls back to the retail sale debit account, and a blank
                ' VAT account falls back to the credit VAT account, both from the company
                ' parameters.
                .BuyerSyntAccount = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.BuyerSyntAccount), cc.BOS.Params.RetailSaleDbAcc, MTInvoiceRetailDocInfo.BuyerSyntAccount)
                .VATSyntAccount = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.VATSyntAccount), cc.BOS.Params.CrVATAccount, MTInvoiceRetailDocInfo.VATSyntAccount)
                .AnalyticGroup1 = MTInvoiceRetailDocInfo.AnalyticGroup1
                .AnalyticGroup2 = MTInvoiceRetailDocInfo.AnalyticGroup2
                .Comment = MTInvoiceRetailDocInfo.Comment
                .CashDesk = MTInvoiceRetailDocInfo.CashDesk

                ' A blank supplier settlement account falls back to the default settlement account
                ' for cc.BOS.NCC. The supplier posts and names fall back to the parameter values.
                .SupplierSettlementAccount = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.SupplierSettlementAccount),
                                                cc.BOS.CS.GetDefaultSettlementAccount(cc.BOS.NCC), MTInvoiceRetailDocInfo.SupplierSettlementAccount)
                .SupplierManagerPost = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.SupplierManagerPost),
                                          cc.BOS.Params.ManagerPost, MTInvoiceRetailDocInfo.SupplierManagerPost)
                .SupplierManagerName = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.SupplierManagerName),
                                          cc.BOS.Params.ManagerName, MTInvoiceRetailDocInfo.SupplierManagerName)
                .SupplierChiefAccountantPost = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.SupplierChiefAccountantPost),
                                                  cc.BOS.Params.ChiefAccountantPost, MTInvoiceRetailDocInfo.SupplierChiefAccountantPost)
                .SupplierChiefAccountantName = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.SupplierChiefAccountantName),
                                                  cc.BOS.Params.ChiefAccountantName, MTInvoiceRetailDocInfo.SupplierChiefAccountantName)

                ' Without a buyer code the buyer details are copied exactly as sent, with no
                ' directory lookup. With a code the partner is loaded: any non-blank value from
                ' the request wins, and the partner record fills only the blanks.
                If String.IsNullOrWhiteSpace(.BuyerCode) Then
                    .BuyerName = MTInvoiceRetailDocInfo.BuyerName
                    .BuyerLegalAddress = MTInvoiceRetailDocInfo.BuyerLegalAddress
                    .BuyerBusinessAddress = MTInvoiceRetailDocInfo.BuyerBusinessAddress
                    .BuyerSettlementAccount = MTInvoiceRetailDocInfo.BuyerSettlementAccount
                    .BuyerTaxCode = MTInvoiceRetailDocInfo.BuyerTaxCode
                    .BuyerManagerPost = MTInvoiceRetailDocInfo.BuyerManagerPost
                    .BuyerManagerName = MTInvoiceRetailDocInfo.BuyerManagerName
                    .BuyerChiefAccountantPost = MTInvoiceRetailDocInfo.BuyerChiefAccountantPost
                    .BuyerChiefAccountantName = MTInvoiceRetailDocInfo.BuyerChiefAccountantName
                Else
                    Dim partner As New BusinessObjects.Partner(cc.BOS, .BuyerCode, True)

                    ' The contract number and date come from the partner only when the request
                    ' leaves them empty. Each is checked separately, so a given number can be
                    ' paired with the partner's date.
                    If String.IsNullOrWhiteSpace(.ContractNumber) Then
                        .ContractNumber = partner.Contract
                    End If
                    If Not .ContractDate.HasValue Then
                        .ContractDate = partner.ContractDate
                    End If
                    .BuyerName = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.BuyerName), partner.Caption, MTInvoiceRetailDocInfo.BuyerName)
                    .BuyerLegalAddress = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.BuyerLegalAddress), partner.Address, MTInvoiceRetailDocInfo.BuyerLegalAddress)
                    .BuyerBusinessAddress = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.BuyerBusinessAddress), partner.BusinessAddress, MTInvoiceRetailDocInfo.BuyerBusinessAddress)
                    .BuyerSettlementAccount = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.BuyerSettlementAccount), partner.DefaultSettlementAccount, MTInvoiceRetailDocInfo.BuyerSettlementAccount)
                    .BuyerTaxCode = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.BuyerTaxCode), partner.TaxCode, MTInvoiceRetailDocInfo.BuyerTaxCode)
                    .BuyerManagerPost = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.BuyerManagerPost), partner.ManagerPost, MTInvoiceRetailDocInfo.BuyerManagerPost)
                    .BuyerManagerName = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.BuyerManagerName), partner.ManagerFIO, MTInvoiceRetailDocInfo.BuyerManagerName)
                    .BuyerChiefAccountantPost = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.BuyerChiefAccountantPost), partner.ChiefaccPost, MTInvoiceRetailDocInfo.BuyerChiefAccountantPost)
                    .BuyerChiefAccountantName = If(String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.BuyerChiefAccountantName), partner.ChiefaccFIO, MTInvoiceRetailDocInfo.BuyerChiefAccountantName)
                End If

                ' None is never written, so the stored field stays blank. Load turns a blank back
                ' into None.
                If Not MTInvoiceRetailDocInfo.ShippingType = ShippingTypeEnum.None Then
                    .ShippingType = CStr(MTInvoiceRetailDocInfo.ShippingType)
                End If
                ' The start address comes from the request if given. Otherwise it is the address
                ' of the storage found by code. If no storage is found, the field stays unset.
                If Not String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.ShippingAddressStart) Then
                    .ShippingAddressStart = MTInvoiceRetailDocInfo.ShippingAddressStart
                ElseIf Not String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.Storage) Then
                    Dim stor = cc.BOS.Cache.Storages.GetStorageByCode(MTInvoiceRetailDocInfo.Storage, True)
                    If stor IsNot Nothing Then
                        .ShippingAddressStart = stor.Address
                    End If
                End If
                .ShippingAddressEnd = MTInvoiceRetailDocInfo.ShippingAddressEnd
                If Not MTInvoiceRetailDocInfo.TransportType = TransportTypeEnum.None Then
                    .TransportType = CStr(MTInvoiceRetailDocInfo.TransportType)
                End If
                .DriverForeign = MTInvoiceRetailDocInfo.DriverForeign
                .DriverID = MTInvoiceRetailDocInfo.DriverID
                ' A foreign driver keeps the name sent in the request. In every other case (a
                ' domestic driver, or a foreign driver without a name), the name is the caption of
                ' the partner whose tax code equals DriverID. Any name sent for a domestic driver
                ' is dropped, and the field stays unset if no partner matches.
                If .DriverForeign AndAlso Not String.IsNullOrWhiteSpace(MTInvoiceRetailDocInfo.DriverPerson) Then
                    .DriverPerson = MTInvoiceRetailDocInfo.DriverPerson
                ElseIf Not String.IsNullOrWhiteSpace(.DriverID) Then
                    Dim part = cc.BOS.CS.GetPartnerByTaxCode(.DriverID)
                    If part IsNot Nothing Then
                        .DriverPerson = part.Caption
                    End If
                End If
                .CarNumber = MTInvoiceRetailDocInfo.CarNumber
                .ShippingTrailer = MTInvoiceRetailDocInfo.ShippingTrailer
                If Not MTInvoiceRetailDocInfo.ShippingCostsType = ShippingCostsTypeEnum.None Then
                    .ShippingCostsType = CStr(MTInvoiceRetailDocInfo.ShippingCostsType)
                End If
                .ShippingCostsSumm = MTInvoiceRetailDocInfo.ShippingCostsSumm
                .ShippingStartDate = MTInvoiceRetailDocInfo.ShippingStartDate
                .SubmittPerson = MTInvoiceRetailDocInfo.SubmittPerson
                .ReceiverPerson = MTInvoiceRetailDocInfo.ReceiverPerson
                .WayBillN = MTInvoiceRetailDocInfo.WayBillN
                .WayBillID = MTInvoiceRetailDocInfo.WayBillID
                .InvoiceN = MTInvoiceRetailDocInfo.InvoiceN
                .InvoiceID = MTInvoiceRetailDocInfo.InvoiceID
                .RSWayBillState = MTInvoiceRetailDocInfo.RSWayBillState
                .RSWayBillStatus = MTInvoiceRetailDocInfo.RSWayBillStatus
                .RSInvoiceState = MTInvoiceRetailDocInfo.RSInvoiceState
                .RSInvoiceStatus = MTInvoiceRetailDocInfo.RSInvoiceStatus
                .VATType = CStr(MTInvoiceRetailDocInfo.VATType)
                .Storage = MTInvoiceRetailDocInfo.Storage
                .DiscountPercent = MTInvoiceRetailDocInfo.DiscountPercent
                ' The totals start at zero and are accumulated row by row in the loop below.
                .TotalAmount = 0
                .AmountVAT = 0
                .IsDraft = MTInvoiceRetailDocInfo.IsDraft
                .IsDeleted = MTInvoiceRetailDocInfo.IsDeleted
                .DocHasSystemEntries = MTInvoiceRetailDocInfo.DocHasSystemEntries

                .Specification = New List(Of MTInvoiceSpecificationRow)

                ' The default sale expense and income accounts are read once here and used for
                ' rows that, and whose material, give no account.
                Dim expenseAcc As String = cc.BOS.Params.MTSaleExpenseAcc
                Dim incomeAcc As String = cc.BOS.Params.MTSaleIncomeAcc

                Dim currMat As MaterialsCacheRow
                Dim resultRow As MTInvoiceSpecificationRow

                For Each sourceRow In MTInvoiceRetailDocInfo.Specification

                    ' currMat is reset on each row so that a non-material row never takes its
                    ' income account from the previous row's material.
                    currMat = Nothing
                    ' The stored row amount is the discounted amount rounded to 2 places, and the
                    ' quantity is rounded to 4. The undiscounted amount survives only through
                    ' InitialPrice.
                    resultRow = New MTInvoiceSpecificationRow With
                        {.ItemType = CStr(sourceRow.ItemType),
                         .ItemCode = sourceRow.ItemCode,
                         .Quantity = sourceRow.Quantity.RoundAs(4),
                         .Amount = sourceRow.DiscountedAmount.RoundAs(2)}
                    'Если количество не равно 0 , то выполним вычисление цены с 4 знаками после запятой
                    If sourceRow.Quantity <> 0 Then
                        ' Both prices are per unit to 4 places. For example, Amount 100,
                        ' DiscountedAmount 90 and Quantity 4 give InitialPrice 25.0000 and Price
                        ' 22.5000. A zero quantity leaves both prices unset, which in turn skips
                        ' the discount step.
                        resultRow.InitialPrice = (sourceRow.Amount / sourceRow.Quantity).RoundAs(4)
                        resultRow.Price = (sourceRow.DiscountedAmount / sourceRow.Quantity).RoundAs(4)
                    End If
                    ' The discount percent is derived from the two prices, and the zero check
                    ' guards the division. Continuing the example: 100 * (25 - 22.5) / 25 = 10.00.
                    ' Load reverses this: 90 * 100 / 90 = 100.00.
                    If resultRow.InitialPrice <> 0 AndAlso resultRow.InitialPrice <> resultRow.Price Then
                        resultRow.Discount = (100 * (resultRow.InitialPrice - resultRow.Price) / resultRow.InitialPrice).RoundAs(2)
                    End If
                    resultRow.VAT = sourceRow.VAT
                    ' Only material rows get a storage (the row's own, else the header's) and an
                    ' expense account. The expense account falls back from the row value to the
                    ' material's MTSaleExpenseAcc, then to the parameter default. Other row types
                    ' leave both unset.
                    If sourceRow.ItemType = InvoiceRowTypeEnum.Material Then
                        currMat = cc.BOS.Cache.Materials.GetMaterialByCode(sourceRow.ItemCode, True)
                        resultRow.Storage = If(String.IsNullOrWhiteSpace(sourceRow.Storage), .Storage, sourceRow.Storage)
                        resultRow.ExpenseSyntAccount = If(String.IsNullOrWhiteSpace(sourceRow.ExpenseSyntAccount),
                                                          If(currMat Is Nothing OrElse String.IsNullOrWhiteSpace(currMat.MTSaleExpenseAcc), expenseAcc, currMat.MTSaleExpenseAcc), sourceRow.ExpenseSyntAccount)
                    End If
                    ' Every row gets an income account using the same three-step fallback.
                    ' Non-material rows have no currMat and so go straight from their own value to
                    ' the parameter default.
                    resultRow.IncomeSyntAccount = If(String.IsNullOrWhiteSpace(sourceRow.IncomeSyntAccount),
                                                     If(currMat Is Nothing OrElse String.IsNullOrWhiteSpace(currMat.MTSaleIncomeAcc), incomeAcc, currMat.MTSaleIncomeAcc), sourceRow.IncomeSyntAccount)

                    .Specification.Add(resultRow)
                    ' VAT is added only for rows flagged VAT with a non-zero amount. It is
                    ' computed from the discounted row amount with type "5", rounded to 2 places
                    ' per row, so the header VAT is a sum of rounded row values. The header
                    ' VATType is not used in this calculation.
                    If resultRow.VAT AndAlso resultRow.Amount <> 0 Then
                        .AmountVAT += cc.BOS.CS.CalcVATAmountByType(resultRow.Amount, "5", 2)
                    End If
                    ' The header total is the sum of the rounded discounted row amounts, VAT rows
                    ' included.
                    .TotalAmount += resultRow.Amount
                Next
            End With

            ' The commit is reached only after Import returns. The number counter below is updated
            ' after the commit, outside the transaction.
            cc.BOS.BeginTrans()
            DBDoc.Import(cc.BOS, ImportMode.PreserveState)
            cc.BOS.CommitTrans()

            ' The counter advances only when the saved number equals the current parameter value,
            ' ignoring surrounding spaces. That happens when the number was defaulted, or when the
            ' caller sent that same number. Any other number leaves the counter unchanged.
            If cc.BOS.Params.MTInvoiceRetailNumber.Trim = DBDoc.DocumentNumber.Trim Then
                cc.BOS.Params.MTInvoiceRetailNumber = DBDoc.DocumentNumber.NextDocNum(13)
            End If

            ' The ISN is read as text after Import and parsed. Guid.Parse throws FormatException
            ' if it is not a valid GUID.
            Return Guid.Parse(DBDoc.ISN)

        End Using

    End Function

#End Region

End Class
