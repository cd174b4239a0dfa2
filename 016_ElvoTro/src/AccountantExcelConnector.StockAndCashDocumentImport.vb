' Fills in defaults and derived values on exchange documents for material invoices, incomes,
' expenses, moves, memorial orders and cash receipts, then writes each one through its own Import
' call inside a BOS transaction. Each Import method takes the same path: take a missing document
' number from a counter, enrich the document from company parameters, the partner, material and
' cash-desk caches, and its specification rows, then BeginTrans, Import with PreserveState and
' CommitTrans. After a commit, the counter moves forward only if the document used the counter's
' current value. Any exception rolls back, stores its message in mLastErrorMessage and returns
' False, while success clears that message and returns True. The Create methods hand out empty
' documents for callers to fill before passing them to the matching Import method.
Imports AccountantGE.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Cache
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core

Partial Public Class AccountantExcelConnector
    Implements IAccountantExcelConnector


    ''' <summary>
    ''' Supplier fields always come from company parameters. Buyer fields come from the partner
    ''' record when BuyerCode is set. VAT and total are rebuilt from the specification rows before
    ''' import.
    ''' </summary>
    Public Function ImportMTInvoiceRetail(MTInvoiceRetailDoc As Exchange.MTInvoiceRetailGE) As Boolean _
       Implements IAccountantExcelConnector.ImportMTInvoiceRetail
        Try
            With MTInvoiceRetailDoc
                ' A blank number takes the current retail-invoice counter value. After commit the
                ' counter moves forward only when this value was actually used.
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.MTInvoiceRetailNumber
                End If
                .SupplierName = BOS.CoreParams.CompanyName
                .SupplierLegalAddress = BOS.Params.CompanyAddress
                .SupplierTaxCode = BOS.Params.TaxCode
                .SupplierSettlementAccount = BOS.CS.GetDefaultSettlementAccount()
                .SupplierManagerPost = BOS.Params.ManagerPost
                .SupplierManagerName = BOS.Params.ManagerName
                .SupplierChiefAccountantPost = BOS.Params.ChiefAccountantPost
                .SupplierChiefAccountantName = BOS.Params.ChiefAccountantName
                ' The cash desk is the default one for the user who is logged in, whatever the
                ' caller supplied.
                .CashDesk = BOS.Params.DefaultCash(BOS.UserId)
                If String.IsNullOrWhiteSpace(.BuyerSyntAccount) Then
                    .BuyerSyntAccount = BOS.Params.RetailSaleDbAcc
                End If
                .VATSyntAccount = BOS.Params.CrVATAccount
                ' With a buyer code, every buyer field the caller set is overwritten from the
                ' partner. Without a code, the caller's buyer fields are kept as given.
                If Not String.IsNullOrWhiteSpace(.BuyerCode) Then
                    Dim myPartner As New QuataVik.Accountant.BusinessObjects.Partner(BOS, .BuyerCode)
                    .BuyerName = myPartner.Caption
                    .BuyerLegalAddress = myPartner.Address
                    .BuyerSettlementAccount = myPartner.DefaultSettlementAccount
                    .BuyerTaxCode = myPartner.TaxCode
                    .BuyerManagerPost = myPartner.ManagerPost
                    .BuyerManagerName = myPartner.ManagerFIO
                    .BuyerChiefAccountantPost = myPartner.ChiefaccPost
                    .BuyerChiefAccountantName = myPartner.ChiefaccFIO
                    .BuyerStateRegisterNumber = myPartner.PartStateRegister
                End If
                ' Both totals restart at zero, so caller-supplied values are replaced by sums over
                ' the rows. For example, rows of 100 and 50 give TotalAmount 150. TotalAmount adds
                ' row amounts only and never adds the VAT.
                .AmountVAT = 0
                .TotalAmount = 0
                For Each xSpec As MTInvoiceSpecificationRow In .Specification
                    ' The expense account is kept only on rows whose ItemType is 1. Every other
                    ' row has it cleared before import.
                    If xSpec.ItemType <> 1 Then
                        xSpec.ExpenseSyntAccount = String.Empty
                    End If
                    ' VAT counts only for rows flagged VAT when the document's VATType is "1". The
                    ' amount is always computed with type "5", not the document's VATType.
                    If xSpec.VAT AndAlso .VATType = "1" Then
                        .AmountVAT += BOS.CS.CalcVATAmountByType(xSpec.Amount, "5")
                    End If
                    .TotalAmount += xSpec.Amount
                Next
            End With
            BOS.BeginTrans()
            MTInvoiceRetailDoc.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()
            ' The trimmed comparison means a caller-supplied number that differs from the counter
            ' leaves the counter untouched. If it matches, the counter becomes that number's
            ' NextDocNum.
            If (BOS.Params.MTInvoiceRetailNumber.Trim = MTInvoiceRetailDoc.DocumentNumber.Trim) Then
                BOS.Params.MTInvoiceRetailNumber = MTInvoiceRetailDoc.DocumentNumber.NextDocNum
            End If
            mLastErrorMessage = ""
            MTInvoiceRetailDoc = Nothing
            Return True
        Catch ex As Exception
            ' Rollback and message capture give the caller a False result plus the reason in
            ' mLastErrorMessage.
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty income document for the caller to fill and pass to ImportMTIncome.
    ''' </summary>
    Public Function CreateMTIncome() As Exchange.MTIncomeGE _
       Implements IAccountantExcelConnector.CreateMTIncome
        Return New Exchange.MTIncomeGE()
    End Function

    ''' <summary>
    ''' Before import this sets the currency and exchange rates, fixes the income type and
    ''' prepayment account, fills the partner name, and sums VAT from the rows.
    ''' </summary>
    Public Function ImportMTIncome(MTIncomeDoc As Exchange.MTIncomeGE) As Boolean _
       Implements IAccountantExcelConnector.ImportMTIncome
        Try
            With MTIncomeDoc
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.MTIncomeNumber
                End If
                If Not String.IsNullOrWhiteSpace(.CurrencyCode) Then
                    ' The national currency always gets rate and base 1, overriding whatever the
                    ' caller set.
                    If .CurrencyCode = BOS.NCC Then
                        .CurrencyExchangeBase = 1
                        .CurrencyExchangeRate = 1
                    ' For a foreign currency, a rate at or below 1 is replaced by the rate and
                    ' base looked up for DocumentDate. A rate above 1, such as 2.7, is kept along
                    ' with the caller's base.
                    ElseIf .CurrencyExchangeRate <= 1 AndAlso .CurrencyCode <> BOS.NCC() Then
                        Dim eRate As Decimal = 1, bRate As Decimal = 1
                        BOS.CS.GetExchangeRates(.CurrencyCode, .DocumentDate, eRate, bRate)
                        .CurrencyExchangeRate = eRate
                        .CurrencyExchangeBase = bRate
                    End If
                Else
                    ' A blank currency code defaults to the national currency at rate 1.
                    .CurrencyCode = BOS.NCC
                    .CurrencyExchangeBase = 1
                    .CurrencyExchangeRate = 1
                End If
                ' IncomeType and PrePaymentAccount are always overwritten. PartnerAccount falls
                ' back to the parameter only when it is blank.
                .IncomeType = "1"
                If String.IsNullOrWhiteSpace(.PartnerAccount) Then
                    .PartnerAccount = BOS.Params.CreditForMTAcc
                End If
                .PrePaymentAccount = BOS.Params.DepositMTAcc
                .AmountVAT = 0
                If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                    ' The name comes from the partner cache. An unknown code leaves PartnerName as
                    ' supplied and raises no error.
                    Dim partnerRow = BOS.Cache.Partners().GetPartnerByCode(.PartnerCode)
                    If partnerRow IsNot Nothing Then
                        .PartnerName = partnerRow.Caption
                    End If
                End If
                ' Only rows flagged VAT contribute, and only when VATType is "1" or "2". Each
                ' amount uses the document's own VATType, so a blank or other type leaves
                ' AmountVAT at 0.
                For Each xSpec As MTIncomeSpecificationRow In .Specification
                    If xSpec.VAT Then
                        If .VATType = "1" OrElse .VATType = "2" Then
                            .AmountVAT += BOS.CS.CalcVATAmountByType(xSpec.Amount, .VATType)
                        End If
                    End If
                Next
                ' Any VAT type other than "1" or "2" forces IncludeVATInCost off, so VAT cannot be
                ' added to cost when none was calculated.
                If .VATType.Inlist("1", "2") = False Then
                    .IncludeVATInCost = False
                End If
            End With
            BOS.BeginTrans()
            MTIncomeDoc.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()
            If (BOS.Params.MTIncomeNumber.Trim = MTIncomeDoc.DocumentNumber.Trim) Then
                BOS.Params.MTIncomeNumber = MTIncomeDoc.DocumentNumber.NextDocNum
            End If
            mLastErrorMessage = ""
            MTIncomeDoc = Nothing
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CreateQWIncome() As Exchange.QWIncome Implements IAccountantExcelConnector.CreateQWIncome
        Return New Exchange.QWIncome()
    End Function

    ''' <summary>
    ''' Follows the same currency, partner and VAT steps as ImportMTIncome, but draws on the
    ''' QWIncome counter and leaves IncludeVATInCost as the caller set it.
    ''' </summary>
    Public Function ImportQWIncome(QWIncomeDoc As Exchange.QWIncome) As Boolean Implements IAccountantExcelConnector.ImportQWIncome
        Try
            With QWIncomeDoc
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.QWIncomeNumber
                End If
                If Not String.IsNullOrWhiteSpace(.CurrencyCode) Then
                    If .CurrencyCode = BOS.NCC Then
                        .CurrencyExchangeBase = 1
                        .CurrencyExchangeRate = 1
                    ElseIf .CurrencyExchangeRate <= 1 AndAlso .CurrencyCode <> BOS.NCC Then
                        Dim eRate As Decimal = 1, bRate As Decimal = 1
                        BOS.CS.GetExchangeRates(.CurrencyCode, .DocumentDate, eRate, bRate)
                        .CurrencyExchangeRate = eRate
                        .CurrencyExchangeBase = bRate
                    End If
                Else
                    .CurrencyCode = BOS.NCC
                    .CurrencyExchangeBase = 1
                    .CurrencyExchangeRate = 1
                End If
                .IncomeType = "1"
                If String.IsNullOrWhiteSpace(.PartnerAccount) Then
                    .PartnerAccount = BOS.Params.CreditForMTAcc
                End If
                .PrePaymentAccount = BOS.Params.DepositMTAcc
                .AmountVAT = 0
                If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                    Dim partnerRow = BOS.Cache.Partners().GetPartnerByCode(.PartnerCode)
                    If partnerRow IsNot Nothing Then
                        .PartnerName = partnerRow.Caption
                    End If
                End If
                For Each xSpec As MTIncomeSpecificationRow In .Specification
                    If xSpec.VAT Then
                        If .VATType = "1" OrElse .VATType = "2" Then
                            .AmountVAT += BOS.CS.CalcVATAmountByType(xSpec.Amount, .VATType)
                        End If
                    End If
                Next
            End With
            BOS.BeginTrans()
            QWIncomeDoc.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()
            If (BOS.Params.QWIncomeNumber.Trim = QWIncomeDoc.DocumentNumber.Trim) Then
                BOS.Params.QWIncomeNumber = QWIncomeDoc.DocumentNumber.NextDocNum
            End If
            mLastErrorMessage = ""
            QWIncomeDoc = Nothing
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CreateMTExpense() As Exchange.MTExpense _
       Implements IAccountantExcelConnector.CreateMTExpense
        Return New Exchange.MTExpense()
    End Function

    ''' <summary>
    ''' Only the number default and the chief accountant name are filled. All other fields go to
    ''' Import exactly as the caller set them.
    ''' </summary>
    Public Function ImportMTExpense(MTExpenseDoc As Exchange.MTExpense) As Boolean _
       Implements IAccountantExcelConnector.ImportMTExpense
        Try
            With MTExpenseDoc
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.MTExpenseNumber
                End If
                .ChiefAccountant = BOS.Params.ChiefAccountantName
            End With
            BOS.BeginTrans()
            MTExpenseDoc.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()
            If (BOS.Params.MTExpenseNumber.Trim = MTExpenseDoc.DocumentNumber.Trim) Then
                BOS.Params.MTExpenseNumber = MTExpenseDoc.DocumentNumber.NextDocNum
            End If
            mLastErrorMessage = ""
            MTExpenseDoc = Nothing
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CreateMTMove() As Exchange.MTMoveGE _
        Implements IAccountantExcelConnector.CreateMTMove
        Return New Exchange.MTMoveGE()
    End Function

    ''' <summary>
    ''' Fills the number and chief name, then completes missing income accounts on the rows from the
    ''' materials cache.
    ''' </summary>
    Public Function ImportMTMove(MTMoveDoc As Exchange.MTMoveGE) As Boolean _
        Implements IAccountantExcelConnector.ImportMTMove
        Try
            With MTMoveDoc
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.MTMoveNumber
                End If
                .Chief = BOS.Params.ChiefAccountantName
                For Each xSpec As MTMoveSpecificationRow In .Specification
                    ' A row without an income synthetic account takes the account of its material.
                    ' If the material code is not in the cache, the account stays blank.
                    If String.IsNullOrWhiteSpace(xSpec.IncomeSyntAcc) Then
                        Dim materialsRow As Directories.MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByCode(xSpec.MTCode)
                        If materialsRow IsNot Nothing Then
                            xSpec.IncomeSyntAcc = materialsRow.SyntAcc
                        End If
                    End If
                Next
            End With
            BOS.BeginTrans()
            MTMoveDoc.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()
            If (BOS.Params.MTMoveNumber.Trim = MTMoveDoc.DocumentNumber.Trim) Then
                BOS.Params.MTMoveNumber = MTMoveDoc.DocumentNumber.NextDocNum
            End If
            mLastErrorMessage = ""
            MTMoveDoc = Nothing
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CreateMemOrder() As Exchange.MemOrder _
      Implements IAccountantExcelConnector.CreateMemOrder
        Return New Exchange.MemOrder()
    End Function

    ''' <summary>
    ''' Only a blank number is filled from the memorial-order counter before import.
    ''' </summary>
    Public Function ImportMemOrder(MemOrderDoc As Exchange.MemOrder) As Boolean _
       Implements IAccountantExcelConnector.ImportMemOrder
        Try
            With MemOrderDoc
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.MemOrderNumber
                End If
            End With
            BOS.BeginTrans()
            MemOrderDoc.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()
            If (BOS.Params.MemOrderNumber.Trim = MemOrderDoc.DocumentNumber.Trim) Then
                BOS.Params.MemOrderNumber = MemOrderDoc.DocumentNumber.NextDocNum
            End If
            mLastErrorMessage = ""
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CreateCashIn() As Exchange.CashIn _
       Implements IAccountantExcelConnector.CreateCashIn
        Return New Exchange.CashIn()
    End Function

    ''' <summary>
    ''' The cash desk drives the currency, the numbering and the counter update. Its receipt counter
    ''' is kept per cash desk, not in BOS.Params.
    ''' </summary>
    Public Function ImportCashIn(CashIn As Exchange.CashIn) As Boolean _
       Implements IAccountantExcelConnector.ImportCashIn
        Try
            With CashIn
                Dim cashDeskCacheRow As Directories.CashesRow = Nothing
                Dim nextNumber As String = ""
                If Not String.IsNullOrWhiteSpace(.CashDesk) Then
                    ' An unknown cash-desk code throws. The Catch below turns that into a False
                    ' result with the resource message.
                    cashDeskCacheRow = BOS.Cache.Cashes.GetCashByCode(.CashDesk)
                    If cashDeskCacheRow IsNot Nothing Then
                        ' The document currency is always taken from the cash desk, overriding any
                        ' code the caller set.
                        .CurrencyCode = cashDeskCacheRow.Curr
                    Else
                        Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.InvalidCashCode, .CashDesk))
                    End If
                End If
                ' A number is drawn only when a cash desk was given. With no desk and no number,
                ' DocumentNumber stays blank.
                If String.IsNullOrWhiteSpace(.DocumentNumber) AndAlso cashDeskCacheRow IsNot Nothing Then
                    nextNumber = cashDeskCacheRow.NextNumIn
                    .DocumentNumber = nextNumber
                End If
                ' The national amount is Amount × eRate ÷ bRate, rounded to 2 places. For example,
                ' 100 at rate 275 per base 100 gives 275.00. A zero base leaves AmountNCC as
                ' supplied.
                If Not String.IsNullOrWhiteSpace(.CurrencyCode) AndAlso .CurrencyCode <> BOS.NCC Then
                    Dim eRate As Decimal, bRate As Decimal
                    BOS.CS.GetExchangeRates(.CurrencyCode, .DocumentDate, eRate, bRate)
                    If bRate <> 0 Then
                        .AmountNCC = DecimalExtension.RoundAs(.Amount * eRate / bRate, 2)
                    End If
                Else
                    ' In the national currency, or when no currency is known, the amount is copied
                    ' unchanged.
                    .AmountNCC = .Amount
                End If
                ' Unlike the income imports, an unknown partner code throws here. The lookup runs
                ' only when PayerName is blank.
                If String.IsNullOrWhiteSpace(.PayerName) AndAlso Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                    Dim partnerCr = BOS.Cache.Partners().GetPartnerByCode(.PartnerCode)
                    If partnerCr IsNot Nothing Then
                        .PayerName = partnerCr.Caption
                    Else
                        Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, .PartnerCode))
                    End If
                End If
                BOS.BeginTrans()
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()
                ' cashDeskCacheRow cannot be Nothing here: a blank desk stops the AndAlso, and an
                ' unknown desk already threw. The desk's counter moves forward only when this
                ' document used its NextNumIn.
                If Not String.IsNullOrWhiteSpace(.CashDesk) AndAlso .DocumentNumber.Trim = cashDeskCacheRow.NextNumIn.Trim Then
                    nextNumber = .DocumentNumber.NextDocNum
                    BOS.CS.UpdateNextNumberForCashIn(.CashDesk, nextNumber)
                End If
            End With
            CashIn = Nothing
            mLastErrorMessage = ""
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty cash-out document for the caller to fill.
    ''' </summary>
    Public Function CreateCashOut() As Exchange.CashOut _
       Implements IAccountantExcelConnector.CreateCashOut
        Return New Exchange.CashOut()
    End Function

End Class
