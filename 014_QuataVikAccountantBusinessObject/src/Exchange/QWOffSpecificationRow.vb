' Carries one write-off specification row inside a QWOFF message. QWOFF.InitializeDocument copies
' its code, quantity, amount and expense method into the business object's rows.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Web.Services.Protocols
Imports QuataVik.Core

Namespace Exchange

    <DataContract(Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class QWOffSpecificationRow
        ''' <summary>
        ''' Strings start empty only for objects built in code; deserialized instances skip this
        ''' constructor.
        ''' </summary>
        Public Sub New()
            MTCode = String.Empty
            ExpenseMethod = String.Empty
            PartyMethod = String.Empty
        End Sub

        <DataMember(Order:=0, IsRequired:=True)> _
        <StringValidator(20, True, TrimMode.All)> _
        Public Property MTCode As [String]

        <DataMember(Order:=1, IsRequired:=True)> _
        <NumberValidator(14, 4, True, False)> _
        Public Property Quantity As [Decimal]

        <DataMember(Order:=2, IsRequired:=False)> _
        <NumberValidator(16, 2, False, False)> _
        Public Property Amount As [Decimal]

        <DataMember(Order:=3, IsRequired:=False)> _
        <StringValidator(1, False, TrimMode.All)> _
        Public Property ExpenseMethod As [String]

        ''' <summary>
        ''' QWOFF.InitializeDocument sets the row's party method to the AutoSelection resource
        ''' instead, so this value does not reach the business object on import.
        ''' </summary>
        <DataMember(Order:=4, IsRequired:=False)> _
        <StringValidator(19, False, TrimMode.All)> _
        Public Property PartyMethod As [String]
    End Class
End Namespace
