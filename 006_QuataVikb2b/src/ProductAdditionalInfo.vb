' Holds a product's id, description and image URL for COM callers, starting either empty or filled
' from a subscriber AdditionalInfo record.
Imports System.Runtime.InteropServices

<Guid("97ACA5C2-BFB9-43AE-9A48-5FFF222EA7D1"), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True)> _
Public Class ProductAdditionalInfo
    Public Property Id() As Integer
    Public Property Description() As String
    Public Property ImageUrl() As String

    Sub New()
        Me.Id = 0
        Me.Description = String.Empty
        Me.ImageUrl = String.Empty
    End Sub

    Friend Sub New(ByVal ai As b2bSubscriber.AdditionalInfo)
        Me.Id = ai.Id
        ' Trailing whitespace is stripped from the description only; ImageUrl is copied as it is.
        Me.Description = ai.Description.TrimEnd()
        Me.ImageUrl = ai.ImageUrl
    End Sub

End Class
