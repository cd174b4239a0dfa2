' Reads a ProCredit payment statement from an XML document and loads it into the bank transaction
' store. Parse takes the account, currency and period from a short-info element, and hands each
' PMTINFO element to StatementRow.Parse. Import decides for each row whether the statement account
' is the credit side or the debit side, which sets the amount direction and the correspondent.
' Stored rows for the same account, currency and period are replaced. Any MatchedDocument link on
' an equal old row is carried over to its new copy.
Imports System.Xml
Imports QuataVik.Core

Namespace GE.ProCredit
    Public Class AccountStatement

        Property Account As String
        Property Currency As String
        Property StartDate As Date
        Property EndDate As Date

        Property Rows As List(Of StatementRow)

        ''' <summary>
        ''' Returns Nothing unless the document's child at index 1 is PMTTRN and that node's child
        ''' at index 1 is PMT. The first child of PMT holds the header, and each PMT child named
        ''' PMTINFO becomes a row.
        ''' </summary>
        Public Shared Function Parse(doc As Xml.XmlDocument) As AccountStatement
            Dim result As AccountStatement = Nothing


            If doc.ChildNodes.Count >= 2 AndAlso doc.ChildNodes(1).Name = "PMTTRN" Then
                Dim PMTTRNNode As XmlNode = doc.ChildNodes(1)
                If PMTTRNNode.ChildNodes.Count >= 2 AndAlso PMTTRNNode.ChildNodes(1).Name = "PMT" Then
                    Dim BusinessObjectNode = PMTTRNNode.ChildNodes(1)
                    Dim ShortInfo = BusinessObjectNode.ChildNodes(0)

                    result = New AccountStatement
                    For Each node In ShortInfo.ChildNodes
                        Dim e1 As Xml.XmlElement = CType(node, Xml.XmlElement)
                        Select Case e1.Name
                            Case "ACCOUNT"
                                ' The account is cut to 22 characters, the same length Import
                                ' compares the credit and debit accounts against.
                                result.Account = Mid(e1.InnerText, 1, 22)
                            Case "CCY"
                                result.Currency = e1.InnerText
                            Case "START_DATE"
                                result.StartDate = e1.InnerText.DDMMYYYYToDate
                            Case "END_DATE"
                                result.EndDate = e1.InnerText.DDMMYYYYToDate
                        End Select
                    Next
                    result.Rows = New List(Of StatementRow)
                    For Each node In BusinessObjectNode.ChildNodes
                        Dim e1 As Xml.XmlElement = CType(node, Xml.XmlElement)
                        If e1.Name = "PMTINFO" Then
                            result.Rows.Add(StatementRow.Parse(e1))
                        End If
                    Next
                End If
            End If
            Return result
        End Function

        Public Shared Function Import(BOS As BusinessObjectsServer, statement As AccountStatement) As Integer

            ' The old rows are loaded before the delete so that their MatchedDocument links can
            ' still be copied onto the re-inserted rows.
            Dim oldRows = BusinessObjects.BankTransactions.BankTransaction.LoadList(BOS, statement.Account, statement.Currency, statement.StartDate, statement.EndDate)
            BOS.BeginTrans()
            BusinessObjects.BankTransactions.BankTransaction.Delete(BOS, statement.Account, statement.Currency, statement.StartDate, statement.EndDate, False)
            If Not statement.Rows Is Nothing Then
                For Each one In statement.Rows
                    Dim t As New BankTransactions.BankTransaction
                    With t
                        .TransactionID = one.ID.Trim
                        .Date = one.DocDate
                        .Account = statement.Account
                        ' The row counts as paid in when the first 22 characters of its credit
                        ' account equal the statement account and its credit currency matches. For
                        ' example, with Account A and Credit equal to A followed by a currency
                        ' suffix, Left returns A. If neither side matches, PaidIn, PaidOut and the
                        ' correspondent fields are left unset.
                        If Left(one.Credit, 22) = statement.Account AndAlso one.CreditCurrency = statement.Currency Then
                            .PaidIn = one.Amount
                            .CorrespondentAccount = Left(one.SenderAccount, 22)
                            .CorrespondentName = one.SenderAccountName
                            .CorrespondentTaxCode = one.SenderTaxCode
                            .CorrespondentBank = one.SenderBankCode
                        ElseIf Left(one.Debit, 22) = statement.Account AndAlso one.DebitCurrency = statement.Currency Then
                            ' The amount is taken as an absolute value, so PaidOut is stored as a
                            ' positive number whatever its sign in the row.
                            .PaidOut = Math.Abs(one.Amount)
                            .CorrespondentAccount = Left(one.ReceiverAccount, 22)
                            .CorrespondentName = one.ReceiverAccountName
                            .CorrespondentTaxCode = one.ReceiverTaxCode
                            .CorrespondentBank = one.ReceiverBankCode
                        End If

                        ' The currency comes from the row itself, not from the statement header.
                        .Curr = one.Currency
                        ' Comment keeps only the first 140 characters, while AdditionalInfo keeps
                        ' the full description.
                        .Comment = Left(one.Description, 140)
                        .AdditionalInfo = one.Description

                        ' When the row has no document date of its own, the booking date is used.
                        If IsNothing(one.DocDateInDoc) Then
                            .DocumentDate = one.DocDate
                        Else
                            .DocumentDate = one.DocDateInDoc
                        End If

                        .OpCode = one.OpCode
                        .DocumentNumber = one.DocNum


                        ' Only old rows that carry a MatchedDocument are checked, and the first
                        ' one matching on all six fields wins. Old rows are never removed from the
                        ' list, so duplicate new rows can take the same link.
                        For Each o In oldRows
                            If o.MatchedDocument.HasValue Then
                                If o.TransactionID = .TransactionID AndAlso o.Date = .Date AndAlso o.Comment = .Comment AndAlso o.PaidIn = .PaidIn AndAlso o.PaidOut = .PaidOut AndAlso o.CorrespondentAccount = .CorrespondentAccount Then
                                    .MatchedDocument = o.MatchedDocument
                                    Exit For
                                End If
                            End If
                        Next
                    End With
                    BusinessObjects.BankTransactions.BankTransaction.Insert(BOS, t)
                Next
            End If

            BOS.CommitTrans()
            ' The count returned is the number of parsed rows, including any whose direction was
            ' not recognised.
            If statement.Rows IsNot Nothing Then
                Return statement.Rows.Count
            Else
                Return 0
            End If


        End Function
    End Class
End Namespace
