Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.Resources
Namespace Exchange
    ''' <summary>
    ''' Exchange record for a partner group, read from the Accountant 6.0 data contract namespace
    ''' and written to the partner group provider by Import.
    ''' </summary>
    <Runtime.Serialization.DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> Public Class PartnerType
        Inherits QuataVik.Core.Exchange.ExchangeBase
#Region "Properties"
        ''' <summary>
        ''' IsRequired on Code and Name makes deserialization fail when either element is missing,
        ''' and Order fixes the element sequence as Code, Name, Parent.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=0)>
        <StringValidator(5)> _
        Public Property [Code] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=1)>
        <StringValidator(50)> _
        Public Property [Name] As String = String.Empty
        ''' <summary>
        ''' Optional element that stays String.Empty when absent from the input, and is then passed
        ''' to Add unchanged.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=False, Order:=2)>
        <StringValidator(5, False)> _
        Public Property [Parent] As String = String.Empty
#End Region
#Region "Methods"
        ''' <summary>
        ''' Runs the attribute validation with False, unlike PartnersMT which calls the
        ''' parameterless form, then stores the three fields in a single Add call.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            Me.DoAttributeValidations(False)
            ' Code, name and parent go straight to the provider; the parent code is not looked up
            ' here.
            DirectCast(BOS, BusinessObjectsServer).Data().GetPartnerGroupDataProvider("", True).Add(Me.Code, Me.Name, Me.Parent)

        End Sub
#End Region
    End Class
    ''' <summary>
    ''' Exchange record that ties a partner's own item code, name and unit to an existing partner
    ''' and, optionally, to a material or service already in the directories.
    ''' </summary>
    <Runtime.Serialization.DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> Public Class PartnersMT
        Inherits QuataVik.Core.Exchange.ExchangeBase
#Region "Properties"
        ''' <summary>
        ''' Order values run 0, 3, 4, 5, 6, 8 and then on to 12. The serializer sorts elements by
        ''' ascending Order, so the gaps affect only the sequence and not the positions.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=0)>
        <StringValidator(12, True)> _
        Public Property [PartnerCode] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=3)>
        <StringValidator(1, True)> _
        Public Property [Type] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=4)>
        <StringValidator(60)> _
        Public Property [PartnerItemCode] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=5)>
        <StringValidator(150)> _
        Public Property [PartnerItemName] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=6)>
        <StringValidator(3)> _
        Public Property [PartnerItemUnitCode] As String = String.Empty
        ''' <summary>
        ''' Defaults to 0 when not set, is checked by NumberValidator during DoAttributeValidations,
        ''' and is passed to Add unchanged.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=8)>
        <NumberValidator(7, 4, True)>
        Public Property [Coeff] As Decimal = 0D
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=False, Order:=9)>
        <StringValidator(20, False)> _
        Public Property [ItemCode] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=False, Order:=10)>
        <StringValidator(200, False)> _
        Public Property [ItemName] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=False, Order:=11)>
        <StringValidator(3, False)> _
        Public Property [ItemUnitCode] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=False, Order:=12)>
        <StringValidator(50, False)> _
        Public Property [ItemUnitName] As String = String.Empty
#End Region
#Region "Method"
        ''' <summary>
        ''' The steps run in this order: blank-code check, partner lookup, attribute validation,
        ''' unit lookup, optional item lookup, then Add. The first failure throws ASException, and
        ''' because Add comes last, nothing is stored when any earlier step throws. Add receives the
        ''' cached partner's PartID and the unit's UnitID, so both lookups must succeed first. For
        ''' example, Type "1" with ItemCode "M01" stores the material's MTID. Type "2" with the same
        ''' code looks up a service instead, and a blank ItemCode sends -1.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            ' This check comes before attribute validation because the partner lookup below needs
            ' the code; blank and whitespace-only codes are rejected by field name.
            If String.IsNullOrWhiteSpace(Me.PartnerCode) Then
                Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, "PartnerCode"))
            End If

            'Partner existence check
            Dim partnerCacheRow As Directories.PartnersCacheRow = DirectCast(BOS, BusinessObjectsServer).Cache.Partners().GetPartnerByCode(Me.PartnerCode)

            ' An unknown partner is reported ahead of any field-rule error, since validation has
            ' not run yet.
            If partnerCacheRow Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.PartnerCodeIsNotExist, Me.PartnerCode))
            End If


            'Validation
            Me.DoAttributeValidations()

            'Checking Measure Unit
            Dim measureUnitRow As Directories.QntUnitsRow = DirectCast(BOS, BusinessObjectsServer).Cache.QntUnits().GetQntUnitByCode(Me.PartnerItemUnitCode)
            ' The unit must exist because its ID is stored alongside the unit code.
            If measureUnitRow Is Nothing Then
                Throw New ASException(String.Format(Core.Resources.CodeNotExistDir, Me.PartnerItemUnitCode, Core.Resources.MeasureUnits))
            End If

            'Material or Service Code detection
            Dim itemID As Integer = -1
            ' itemID keeps -1 when ItemCode is blank or whitespace only, and -1 is then the item
            ' reference Add receives.
            If Not String.IsNullOrWhiteSpace(Me.ItemCode) Then
                ' Type "1" means material; any other Type is resolved as a service, the same split
                ' as in PriceList.
                If Me.Type = CStr(1) Then
                    ' Looks up the material in the cache by ItemCode; the found row's MTID becomes
                    ' itemID.
                    Dim material As Directories.MaterialsCacheRow = DirectCast(BOS, BusinessObjectsServer).Cache.Materials().GetMaterialByCode(Me.ItemCode)
                    If material Is Nothing Then
                        Throw New ASException(String.Format(Resources.Resources.MaterialNotExist, Me.ItemCode))
                    End If
                    itemID = material.MTID
                Else
                    ' Looks up a service with the same ItemCode; if none is found, ServiceNotExist
                    ' is raised with that code, and otherwise ServID becomes itemID.
                    Dim service As Directories.ServicesCacheRow = DirectCast(BOS, BusinessObjectsServer).Cache.Services().GetServiceByCode(Me.ItemCode)
                    If service Is Nothing Then
                        Throw New ASException(String.Format(Resources.Resources.ServiceNotExist, Me.ItemCode))
                    End If
                    itemID = service.ServID
                End If
            End If


            'Adding Partner Item
            DirectCast(BOS, BusinessObjectsServer).Data().GetPartnersItemsDataProvider().Add(partnerCacheRow.PartID, Me.Type, Me.PartnerItemCode, Me.PartnerItemName, Me.PartnerItemUnitCode, measureUnitRow.UnitID, "", Me.Coeff, itemID)

        End Sub
#End Region
    End Class

End Namespace
