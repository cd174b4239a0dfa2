' Payment order document exchanged with the service, holding payer and receiver details, amounts,
' currency, partner, payment purpose and two analytic groups. The constructor gives the string
' members empty values, and the IsRequired flags decide which members a message must carry.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
Public Class PayOrderDocInfo
	Inherits BaseDocInfo

	''' <summary>
	''' DataContractSerializer does not run constructors when deserializing, so these empty-string
	''' defaults reach only objects built in code; ISN is not set here and stays Nothing.
	''' </summary>
	Public Sub New()
		DocumentNumber = ""
		CorrSyntAcc = ""
		PayerName = ""
		PayerSettlementAccount = ""
		PayerTaxCode = ""
		ReceiverName = ""
		ReceiverSettlementAccount = ""
		ReceiverTaxCode = ""
		CurrencyCode = ""
		PartnerCode = ""
		PaymentAim = ""
		AnalyticGroup1 = ""
		AnalyticGroup2 = ""
	End Sub

	<DataMember(IsRequired:=True, Order:=0)>
	Public Property DocumentDate() As Date
	<DataMember(IsRequired:=True, Order:=1)>
	Public Property DocumentNumber() As String
	<DataMember(IsRequired:=False, Order:=2)>
	Public Property CorrSyntAcc() As String
	<DataMember(IsRequired:=True, Order:=3)>
	Public Property PayerName() As String
	<DataMember(IsRequired:=True, Order:=4)>
	Public Property PayerSettlementAccount() As String
	<DataMember(IsRequired:=False, Order:=5)>
	Public Property PayerTaxCode() As String
	<DataMember(IsRequired:=True, Order:=6)>
	Public Property ReceiverName() As String
	<DataMember(IsRequired:=True, Order:=7)>
	Public Property ReceiverSettlementAccount() As String
	<DataMember(IsRequired:=False, Order:=8)>
	Public Property ReceiverTaxCode() As String
	<DataMember(IsRequired:=False, Order:=9)>
	Public Property CurrencyCode() As String
	''' <summary>
	''' Amount and AmountNCC are separate required members; nothing here computes one from the
	''' other.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=10)>
	Public Property Amount() As Decimal
	<DataMember(IsRequired:=True, Order:=11)>
	Public Property AmountNCC() As Decimal
	<DataMember(IsRequired:=False, Order:=12)>
	Public Property PartnerCode() As String
	<DataMember(IsRequired:=False, Order:=13)>
	Public Property PaymentAim() As String
	<DataMember(IsRequired:=False, Order:=14)>
	Public Property AnalyticGroup1() As String
	<DataMember(IsRequired:=False, Order:=15)>
	Public Property AnalyticGroup2() As String
	<DataMember(IsRequired:=False, Order:=16)>
	Public Property TransactionDate() As Date?
	<DataMember(IsRequired:=False, Order:=17)>
	Public Property ISN() As String
End Class
