' Extends the WGConstFeeHold exchange document with automatic-calculation settings and maps it
' onto WG_AutoFeeHold. Import builds a WG_AutoFeeHold and relies on the base InitializeDocument
' for the header and rows, while the override adds the four extra values. In serialized data the
' members declared here follow all inherited members, so their Order values 6 to 9 only rank them
' among themselves.
Imports System
Imports System.Web.Services
Imports System.CodeDom.Compiler
Imports System.Xml.Serialization
Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports b2bClient
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core.Exchange
Imports QuataVik.Core


Namespace Exchange

	<System.Runtime.Serialization.DataContract([Namespace] := "http://www.quatavik.am/Accountant/6.0")>
	Public Class WGAutoFeeHold
		Inherits WGConstFeeHold

		#Region " Declarations "
		Private _SecondFeeHoldCode As String
		Private _AutoFeeHoldAmount As Decimal
		Private _Percent As Decimal
		Private _FromConfirmedSumms As Boolean
		#End Region

		Public Sub New()
		SecondFeeHoldCode = String.Empty
		Percent = 0
		End Sub
		
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 6)>
		<StringValidator(3, False, TrimMode.All)>
		Public Property SecondFeeHoldCode As String
			Get
				Return _SecondFeeHoldCode
			End Get
			Set(ByVal value As String)
				_SecondFeeHoldCode = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 7)>
		<NumberValidator(16, 2, False, False)>
		Public Property AutoFeeHoldAmount As Decimal
			Get
				Return _AutoFeeHoldAmount
			End Get
			Set(ByVal value As Decimal)
				_AutoFeeHoldAmount = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 8)>
		<NumberValidator(6, 2, False, False)>
		Public Property Percent As Decimal
			Get
				Return _Percent
			End Get
			Set(ByVal value As Decimal)
				_Percent = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 9)>
		Public Property FromConfirmedSumms As Boolean
			Get
				Return _FromConfirmedSumms
			End Get
			Set(ByVal value As Boolean)
				_FromConfirmedSumms = value
			End Set
		End Property

		''' <summary>
		''' Identical to the base Import except that the business document created is a
		''' WG_AutoFeeHold, which the InitializeDocument override depends on.
		''' </summary>
		Public Overrides Sub Import(bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As ImportMode)
			Dim request As StoreRequest = CreateStoreRequest(mode)
			DoAttributeValidations(request.MakeDraft OrElse IsDeleted)
			Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)
			Dim doc As New WG_AutoFeeHold(bos)
			InitializeDocument(bos, doc)
			StoreDocument(bos, doc, request, False)
		End Sub

		''' <summary>
		''' The base call runs first so the header fields and specification rows are already in
		''' place. The CType then needs doc to be a WG_AutoFeeHold and throws InvalidCastException
		''' otherwise; this class's Import guarantees that type.
		''' </summary>
		Protected Overrides Sub InitializeDocument(bos As BusinessObjectsServer, doc As WG_ConstFeeHold)
			MyBase.InitializeDocument(bos,doc)
			Dim autoDoc As WG_AutoFeeHold = CType(doc, WG_AutoFeeHold)
			With autoDoc

				.SecondFeeHoldCode = SecondFeeHoldCode
				.AutoFHSumma = AutoFeeHoldAmount
				.Percent = Percent
				.FromConfirmSumms = FromConfirmedSumms
				End With
		End Sub


	End Class

End Namespace
