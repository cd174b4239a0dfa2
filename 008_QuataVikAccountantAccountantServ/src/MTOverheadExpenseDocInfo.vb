' Data contracts for an overhead expense document and its specification rows, read and written by
' DataContractSerializer. MTOverheadExpenseDocInfo carries header, currency, supplier and
' distribution settings. Its Specification list holds one MTOverheadExpenseSpecificationRow per
' item. Both classes are property bags with no logic, and their elements are ordered by DataMember
' Order.
Imports System.Collections.Generic
Imports System.Runtime.Serialization


<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class MTOverheadExpenseDocInfo
    Inherits BaseDocInfo

    ''' <summary>
    ''' None of the strings here has a default, so optional ones that are not sent read back as
    ''' Nothing.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)>
    Public Property DocumentNumber As String
    <DataMember(IsRequired:=True, Order:=1)>
    Public Property DocumentDate As Date
    <DataMember(IsRequired:=False, Order:=2)>
    Public Property Comment As String
    <DataMember(IsRequired:=True, Order:=3)>
    Public Property CurrencyCode As String
    ''' <summary>
    ''' Required Decimal elements must be present even when the value is 0. Otherwise
    ''' deserialization throws.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=4)>
    Public Property CurrencyExchangeRate As Decimal
    <DataMember(IsRequired:=True, Order:=5)>
    Public Property CurrencyExchangeBase As Decimal
    <DataMember(IsRequired:=False, Order:=6)>
    Public Property SupplierCode As String
    <DataMember(IsRequired:=False, Order:=7)>
    Public Property SupplierSyntAccount As String
    <DataMember(IsRequired:=False, Order:=8)>
    Public Property PrePaymentAccount As String
    <DataMember(IsRequired:=False, Order:=9)>
    Public Property VATSyntAccount As String
    <DataMember(IsRequired:=False, Order:=10)>
    Public Property AnalyticGroup1 As String
    <DataMember(IsRequired:=False, Order:=11)>
    Public Property AnalyticGroup2 As String
    ''' <summary>
    ''' Order skips 12. Gaps are allowed and only the relative sequence counts.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=13)>
    Public Property InvoiceNumber As String
    <DataMember(IsRequired:=False, Order:=14)>
    Public Property InvoiceDate As Date?
    <DataMember(IsRequired:=True, Order:=15)>
    Public Property OverheadExpenseType As MTIncomeTypeEnum

    <DataMember(IsRequired:=False, Order:=16)>
    Public Property VATType As VATShortTypeEnum
    <DataMember(IsRequired:=False, Order:=17)>
    Public Property Storage As String
    ''' <summary>
    ''' With EmitDefaultValue:=False, no element is written when the enum holds its zero value. On
    ''' reading, the property stays at zero, so the value round-trips. Making this member
    ''' IsRequired:=True as well would make such messages fail to deserialize.
    ''' </summary>
    <DataMember(IsRequired:=False, EmitDefaultValue:=False, Order:=18)>
    Public Property DistributionType As MTOverheadExpDistrTypeEnum
    <DataMember(IsRequired:=False, Order:=19)>
    Public Property DistributeAmountBy As MTOverheadDistrSumByTypeEnum
    <DataMember(IsRequired:=False, Order:=20)>
    Public Property Amount As Decimal

    ''' <summary>
    ''' AllowMTListEdit and BaseISN are required, unlike ISN.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=21)>
    Public Property AllowMTListEdit As Boolean
    <DataMember(IsRequired:=True, Order:=22)>
    Public Property BaseISN As String
    <DataMember(IsRequired:=False, Order:=23)>
    Public Property ISN As String
    <DataMember(IsRequired:=False, Order:=24)>
    Public Property Specification As List(Of MTOverheadExpenseSpecificationRow)

End Class

''' <summary>
''' One specification row. Unlike the header class, it inherits SerializationBase.
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class MTOverheadExpenseSpecificationRow
    Inherits SerializationBase

    <DataMember(IsRequired:=True, Order:=0)>
    Public Property MTCode As String
    <DataMember(IsRequired:=True, Order:=1)>
    Public Property Quantity As Decimal
    <DataMember(IsRequired:=True, Order:=2)>
    Public Property Amount As Decimal
    ''' <summary>
    ''' DistributedAmount, Coeff and RowID are optional. When absent, each reads back as 0.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=3)>
    Public Property DistributedAmount As Decimal
    <DataMember(IsRequired:=True, Order:=4)>
    Public Property Account As String
    <DataMember(IsRequired:=True, Order:=5)>
    Public Property IncludeInDistribution As Boolean
    <DataMember(IsRequired:=False, Order:=6)>
    Public Property Coeff As Decimal
    <DataMember(IsRequired:=False, Order:=7)>
    Public Property RowID As Integer

End Class
