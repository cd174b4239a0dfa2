' Holds one subscriber price for a product and unit with its start and optional end date, copied
' from the b2b subscriber price and serialized as XML.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Guid("2EF79ECD-A246-4AB3-81EB-F7B186E8FD51")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<XmlRoot()> _
Public Class Price
    <XmlElement()> Public Property Id As Integer
    <XmlElement()> Public ProductId As Integer
    <XmlElement()> Public UnitId As Integer
    <XmlElement()> Public Val As Decimal
    <XmlElement()> Public StartDate As Date
    ''' <summary>
    ''' Kept off the COM interface, so COM clients see StartDate but no end date.
    ''' </summary>
    <XmlElement()>
    <ComVisible(False)> Public EndDate As Date?

    ''' <summary>
    ''' StartDate is left at the Date default here.
    ''' </summary>
    Public Sub New()
        Id = 0
        ProductId = 0
        UnitId = 0
        Val = 0
    End Sub

    Friend Sub New(sourcePrice As QuataVik.b2b.b2bSubscriber.Price)
        Id = sourcePrice.Id
        ProductId = sourcePrice.ProductId
        UnitId = sourcePrice.UnitId
        Val = sourcePrice.Val
        StartDate = sourcePrice.StartDate
        EndDate = sourcePrice.EndDate
    End Sub
End Class
