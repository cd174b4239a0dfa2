' Holds one document row with its date, number, type, amount, partner, comment and state, plus a
' flag saying whether it is already matched; it is a plain data carrier with no behavior.
Imports QuataVik.Accountant.BusinessObjects.Resources

Namespace InternetBank

    Public Class CorrespondentDocumentRow

        Public Property ISN As Guid
        Public Property [Date] As DateTime
        ''' <summary>
        ''' String properties start as empty strings, so a row that is never filled returns "" for
        ''' them rather than Nothing.
        ''' </summary>
        Public Property DocNum As String = ""
        Public Property fDocType As DocumentType
        Public Property DocType As String = ""
        Public Property Summ As Decimal
        Public Property PartID As Integer
        Public Property PartCode As String = ""
        Public Property PartName As String = ""
        Public Property Comment As String = ""
        Public Property fDocState As Byte
        Public Property DocState As String = ""
        Public Property IsAlreadyMatched As Boolean = False

    End Class

End Namespace
