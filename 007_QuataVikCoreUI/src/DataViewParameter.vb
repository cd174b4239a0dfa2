''' <summary>
''' Holds a named, captioned value with a format string and tooltip flag, tied to an IDataView.
''' </summary>
Public Class DataViewParameter

    Public Property Name As String = ""
    Public Property Caption As String = ""
    Public Property Value As Object = Nothing
    Public Property Format As String = ""
    Public Property IncludeCaptionToolTip As Boolean = True

    Public Property DataView As IDataView = Nothing

End Class
