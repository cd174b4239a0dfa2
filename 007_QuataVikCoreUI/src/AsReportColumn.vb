''' <summary>
''' Holds one report column's settings: caption, bound field name, column type, length,
''' single-precision width and a width-decrease flag.
''' </summary>
Public Class AsReportColumn
    Public Property Caption As String
    Public Property Length As Integer
    Public Property BindingField As String
    Public Property AllowDecreaseWidth As Boolean
    Public Property ColType As ColumnsType
    Public Property WidthF As Single
End Class
