' Declares the serializable shape of one invoice specification row, and the DataContract
' serializer writes its members as ordered, namespaced elements.
Imports System.Runtime.Serialization

#Region "Supporting datacontracts"

''' <summary>
''' The contract namespace is part of the wire format, so clients serialized against it stop
''' matching if it changes.
''' </summary>
<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
Public Class InvoiceSpecificationRow
    Inherits SerializationBase

    ''' <summary>
    ''' Elements are written in ascending Order; the gaps, such as 50 to 80, leave room for new
    ''' members without reordering existing ones.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)>
    Public Property ItemType As InvoiceRowTypeEnum

    <DataMember(IsRequired:=False, Order:=10)>
    Public Property Storage As String

    <DataMember(IsRequired:=True, Order:=20)>
    Public Property ItemCode As String

    <DataMember(IsRequired:=False, Order:=30)>
    Public Property ItemName As String

    ''' <summary>
    ''' IsRequired True makes deserialization throw when this element is absent.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=40)>
    Public Property Quantity As Decimal

    <DataMember(IsRequired:=True, Order:=50)>
    Public Property Amount As Decimal

    <DataMember(IsRequired:=True, Order:=80)>
    Public Property DiscountedAmount As Decimal

    <DataMember(IsRequired:=True, Order:=90)>
    Public Property VAT As Boolean

    <DataMember(IsRequired:=False, Order:=100)>
    Public Property ExpenseSyntAccount As String

    <DataMember(IsRequired:=False, Order:=110)>
    Public Property IncomeSyntAccount As String

    ''' <summary>
    ''' Optional decimals left out of the message deserialize as zero.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=120)>
    Public Property CostAmount As Decimal

    <DataMember(IsRequired:=False, Order:=130)>
    Public Property VATAmount As Decimal

    <DataMember(IsRequired:=False, Order:=140)>
    Public Property CostSyntAccount As String

End Class

#End Region
