' A data contract for DataContractSerializer that holds a movement document: header fields,
' shipping and waybill details, and a list of MTMoveSpecificationRow items. It is a plain property
' bag with no logic. The serializer writes the members inherited from BaseDocInfo first, then
' these properties in ascending DataMember Order.
Imports System.Collections.Generic
Imports System.Runtime.Serialization


<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
    Public Class MTMoveDocInfo
        Inherits BaseDocInfo

        ''' <summary>
        ''' Reading fails with a SerializationException if an IsRequired:=True element is missing.
        ''' So DocumentNumber, DocumentDate, StorageExpense and StorageIncome must appear in every
        ''' message.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        Public Property DocumentNumber As String = ""
        <DataMember(IsRequired:=True, Order:=1)>
        Public Property DocumentDate As Date
        <DataMember(IsRequired:=False, Order:=2)>
        Public Property Comment As String = ""
        <DataMember(IsRequired:=True, Order:=3)>
        Public Property StorageExpense As String = ""
        <DataMember(IsRequired:=True, Order:=4)>
        Public Property StorageIncome As String = ""
        <DataMember(IsRequired:=False, Order:=5)>
        Public Property AnalyticGroup1 As String
        <DataMember(IsRequired:=False, Order:=6)>
        Public Property AnalyticGroup2 As String
        <DataMember(IsRequired:=False, Order:=7)>
        Public Property Chief As String = ""
        <DataMember(IsRequired:=False, Order:=8)>
        Public Property Mediator As String = ""
        ''' <summary>
        ''' Order jumps from 8 to 16. Only relative order matters, so a member added with Order 9 to
        ''' 15 lands between Mediator and TransportationMethod without moving any other element.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=16)>
        Public Property TransportationMethod As String = ""
        <DataMember(IsRequired:=False, Order:=17)>
        Public Property ShippingType As ShippingTypeEnum
        <DataMember(IsRequired:=False, Order:=18)>
        Public Property ShippingAddressStart As String = ""
        <DataMember(IsRequired:=False, Order:=19)>
        Public Property ShippingAddressEnd As String = ""
        <DataMember(IsRequired:=False, Order:=20)>
        Public Property TransportType As TransportTypeEnum
        <DataMember(IsRequired:=False, Order:=21)>
        Public Property DriverForeign As Boolean
        <DataMember(IsRequired:=False, Order:=22)>
        Public Property DriverID As String = ""
        <DataMember(IsRequired:=False, Order:=23)>
        Public Property DriverPerson As String = ""
        <DataMember(IsRequired:=False, Order:=24)>
        Public Property CarNumber As String = ""
        <DataMember(IsRequired:=False, Order:=25)>
        Public Property ShippingTrailer As String = ""

        <DataMember(IsRequired:=False, Order:=26)>
        Public Property ShippingCostsType As ShippingCostsTypeEnum
        <DataMember(IsRequired:=False, Order:=27)>
        Public Property ShippingCostsSumm As Decimal
        ''' <summary>
        ''' Nullable: when the element is absent, the value stays Nothing, and Nothing is written as
        ''' a nil element.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=28)>
        Public Property ShippingStartDate As Date?
        <DataMember(IsRequired:=False, Order:=29)>
        Public Property SubmittPerson As String = ""
        <DataMember(IsRequired:=False, Order:=30)>
        Public Property ReceiverPerson As String = ""

        <DataMember(IsRequired:=False, Order:=31)>
        Public Property WayBillN As String = ""
        <DataMember(IsRequired:=False, Order:=32)>
        Public Property WayBillID As String = ""
        <DataMember(IsRequired:=False, Order:=33)>
        Public Property RSWayBillState As String = ""
        <DataMember(IsRequired:=False, Order:=34)>
        Public Property RSWayBillStatus As String = ""
        <DataMember(IsRequired:=False, Order:=35)>
        Public Property PrintWithSellingPrice As String = ""
        <DataMember(IsRequired:=False, Order:=36)>
        Public Property Allower As String = ""
        <DataMember(IsRequired:=False, Order:=37)>
        Public Property ISN As String
        ''' <summary>
        ''' The list is Nothing until assigned, so callers must create it before adding rows.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=38)>
        Public Property Specification As List(Of MTMoveSpecificationRow)
    End Class
