' A COM-visible copy of a service-side b2b.Actor's id, name, tax code and creation date, built
' only inside this assembly through the Friend constructor.
Imports System.Runtime.InteropServices


<ComVisible(True), _
Guid("444A05E6-5BBE-4C07-99E2-754DAEDDD8A7"), _
ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class Actor
    Public Property Id As Integer
    Public Property Name As String
    Public Property TaxCode As String
    Public Property CreationDate As DateTime
    Friend Sub New(a As b2b.Actor)
        Id = a.Id
        Name = a.Name
        TaxCode = a.TaxCode
        CreationDate = a.CreationDate
    End Sub
End Class
