''' <summary>
''' Holds one analytic value with its read-only flag, row number and error text.
''' </summary>
Public Class AnalyticPatternParseResult
    Public Analytic As String = ""
    Public IsReadOnly As Boolean = False
    Public Rownum As Integer = 0
    Public ErrorText As String = ""
End Class
