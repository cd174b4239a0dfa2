' Department details for printing, including responsible-person fields. Each auto-property starts
' as an empty string, so none starts as Nothing.
Namespace PrintUtils
  Public Class Department
    Public Property Caption As String = ""
    Public Property Code As String = ""
    Public Property PersonInChargeCaption As String = ""
    Public Property PersonInChargeCode As String = ""
    Public Property PersionInChargePost As String = ""
  End Class
End Namespace
