' Turns one statement record from an XML document into a StatementRow whose properties hold its
' dates, texts and amounts. Parse walks the record's child elements once. It matches each element
' by its literal prefixed name and copies its text into the matching property. Dates go through
' the DDMMYYYYToDate extension and amounts through ParseAmount. Properties whose element is
' missing keep their type's default value.
Imports System.Xml
Imports QuataVik.Core

Namespace GE.TBC
    Public Class StatementRow
        Public Property [Date] As Date
        Public Property Description As String
        Public Property AdditionalInformation As String
        Public Property PaidIn As Decimal
        Public Property PaidOut As Decimal
        Public Property Balance As Decimal
        Public Property TransactionType As String
        Public Property DocumentDate As Date
        Public Property DocumentNumber As String
        Public Property PartnerAccountNumber As String
        Public Property PartnerName As String
        Public Property PartnerTaxCode As String
        Public Property PartnerBankCode As String
        Public Property PartnerBankName As String
        Public Property TaxpayerCode As String
        Public Property TaxpayerName As String
        Public Property OperationCode As String

        ''' <summary>
        ''' Every child node is cast to XmlElement, so the record is expected to hold only elements.
        ''' Names are compared as written, prefix included, so an element in the same namespace
        ''' under another prefix is skipped, as is any name not listed. If a name appears twice, the
        ''' last occurrence wins.
        ''' </summary>
        Public Shared Function Parse(ByVal recordNode As XmlElement) As StatementRow
            Dim rowInfo As New StatementRow
            For Each node As XmlElement In recordNode.ChildNodes
                Select Case node.Name
                    Case "gemini:Date"
                        rowInfo.Date = node.InnerText.DDMMYYYYToDate()
                    Case "gemini:Description"
                        rowInfo.Description = node.InnerText
                    Case "gemini:AdditionalInformation"
                        rowInfo.AdditionalInformation = node.InnerText
                    Case "gemini:PaidIn"
                        ' Empty text leaves the amount at 0; other text that is not a number in
                        ' the current culture's format raises a FormatException.
                        rowInfo.PaidIn = ParseAmount(node.InnerText)
                    Case "gemini:PaidOut"
                        rowInfo.PaidOut = ParseAmount(node.InnerText)
                    Case "gemini:Balance"
                        rowInfo.Balance = ParseAmount(node.InnerText)
                    Case "gemini:TransactionType"
                        rowInfo.TransactionType = node.InnerText
                    Case "gemini:DocumentDate"
                        rowInfo.DocumentDate = node.InnerText.DDMMYYYYToDate()
                    Case "gemini:DocumentNumber"
                        rowInfo.DocumentNumber = node.InnerText
                    Case "gemini:PartnerAccountNumber"
                        rowInfo.PartnerAccountNumber = node.InnerText
                    Case "gemini:PartnerName"
                        rowInfo.PartnerName = node.InnerText
                    Case "gemini:PartnerBankCode"
                        rowInfo.PartnerBankCode = node.InnerText
                    Case "gemini:PartnerBankName"
                        rowInfo.PartnerBankName = node.InnerText
                    Case "gemini:TaxpayerName"
                        rowInfo.TaxpayerName = node.InnerText
                    Case "gemini:TaxpayerCode"
                        rowInfo.TaxpayerCode = node.InnerText
                    Case "gemini:OperationCode"
                        rowInfo.OperationCode = node.InnerText
                    Case "gemini:PartnerTaxCode"
                        rowInfo.PartnerTaxCode = node.InnerText
                End Select
            Next
            Return rowInfo
        End Function

        ''' <summary>
        ''' Text that is only whitespace counts as empty, so "  " gives 0. Other text goes to
        ''' Decimal.Parse with the current culture and the default number style, which allows group
        ''' separators. Under an English (US) culture, "1,234.50" yields 1234.50.
        ''' </summary>
        Friend Shared Function ParseAmount(ByVal text As String) As Decimal
            If String.IsNullOrWhiteSpace(text) Then Return 0D
            Return Decimal.Parse(text)
        End Function

    End Class
End Namespace
