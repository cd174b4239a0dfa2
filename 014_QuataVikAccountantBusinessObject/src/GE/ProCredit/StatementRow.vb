' Builds one payment of a ProCredit statement from the XML element of that payment: each child
' element whose tag is known sets one property, and any other tag is passed over. A tag that is
' missing leaves its property at Nothing, 0 or Date.MinValue, and a tag given twice keeps its last
' value.
Imports System.Xml
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.GE.ProCredit

Namespace GE.ProCredit

    Public Class StatementRow
        Public Property ID As String
        Public Property Currency As String
        Public Property Amount As Decimal
        Public Property Description As String
        Public Property DocNum As String
        ''' <summary>
        ''' The document's own date (DOC_DATE_IN_DOC), while DocDate holds the statement's DOC_DATE.
        ''' </summary>
        Public Property DocDateInDoc As Date
        Public Property DocDate As Date
        Public Property OpCode As String
        Public Property Debit As String
        Public Property DebitCurrency As String
        Public Property Credit As String
        Public Property CreditCurrency As String
        Public Property SenderAccount As String
        Public Property SenderAccountName As String
        Public Property SenderBankCode As String
        Public Property SenderTaxCode As String
        Public Property ReceiverAccount As String
        Public Property ReceiverAccountName As String
        Public Property ReceiverBankCode As String
        Public Property ReceiverTaxCode As String

        Public Shared Function Parse(recordNode As System.Xml.XmlElement) As StatementRow
            Dim result As New StatementRow

            ' Children are read in any order, so the record's layout need not match the property
            ' order.
            For Each fld As System.Xml.XmlElement In recordNode.ChildNodes
                Select Case fld.Name
                    Case "ID"
                        ' Kept as written, untrimmed: " 9001 " stays with its spaces.
                        result.ID = fld.InnerText
                    Case "DOC_DATE"
                        ' Reads day first: "05/03/2024" gives 5 March 2024.
                        result.DocDate = fld.InnerText.DDMMYYYYToDate()
                    Case "CCY"
                        result.Currency = fld.InnerText
                    Case "AMOUNT"
                        ' Read in the current culture. Text that doesn't read as a number leaves
                        ' Amount at 0, and a sign is kept, so "-100" gives -100.
                        Decimal.TryParse(fld.InnerText, result.Amount)
                    Case "DESCRIP"
                        result.Description = fld.InnerText
                    Case "DOC_NUM"
                        result.DocNum = fld.InnerText
                    Case "DOC_DATE_IN_DOC"
                        result.DocDateInDoc = fld.InnerText.DDMMYYYYToDate()
                    Case "OP_CODE"
                        result.OpCode = fld.InnerText
                    Case "DEBIT"
                        ' The first 22 characters are the account and the last 3 its currency. For
                        ' example, "GE29TB7777777777777777GEL" gives "GE29TB7777777777777777" and
                        ' "GEL".
                        result.Debit = Mid(fld.InnerText, 1, 22)
                        result.DebitCurrency = Right(fld.InnerText, 3)
                    Case "CREDIT"
                        result.Credit = Mid(fld.InnerText, 1, 22)
                        result.CreditCurrency = Right(fld.InnerText, 3)
                    Case "SENDER_ACC"
                        ' Only the account is kept, cut to 22 characters; a value of 22 characters
                        ' or fewer stays whole.
                        result.SenderAccount = Mid(fld.InnerText, 1, 22)
                    Case "SENDER_ACC_NAME"
                        result.SenderAccountName = fld.InnerText
                    Case "SENDER_BANK_CODE"
                        result.SenderBankCode = fld.InnerText
                    Case "SENDER_TAX_CODE"
                        result.SenderTaxCode = fld.InnerText
                    Case "RECEIVER_ACC"
                        result.ReceiverAccount = Mid(fld.InnerText, 1, 22)
                    Case "RECEIVER_ACC_NAME"
                        result.ReceiverAccountName = fld.InnerText
                    Case "RECEIVER_BANK_CODE"
                        result.ReceiverBankCode = fld.InnerText
                    Case "RECEIVER_TAX_CODE"
                        result.ReceiverTaxCode = fld.InnerText
                End Select
            Next

            Return result
        End Function

    End Class

End Namespace
