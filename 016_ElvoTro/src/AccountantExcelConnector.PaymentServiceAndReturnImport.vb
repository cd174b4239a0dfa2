' Turns exchange objects for cash-out orders, payment orders, received services and customer
' returns into stored accounting documents. The Create methods return new, empty exchange objects
' for the caller to fill. Each Import method first fills in what the caller left out: document
' numbers from counters, currency rates and converted amounts, partner and company details, and
' VAT totals. It then calls the object's own Import inside a BOS transaction. Every Import returns
' True and clears mLastErrorMessage on success; on failure it rolls back, stores the exception
' text in mLastErrorMessage and returns False.
Imports QuataVik
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.RefDataSets
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories.RefDataSetsCache
Imports QuataVik.Accountant.BusinessObjects.Retail

Imports Excel = Microsoft.Office.Interop.Excel

Imports System.Data.SqlClient
Imports QuataVik.Core

Partial Public Class AccountantExcelConnector
    Implements IAccountantExcelConnector


    ''' <summary>
    ''' Resolves the cash desk, number, converted amount and receiver name before import, then
    ''' advances the desk's cash-out counter if that counter's number was used.
    ''' </summary>
    Public Function ImportCashOut(ByVal CashOut As Exchange.CashOut) As Boolean Implements IAccountantExcelConnector.ImportCashOut
        Try
            Dim xDoc As Exchange.CashOut = CashOut
            Dim curCash As CashesRow = Nothing

            Dim nextDocNum As String = ""
            ' The desk's currency replaces any currency the caller set. An unknown desk code
            ' throws, which the Catch turns into a False result with the resource message.
            If Not String.IsNullOrWhiteSpace(xDoc.CashDesk) Then
                curCash = BOS.Cache.Cashes.GetCashByCode(xDoc.CashDesk)
                If curCash IsNot Nothing Then
                    xDoc.CurrencyCode = curCash.Curr
                Else
                    Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.InvalidCashCode, xDoc.CashDesk))
                End If
            End If

            ' The number is filled only when a desk was found. With no desk and a blank number,
            ' DocumentNumber stays blank.
            If String.IsNullOrWhiteSpace(xDoc.DocumentNumber) AndAlso Not curCash Is Nothing Then
                nextDocNum = curCash.NextNumOut
                xDoc.DocumentNumber = nextDocNum
            End If

            ' A blank currency counts as BOS.NCC, so AmountNCC is copied from Amount. Example:
            ' Amount 100, expRate 270, expBase 100 gives 100 * 270 / 100 = 270.00. When expBase is
            ' 0, AmountNCC keeps whatever value the caller set.
            If Not String.IsNullOrWhiteSpace(xDoc.CurrencyCode) AndAlso xDoc.CurrencyCode <> BOS.NCC Then
                Dim expRate, expBase As Decimal
                BOS.CS.GetExchangeRates(xDoc.CurrencyCode, xDoc.DocumentDate, expRate, expBase)
                If expBase <> 0 Then
                    xDoc.AmountNCC = (xDoc.Amount * expRate / expBase).RoundAs(2)
                End If
            Else
                xDoc.AmountNCC = xDoc.Amount
            End If

            ' The partner is looked up only to supply a missing receiver name. With a name already
            ' given, PartnerCode is not checked here.
            If String.IsNullOrWhiteSpace(xDoc.ReceiverName) AndAlso Not String.IsNullOrWhiteSpace(xDoc.PartnerCode) Then
                Dim partner = BOS.Cache.Partners.GetPartnerByCode(xDoc.PartnerCode)
                If partner IsNot Nothing Then
                    xDoc.ReceiverName = partner.Caption
                Else
                    Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, xDoc.PartnerCode))
                End If
            End If

            ' All defaulting is done before the transaction opens, so a lookup failure above never
            ' leaves an open transaction.
            BOS.BeginTrans()
            xDoc.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()
            ' curCash cannot be Nothing here, because a non-blank CashDesk with no match has
            ' already thrown. The counter moves on only when the trimmed number equals the desk's
            ' NextNumOut, so caller-chosen numbers leave it alone. It runs after the commit, so a
            ' failed import does not use up a number.
            If Not String.IsNullOrWhiteSpace(xDoc.CashDesk) Then
                If xDoc.DocumentNumber.Trim = curCash.NextNumOut.Trim Then
                    nextDocNum = StringExtension.NextDocNum(xDoc.DocumentNumber)
                    BOS.CS.UpdateNextNumberForCashOut(xDoc.CashDesk, nextDocNum)
                End If
            End If
            xDoc = Nothing
            mLastErrorMessage = ""
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CreatePayOrder() As Exchange.PayOrd Implements IAccountantExcelConnector.CreatePayOrder
        Return New Exchange.PayOrd
    End Function

    ''' <summary>
    ''' Fills receiver data from the partner, converts the amount, and sets the payer to the own
    ''' company before importing.
    ''' </summary>
    Public Function ImportPayOrder(ByVal PayOrd As Exchange.PayOrd) As Boolean Implements IAccountantExcelConnector.ImportPayOrder
        Try
            Dim xDoc As Exchange.PayOrd = PayOrd
            ' When a partner code is given, the tax code is always taken from the partner. The
            ' receiver name is taken from the partner only when blank. An unknown code throws.
            If Not String.IsNullOrWhiteSpace(xDoc.PartnerCode) Then
                Dim partner = BOS.Cache.Partners.GetPartnerByCode(xDoc.PartnerCode)
                If partner IsNot Nothing Then
                    If String.IsNullOrWhiteSpace(xDoc.ReceiverName) Then
                        xDoc.ReceiverName = partner.Caption
                    End If
                    xDoc.ReceiverTaxCode = partner.TaxCode
                Else
                    Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, xDoc.PartnerCode))
                End If

            End If
            ' Same conversion rule as the cash-out: Amount 50 at expRate 3 and expBase 1 gives
            ' AmountNCC 150.00.
            If Not String.IsNullOrWhiteSpace(xDoc.CurrencyCode) AndAlso xDoc.CurrencyCode <> BOS.NCC Then
                Dim expRate, expBase As Decimal
                BOS.CS.GetExchangeRates(xDoc.CurrencyCode, xDoc.DocumentDate, expRate, expBase)
                If expBase <> 0 Then
                    xDoc.AmountNCC = (xDoc.Amount * expRate / expBase).RoundAs(2)
                End If
            Else
                xDoc.AmountNCC = xDoc.Amount
            End If
            ' The payer is always the own company, overwriting anything the caller put in these
            ' fields.
            xDoc.PayerName = BOS.CoreParams.CompanyName
            xDoc.PayerTaxCode = BOS.Params.TaxCode
            BOS.BeginTrans()
            xDoc.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()
            xDoc = Nothing
            mLastErrorMessage = ""
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CreateReceivedService() As Exchange.ReceivedService Implements IAccountantExcelConnector.CreateReceivedService
        Return New Exchange.ReceivedService
    End Function

    ''' <summary>
    ''' Defaults the number, exchange rate, accounts and VAT total of a received-service document,
    ''' imports it, then advances Params.ReceivedSerNum if that number was used.
    ''' </summary>
    Public Function ImportReceivedService(ReceivedServiceDoc As Exchange.ReceivedService) As Boolean Implements IAccountantExcelConnector.ImportReceivedService
        Try
            Dim xDoc As Exchange.ReceivedService = ReceivedServiceDoc
            If String.IsNullOrWhiteSpace(xDoc.DocumentNumber) Then
                xDoc.DocumentNumber = BOS.Params.ReceivedSerNum
            End If

            Dim expRate As Decimal
            Dim expBase As Decimal
            ' A rate of 1 or less counts as not supplied. For example, 0 or 1 triggers a lookup,
            ' while 2.7 is kept with the caller's base. A blank currency becomes BOS.NCC at 1:1.
            If Not String.IsNullOrWhiteSpace(xDoc.CurrencyCode) Then

                If xDoc.CurrencyCode = BOS.NCC Then
                    xDoc.CurrencyExchangeBase = 1
                    xDoc.CurrencyExchangeRate = 1
                ElseIf xDoc.CurrencyExchangeRate <= 1 AndAlso xDoc.CurrencyCode <> BOS.NCC Then
                    expRate = 1
                    expBase = 1
                    BOS.CS.GetExchangeRates(xDoc.CurrencyCode, xDoc.DocumentDate, expRate, expBase)
                    xDoc.CurrencyExchangeRate = CDec(expRate)
                    xDoc.CurrencyExchangeBase = CDec(expBase)
                End If
            Else
                xDoc.CurrencyCode = BOS.NCC
                xDoc.CurrencyExchangeBase = 1
                xDoc.CurrencyExchangeRate = 1
            End If

            ' ReceivedType is forced to "1" whatever the caller set.
            xDoc.ReceivedType = "1"

            ' The partner account is defaulted only when blank, but the prepayment account is
            ' always overwritten from Params.
            If String.IsNullOrWhiteSpace(xDoc.PartnerAccount) Then
                xDoc.PartnerAccount = BOS.Params.CreditForServAcc
            End If
            xDoc.PrePaymentAccount = BOS.Params.DepositServAcc

            ' AmountVAT is rebuilt from zero, so any caller value is discarded. Only rows flagged
            ' VAT add to it, and only for VATType "1" or "2"; any other type leaves it 0.
            xDoc.AmountVAT = 0
            For Each rowSpc In xDoc.Specification
                If rowSpc.VAT Then
                    If xDoc.VATType = "1" OrElse xDoc.VATType = "2" Then
                        xDoc.AmountVAT += BOS.CS.CalcVATAmountByType(rowSpc.Amount, xDoc.VATType)
                    End If
                End If
            Next

            BOS.BeginTrans()
            xDoc.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()
            ' Compared trimmed after the commit, so only a document that actually used the stored
            ' number moves the counter on.
            If BOS.Params.ReceivedSerNum.Trim = xDoc.DocumentNumber.Trim Then
                BOS.Params.ReceivedSerNum = StringExtension.NextDocNum(xDoc.DocumentNumber)
            End If
            mLastErrorMessage = ""
            xDoc = Nothing
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CreateMTReturnFromCustomer() As MTReturnFromCustomerGE Implements IAccountantExcelConnector.CreateMTReturnFromCustomer
        Return New MTReturnFromCustomerGE
    End Function

    ''' <summary>
    ''' Builds a customer return: number, rate, supplier and buyer details, an optional link to a
    ''' base document, and row totals, then imports it and advances Params.MTReturnFromCustNumber.
    ''' </summary>
    Public Function ImportMTReturnFromCustomer(MTRetFromCustDoc As MTReturnFromCustomerGE, BaseDocType As String, BaseDocDate As String, BaseDocNum As String) As Boolean Implements IAccountantExcelConnector.ImportMTReturnFromCustomer
        Try
            Dim xDoc As MTReturnFromCustomerGE = MTRetFromCustDoc
            If String.IsNullOrWhiteSpace(xDoc.DocumentNumber) Then
                xDoc.DocumentNumber = BOS.Params.MTReturnFromCustNumber
            End If

            ' Same rate rule as the received service, except the lookup writes straight into the
            ' document's rate and base fields.
            If Not String.IsNullOrWhiteSpace(xDoc.CurrencyCode) Then

                If xDoc.CurrencyCode = BOS.NCC Then
                    xDoc.CurrencyExchangeBase = 1
                    xDoc.CurrencyExchangeRate = 1
                ElseIf xDoc.CurrencyExchangeRate <= 1 Then
                    BOS.CS.GetExchangeRates(xDoc.CurrencyCode, xDoc.DocumentDate, xDoc.CurrencyExchangeRate, xDoc.CurrencyExchangeBase)
                End If
            Else
                xDoc.CurrencyCode = BOS.NCC
                xDoc.CurrencyExchangeBase = 1
                xDoc.CurrencyExchangeRate = 1
            End If

            ' The accounts and all supplier fields come from the company's own parameters and
            ' overwrite caller values.
            xDoc.VATSyntAccount = BOS.Params.CrVATAccount
            xDoc.BuyerSyntAccount = BOS.Params.SaleDbAccount

            xDoc.SupplierName = BOS.CoreParams.CompanyName
            xDoc.SupplierLegalAddress = BOS.Params.CompanyAddress
            xDoc.SupplierBusinessAddress = BOS.Params.CompanyBusAddr
            xDoc.SupplierTaxCode = BOS.Params.TaxCode
            xDoc.SupplierSettlementAccount = BOS.CS.GetDefaultSettlementAccount()
            xDoc.SupplierManagerPost = BOS.Params.ManagerPost
            xDoc.SupplierManagerName = BOS.Params.ManagerName
            xDoc.SupplierChiefAccountantPost = BOS.Params.ChiefAccountantPost
            xDoc.SupplierChiefAccountantName = BOS.Params.ChiefAccountantName

            ' Creating a Partner from BuyerCode supplies the buyer fields. Only the business
            ' address keeps a caller value; every other buyer field is overwritten.
            If Not String.IsNullOrWhiteSpace(xDoc.BuyerCode) Then
                Dim Partner As New QuataVik.Accountant.BusinessObjects.Partner(BOS, xDoc.BuyerCode)
                xDoc.BuyerName = Partner.Caption
                xDoc.BuyerLegalAddress = Partner.Address
                If String.IsNullOrWhiteSpace(xDoc.BuyerBusinessAddress) Then
                    xDoc.BuyerBusinessAddress = Partner.BusinessAddress
                End If
                xDoc.BuyerSettlementAccount = Partner.DefaultSettlementAccount
                xDoc.BuyerTaxCode = Partner.TaxCode
                xDoc.BuyerManagerPost = Partner.ManagerPost
                xDoc.BuyerManagerName = Partner.ManagerFIO
                xDoc.BuyerChiefAccountantPost = Partner.ChiefaccPost
                xDoc.BuyerChiefAccountantName = Partner.ChiefaccFIO
            End If

            ' A base document is linked only when all three strings are non-blank. A BaseDocDate
            ' that CDate cannot parse throws and ends in False.
            If Not String.IsNullOrWhiteSpace(BaseDocType) AndAlso
            Not String.IsNullOrWhiteSpace(BaseDocDate) AndAlso
            Not String.IsNullOrWhiteSpace(BaseDocNum) Then
                Dim baseDocID As System.Guid = Nothing
                Select Case BaseDocType
                    Case "1"
                        baseDocID = BOS.CS.GetDocISNByTypeDateAndNumber(DocumentType.PayOrdDoc, CDate(BaseDocDate), BaseDocNum)
                    Case "2"
                        baseDocID = BOS.CS.GetDocISNByTypeDateAndNumber(DocumentType.ReceivedServiceDoc, CDate(BaseDocDate), BaseDocNum)
                End Select
                ' Type "1" searches payment orders and type "2" searches received services. Any
                ' other type leaves baseDocID at Guid.Empty and is reported as a missing base
                ' document, as is a date and number with no match.
                If baseDocID = Guid.Empty Then
                    Throw New ASException(QuataVik.Core.Resources.BaseDocNotExist)
                Else
                    xDoc.BaseISN = baseDocID.ToString
                End If
            End If

            ' With discounts off, each row's initial price is reset to its price and its discount
            ' to 0, so row data cannot carry a discount the parameters disallow.
            Dim dontUseDiscount As Boolean = Not BOS.Params.DiscountUse
            ' Example: two VAT rows of 100 and 50 give TotalAmount 150. If AmountVAT comes to
            ' 27.00, type "1" ends at 177.00, while type "2" stays at 150 with AmountVAT 27.00.
            xDoc.AmountVAT = 0
            xDoc.TotalAmount = 0
            For Each Row In xDoc.Specification
                If dontUseDiscount Then
                    Row.InitialPrice = Row.Price
                    Row.Discount = 0
                End If
                If Row.VAT Then
                    If xDoc.VATType = "1" OrElse xDoc.VATType = "2" Then
                        xDoc.AmountVAT += BOS.CS.CalcVATAmountByType(Row.Amount, xDoc.VATType)
                    End If
                End If
                xDoc.TotalAmount += Row.Amount
            Next
            If xDoc.VATType = "1" Then
                'In GE the VAT included in the Total amount of Invoice Document
                xDoc.TotalAmount += xDoc.AmountVAT.RoundAs(2)
            End If

            BOS.BeginTrans()
            xDoc.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()
            ' The counter advances only when the stored number was used, checked after the commit.
            If BOS.Params.MTReturnFromCustNumber.Trim = xDoc.DocumentNumber.Trim Then
                BOS.Params.MTReturnFromCustNumber = StringExtension.NextDocNum(xDoc.DocumentNumber)
            End If
            mLastErrorMessage = ""
            xDoc = Nothing
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty supplier-return exchange object for the caller to fill.
    ''' </summary>
    Public Function CreateMTReturnToSupplier() As Exchange.MTReturnToSupplierGE Implements IAccountantExcelConnector.CreateMTReturnToSupplier
        Return New Exchange.MTReturnToSupplierGE
    End Function

End Class
