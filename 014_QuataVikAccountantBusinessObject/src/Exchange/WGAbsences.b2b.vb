' Carries an absence document through the data-contract exchange and turns it into a WG_Absences
' business document. WGAbsences holds the header and a list of WGAbsencesSpecificationRow entries.
' Import validates the attributes on these members, builds the WG_Absences and has
' InitializeDocument copy the header fields and rows into it. It then hands the result to
' StoreDocument. Members are serialized in ascending Order, and a member marked IsRequired must be
' present in incoming data or deserialization fails.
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

	''' <summary>
	''' One employee line of the absence specification. Department, EmployeeCode and Days are all
	''' required in serialized data, and InitializeDocument copies each of them into a row of the
	''' business document.
	''' </summary>
	<System.Runtime.Serialization.DataContract([Namespace] := "http://www.quatavik.am/Accountant/6.0")>
	Public Class WGAbsencesSpecificationRow

		#Region " Declarations "
		Private _Department As String
		Private _EmployeeCode As String
		Private _Days As Decimal
		#End Region

		''' <summary>
		''' Starts the string members at String.Empty so a row built in code never holds Nothing.
		''' The data-contract serializer does not run this constructor, so deserialized rows take
		''' whatever the data supplies.
		''' </summary>
		Public Sub New()
		Department = String.Empty
		EmployeeCode = String.Empty
		End Sub
		
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := True,  Order := 0)> _
		<StringValidator(3, True, TrimMode.All)>
		Public Property Department As String
			Get
				Return _Department
			End Get
			Set(ByVal value As String)
				_Department = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := True,  Order := 1)> _
		<StringValidator(12, True, TrimMode.All)>
		Public Property EmployeeCode As String
			Get
				Return _EmployeeCode
			End Get
			Set(ByVal value As String)
				_EmployeeCode = value
			End Set
		End Property

		''' <summary>
		''' Required in incoming data; a row built in code without setting it carries the Decimal
		''' default 0.
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := True,  Order := 2)> _
		<NumberValidator(16, 0, True, False)>
		Public Property Days As Decimal
			Get
				Return _Days
			End Get
			Set(ByVal value As Decimal)
				_Days = value
			End Set
		End Property

	End Class


	''' <summary>
	''' Header of the exchanged absence document. Only DocumentDate and FeeHoldCode are required;
	''' the other header strings are optional.
	''' </summary>
	<System.Runtime.Serialization.DataContract([Namespace] := "http://www.quatavik.am/Accountant/6.0")>
	Public Class WGAbsences
		Inherits ExchangeBaseDoc

		#Region " Declarations "
		Private _DocumentDate As DateTime
		Private _DocumentNumber As String
		Private _Comment As String
		Private _FeeHoldCode As String
		Private _Department As String
		Private _AnalyticGroup1 As String
		Private _AnalyticGroup2 As String
		Private _Specification As List(Of WGAbsencesSpecificationRow)
		#End Region

		Public Sub New()
		DocumentNumber = String.Empty
		Comment = String.Empty
		FeeHoldCode = String.Empty
		Department = String.Empty
		AnalyticGroup1 = String.Empty
		AnalyticGroup2 = String.Empty
		End Sub
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := True,  Order := 0)> _
		<DateValidator(False)>
		Public Property DocumentDate As DateTime
			Get
				Return _DocumentDate
			End Get
			Set(ByVal value As DateTime)
				_DocumentDate = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 1)>
		<StringValidator(13, False, TrimMode.All)>
		Public Property DocumentNumber As String
			Get
				Return _DocumentNumber
			End Get
			Set(ByVal value As String)
				_DocumentNumber = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 2)>
		<StringValidator(255, False, TrimMode.All)>
		Public Property Comment As String
			Get
				Return _Comment
			End Get
			Set(ByVal value As String)
				_Comment = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := True,  Order := 3)> _
		<StringValidator(3, True, TrimMode.All)>
		Public Property FeeHoldCode As String
			Get
				Return _FeeHoldCode
			End Get
			Set(ByVal value As String)
				_FeeHoldCode = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 4)>
		<StringValidator(3, False, TrimMode.All)>
		Public Property Department As String
			Get
				Return _Department
			End Get
			Set(ByVal value As String)
				_Department = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 5)>
		<StringValidator(12, False, TrimMode.All)>
		Public Property AnalyticGroup1 As String
			Get
				Return _AnalyticGroup1
			End Get
			Set(ByVal value As String)
				_AnalyticGroup1 = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 6)>
		<StringValidator(12, False, TrimMode.All)>
		Public Property AnalyticGroup2 As String
			Get
				Return _AnalyticGroup2
			End Get
			Set(ByVal value As String)
				_AnalyticGroup2 = value
			End Set
		End Property

		''' <summary>
		''' Optional, so Specification may be Nothing after deserialization, and InitializeDocument
		''' checks for that before reading rows.
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 7)>
		Public Property Specification As List(Of WGAbsencesSpecificationRow)
			Get
				Return _Specification
			End Get
			Set(ByVal value As List(Of WGAbsencesSpecificationRow))
				_Specification = value
			End Set
		End Property

		''' <summary>
		''' Validation runs first, with a flag that is true when the request is a draft or this
		''' object is marked deleted. A failing document therefore stops before any business object
		''' is created. The CType throws InvalidCastException if bosBase is not a
		''' BusinessObjectsServer.
		''' </summary>
		Public Overrides Sub Import(bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As ImportMode)
			Dim request As StoreRequest = CreateStoreRequest(mode)
			DoAttributeValidations(request.MakeDraft OrElse IsDeleted)
			Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)
			Dim doc As New WG_Absences(bos)
			InitializeDocument(bos, doc)
			' StoreDocument sees only what InitializeDocument has already copied, so it has to
			' come last.
			StoreDocument(bos, doc, request, False)
		End Sub

		''' <summary>
		''' Copies the header values one to one, then appends one business row per specification row
		''' in list order, passing doc so each new row is bound to it. A Nothing Specification gives
		''' a document with no rows and no error. Duplicate employee codes are copied as separate
		''' rows.
		''' </summary>
		Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As WG_Absences)
			With doc
				.DocNum = DocumentNumber
				.DocDate = DocumentDate
				.Comment = Comment
				.FeeHoldCode = FeeHoldCode
				.Department = Department
				.AnalyticGroup1 = AnalyticGroup1
				.AnalyticGroup2 = AnalyticGroup2

				If Specification IsNot Nothing Then
					For Each row As WGAbsencesSpecificationRow In Specification
						.EmplList.Add(New WG_Absences.WGAbsencesSpecificationRow(doc) With
						{.EmplCode = row.EmployeeCode, .Department = row.Department,
						 .Days = row.Days})
					Next
				End If

			End With
		End Sub

	End Class

End Namespace
