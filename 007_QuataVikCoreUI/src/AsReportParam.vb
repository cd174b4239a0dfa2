''' <summary>
''' Carries one named report parameter: caption, raw value, and a separately stored string form.
''' </summary>
Public Class AsReportParam
    Public Property Name As String
    Public Property Caption As String
    Public Property Value As Object
    Public Property ValueToString As String
End Class
