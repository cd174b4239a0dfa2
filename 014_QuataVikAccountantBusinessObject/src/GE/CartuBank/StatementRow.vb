Imports QuataVik.Core

Namespace GE.CartuBank
    ''' <summary>
    ''' One StatementItem entry. Child elements with other names are ignored.
    ''' </summary>
    Public Class StatementRow

        Property EntryDate As Date

        Property Description As String
        Property AdditionalInformation As String

        Property PaidIn As Decimal

        Property PaidOut As Decimal

        Property Balance As Decimal


        ''' <summary>
        ''' Fills a new row from the element's direct children, matched by exact, case-sensitive
        ''' name; a field with no matching child keeps its default, and a repeated name means the
        ''' last child wins.
        ''' </summary>
        Public Shared Function Parse(recordNode As Xml.XmlElement) As StatementRow
            Dim s As New StatementRow
            For Each o In recordNode.ChildNodes
                ' Every child node must be an element, because the cast fails on any other node
                ' type.
                Dim e = CType(o, Xml.XmlElement)
                Select Case e.Name
                    Case "Date"
                        s.EntryDate = e.InnerText.DDMMYYYYToDate()
                    Case "Description"
                        s.Description = e.InnerText
                    Case "AdditionalInformation"
                        s.AdditionalInformation = e.InnerText
                    Case "PaidIn"
                        ' Parsed with the current culture. Empty or unreadable text leaves the
                        ' amount at 0.
                        Decimal.TryParse(e.InnerText, s.PaidIn)
                    Case "PaidOut"
                        ' Same rule as PaidIn; on failure TryParse writes 0 back through the
                        ' property, overwriting any earlier value.
                        Decimal.TryParse(e.InnerText, s.PaidOut)
                    Case "Balance"
                        Decimal.TryParse(e.InnerText, s.Balance)
                End Select
            Next
            ' The row is returned even when no child matched.
            Return s

        End Function

    End Class
End Namespace
