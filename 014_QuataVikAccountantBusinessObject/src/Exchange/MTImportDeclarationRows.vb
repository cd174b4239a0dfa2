' Defines the two row shapes of the import-declaration exchange contract. Specification rows hold
' a code, CNFEA, quantity, amount, customs duty, VAT and the base document row they refer to.
' Amounts rows hold a CNFEA with total customs value, duty percent and VAT percent.
' MTImportDeclaration.InitializeDocument maps the first onto MTList and the second onto SummsList.
Imports QuataVik.Core.Exchange.Attributes
Imports System.Runtime.Serialization

Namespace Exchange
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
    Public Class MTImportDeclarationSpecificationRow
        ''' <summary>
        ''' BaseRowID is set to 0 explicitly, which matches the Integer default.
        ''' </summary>
        Public Sub New()
            Code = String.Empty
            CNFEA = String.Empty
            BaseISN = String.Empty
            BaseRowID = 0
        End Sub

        <DataMember(IsRequired:=True, Order:=0), StringValidator(20)> _
        Public Property Code As String

        <DataMember(IsRequired:=False, Order:=1), StringValidator(10, False)> _
        Public Property CNFEA As String

        <DataMember(IsRequired:=True, Order:=2), NumberValidator(14, 4, True, False)> _
        Public Property Quantity As Decimal

        <DataMember(IsRequired:=True, Order:=3), NumberValidator(16, 2, True, False)> _
        Public Property Amount As Decimal

        <DataMember(IsRequired:=False, Order:=4), NumberValidator(16, 2)> _
        Public Property CustomsDuty As Decimal

        <DataMember(IsRequired:=False, Order:=5), NumberValidator(16, 2)> _
        Public Property AmountVAT As Decimal

        ''' <summary>
        ''' The 38-character limit fits a Guid written with braces. InitializeDocument parses this
        ''' value with New Guid, so it must be in a format that constructor accepts.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=6), StringValidator(38)> _
        Public Property BaseISN As String

        ''' <summary>
        ''' Required in the contract but without a validator; it is copied unchanged to the business
        ''' row's BaseRowID.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=7)> _
        Public Property BaseRowID As Integer
    End Class

    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
    Public Class MTImportDeclarationAmountsRow

        ''' <summary>
        ''' The Decimal.Zero assignments equal the type default, so for objects built in code only
        ''' CNFEA's initialization changes anything.
        ''' </summary>
        Public Sub New()
            CNFEA = String.Empty
            TotalCustomsValue = Decimal.Zero
            TotalCustomsDutyPercent = Decimal.Zero
            TotalVATPercent = Decimal.Zero
        End Sub

        <DataMember(IsRequired:=False, Order:=0), StringValidator(10, False)> _
        Public Property CNFEA As String

        <DataMember(IsRequired:=False, Order:=1), NumberValidator(16, 2)> _
        Public Property TotalCustomsValue As Decimal

        <DataMember(IsRequired:=False, Order:=2), NumberValidator(6, 2)> _
        Public Property TotalCustomsDutyPercent As Decimal

        <DataMember(IsRequired:=False, Order:=3), NumberValidator(6, 2)> _
        Public Property TotalVATPercent As Decimal

    End Class
End Namespace
