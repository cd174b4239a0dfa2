' Reads a CartuBank account statement from an XML document and writes its lines into the bank
' transaction store. Parse builds an AccountStatement from the header elements and hands each
' StatementItem element to StatementRow.Parse. Import then replaces every stored transaction for
' the statement's account, currency and date range with the parsed rows. Parse must run first,
' because Import relies on the Account, Currency, StartDate, EndDate and Rows that Parse fills.
Imports System.Xml
Imports QuataVik.Core

Namespace GE.CartuBank
    Public Class AccountStatement

        Property AccountFriendlyName As String
        Property AccountType As String
        Property Account As String
        Property AccountName As String
        Property Currency As String
        Property StartDate As Date
        Property EndDate As Date
        Property StartingBalance As Decimal
        Property ClosingBalance As Decimal

        Property Rows As List(Of StatementRow)

        ''' <summary>
        ''' Returns Nothing unless the document's child at index 1 is named AccountStatement. The
        ''' header fields come from that node's first child, and the rows come from its direct
        ''' children.
        ''' </summary>
        Public Shared Function Parse(doc As Xml.XmlDocument) As AccountStatement
            Dim result As AccountStatement = Nothing


            If doc.ChildNodes.Count >= 2 AndAlso doc.ChildNodes(1).Name = "AccountStatement" Then
                Dim AccountStatementNode As XmlNode = doc.ChildNodes(1)
                Dim BusinessObjectNode = AccountStatementNode.ChildNodes(0)

                                    result = New AccountStatement
' Each child is cast to XmlElement, so a non-element child such as a comment makes CType throw.
' Element names not listed below are skipped.
for each node in BusinessObjectNode.ChildNodes
dim e1 as Xml.XmlElement = CType(node, Xml.XmlElement)
select case e1.Name
case "AccountFriendlyName"
result.AccountFriendlyName=e1.InnerText
case "AccountType"
result.AccountType=e1.InnerText
case "AccountNo"
result.Account=e1.InnerText
case "AccountName"
' Mid keeps at most the first 22 characters, and a shorter name passes through unchanged.
result.AccountName=Mid(e1.InnerText,1,22)
case "Currency"
result.Currency=e1.InnerText
case "FilterDateFrom"
result.StartDate = e1.InnerText.DDMMYYYYToDate
case "FilterDateTo"
result.EndDate = e1.InnerText.DDMMYYYYToDate
End Select
next
result.Rows=new List(Of StatementRow)
for each node in AccountStatementNode.ChildNodes 
dim e1 as Xml.XmlElement = CType(node, Xml.XmlElement)
if e1.Name="StatementItem" then
    result.Rows.Add(StatementRow.Parse(e1))
end if
next

End If
Return result
            End Function

        ''' <summary>
        ''' The delete and the inserts share one BeginTrans/CommitTrans pair, so importing the same
        ''' period again replaces its rows instead of duplicating them. Returns the number of parsed
        ''' rows, or 0 when Rows is Nothing.
        ''' </summary>
        Public Shared Function Import(BOS As BusinessObjectsServer, statment As AccountStatement) As Integer

            BOS.BeginTrans()
            BusinessObjects.BankTransactions.BankTransaction.Delete(BOS, statment.Account, statment.Currency, statment.StartDate, statment.EndDate, False)
            If Not statment.Rows Is Nothing Then

                For Each one In statment.Rows
                    Dim t As New BankTransactions.BankTransaction
                    With t
                        .Date = one.EntryDate
                        .Account = statment.Account
                        .PaidIn = one.PaidIn
                        .PaidOut = one.PaidOut
                        .Curr = statment.Currency
                        .Comment = one.Description
                        .AdditionalInfo = one.AdditionalInformation
                        ' The correspondent fields are blanked in both branches, and a row whose
                        ' PaidIn and PaidOut are both zero leaves them unset.
                        If one.PaidOut <> 0 Then
                            .CorrespondentAccount = ""
                            .CorrespondentName = ""
                            .CorrespondentTaxCode = ""
                            .CorrespondentBank = ""
                        ElseIf one.PaidIn <> 0 Then
                            .CorrespondentAccount = ""
                            .CorrespondentName = ""
                            .CorrespondentTaxCode = ""
                            .CorrespondentBank = ""
                        End If

                        ' The entry date also serves as the document date, and OpCode and
                        ' DocumentNumber stay empty.
                        .DocumentDate = one.EntryDate
                        .OpCode = ""
                        .DocumentNumber = ""
                    End With
                    BusinessObjects.BankTransactions.BankTransaction.Insert(BOS, t)
                Next
            End If

            BOS.CommitTrans()
            If statment.Rows IsNot Nothing Then
                Return statment.Rows.Count
            Else
                Return 0
            End If
        End Function
    End Class
End Namespace
