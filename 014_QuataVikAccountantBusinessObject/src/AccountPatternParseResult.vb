''' <summary>
''' Holds one account and its root account, with read-only flag, row number and error text.
''' </summary>
Public Class AccountPatternParseResult
    Public Account As String = ""
    Public RootAccount As String = ""
    Public IsReadOnly As Boolean = False
    Public Rownum As Integer = 0
    Public ErrorText As String = ""
End Class
