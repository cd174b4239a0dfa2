' Imports one price-list entry for a material or a service. Import first checks the property
' validators, then uses ItemType to choose which cache to search for ItemCode. The found row's ID
' and this object's date, type and price are passed to the matching price-list data provider's
' Add. If the code is not found, an ASException is thrown with a localized message that includes
' the code, and nothing is added.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Namespace Exchange
    <Runtime.InteropServices.ComVisible(True)>
    <Runtime.InteropServices.Guid("5547474F-9812-454A-A9C9-3069F0B4D0A1")>
    <Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    <Runtime.Serialization.DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> Public Class PriceList
        Inherits ExchangeBase

        ''' <summary>
        ''' String properties start as empty strings rather than Nothing. PriceDate and Price keep
        ''' their type defaults until they are set.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            ItemCode = String.Empty
            Type = String.Empty
            ItemType = String.Empty
        End Sub
#Region "Properties"
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=0)>
        <DateValidator(False)> _
        Public Property [PriceDate] As DateTime
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=10)>
        <StringValidator(20)> _
        Public Property [ItemCode] As String
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=20)>
        <StringValidator(1)> _
        Public Property [Type] As String
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=30)>
        <NumberValidator(18, 4)> _
        Public Property [Price] As Decimal
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=40)>
        <StringValidator(1)> _
        Public Property [ItemType] As String

#End Region
#Region "Constants"
        Private Const MaterialValue As String = "1"
        Private Const ServiceValue As String = "2"
#End Region
#Region "Methods"
        Public Overrides Sub Import(ByVal bos As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            ' Validation runs before any cache or data access, so values that break the declared
            ' limits are caught before a lookup is tried.
            Me.DoAttributeValidations()
            Dim item As Directories.MaterialsCacheRow
            ' Only the exact string "1" selects materials. "2" and any other value, including an
            ' empty string, go to the service branch.
            If Me.ItemType = MaterialValue Then


                item = DirectCast(bos, BusinessObjectsServer).Cache.Materials().GetMaterialByCode(Me.ItemCode)
                If item IsNot Nothing Then
                    ' The False first argument is the only part of the provider request that
                    ' differs from the service branch, which passes True.
                    DirectCast(bos, BusinessObjectsServer).Data().GetPriceListsDataProvider(False, item.MTID).Add(Me.PriceDate, item.MTID, Me.Type, bos.NCC(), Me.Price, Me.ItemCode)
                Else
                    Throw New ASException(String.Format(Resources.Resources.MaterialNotExist, Me.ItemCode))
                End If
            Else
                Dim service As Directories.ServicesCacheRow = DirectCast(bos, BusinessObjectsServer).Cache.Services().GetServiceByCode(Me.ItemCode)
                If service IsNot Nothing Then
                    DirectCast(bos, BusinessObjectsServer).Data().GetPriceListsDataProvider(True, service.ServID).Add(Me.PriceDate, service.ServID, Me.Type, bos.NCC(), Me.Price, Me.ItemCode)
                Else
                    ' The service message is used for any ItemType that is not "1", even when
                    ' ItemType is not "2".
                    Throw New ASException(String.Format(Resources.Resources.ServiceNotExist, Me.ItemCode))
                End If
            End If
        End Sub
#End Region
    End Class
End Namespace
