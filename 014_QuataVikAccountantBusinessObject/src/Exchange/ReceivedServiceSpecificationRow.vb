Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports QuataVik.Core

Namespace Exchange

    <ComVisible(True)> _
    <Guid("2D4C796B-53C1-450F-82CB-E099797E1227")> _
    <ClassInterface(ClassInterfaceType.AutoDual)> _
    <DataContract(Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class ReceivedServiceSpecificationRow
        ''' <summary>
        ''' VAT = False repeats the Boolean default. Like the string defaults, it applies only to
        ''' objects created in code, not to deserialized ones.
        ''' </summary>
        Public Sub New()
            Code = String.Empty
            Name = String.Empty
            Account = String.Empty
            VAT = False
        End Sub

        <DataMember(Order:=0, IsRequired:=True)> _
        <StringValidator(20, True, TrimMode.All)> _
        Public Property Code As [String]

        <DataMember(Order:=1, IsRequired:=False)> _
        <StringValidator(200, False, TrimMode.All)> _
        Public Property Name As [String]

        <DataMember(Order:=2, IsRequired:=True)> _
        <NumberValidator(14, 4, True, False)> _
        Public Property Quantity As [Decimal]

        <DataMember(Order:=3, IsRequired:=True)> _
        <NumberValidator(18, 4, True, False)> _
        Public Property Price As [Decimal]

        <DataMember(Order:=4, IsRequired:=False)> _
        <NumberValidator(16, 2, True, False)> _
        Public Property Amount As [Decimal]

        <DataMember(Order:=5, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property Account As [String]

        ''' <summary>
        ''' VAT must be present in the message, and unlike the other members it carries no validator
        ''' attribute.
        ''' </summary>
        <DataMember(Order:=6, IsRequired:=True)> _
        Public Property VAT As [Boolean]
    End Class

End Namespace
