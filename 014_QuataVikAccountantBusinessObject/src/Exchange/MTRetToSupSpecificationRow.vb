Imports QuataVik.Core.GE
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Namespace Exchange

<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
<Guid("DD96128F-7E3E-450D-9112-4484E6B570CF")>
<DataContract(Namespace:="http://www.vendor.example/Accountant/6.0")>
Public Class MTRetToSupSpecificationRow

    ''' <summary>
    ''' Starts the three string fields as empty rather than Nothing. Data contract deserialization
    ''' skips constructors, so absent optional strings still arrive as Nothing.
    ''' </summary>
    Public Sub New()
        Storage = String.Empty
        Code = String.Empty
        PartyMethod = String.Empty
    End Sub

    <DataMember(IsRequired:=True, Order:=0)>
    <StringValidator(3, True, TrimMode.All)>
    Public Property Storage As String

    <DataMember(IsRequired:=True, Order:=1)>
    <StringValidator(20, True, TrimMode.All)>
    Public Property Code As String

    <DataMember(IsRequired:=True, Order:=2)>
    <NumberValidator(14, 4, True, False)>
    Public Property Quantity As Decimal

    ''' <summary>
    ''' Price is optional, so serialized data may omit it, leaving its default of zero.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=3)>
    <NumberValidator(18, 4, False, False)>
    Public Property Price As Decimal

    <DataMember(IsRequired:=True, Order:=4)>
    <NumberValidator(16, 2, True, False)>
    Public Property Amount As Decimal

    <DataMember(IsRequired:=True, Order:=5)>
    Public Property [VAT] As Boolean

    ''' <summary>
    ''' Optional, so when it is omitted during deserialization it stays Nothing instead of empty.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=6)>
    <StringValidator(19, False, TrimMode.All)>
    Public Property PartyMethod As String
End Class
End Namespace
