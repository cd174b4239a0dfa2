' Defines one row of an MT invoice specification as a COM-visible data contract. It carries the
' item's type, code and name, storage, quantity and unit, and pricing: initial price, discount,
' price and amount. It also holds a VAT flag and VAT amount, cost price and amount, and the
' SyntAccount fields. Only ItemType, ItemCode, Quantity and VAT are required when deserializing.
Imports System.Runtime.InteropServices
Imports QuataVik.Core

Namespace Exchange

    ''' <summary>
    ''' The Guid fixes the COM class identity. AutoDual exposes members in declaration order, so a
    ''' property added anywhere but the end shifts the layout that compiled COM clients see.
    ''' </summary>
    <ComVisible(True), Guid("7AE963F7-4155-4C0B-A13C-DE01051F54A5"), ClassInterface(ClassInterfaceType.AutoDual)> _
    <System.Runtime.Serialization.DataContract([Namespace]:="http://www.softvendor.example/Accountant/6.0")> _
    Public Class MTInvoiceSpecificationRow
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=0)> <StringValidator(1, True)> Public Property ItemType As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=1)> <StringValidator(3)> Public Property Storage As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=2)> <StringValidator(Length:=20, IsRequired:=True)> Public Property ItemCode As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=3)> <StringValidator(255)> Public Property ItemName As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=4)> <StringValidator(6)> Public Property QuantityUnit As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=5)> <NumberValidator(14, 4, True, False)> Public Property Quantity As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=6)> <NumberValidator(18, 4, False, False)> Public Property InitialPrice As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=7)> <NumberValidator(6, 2, False, True)> Public Property Discount As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=8)> <NumberValidator(18, 4, False, False)> Public Property Price As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=9)> <NumberValidator(16, 2, False, False)> Public Property Amount As Decimal
        ''' <summary>
        ''' Order jumps from 9 to 12, but DataContractSerializer only needs ascending values, so the
        ''' element sequence is unaffected. VAT has no validator, and because it is required, a
        ''' missing element fails deserialization.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=12)> Public Property VAT As Boolean = False
        ''' <summary>
        ''' Optional strings hold String.Empty only when the object is constructed in code.
        ''' Deserialization skips initializers, so an omitted element leaves Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=13)> <StringValidator(12)> Public Property ExpenseSyntAccount As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=14)> <StringValidator(12)> Public Property IncomeSyntAccount As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=15)> <NumberValidator(18, 4, False, False)> Public Property CostPrice As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=16)> <NumberValidator(16, 2, False, False)> Public Property CostAmount As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=17)> <NumberValidator(16, 2, False, False)> Public Property VATAmount As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=18)> <StringValidator(Length:=12)> Public Property CostSyntAccount As String = String.Empty
    End Class
End Namespace
