' Turns a bank statement XML document into an AccountStatement holding a list of StatementRow
' entries, then writes it into the bank transaction store. Parse reads header fields from the
' first child of the "entries" element, and it builds one row for each DETAIL element found under
' a DETAILS element, using StatementRow.Parse for each. Import takes a statement from Parse.
' Inside one server transaction it first calls Delete for the statement's account, currency and
' date range, then inserts one transaction per row and commits.
Imports System.Xml
Imports QuataVik.Core

Namespace GE.BankOfGeorgia

    Public Class AccountStatement
        Public Property Language As String
        Public Property AccountKey As String
        Public Property ClientKey As String
        Public Property SettlementAccount As String
        Public Property AccountNameEnglish As String
        Public Property Currency As String
        Public Property FilterDateFrom As Date
        Public Property FilterDateTo As Date
        Public Property StartingBalance As Decimal
        Public Property ClosingBalance As Decimal
        Public Property Rows As List(Of StatementRow)

#Region "Import"

        ''' <summary>
        ''' Returns Nothing unless the document has at least two child nodes and the second is named
        ''' "entries". The root is looked for at index 1, after one leading node. Each child is cast
        ''' to XmlElement in the loops, so a non-element child node such as a comment would raise
        ''' InvalidCastException.
        ''' </summary>
        Public Shared Function Parse(doc As XmlDocument) As AccountStatement

            Dim result As AccountStatement = Nothing


            If doc.ChildNodes.Count < 2 OrElse doc.ChildNodes(1).Name <> "entries" Then
                Return result
            End If

            Dim entriesNode = doc.ChildNodes(1)

            ' Header values come only from the first child of "entries". A tag that is missing
            ' leaves its property at the default value, and when a tag repeats, the last value
            ' wins.
            Dim statementNode = entriesNode.ChildNodes(0)

            result = New AccountStatement()

            For Each el As XmlElement In statementNode.ChildNodes
                Select Case el.Name
                    Case "Lang"
                        result.Language = el.InnerText
                    Case "AcctKey"
                        result.AccountKey = el.InnerText
                    Case "ClientKey"
                        result.ClientKey = el.InnerText
                    Case "AcctNo"
                        ' Mid keeps at most the first 22 characters. A shorter value is kept
                        ' whole, so a 25-character value loses its last 3 characters.
                        result.SettlementAccount = Mid(el.InnerText, 1, 22)
                    Case "Ccy"
                        result.Currency = el.InnerText
                    Case "StartDate"
                        result.FilterDateFrom = el.InnerText.DDMMYYYYToDate
                    Case "EndDate"
                        result.FilterDateTo = el.InnerText.DDMMYYYYToDate
                End Select
            Next


            ' Rows is always a list after a successful parse, possibly empty. Only DETAIL children
            ' of DETAILS elements become rows, and any other element is skipped.
            result.Rows = New List(Of StatementRow)
            For Each el As XmlElement In entriesNode.ChildNodes
                Select Case el.Name
                    Case "DETAILS"
                        For Each dtl As XmlElement In el
                            Select Case dtl.Name
                                Case "DETAIL"
                                    result.Rows.Add(StatementRow.Parse(dtl))
                            End Select
                        Next
                End Select
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns the number of rows inserted, or 0 when Rows is Nothing. CommitTrans is reached
        ''' only after Delete and every Insert have returned.
        ''' </summary>
        Public Shared Function Import(BOS As BusinessObjectsServer, statment As AccountStatement) As Integer

            BOS.BeginTrans()

            BankTransactions.BankTransaction.Delete(BOS,
                                                    statment.SettlementAccount,
                                                    statment.Currency,
                                                    statment.FilterDateFrom,
                                                    statment.FilterDateTo,
                                                    False)

            If statment.Rows IsNot Nothing Then
                For Each row In statment.Rows
                    Dim newTransaction As New BankTransactions.BankTransaction

                    With newTransaction
                        .Date = row.EntryDate
                        .Account = statment.SettlementAccount
                        ' The amounts are crossed on purpose. StatementRow.PaidIn holds EntryDbAmt
                        ' and PaidOut holds EntryCrAmt. For example, a row with EntryCrAmt 100 has
                        ' row.PaidOut = 100 and becomes a transaction with PaidIn = 100.
                        .PaidIn = row.PaidOut
                        .PaidOut = row.PaidIn
                        .Curr = statment.Currency
                        .Comment = row.Description
                        .AdditionalInfo = row.AdditionalInformation

                        ' If the credit amount is non-zero, the sender is taken as the
                        ' counterparty. Otherwise, if the debit amount is non-zero, the receiver
                        ' is used. If both are zero, the correspondent fields stay unset. If both
                        ' are non-zero, the sender wins.
                        If row.PaidOut <> 0 Then
                            .CorrespondentAccount = row.SenderAccount
                            .CorrespondentName = row.SenderName
                            .CorrespondentTaxCode = row.SenderTaxCode
                            .CorrespondentBank = row.SenderBankCode
                        ElseIf row.PaidIn <> 0 Then
                            .CorrespondentAccount = row.ReceiverAccount
                            .CorrespondentName = row.ReceiverName
                            .CorrespondentTaxCode = row.ReceiverTaxCode
                            .CorrespondentBank = row.ReceiverBankCode
                        End If


                        ' A row with no DocActualDate has an empty DocumentDate, so IsNothing is
                        ' True and the entry date is used instead.
                        If IsNothing(row.DocumentDate) Then
                            .DocumentDate = row.EntryDate
                        Else
                            .DocumentDate = row.DocumentDate.Value
                        End If

                        .OpCode = row.OperationCode
                        .DocumentNumber = row.DocumentNumber
                    End With

                    BankTransactions.BankTransaction.Insert(BOS, newTransaction)
                Next
            End If

            BOS.CommitTrans()

            Return If(statment.Rows IsNot Nothing, statment.Rows.Count, 0)
        End Function

