' Defines two exchange documents, one for cash received and one for cash paid out, that are read
' from XML through their data contracts and can also be created through COM. Each Import call
' builds a store request from the mode and validates the attributed properties. It then creates
' the matching business object on the server, copies the exchange values onto it and stores it.
' Finally it writes the business object's ISN back onto the exchange object. The two classes share
' only base class members and do not call each other.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Namespace Exchange

	<ComVisible(True), GuidAttribute("675A42AE-D102-4B50-B97C-BC188B7B000E"), ClassInterface(ClassInterfaceType.AutoDual), DataContractAttribute(namespace:="http://www.exchange-schema.example/Accountant/6.0")> Public Class CashIn : Inherits ExchangeBaseDoc
		' Note: CashIn class and its properties are annotated with the corresponding attributes 
		' which determine the structure of the CashIn XML document.

		Public Sub New()
			' String properties start as empty strings rather than Nothing, so a caller that
			' creates the object with New, for example through COM, gets empty values for anything
			' it does not set. DocumentDate and the amounts keep their type defaults.
			Me.CashDesk = String.Empty
			Me.DocumentNumber = String.Empty
			Me.CorrSyntAcc = String.Empty
			Me.AnalyticGroup1 = String.Empty
			Me.AnalyticGroup2 = String.Empty
			Me.CurrencyCode = String.Empty
			Me.PartnerCode = String.Empty
			Me.PayerName = String.Empty
			Me.Base = String.Empty
			Me.ECRCheckNumber = String.Empty
			Me.Attached = String.Empty
			Me.ISN = String.Empty
		End Sub

		''' <summary>
		''' On every string property here, the second StringValidator argument matches the
		''' DataMember IsRequired flag, so keep both in step when making a field optional or
		''' required.
		''' </summary>
		<DataMember(IsRequired:=True, Order:=0), StringValidatorAttribute(8, True, TrimMode.All)> Public Property CashDesk As String

		<DataMemberAttribute(IsRequired:=True, Order:=1), DateValidatorAttribute(False)>
		Public Property DocumentDate() As DateTime

		<DataMember(IsRequired:=True, Order:=2), StringValidatorAttribute(13, True, TrimMode.All)> Public Property DocumentNumber As String

		<DataMember(IsRequired:=False, Order:=3), StringValidatorAttribute(12, False, TrimMode.All)> Public Property CorrSyntAcc As String

		''' <summary>
		''' Order jumps from 3 to 5. The serializer sorts members by their Order value, so the gap
		''' does not change the element sequence.
		''' </summary>
		<DataMember(IsRequired:=False, Order:=5), StringValidatorAttribute(12, False, TrimMode.All)> Public Property AnalyticGroup1 As String

		<DataMember(IsRequired:=False, Order:=6), StringValidatorAttribute(12, False, TrimMode.All)> Public Property AnalyticGroup2 As String

		<DataMember(IsRequired:=True, Order:=7), StringValidatorAttribute(3, True, TrimMode.All)> Public Property CurrencyCode As String

		''' <summary>
		''' Amount and AmountNCC are validated the same way and copied unchanged to Summ and
		''' SummNCC. No conversion between them happens here, so the input must supply both.
		''' </summary>
		<DataMember(IsRequired:=True, Order:=8), NumberValidatorAttribute(16S, 2S, True, False)> Public Property Amount As Decimal

		<DataMember(IsRequired:=True, Order:=9), NumberValidatorAttribute(16S, 2S, True, False)> Public Property AmountNCC As Decimal

		<DataMember(IsRequired:=False, Order:=10), StringValidatorAttribute(12, False, TrimMode.All)> Public Property PartnerCode As String

		<DataMember(IsRequired:=True, Order:=11), StringValidatorAttribute(50, True, TrimMode.All)> Public Property PayerName As String

		<DataMember(IsRequired:=False, Order:=12), StringValidatorAttribute(255, False, TrimMode.All)> Public Property Base As String

		<DataMember(IsRequired:=False, Order:=13), StringValidatorAttribute(13, False, TrimMode.All)> Public Property ECRCheckNumber As String

		<DataMember(IsRequired:=False, Order:=14), StringValidatorAttribute(50, False, TrimMode.All)> Public Property Attached As String

		''' <summary>
		''' Although ISN is an optional input, Import overwrites it with the stored business
		''' object's ISN, and InitializeDocument never passes it on.
		''' </summary>
		<DataMember(IsRequired:=False, Order:=15), StringValidatorAttribute(38, False, TrimMode.All)> Public Property ISN As String


		' Note: XML serialization ignores Import method defined in the CashIn class

		<ComVisible(False)>
		Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
			' The request is created first because its MakeDraft flag decides which kind of
			' validation runs on the next line.
			Dim req As StoreRequest = CreateStoreRequest(mode)
			' Validation runs with True when the request makes a draft or the document is flagged
			' as deleted, and with False otherwise. It happens before any business object exists,
			' so a validation failure stops Import before StoreDocument is reached.
			DoAttributeValidations((req.MakeDraft OrElse IsDeleted))
			' CType throws InvalidCastException if the server passed in is not a
			' BusinessObjectsServer.
			Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)
			' The full name is needed because inside this namespace CashIn refers to the exchange
			' class itself.
			Dim doc As QuataVik.Accountant.BusinessObjects.CashIn = New QuataVik.Accountant.BusinessObjects.CashIn(bos)

			InitializeDocument(doc)

			' Every field must already be copied onto doc at this point, because the store works
			' on the business object, not on this exchange object.
			StoreDocument(bos, doc, req, False)

			' ISN is read only after storing, so the exchange object reports the business object's
			' identifier as it stands after the store.
			Me.ISN = doc.ISN.ToString()
		End Sub


		''' <summary>
		''' Maps exchange property names onto business object names, for example DocumentDate to
		''' DocDate, Amount to Summ and ECRCheckNumber to ECRCheckNum.
		''' </summary>
		Private Sub InitializeDocument(ByVal doc As QuataVik.Accountant.BusinessObjects.CashIn)
			doc.CashDesk = Me.CashDesk
			doc.DocDate = DocumentDate
			doc.DocNum = DocumentNumber
			doc.CorrSyntAcc = CorrSyntAcc
			doc.AnalyticGroup1 = AnalyticGroup1
			doc.AnalyticGroup2 = AnalyticGroup2
			doc.CurrCode = CurrencyCode
			doc.Summ = Amount
			doc.SummNCC = AmountNCC
			doc.PartnerCode = PartnerCode
			doc.PayerName = PayerName
			doc.Base = Base
			doc.ECRCheckNum = ECRCheckNumber
			doc.Attached = Attached
		End Sub
	End Class

	''' <summary>
	''' Has the same structure and import flow as CashIn, but carries ReceiverName in place of
	''' PayerName and adds Aim, Appendix and PassportNumber, which pushes ISN to Order 16.
	''' </summary>
	<ComVisible(True), GuidAttribute("DA84D56A-B54F-40F3-9FDC-405F8F3AC25C"), ClassInterface(ClassInterfaceType.AutoDual), DataContractAttribute(namespace:="http://www.exchange-schema.example/Accountant/6.0")> Public Class CashOut : Inherits ExchangeBaseDoc
		' Note: CashOut class and its properties are annotated with the corresponding attributes 
		' which determine the structure of the CashOut XML document.

		Public Sub New()
			Me.CashDesk = String.Empty
			Me.DocumentNumber = String.Empty
			Me.CorrSyntAcc = String.Empty
			Me.AnalyticGroup1 = String.Empty
			Me.AnalyticGroup2 = String.Empty
			Me.CurrencyCode = String.Empty
			Me.PartnerCode = String.Empty
			Me.ReceiverName = String.Empty
			Me.Aim = String.Empty
			Me.Base = String.Empty
			Me.Appendix = String.Empty
			Me.PassportNumber = String.Empty
			Me.ISN = String.Empty
		End Sub

		<DataMember(IsRequired:=True, Order:=0), StringValidatorAttribute(8, True, TrimMode.All)> Public Property CashDesk As String

		<DataMemberAttribute(IsRequired:=True, Order:=1), DateValidatorAttribute(False)>
		Public Property DocumentDate() As DateTime

		<DataMember(IsRequired:=True, Order:=2), StringValidatorAttribute(13, True, TrimMode.All)> Public Property DocumentNumber As String

		<DataMember(IsRequired:=False, Order:=3), StringValidatorAttribute(12, False, TrimMode.All)> Public Property CorrSyntAcc As String

		<DataMember(IsRequired:=False, Order:=5), StringValidatorAttribute(12, False, TrimMode.All)> Public Property AnalyticGroup1 As String

		<DataMember(IsRequired:=False, Order:=6), StringValidatorAttribute(12, False, TrimMode.All)> Public Property AnalyticGroup2 As String

		<DataMember(IsRequired:=True, Order:=7), StringValidatorAttribute(3, True, TrimMode.All)> Public Property CurrencyCode As String

		<DataMember(IsRequired:=True, Order:=8), NumberValidatorAttribute(16S, 2S, True, False)> Public Property Amount As Decimal

		<DataMember(IsRequired:=True, Order:=9), NumberValidatorAttribute(16S, 2S, True, False)> Public Property AmountNCC As Decimal

		<DataMember(IsRequired:=False, Order:=10), StringValidatorAttribute(12, False, TrimMode.All)> Public Property PartnerCode As String

		<DataMember(IsRequired:=True, Order:=11), StringValidatorAttribute(50, True, TrimMode.All)> Public Property ReceiverName As String

		<DataMember(IsRequired:=False, Order:=12), StringValidatorAttribute(50, False, TrimMode.All)> Public Property Aim As String

		<DataMember(IsRequired:=False, Order:=13), StringValidatorAttribute(255, False, TrimMode.All)> Public Property Base As String

		<DataMember(IsRequired:=False, Order:=14), StringValidatorAttribute(50, False, TrimMode.All)> Public Property Appendix As String

		<DataMember(IsRequired:=False, Order:=15), StringValidatorAttribute(50, False, TrimMode.All)> Public Property PassportNumber As String

		''' <summary>
		''' ISN is output only here as well: Import replaces it after storing, and
		''' InitializeDocument does not send it.
		''' </summary>
		<DataMember(IsRequired:=False, Order:=16), StringValidatorAttribute(38, False, TrimMode.All)> Public Property ISN As String


		' Note: XML serialization ignores Import method defined in the CashOut class

		<ComVisible(False)>
		Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
			Dim req As StoreRequest = CreateStoreRequest(mode)
			' The same ordering as CashIn applies: validation happens before the business object
			' is built or stored.
			DoAttributeValidations((req.MakeDraft OrElse IsDeleted))
			Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)
			Dim doc As QuataVik.Accountant.BusinessObjects.CashOut = New QuataVik.Accountant.BusinessObjects.CashOut(bos)

			InitializeDocument(doc)

			StoreDocument(bos, doc, req, False)

			Me.ISN = doc.ISN.ToString()
		End Sub

		''' <summary>
		''' Copies the shared fields as in CashIn, plus ReceiverName, Aim and Appendix.
		''' PassportNumber is sent as NPassport.
		''' </summary>
		Private Sub InitializeDocument(ByVal doc As QuataVik.Accountant.BusinessObjects.CashOut)
			doc.CashDesk = Me.CashDesk
			doc.DocDate = DocumentDate
			doc.DocNum = DocumentNumber
			doc.CorrSyntAcc = CorrSyntAcc
			doc.AnalyticGroup1 = AnalyticGroup1
			doc.AnalyticGroup2 = AnalyticGroup2
			doc.CurrCode = CurrencyCode
			doc.Summ = Amount
			doc.SummNCC = AmountNCC
			doc.PartnerCode = PartnerCode
			doc.ReceiverName = ReceiverName
			doc.Aim = Aim
			doc.Base = Base
			doc.Appendix = Appendix
			doc.NPassport = PassportNumber
		End Sub

	End Class
End Namespace
