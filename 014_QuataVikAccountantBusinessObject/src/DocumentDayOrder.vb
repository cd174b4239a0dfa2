''' <summary>
''' Holds an OrderNum integer and an ISN Guid, which default to 0 and Guid.Empty until set.
''' </summary>
Public Class DocumentDayOrder
  Public Sub New()
  End Sub

  Public OrderNum As Integer
  Public ISN As Guid

End Class
