' Imports the composition of complect materials. Each MTComplectPart row gives a complect material
' code, a part code, two quantities, an optional sum and a Type that says whether the part is a
' material ("1") or a service ("2"). Both classes turn codes into numeric IDs through the server's
' material and service caches. When a lookup returns Nothing they throw an ASException naming the
' missing code. Otherwise they hand one row per part to the parts data provider obtained for the
' complect's MTID. MTComplectPart imports a single row, while MTComplect imports a list and reads
' each item's fields itself instead of calling the item's Import.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Imports QuataVik.Core.Exchange

Imports QuataVik.Core.BusinessObjectsServerBase

Namespace Exchange

    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("6CBE5B05-DC60-4580-BD7C-181F9A21758E")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class MTComplectPart
        Inherits ExchangeBase

        ''' <summary>
        ''' Strings start as empty rather than Nothing, so a part that is created in code and never
        ''' filled still has string values, and the numeric fields keep their zero defaults.
        ''' </summary>
        Public Sub New()
            _MTComplectCode = ""
            _PartCode = ""
            _Type = ""
        End Sub

        Private _MTComplectCode As String
        ''' <summary>
        ''' Order values 0 to 5 fix the element sequence in the serialized contract, and
        ''' IsRequired:=True makes deserialization fail when that element is absent.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(20, True)>
        Public Property MTComplectCode As String
            Get
                Return _MTComplectCode
            End Get
            Set(ByVal value As String)
                _MTComplectCode = value
            End Set
        End Property

        Private _PartCode As String
        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(20, True)>
        Public Property PartCode As String
            Get
                Return _PartCode
            End Get
            Set(ByVal value As String)
                _PartCode = value
            End Set
        End Property

        Private _Quantity As Decimal
        <DataMember(IsRequired:=True, Order:=2)>
        <NumberValidator(15, 3, False, False)>
        Public Property Quantity As Decimal
            Get
                Return _Quantity
            End Get
            Set(ByVal value As Decimal)
                _Quantity = value
            End Set
        End Property

        Private _ComplectQuantity As Decimal
        <DataMember(IsRequired:=True, Order:=3)>
        <NumberValidator(15, 3, False, False)>
        Public Property ComplectQuantity As Decimal
            Get
                Return _ComplectQuantity
            End Get
            Set(ByVal value As Decimal)
                _ComplectQuantity = value
            End Set
        End Property

        Private _SummPart As Decimal
        ''' <summary>
        ''' SummPart is the only member that is optional on the wire, and when it is absent it stays
        ''' 0.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=4)>
        <NumberValidator(15, 3, False, False)>
        Public Property SummPart As Decimal
            Get
                Return _SummPart
            End Get
            Set(ByVal value As Decimal)
                _SummPart = value
            End Set
        End Property

        Private _Type As String
        <DataMember(IsRequired:=True, Order:=5)>
        <StringValidator(1, True)>
        Public Property Type As String
            Get
                Return _Type
            End Get
            Set(ByVal value As String)
                _Type = value
            End Set
        End Property

        ''' <summary>
        ''' Validates first and then resolves the complect code before the part code, so a row with
        ''' both codes unknown reports the complect code. The row is added through the provider
        ''' fetched for the complect's MTID, passing both the resolved IDs and the original codes.
        ''' </summary>
        Public Overrides Sub Import(ByVal bos As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            Dim Material As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow

            DoAttributeValidations()

            With DirectCast(bos, BusinessObjectsServer)
                Dim PartID As Integer
                Material = .Cache.Materials.GetMaterialByCode(MTComplectCode, True)
                If Material Is Nothing Then Throw New Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, MTComplectCode))
                ' When Type is neither "1" nor "2", no branch runs and PartID keeps its Integer
                ' default of 0, whereas the list import in MTComplect uses -1 in that case.
                If Type = "1" Then
                    Dim MaterialPart As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow
                    MaterialPart = .Cache.Materials.GetMaterialByCode(PartCode, True)
                    If MaterialPart Is Nothing Then Throw New Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, PartCode))
                    PartID = MaterialPart.MTID
                ElseIf Type = "2" Then
                    Dim oService As BusinessObjects.Directories.ServicesCacheRow
                    oService = .Cache.Services.GetServiceByCode(PartCode, True)
                    If oService Is Nothing Then Throw New Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ServiceNotExist, PartCode))
                    PartID = oService.ServID
                End If
                ' SummPart is passed for every Type here, whereas MTComplect passes it only for
                ' material parts.
                .Data.GetMTComplectsPartsDataProvider(Material.MTID).Add(Material.MTID, Type, PartID, Quantity, ComplectQuantity, SummPart, MTComplectCode, PartCode)
            End With
        End Sub
    End Class

    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class MTComplect
        Inherits ExchangeBase

        Private _ComplectParts As List(Of MTComplectPart)
        ''' <summary>
        ''' EmitDefaultValue:=False leaves the element out of serialized output when the list is
        ''' Nothing.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0, EmitDefaultValue:=False)>
        Public Property ComplectParts As List(Of MTComplectPart)
            Get
                Return _ComplectParts
            End Get
            Set(value As List(Of MTComplectPart))
                _ComplectParts = value
            End Set
        End Property

        ''' <summary>
        ''' Resolves each item's part first and its complect material second, so an item with both
        ''' codes unknown reports the part code. Every item goes through the provider for its own
        ''' complect MTID, so one list can feed several complects, and items before a failing one
        ''' have already been passed to Add.
        ''' </summary>
        Public Overrides Sub Import(ByVal bos As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            Dim Material As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow
            Dim PartID As Integer

            ' When the list is Nothing, validation is skipped and nothing is imported, with no
            ' error raised.
            If ComplectParts IsNot Nothing Then
                DoAttributeValidations()

                With DirectCast(bos, BusinessObjectsServer)
                    For Each item As MTComplectPart In ComplectParts
                        If item.Type = "1" Then
                            Dim MaterialPart As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow
                            MaterialPart = .Cache.Materials.GetMaterialByCode(item.PartCode, True)
                            If MaterialPart Is Nothing Then Throw New Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, item.PartCode))
                            PartID = MaterialPart.MTID
                        ElseIf item.Type = "2" Then
                            Dim oService As BusinessObjects.Directories.ServicesCacheRow
                            oService = .Cache.Services.GetServiceByCode(item.PartCode, True)
                            If oService Is Nothing Then Throw New Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ServiceNotExist, item.PartCode))
                            PartID = oService.ServID
                        Else
                            ' Items with an unknown Type are still added, with PartID -1 because
                            ' no material or service was looked up. PartID is assigned on every
                            ' pass, so no ID carries over from the previous item.
                            PartID = -1
                        End If

                        Material = .Cache.Materials.GetMaterialByCode(item.MTComplectCode, True)
                        If Material Is Nothing Then Throw New Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, item.MTComplectCode))
                        ' SummPart is kept only for material parts, so a service row sent with
                        ' SummPart 5 is stored with 0.
                        .Data.GetMTComplectsPartsDataProvider(Material.MTID).Add(Material.MTID, item.Type, PartID, item.Quantity, item.ComplectQuantity, If(item.Type = "1", item.SummPart, 0), item.MTComplectCode, item.PartCode)
                    Next
                End With
            End If

        End Sub
    End Class

End Namespace
