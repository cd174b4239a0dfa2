' Plain holder of a document caption, row counts and data period.
Namespace Directories
Public Class DocInfo
    Public DocCaption As String = ""
    Public rowsCount As Integer = 0
    Public listOfRowsCount As Integer = 0
    Public dataPeriod As String = ""
End Class
End Namespace
