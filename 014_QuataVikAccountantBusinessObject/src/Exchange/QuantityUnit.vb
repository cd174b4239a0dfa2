' Carries one quantity unit in the exchange format, with its code, name, brief name, fractional
' flag and numeric unit ID, and after validation adds it through the quantity units data provider.
Imports QuataVik.Core
Imports System.Runtime.Serialization
Imports QuataVik.Core.Exchange


Namespace Exchange
    ''' <summary>
    ''' Չափման միավոր
    ''' </summary>
    <DataContract([Namespace]:="http://www.example-vendor.example/Accountant/6.0")>
    Public Class QuantityUnit
        Inherits ExchangeBase
        ''' <summary>
        ''' Կոդ
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)> _
        <StringValidator(3, True, TrimMode.All)> _
        Public Property Code As String = ""


        ''' <summary>
        ''' Անվանում
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=1)> _
        <StringValidator(50, True, TrimMode.All)> _
        Public Property Name As String = ""

        ''' <summary>
        ''' Համառոտ անվանում
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=2)> _
        <StringValidator(6, True, TrimMode.All)> _
        Public Property BriefName As String = ""

        ''' <summary>
        ''' Կոտորակային
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=3)> _
        Public Property isFractional As Boolean

        '''<summary>
        '''Չափի միավորի կոդ
        '''</summary>
        <DataMember(IsRequired:=False, Order:=4)>
        <NumberValidator(5, 0, False, False)>
        Public Property UnitID As Short = 0

        ''' <summary>
        ''' Unlike Partner, no business object or store request is used here. The values go straight
        ''' to the data provider's Add in the order Code, Name, BriefName, isFractional, UnitID.
        ''' </summary>
        Public Overrides Sub Import(BOS As BusinessObjectsServerBase, mode As ImportMode)
            Me.DoAttributeValidations(False)
            ' DirectCast requires BOS to be a BusinessObjectsServer; any other server type raises
            ' InvalidCastException. UnitID is passed as 0 when the payload omits it.
            DirectCast(BOS, BusinessObjectsServer).Data.GetQntUnitsDataProvider.Add(Code, Name, BriefName, isFractional, UnitID)
        End Sub
    End Class
End Namespace
