' Imports one first-level analytic group: Code, Name, optional Parent and the Accumulative flag
' serialize in that order. Import validates attributes before passing them unchanged to the
' group-1 data provider's Add.
Imports System.Runtime.Serialization

Namespace Exchange
    <[DataContract](Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class AnalyticGroups1 : Inherits Core.Exchange.ExchangeBase
        Sub New()
            Me.Code = ""
            Me.Name = ""
            Me.Parent = ""
        End Sub
        <[DataMember](IsRequired:=True, Order:=0)> _
        <StringValidator(12, True, TrimMode.All)> _
        Property Code As String
        <[DataMember](IsRequired:=True, Order:=1)> _
        <StringValidator(255, True, TrimMode.All)> _
        Property Name As String
        <[DataMember](IsRequired:=False, Order:=2)> _
        <StringValidator(12, False, TrimMode.All)> _
        Property Parent As String
        ''' <summary>
        ''' Accumulative is marked required but has no validator; Parent is the only optional member
        ''' and starts as an empty string.
        ''' </summary>
        <[DataMember](IsRequired:=True, Order:=3)> _
        Property Accumulative As Boolean

        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            MyBase.DoAttributeValidations(False)
            Dim dp As BusinessObjects.Directories.AnalyticGroup1DataProvider = DirectCast(BOS, BusinessObjects.BusinessObjectsServer).Data.GetAnalyticGroup1DataProvider()
            dp.Add(Code, Name, Parent, Accumulative)
        End Sub
    End Class
End Namespace
