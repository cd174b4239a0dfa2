' Pulls account movements from the bank's web service into BankTransaction records, and sends
' payment orders to the same service, either one at a time, as a batch of PayOrd documents or as a
' payroll batch. Each service call opens its own proxy in a Using block, points it at the fixed
' service address and authenticates with the user name, password and nonce held by the
' BusinessObjectsServer given to the constructor. That server object also supplies the partner,
' employee and own-account caches, the national currency code and data access. Import validates
' the account, fetches the movements, deletes the stored transactions for the range and then
' inserts each movement not already stored. Export turns each document or payroll line into a
' payment-order subtype chosen from the receiver account, then submits it.
Imports System.ServiceModel
Imports QuataVik.Core
Imports Microsoft.VisualBasic.CompilerServices
Imports QuataVik.Accountant.BusinessObjects.BankTransactions
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.TBCPaymentsWebService
Imports QuataVik.Accountant.BusinessObjects.TBCAccountWebService

Namespace InternetBank
    Public Class ExporterGE
        ''' <summary>
        ''' Every method uses this for service credentials, cache lookups, the national currency
        ''' code and the BankTransaction calls.
        ''' </summary>
        Private BOS As BusinessObjectsServer

        Public Sub New(BOS As BusinessObjectsServer)
            Me.BOS = BOS
        End Sub

        ''' <summary>
        ''' Returns how many movements were inserted, or 0 when the service yields none. Dates and
        ''' currency reach the bank filter unchanged.
        ''' </summary>
        Public Function ImportTransactions(Account As String, CurrCode As String, DateBegin As Date, DateEnd As Date) As Integer
            ValidateBeforeImport(Account, CurrCode, DateBegin, DateEnd)
            Dim lstResult As List(Of AccountMovementDetailIo) = LoadTransactionsFromBank(Account, CurrCode, DateBegin, DateEnd)
            Dim ImportCount As Integer = 0
            ' This runs after the fetch, so a fetch that throws leaves the stored rows for the
            ' range untouched. The final argument is passed as True.
            BankTransactions.BankTransaction.Delete(BOS, Account, CurrCode, DateBegin, DateEnd, True)

            If lstResult IsNot Nothing Then
                For Each tr In lstResult
                    ' A movement whose movementId is already stored as a TransactionID is skipped
                    ' and not counted, so repeated IDs insert only once.
                    If Not BankTransaction.ExistsByTransactionID(BOS, tr.movementId) Then
                        Dim Transaction As New BankTransaction()
                        With Transaction
                            .Date = tr.valueDate
                            .Account = tr.accountNumber
                            ' A debitCredit of 0 books the amount as paid out and any other value
                            ' books it as paid in. For example, debitCredit 0 with amount 150
                            ' gives PaidIn 0 and PaidOut 150.
                            If tr.debitCredit = 0 Then
                                .PaidIn = 0
                                .PaidOut = tr.amount.amount
                            Else
                                .PaidIn = tr.amount.amount
                                .PaidOut = 0
                            End If
                            .Curr = tr.amount.currency
                            .Comment = tr.description
                            .AdditionalInfo = tr.additionalInformation
                            .CorrespondentAccount = tr.partnerAccountNumber
                            .CorrespondentName = tr.partnerName
                            .CorrespondentTaxCode = tr.partnerTaxCode
                            .CorrespondentBank = tr.partnerBankCode
                            ' When the service marks documentDate as not supplied, the value date
                            ' stands in for the document date.
                            If tr.documentDateSpecified Then
                                .DocumentDate = tr.documentDate
                            Else
                                .DocumentDate = .Date
                            End If
                            .OpCode = tr.operationCode
                            .DocumentNumber = tr.documentNumber
                            .TransactionID = tr.movementId
                        End With
                        BankTransaction.Insert(BOS, Transaction)
                        ImportCount += 1
                    End If
                Next
            End If

            Return ImportCount
        End Function


        ''' <summary>
        ''' Only the account is checked. A blank or Nothing account passes, and the currency and
        ''' dates are not checked at all.
        ''' </summary>
        Private Sub ValidateBeforeImport(Account As String, CurrCode As String, DateBegin As Date, DateEnd As Date)
            If String.IsNullOrWhiteSpace(Account) = False Then
                ' At least six characters are needed so that Substring(4, 2) below cannot run past
                ' the end of the string.
                If Account.Length < 6 Then Throw New ASException(String.Format(Global.QuataVik.Core.Resources.InvaildFieldValue, Global.QuataVik.Core.Resources.PayerSettlAcc, Account))
                ' The fifth and sixth characters are read as the bank code. An account with TB
                ' there passes, while one with NB there throws IBUnknownBank naming NB.
                Dim BankCode As String = Account.Substring(4, 2)
                If BankCode <> "TB" Then
                    Throw New ASException(String.Format(Global.QuataVik.Core.Resources.IBUnknownBank, BankCode))
                End If
            End If
        End Sub


        ''' <summary>
        ''' Builds the movement filter from the account, currency and period, calls the movement
        ''' service and copies the resulting array into a new list.
        ''' </summary>
        Private Function LoadTransactionsFromBank(Account As String, CurrCode As String, DateBegin As Date, DateEnd As Date) As List(Of AccountMovementDetailIo)
            Dim arrResult() As AccountMovementDetailIo
            Using WebSer As New MovementService()
                WebSer.SetUrl("https://dbi.tbconline.ge/dbi/dbiService")
                WebSer.SetUsernameToken(BOS.TBCUserName, BOS.TBCPassword, BOS.TBCNonce)

                Dim Filter As New AccountMovementFilterIo()
                Filter.accountNumber = Account
                Filter.accountCurrencyCode = CurrCode
                Filter.periodFrom = DateBegin
                ' Under the generated serializer convention, the Specified flags have to be True
                ' or the two period dates are left out of the request.
                Filter.periodFromSpecified = True
                Filter.periodTo = DateEnd
                Filter.periodToSpecified = True
                ' The array is seeded with one empty element before the call, and the list below
                ' is built from whatever the call leaves in this array.
                arrResult = New AccountMovementDetailIo() {New AccountMovementDetailIo()}
                WebSer.GetAccountMovements(Filter, arrResult)
            End Using
            Dim lstResult As New List(Of AccountMovementDetailIo)
            lstResult.AddRange(arrResult)
            Return lstResult
        End Function


        ''' <summary>
        ''' Builds a single order, with its debit account filled from the payer account, and submits
        ''' it as a one-element request.
        ''' </summary>
        Public Sub ExportPaymentOrder(document As PayOrd)

            Dim ImportedPaymentOrder As PaymentOrderIo = GetPaymentOrder(document)
            ImportSinglePaymentOrder(ImportedPaymentOrder)
        End Sub


        ''' <summary>
        ''' Orders are built with batch set to True, so none carries its own debit account. The
        ''' debit account is given once for the whole batch, and the batch is named
        ''' Account_CurrCode, for example ACC_GEL.
        ''' </summary>
        Public Sub ExportBatchPaymentOrder(Account As String, CurrCode As String, PayOrders As List(Of PayOrd))
            ' Declared without an element type, so the elements are Object, which matches the
            ' Object array ImportBatchPaymentOrder takes. An empty list gives an empty array.
            Dim arrPaymentOrders(PayOrders.Count - 1)
            For i As Integer = 0 To PayOrders.Count - 1
                arrPaymentOrders(i) = GetPaymentOrder(PayOrders(i), True)
            Next

            Dim DebitAccountIdentification As New AccountIdentificationIo()
            DebitAccountIdentification.accountNumber = Account
            DebitAccountIdentification.accountCurrencyCode = CurrCode
            ImportBatchPaymentOrder(DebitAccountIdentification, Account & "_" & CurrCode, arrPaymentOrders)

        End Sub


        ''' <summary>
        ''' Picks the payment-order subtype from the receiver account and currency, then fills in
        ''' the credit account, description, debit account and amount as that subtype allows.
        ''' </summary>
        Private Function GetPaymentOrder(document As PayOrd, Optional batch As Boolean = False) As PaymentOrderIo
            Dim partnerName As String = ""
            Dim Partner As PartnersCacheRow


            ' A PartnerID of -1 means the typed ReceiverName is used as the name. Otherwise the
            ' cached partner's FullCaption is used, or its Caption when FullCaption is blank. The
            ' name stays "" if the partner is not found.
            If document.PartnerID <> -1 Then
                Partner = BOS.Cache.Partners().GetPartnerByID(document.PartnerID, True)
                If Partner IsNot Nothing Then partnerName = If(String.IsNullOrWhiteSpace(Partner.FullCaption), Partner.Caption, Partner.FullCaption)
            Else
                partnerName = document.ReceiverName
            End If

            Dim ImportedPaymentOrder As PaymentOrderIo
            Dim isTreasury As Boolean = False
            ' The receiver account must have at least six characters for Substring(4, 2). TB in
            ' the fifth and sixth places means a transfer inside the bank. It becomes a transfer
            ' to an own account when the account is in the own-account cache, and a transfer to a
            ' beneficiary otherwise.
            If document.ReceiverSettlAcc.Substring(4, 2) = "TB" Then
                If BOS.Cache.AccountInBanks().GetAccountInBankBySettlementAccount(document.ReceiverSettlAcc) IsNot Nothing Then
                    ImportedPaymentOrder = New TransferToOwnAccountPaymentOrderIo()
                Else
                    ImportedPaymentOrder = New TransferWithinBankPaymentOrderIo()
                    Dim tr As TransferWithinBankPaymentOrderIo = CType(ImportedPaymentOrder, TransferWithinBankPaymentOrderIo)
                    ' Hyphens are stripped from the tax code, so 12-345-678 becomes 12345678.
                    tr.beneficiaryTaxCode = Replace(document.ReceiverTaxCode, "-", "")
                    tr.beneficiaryName = partnerName
                End If
            ElseIf document.CurrCode = BOS.NCC() Then
                ' Within the national currency, a nine-character account starting with 1, 3 or 7
                ' is sent as a treasury code. For example, 300000000 goes this way, while a
                ' ten-character account goes to the other-bank branch.
                If document.ReceiverSettlAcc.Length = 9 AndAlso document.ReceiverSettlAcc.Substring(0, 1).Inlist("1", "3", "7") Then 'treasury
                    isTreasury = True
                    ImportedPaymentOrder = New TreasuryTransferPaymentOrderIo()
                    Dim tr As TreasuryTransferPaymentOrderIo = CType(ImportedPaymentOrder, TreasuryTransferPaymentOrderIo)
                    tr.treasuryCode = document.ReceiverSettlAcc
                Else
                    ImportedPaymentOrder = New TransferToOtherBankNationalCurrencyPaymentOrderIo()
                    Dim tr As TransferToOtherBankNationalCurrencyPaymentOrderIo = CType(ImportedPaymentOrder, TransferToOtherBankNationalCurrencyPaymentOrderIo)
                    tr.beneficiaryTaxCode = Replace(document.ReceiverTaxCode, "-", "")
                    tr.beneficiaryName = partnerName
                End If
            Else
                ' Transfers to another bank in a foreign currency are refused before any order is
                ' built.
                Throw New ASException(Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.TBCErrorTransferToOtherBankInForeignCurr)
            End If

            With ImportedPaymentOrder
                ' Treasury orders get no credit account and no description, only the treasury code
                ' set above.
                If Not isTreasury Then
                    .creditAccount = New AccountIdentificationIo() With {.accountNumber = document.ReceiverSettlAcc.Trim(), .accountCurrencyCode = document.CurrCode.Trim()}
                    .description = document.PaymentAim.Trim()
                End If
                ' Batch orders leave out the debit account because the batch request carries it
                ' once.
                If Not batch Then
                    .debitAccount = New AccountIdentificationIo() With {.accountNumber = document.PayerSettlAcc.Trim(), .accountCurrencyCode = document.CurrCode.Trim()}
                End If

                ' The Decimal sum becomes a Double, because that is the type the service's money
                ' field takes.
                .amount = New MoneyIo() With {.amount = Convert.ToDouble(document.Summ), .currency = document.CurrCode.Trim()}
            End With

            Return ImportedPaymentOrder
        End Function

        ''' <summary>
        ''' Builds one order per employee line, all in the national currency and paid into each
        ''' employee's deposit account. There is no treasury branch and no foreign-currency check.
        ''' The orders are sent as a batch named SettlementAccount_NCC.
        ''' </summary>
        Public Sub ExportWGPaymentFromAcc(WGPayment As WG_PaymentsFromAccount)

            Dim arrPaymentOrders(WGPayment.EmplList.Count - 1)
            Dim ReceiverSettlAcc As String
            For i As Integer = 0 To WGPayment.EmplList.Count - 1
                ' The employee is looked up by code, and the trimmed deposit account needs at
                ' least six characters for the bank-code test below.
                ReceiverSettlAcc = BOS.Cache.Employees().GetEmployeeByCode(WGPayment.EmplList(i).EmplCode, True).DepositAcc.Trim()
                If ReceiverSettlAcc.Substring(4, 2) = "TB" Then

                    ' Unlike GetPaymentOrder, this own-account lookup also passes the national
                    ' currency code.
                    If BOS.Cache.AccountInBanks().GetAccountInBankBySettlementAccount(ReceiverSettlAcc, BOS.NCC()) IsNot Nothing Then
                        arrPaymentOrders(i) = New TransferToOwnAccountPaymentOrderIo()
                    Else
                        arrPaymentOrders(i) = New TransferWithinBankPaymentOrderIo()
                        CType(arrPaymentOrders(i), TransferWithinBankPaymentOrderIo).beneficiaryName = WGPayment.EmplList(i).EmplName
                    End If
                Else
                    arrPaymentOrders(i) = New TransferToOtherBankNationalCurrencyPaymentOrderIo()
                    CType(arrPaymentOrders(i), TransferToOtherBankNationalCurrencyPaymentOrderIo).beneficiaryName = WGPayment.EmplList(i).EmplName
                End If
                With CType(arrPaymentOrders(i), PaymentOrderIo)
                    .creditAccount = New AccountIdentificationIo() With {.accountNumber = ReceiverSettlAcc, .accountCurrencyCode = BOS.NCC()}
                    ' SummaR goes through RoundAs(2) before it is converted to Double. Every line
                    ' shares the payment's Comment as its description.
                    .amount = New MoneyIo() With {.amount = Convert.ToDouble(WGPayment.EmplList(i).SummaR.RoundAs(2)), .currency = BOS.NCC()}
                    .description = WGPayment.Comment.Trim()
                End With

            Next

            Dim DebitAccountIdentification As New AccountIdentificationIo()
            DebitAccountIdentification.accountNumber = WGPayment.SettlementAccount
            DebitAccountIdentification.accountCurrencyCode = BOS.NCC()
            ImportBatchPaymentOrder(DebitAccountIdentification, WGPayment.SettlementAccount & "_" & BOS.NCC(), arrPaymentOrders)
        End Sub


        ''' <summary>
        ''' Wraps the one order in a single-element array, because the request type takes an array.
        ''' </summary>
        Private Sub ImportSinglePaymentOrder(PaymentOrder As PaymentOrderIo)

            Using WebSer As New PaymentService()
                WebSer.SetUrl("https://dbi.tbconline.ge/dbi/dbiService")
                WebSer.SetUsernameToken(BOS.TBCUserName, BOS.TBCPassword, BOS.TBCNonce)

                Dim Request As New ImportSinglePaymentOrdersRequestIo()
                Request.singlePaymentOrder = New PaymentOrderIo() {PaymentOrder}
                WebSer.ImportSinglePaymentOrders(Request)
            End Using

        End Sub


        ''' <summary>
        ''' Each element must be a PaymentOrderIo, or the CType below throws. The request array is
        ''' sized to match the input, so empty input sends an empty batch.
        ''' </summary>
        Private Sub ImportBatchPaymentOrder(DebitAccountIdentification As AccountIdentificationIo, BatchName As String, PaymentOrders() As Object)

            Using WebSer As New PaymentService()
                WebSer.SetUrl("https://dbi.tbconline.ge/dbi/dbiService")
                WebSer.SetUsernameToken(BOS.TBCUserName, BOS.TBCPassword, BOS.TBCNonce)

                Dim Request As New ImportBatchPaymentOrderRequestIo()
                Request.debitAccountIdentification = DebitAccountIdentification
                Request.batchName = BatchName
                ReDim Request.paymentOrder(PaymentOrders.Count() - 1)

                For i As Integer = 0 To PaymentOrders.Count() - 1
                    Request.paymentOrder(i) = CType(PaymentOrders(i), PaymentOrderIo)
                    ' Positions are rewritten as 0, 1, 2 and so on in list order, replacing any
                    ' value set earlier.
                    Request.paymentOrder(i).position = i
                Next

                WebSer.ImportBatchPaymentOrder(Request)
            End Using

        End Sub


        ''' <summary>
        ''' Authenticates with the credentials currently stored on the server object and sends the
        ''' new password. Those stored values are not updated here.
        ''' </summary>
        Public Sub ChangePassword(NewPassword As String)

            Using WebSer As New ChangePasswordService()
                WebSer.SetUrl("https://dbi.tbconline.ge/dbi/dbiService")
                WebSer.SetUsernameToken(BOS.TBCUserName, BOS.TBCPassword, BOS.TBCNonce)
                WebSer.ChangePassword(NewPassword)
            End Using

        End Sub

    End Class
End Namespace
