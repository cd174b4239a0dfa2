' Carries one account-correspondence record through data-contract exchange: Acc, avr and
' Description serialize in that fixed order, and Import validates their attributes before passing
' all three to the AccCorrs data provider's Add.
Imports System.Runtime.Serialization

Namespace Exchange
    <[DataContract](Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class AccCorr : Inherits Core.Exchange.ExchangeBase
        ''' <summary>
        ''' Starts each string at empty rather than Nothing, so an instance built in code already
        ''' has values the validators and Add can take.
        ''' </summary>
        Sub New()
            Me.Acc = ""
            Me.avr = ""
            Me.Description = ""
        End Sub

        ' Original (v. 5.x)
        '* [nn] <AC тип> <АС номер> <АC наименование>
        '[kk] <AC корреспонующий тип>
        '[Описание]

        <[DataMember](IsRequired:=True, Order:=0)> _
        <StringValidator(12, True, TrimMode.All)> _
        Public Property Acc() As String
        <[DataMember](IsRequired:=True, Order:=1)> _
        <StringValidator(12, True, TrimMode.All)> _
        Public Property avr() As String
        <[DataMember](IsRequired:=False, Order:=2)> _
        <StringValidator(4000, False, TrimMode.All)> _
        Public Property Description() As String

        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            MyBase.DoAttributeValidations(False)
            Dim dp As BusinessObjects.Directories.AccCorrsDataProvider = DirectCast(BOS, BusinessObjects.BusinessObjectsServer).Data.GetAccCorrsDataProvider()
            dp.Add(Acc, avr, Description)
        End Sub
    End Class
End Namespace