#End Region
    End Class

    Public Class StatementRow
        Public Property EntryDate As Date
        Public Property Description As String
        Public Property AdditionalInformation As String
        Public Property PaidIn As Decimal
        Public Property PaidOut As Decimal
        Public Property Balance As Decimal


        Public Property TransactionType As String

        ''' <summary>
        ''' Stays Nothing until a DocActualDate tag is read, and Import relies on that to choose a
        ''' fallback date.
        ''' </summary>
        Public Property DocumentDate As Date? = Nothing
        Public Property DocumentNumber As String
        Public Property SenderName As String
        Public Property SenderAccount As String
        Public Property SenderTaxCode As String
        Public Property SenderBankCode As String
        Public Property SenderBankName As String

        Public Property ReceiverName As String
        Public Property ReceiverAccount As String
        Public Property ReceiverTaxCode As String
        Public Property ReceiverBankCode As String
        Public Property ReceiverBankName As String

        Public Property OperationCode As String

        Public Shared Function Parse(recordNode As XmlElement) As StatementRow
            Dim result As New StatementRow()

            ' Tags are matched by exact name, and unknown tags are ignored. If a tag appears
            ' twice, the later value overwrites the earlier one.
            For Each field As XmlElement In recordNode.ChildNodes
                Select Case field.Name
                    Case "EntryPDate"
                        result.EntryDate = field.InnerText.DDMMYYYYToDate

                    Case "EntryComment"
                        result.AdditionalInformation = field.InnerText

                    Case "DocComment"
                        result.Description = field.InnerText

                    Case "EntryDbAmt"
                        ' TryParse uses the current culture. When the text fails to parse, the
                        ' amount is set to 0 rather than raising an error, so the row imports with
                        ' a zero amount.
                        Decimal.TryParse(field.InnerText, result.PaidIn)

                    Case "EntryCrAmt"
                        Decimal.TryParse(field.InnerText, result.PaidOut)

                    Case "DocProdGroup"
                        result.OperationCode = field.InnerText

                    Case "DocActualDate"
                        result.DocumentDate = field.InnerText.DDMMYYYYToDate

                    Case "DocNo"
                        result.DocumentNumber = field.InnerText

                    Case "DocSenderName"
                        result.SenderName = field.InnerText

                    Case "DocSenderInn"
                        result.SenderTaxCode = field.InnerText

                    Case "DocSenderAcctNo"
                        ' Truncated to 22 characters in the same way as the statement's account
                        ' number, so the two stay comparable.
                        result.SenderAccount = Mid(field.InnerText, 1, 22)

                    Case "DocSenderBic"
                        result.SenderBankCode = field.InnerText

                    Case "DocSenderBicName"
                        result.SenderBankName = field.InnerText


                    Case "DocBenefName"
                        result.ReceiverName = field.InnerText

                    Case "DocBenefAcctNo"
                        result.ReceiverAccount = Mid(field.InnerText, 1, 22)

                    Case "DocBenefInn"
                        result.ReceiverTaxCode = field.InnerText

                    Case "DocBenefBic"
                        result.ReceiverBankCode = field.InnerText

                    Case "DocBenefBicName"
                        result.ReceiverBankName = field.InnerText

                End Select
            Next
            ' Fields that never appeared keep their defaults: Nothing for strings, 0 for amounts
            ' and the default Date for EntryDate.
            Return result
        End Function

    End Class

End Namespace
