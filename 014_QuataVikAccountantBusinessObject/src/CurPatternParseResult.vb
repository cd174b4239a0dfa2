''' <summary>
''' Holds one currency code with its read-only flag, row number and error text.
''' </summary>
Public Class CurPatternParseResult
    Public CurCode As String = ""
    Public IsReadOnly As Boolean = False
    Public Rownum As Integer = 0
    Public ErrorText As String = ""
End Class
