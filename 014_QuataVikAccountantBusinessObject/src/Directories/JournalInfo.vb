' Plain holder of a journal's row count and data period.
Namespace Directories
Public Class JournalInfo
    Public rowsCount As Integer = 0
    Public dataPeriod As String = ""
End Class
End Namespace
