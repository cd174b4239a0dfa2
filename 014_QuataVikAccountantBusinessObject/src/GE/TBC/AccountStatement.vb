' Turns a bank statement XML document into an AccountStatement and writes its records into the
' bank-transactions store. Parse reads header fields from the statement element's first child and
' builds one StatementRow per Record element. Import then deletes the stored transactions for the
' statement's account, currency and date range and inserts the parsed rows, all inside one
' transaction. Parse must run first, because Import reads Account, Currency, the filter dates and
' Rows from its result.
Imports System.Xml
Imports QuataVik.Core

Namespace GE.TBC

    ''' <summary>
    ''' One parsed statement, holding its header values and its records in document order.
    ''' </summary>
    Public Class AccountStatement

        Public Property AccountFriendlyName As String
        Public Property AccountType As String
        Public Property Account As String
        Public Property AccountNameGeorgian As String
        Public Property AccountNameEnglish As String
        Public Property Currency As String
        Public Property FilterDateFrom As Date
        Public Property FilterDateTo As Date
        Public Property StartingBalance As Decimal
        Public Property ClosingBalance As Decimal
        ''' <summary>
        ''' Parse fills this with one entry per Record element, or leaves it an empty list when
        ''' there are none.
        ''' </summary>
        Public Property Rows As List(Of StatementRow)

        ''' <summary>
        ''' Returns Nothing when the document has fewer than two top-level children or the second
        ''' one is not the statement element. The first top-level child is never read.
        ''' </summary>
        Public Shared Function Parse(doc As System.Xml.XmlDocument) As AccountStatement
            Dim result As AccountStatement = Nothing
            If doc.ChildNodes.Count < 2 OrElse doc.ChildNodes(1).Name <> "gemini:AccountStatement" Then
                Return result
            End If
            Dim body As XmlNode = doc.ChildNodes(1)
            ' The header must be the statement's first child. Fields are matched by qualified
            ' name, so unknown elements are ignored and a missing field keeps its default value.
            Dim header As XmlNode = body.ChildNodes(0)
            result = New AccountStatement

            For Each fld As System.Xml.XmlElement In header.ChildNodes
                Select Case fld.Name
                    Case "gemini:AccountFriendlyName"
                        result.AccountFriendlyName = fld.InnerText
                    Case "gemini:AccountType"
                        result.AccountType = fld.InnerText
                    Case "gemini:AccountNo"
                        result.Account = fld.InnerText
                    Case "gemini:AccountNameGeorgian"
                        result.AccountNameGeorgian = fld.InnerText
                    Case "gemini:AccountNameEnglish"
                        result.AccountNameEnglish = fld.InnerText
                    Case "gemini:Currency"
                        result.Currency = fld.InnerText
                    Case "gemini:FilterDateFrom"
                        result.FilterDateFrom = fld.InnerText.DDMMYYYYToDate()
                    Case "gemini:FilterDateTo"
                        result.FilterDateTo = fld.InnerText.DDMMYYYYToDate()
                    Case "gemini:StartingBalance"
                        ' Parsed as the rows' amounts are: empty text leaves the balance at 0.
                        result.StartingBalance = StatementRow.ParseAmount(fld.InnerText)
                    Case "gemini:ClosingBalance"
                        result.ClosingBalance = StatementRow.ParseAmount(fld.InnerText)
                End Select
            Next

            result.Rows = New List(Of StatementRow)
            ' This scans every child of the statement again, including the header, but only
            ' elements named Record become rows.
            For Each row As System.Xml.XmlElement In body.ChildNodes
                Select Case row.Name
                    Case "gemini:Record"
                        result.Rows.Add(StatementRow.Parse(row))
                End Select
            Next


            Return result
        End Function

        ''' <summary>
        ''' Returns the count of all parsed rows, including skipped ones. For example, five rows of
        ''' which two are Rounding give three inserts and a result of 5.
        ''' </summary>
        Public Shared Function Import(BOS As BusinessObjectsServer, statment As AccountStatement) As Integer
            ' The delete and all the inserts share this transaction, and CommitTrans runs only
            ' after the last insert.
            BOS.BeginTrans()
            ' This runs even when Rows is Nothing, so such a statement only clears the matching
            ' period.
            QuataVik.Accountant.BusinessObjects.BankTransactions.BankTransaction.Delete(BOS, statment.Account, statment.Currency,
                                                                                statment.FilterDateFrom, statment.FilterDateTo, False)
            If statment.Rows IsNot Nothing Then
                For Each row As StatementRow In statment.Rows
                    ' Reevaluation and Rounding rows are never stored. The comparison is exact and
                    ' case-sensitive.
                    If row.Description <> "Reevaluation" AndAlso row.Description <> "Rounding" Then
                        Dim tran As New QuataVik.Accountant.BusinessObjects.BankTransactions.BankTransaction
                        tran.Date = row.Date
                        tran.Account = statment.Account
                        tran.PaidIn = row.PaidIn
                        tran.PaidOut = row.PaidOut
                        tran.Curr = statment.Currency
                        tran.Comment = row.Description
                        tran.AdditionalInfo = row.AdditionalInformation
                        tran.CorrespondentAccount = row.PartnerAccountNumber
                        tran.CorrespondentName = row.PartnerName
                        tran.CorrespondentTaxCode = row.PartnerTaxCode
                        tran.CorrespondentBank = row.PartnerBankCode
                        tran.DocumentDate = row.DocumentDate
                        tran.OpCode = row.OperationCode
                        tran.DocumentNumber = row.DocumentNumber

                        QuataVik.Accountant.BusinessObjects.BankTransactions.BankTransaction.Insert(BOS, tran)

                    End If
                Next
            End If
            BOS.CommitTrans()

            If statment.Rows IsNot Nothing Then
                Return statment.Rows.Count
            End If
            ' Reached only when Rows is Nothing.
            Return 0
        End Function


    End Class

End Namespace
