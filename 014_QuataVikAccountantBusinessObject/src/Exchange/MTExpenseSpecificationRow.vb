' Defines one row of an MT expense specification as a COM-visible data contract. A row holds an MT
' code, a required quantity, and an optional amount, expense method and party method, each checked
' by a length or number validator. Members serialize in Order 0 to 4, and missing MTCode or
' Quantity makes deserialization fail.
Imports System.Runtime.InteropServices
Imports QuataVik.Core

Namespace Exchange

    <ComVisible(True), Guid("55D21C3B-FDA8-4BDD-8045-36DB3C5AE1AC"), ClassInterface(ClassInterfaceType.AutoDual)> _
    <System.Runtime.Serialization.DataContract([Namespace]:="http://www.softvendor.example/Accountant/6.0")> _
    Public Class MTExpenseSpecificationRow
        <System.Runtime.Serialization.DataMember(isRequired:=true, order:=0)> <StringValidator(Length:=20, IsRequired:=True)> Public Property MTCode As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=true, order:=1)> <NumberValidator(14, 4, True, False)> Public Property Quantity As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=false, order:=2)> <NumberValidator(16, 2, False, False)> Public Property Amount As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=false, order:=3)> <StringValidator(Length:=1, IsRequired:=False)> Public Property ExpenseMethod As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=false, order:=4)> <StringValidator(Length:=19, IsRequired:=False)> Public Property PartyMethod As String = String.Empty
    End Class
End Namespace
