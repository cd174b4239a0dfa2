' Holds one document-log report row: the log entry's fields, the joined document's fields, and
' decoded display text beside the raw codes. String properties default to empty, so unset text is
' never Nothing. Through IMatchedUpdateKey, Matched compares an update key with ISN.
#Region "Namespaces"
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
#End Region


Namespace Reports
  Public Class DocLogsRow
    Implements IMatchedUpdateKey

#Region "Data Colums"
        Public Property [Date] As Date
        Public Property UserID As Short
        Public Property UserName As String = ""
        Public Property State As Byte
        Public Property StateName As String = ""
        Public Property Op As DocumentLogOp
        Public Property OpName As String = ""
        Public Property Comment As String = ""
        Public Property CompName As String = ""
        Public Property ISN As Guid
        Public Property DocDate As Date
        Public Property OrderNum As Integer
        Public Property DocNum As String = ""
        Public Property fDocType As DocumentType
        Public Property DocType As String = ""
        Public Property CurrCode As String = ""
        Public Property Summ As Decimal
        Public Property DocComment As String = ""
#End Region

#Region "MatchKey"
    ''' <summary>
    ''' Key must be a Guid, or CType throws. All log rows of the same document share ISN, so one key
    ''' matches each of them.
    ''' </summary>
    Public Function Matched(ByVal Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return CType(Key, Guid) = ISN
    End Function
#End Region
  End Class

End Namespace
