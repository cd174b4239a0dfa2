' Imports one second-level analytic group with the same four members and flow as the group-1
' record; only the data provider it calls differs. Attributes are validated first, then Code,
' Name, Parent and Accumulative go to Add in that order.
Imports System.Runtime.Serialization

Namespace Exchange
    <[DataContract](Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class AnalyticGroups2 : Inherits Core.Exchange.ExchangeBase
        ''' <summary>
        ''' Strings start empty, so an instance built in code passes an empty Parent to Add when
        ''' none is set.
        ''' </summary>
        Sub New()
            Me.Code = ""
            Me.Name = ""
            Me.Parent = ""
        End Sub

        ' Original (v. 5.x)
        '* [nn] <Аналитика2>  <Наименование> [Родительская группа] [*Накопительный]

        <[DataMember](IsRequired:=True, Order:=0)> _
        <StringValidator(12, True, TrimMode.All)> _
        Property Code As String
        <[DataMember](IsRequired:=True, Order:=1)> _
        <StringValidator(255, True, TrimMode.All)> _
        Property Name As String
        <[DataMember](IsRequired:=False, Order:=2)> _
        <StringValidator(12, False, TrimMode.All)> _
        Property Parent As String
        <[DataMember](IsRequired:=True, Order:=3)> _
        Property Accumulative As Boolean

        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            MyBase.DoAttributeValidations(False)
            Dim dp As BusinessObjects.Directories.AnalyticGroup2DataProvider = DirectCast(BOS, BusinessObjects.BusinessObjectsServer).Data.GetAnalyticGroup2DataProvider()
            dp.Add(Code, Name, Parent, Accumulative)
        End Sub
    End Class
End Namespace
