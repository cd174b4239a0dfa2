' Holds one report filter row: a filter name, debit and credit text, and a Boolean condition flag.
Namespace Reports
    Public Class FilterGridRow

        Public Property FilterName As String

        Public Property Debit As String
        Public Property Condition As Boolean
        Public Property Credit As String

        ''' <summary>
        ''' Sets every string to empty rather than Nothing, and the condition to False, for a blank
        ''' row.
        ''' </summary>
        Public Sub New()
            FilterName = ""
            Debit = ""
            Condition = False
            Credit = ""
        End Sub

    End Class
End Namespace
