' Imports opening balances for synthetic accounts, either per account or per partner through the
' PartnersInitialRem subclass. The subclass looks up the partner by code and stores its ID and a
' message argument, then runs the base Import. The base Import turns an unset partner ID into -1
' and rejects records whose two remains are both zero. It then adds the row through the
' initial-remains provider, with partner mode on only when a real partner ID is present.
Imports System.Runtime.Serialization
Imports QuataVik.Core.BusinessObjects
Namespace Exchange
    <[DataContract](Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class AccountsInitialRem : Inherits Core.Exchange.ExchangeBase
        Sub New()
            Me.SyntheticAcc = ""
            Me.CurrencyCode = ""
            Me.PartnerCode = ""
            Me.Analytic1Code = ""
            Me.Analytic2Code = ""
        End Sub

        <[DataMember](IsRequired:=True, Order:=0)> _
        <StringValidator(12, True, TrimMode.All)> _
        Public Property SyntheticAcc() As String
        <[DataMember](IsRequired:=True, Order:=1)> _
        <StringValidator(3, True, TrimMode.All)> _
        Public Property CurrencyCode() As String
        <[DataMember](IsRequired:=False, Order:=2)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property PartnerCode() As String
        <[DataMember](IsRequired:=False, Order:=3)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property Analytic1Code() As String
        <[DataMember](IsRequired:=False, Order:=4)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property Analytic2Code() As String
        <[DataMember](IsRequired:=False, Order:=5)> _
        <NumberValidator(16S, 2S, False, True)> _
        Public Property InitialRemain() As Decimal
        <[DataMember](IsRequired:=False, Order:=6)> _
        <NumberValidator(16S, 2S, False, True)> _
        Public Property InitialCurrRemain() As Decimal

        ''' <summary>
        ''' Zero means no partner was resolved; Import rewrites it to -1 before use.
        ''' </summary>
        Protected PartnerID As Integer
        ''' <summary>
        ''' Text put into the zero-remain error. It is the bare SyntheticAcc, or, for a resolved
        ''' partner, the trimmed account followed by the partner code in brackets, e.g. "1410(P01)".
        ''' </summary>
        Protected ArgumentForMessageAccRemineZero As String

        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            MyBase.DoAttributeValidations(False)
            If PartnerID = 0 Then
                PartnerID = -1
            End If
            Dim PartnerRemine As Boolean = If(PartnerID = -1, False, True)
            If Not PartnerRemine Then ArgumentForMessageAccRemineZero = SyntheticAcc

            ' Both amounts zero, e.g. 0.00 and 0.00, throws before any provider call, so nothing
            ' is added. One nonzero amount is enough to pass.
            If InitialRemain = 0 AndAlso InitialCurrRemain = 0 Then
                Throw New Core.ASException(String.Format(BusinessObjects.Resources.Resources.AccRemineZero, CurrencyCode, ArgumentForMessageAccRemineZero))
            End If
            Dim dp As BusinessObjects.Reports.AccountsInitialRemsDataProvider = DirectCast(BOS, BusinessObjects.BusinessObjectsServer).Data.GetAccountsInitialRemsDataProvider(PartnerRemine, False, False, "", 0)

            dp.Add(SyntheticAcc, PartnerID, Analytic1Code, Analytic2Code, CurrencyCode, InitialRemain, InitialCurrRemain)
        End Sub
    End Class

    <[DataContract](Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class PartnersInitialRem : Inherits AccountsInitialRem

        Sub New()

        End Sub


        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            ' A blank or whitespace PartnerCode skips the lookup and leaves PartnerID at 0, so the
            ' base Import treats the row as account-level.
            If Not String.IsNullOrWhiteSpace(Me.PartnerCode) Then
                Dim Partn As New QuataVik.Accountant.BusinessObjects.Partner(DirectCast(BOS, BusinessObjects.BusinessObjectsServer), PartnerCode, True)
                Me.PartnerID = Partn.PartID
                ArgumentForMessageAccRemineZero = SyntheticAcc.Trim() + "(" + PartnerCode + ")"
            End If
            MyBase.Import(BOS, mode)
        End Sub
    End Class
End Namespace
