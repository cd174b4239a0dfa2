' Maps one bank-account directory row between the exchange contract and the account-in-bank data
' provider. Seven members serialize in Order 0 to 6, and Import first runs the attribute
' validators, then hands the values to Add in that same order.
Imports System.Runtime.Serialization

Namespace Exchange
    <[DataContract](Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class AccountInBank : Inherits Core.Exchange.ExchangeBase
        ''' <summary>
        ''' Every string member starts empty; IsDefault has no initializer and so starts False.
        ''' </summary>
        Sub New()
            Me.SettlAccount = ""
            Me.Name = ""
            Me.CurrencyCode = ""
            Me.SyntAcc = ""
            Me.NextNum = ""
            Me.BankingModeCode = ""
        End Sub
        ' Original
        '* [nn] <Расчетный счет> <Наим. счета> <Наим. ьвалюты> 
        '[Корр. счет] <Признак счета по умолчанию> <След-й Ном.Плат.Дов.>  
        '[Код режима учета обмена] <В обработке>

        <[DataMember](IsRequired:=True, Order:=0)> _
        <StringValidator(22, True, TrimMode.All)> _
        Public Property SettlAccount() As String
        <[DataMember](IsRequired:=True, Order:=1)> _
        <StringValidator(50, True, TrimMode.All)> _
        Public Property Name() As String
        <[DataMember](IsRequired:=True, Order:=2)> _
        <StringValidator(3, True, TrimMode.All)> _
        Public Property CurrencyCode() As String
        <[DataMember](IsRequired:=False, Order:=3)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property SyntAcc() As String
        ''' <summary>
        ''' IsDefault carries no StringValidator because it is a Boolean; when it is not set it
        ''' stays False.
        ''' </summary>
        <[DataMember](IsRequired:=False, Order:=4)> _
        Public Property IsDefault() As Boolean
        <[DataMember](IsRequired:=False, Order:=5)> _
        <StringValidator(13, False, TrimMode.All)> _
        Public Property NextNum() As String
        <[DataMember](IsRequired:=False, Order:=6)> _
        <StringValidator(1, False, TrimMode.All)> _
        Public Property BankingModeCode() As String

        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            MyBase.DoAttributeValidations(False)
            ' The provider is requested with two empty-string arguments. Add receives the
            ' properties by position, so the argument order must match Add's parameter order.
            Dim dp As BusinessObjects.Directories.AccountInBanksDataProvider = DirectCast(BOS, BusinessObjects.BusinessObjectsServer).Data.GetAccountInBanksDataProvider("", "")
            dp.Add(SettlAccount, Name, CurrencyCode, SyntAcc, IsDefault, NextNum, BankingModeCode)
        End Sub
    End Class
End Namespace
