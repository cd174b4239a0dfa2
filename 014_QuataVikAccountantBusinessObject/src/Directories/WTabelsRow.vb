' Holds one row keyed by Code, with a caption, year, decimal hours, twelve integer month values,
' an auto-check flag and a version. Matched lets generic update code find the row by its Code.
Imports QuataVik.Core
Namespace Directories
#Region "WTabels Class"
    Public Class WTabelsRow
        Implements IMatchedUpdateKey

        Public Property Code As String = ""
        Public Property Caption As String = ""
        Public Property Year As Integer
        Public Property Hours As Decimal
        Public Property Month1 As Integer
        Public Property Month2 As Integer
        Public Property Month3 As Integer
        Public Property Month4 As Integer
        Public Property Month5 As Integer
        Public Property Month6 As Integer
        Public Property Month7 As Integer
        Public Property Month8 As Integer
        Public Property Month9 As Integer
        Public Property Month10 As Integer
        Public Property Month11 As Integer
        Public Property Month12 As Integer
        Public Property AutoCheck As Boolean
        Public Property Version As Integer
        ''' <summary>
        ''' TS starts as an eight-byte zero array rather than Nothing.
        ''' </summary>
        Public TS As Byte() = New Byte(7) {}

        Public Function Matched(Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            ' DirectCast throws for a non-String key; a Nothing key matches an empty Code.
            Return DirectCast(Key, String) = Code
        End Function
    End Class
#End Region
End Namespace
