' Holds one row of an HR operations journal report, with document, employee, department, position,
' code, amount and comment fields, and identifies the row by its Base document Guid when matched
' against a key.
Namespace Reports

Public Class HROperationsJournalRow
    Implements QuataVik.Core.IMatchedUpdateKey

    Public Property [Date] As Date

    Public Property DocNum As String = ""

    Public Property Base As Guid
    Public Property fDocType As DocumentType
    Public Property DocType As String = ""

    Public Property EmplID As Integer
    Public Property EmplCode As String = ""
    Public Property EmplCaption As String = ""

    Public Property Department As String = ""
    Public Property DepartmentCaption As String = ""
    Public Property Position As String = ""
    Public Property PositionCaption As String = ""

    Public Property FHCode As String = ""
    Public Property FHCaption As String = ""
    Public Property Summ As Decimal = 0
    Public Property Comment As String = ""

    ''' <summary>
    ''' Matches when the key equals Base, so rows are identified by document. The key must be a
    ''' Guid; any other type makes CType throw.
    ''' </summary>
    Public Function Matched(key As Object) As Boolean Implements Core.IMatchedUpdateKey.Matched
        Return CType(key, Guid) = Base
    End Function

End Class
End Namespace
