' Carries a WGConstFeeHold document with its employee rows across the exchange layer and turns it
' into a WG_ConstFeeHold business document. Import checks the member attributes and creates the
' business document, InitializeDocument copies the header and rows into it, and StoreDocument
' receives the result. InitializeDocument is overridable so WGAutoFeeHold can add its own fields
' after this copy. AddRow lets COM or code callers build the specification one row at a time, and
' both classes are COM-visible with fixed GUIDs.
Imports System
Imports System.Web.Services
Imports System.CodeDom.Compiler
Imports System.Xml.Serialization
Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports b2bClient
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core.Exchange
Imports QuataVik.Core


Namespace Exchange

	''' <summary>
	''' One employee line. Department, EmployeeCode and AmountR are required in serialized data; the
	''' rest are optional and default to empty strings or 0.
	''' </summary>
	<ComVisible(True), Guid("11ECB851-E075-430D-BCCA-BF4050BA18EF"), ClassInterface(ClassInterfaceType.AutoDual)>
	<System.Runtime.Serialization.DataContract([Namespace] := "http://www.quatavik.am/Accountant/6.0")>
	Public Class WGConstFeeHoldSpecificationRow

		#Region " Declarations "
		Private _Department As String
		Private _EmployeeCode As String
		Private _EmployeeName As String
		Private _EmployeeSettlAcc As String
		Private _Days As Decimal
		Private _Hours As Decimal
		Private _Amount As Decimal
		Private _AmountR As Decimal
		#End Region

		''' <summary>
		''' Sets the strings to String.Empty so rows made by AddRow hold no Nothing values. The
		''' serializer does not call this constructor for incoming rows.
		''' </summary>
		Public Sub New()
		Department = String.Empty
		EmployeeCode = String.Empty
		EmployeeName = String.Empty
		EmployeeSettlAcc = String.Empty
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

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 2)>
		<StringValidator(50, False, TrimMode.All)>
		Public Property EmployeeName As String
			Get
				Return _EmployeeName
			End Get
			Set(ByVal value As String)
				_EmployeeName = value
			End Set
		End Property

		''' <summary>
		''' EmployeeName and EmployeeSettlAcc are carried in the data, but InitializeDocument does
		''' not copy them to the business row.
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 3)>
		<StringValidator(22, False, TrimMode.All)>
		Public Property EmployeeSettlAcc As String
			Get
				Return _EmployeeSettlAcc
			End Get
			Set(ByVal value As String)
				_EmployeeSettlAcc = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 4)>
		<NumberValidator(4, 0, False, False)>
		Public Property Days As Decimal
			Get
				Return _Days
			End Get
			Set(ByVal value As Decimal)
				_Days = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 5)>
		<NumberValidator(6, 2, False, False)>
		Public Property Hours As Decimal
			Get
				Return _Hours
			End Get
			Set(ByVal value As Decimal)
				_Hours = value
			End Set
		End Property

		''' <summary>
		''' Amount maps to Summa and AmountR to SummaR on the business row. Only AmountR is
		''' required, so a row that omits Amount contributes 0 as its Summa.
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 6)>
		<NumberValidator(16, 2, False, True)>
		Public Property Amount As Decimal
			Get
				Return _Amount
			End Get
			Set(ByVal value As Decimal)
				_Amount = value
			End Set
		End Property

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := True,  Order := 7)> _
		<NumberValidator(16, 2, True, False)>
		Public Property AmountR As Decimal
			Get
				Return _AmountR
			End Get
			Set(ByVal value As Decimal)
				_AmountR = value
			End Set
		End Property

	End Class

	''' <summary>
	''' Header of the document. Only DocumentDate is required, so FeeHoldCode may be absent here,
	''' unlike the required FeeHoldCode on WGAbsences.
	''' </summary>
	<ComVisible(True), Guid("F465D19A-357E-4B06-B469-EE346C95F46C"), ClassInterface(ClassInterfaceType.AutoDual)>
	<System.Runtime.Serialization.DataContract([Namespace] := "http://www.quatavik.am/Accountant/6.0")>
	Public Class WGConstFeeHold
		Inherits ExchangeBaseDoc

		#Region " Declarations "
		Private _DocumentDate As DateTime
		Private _DocumentNumber As String
		Private _Comment As String
		Private _FeeHoldCode As String
		Private _Department As String
		Private _AnalyticGroup1 As String
		Private _AnalyticGroup2 As String
		Private _Specification As List(Of WGConstFeeHoldSpecificationRow)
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

		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 3)>
		<StringValidator(3, False, TrimMode.All)>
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
		''' Optional and possibly Nothing after deserialization. Order 15 still places it after
		''' every other member of this class, and members of a derived class such as WGAutoFeeHold
		''' follow it.
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 15)>
		Public Property Specification As List(Of WGConstFeeHoldSpecificationRow)
			Get
				Return _Specification
			End Get
			Set(ByVal value As List(Of WGConstFeeHoldSpecificationRow))
				_Specification = value
			End Set
		End Property

		''' <summary>
		''' Validates before building anything, passing a flag that is true for drafts or deleted
		''' objects, then casts the server, which throws InvalidCastException for any other type.
		''' Because InitializeDocument is overridable, a subclass override runs here and receives
		''' this WG_ConstFeeHold. WGAutoFeeHold's override needs a WG_AutoFeeHold, which only its
		''' own Import supplies.
		''' </summary>
		Public Overrides Sub Import(bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As ImportMode)
			Dim request As StoreRequest = CreateStoreRequest(mode)
			DoAttributeValidations(request.MakeDraft OrElse IsDeleted)
			Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)
			Dim doc As WG_ConstFeeHold = New WG_ConstFeeHold(bos)
			InitializeDocument(bos, doc)
			StoreDocument(bos, doc, request, False)
		End Sub

		''' <summary>
		''' Copies the header values one to one, then appends one business row per specification row
		''' in list order, each bound to doc. A Nothing Specification leaves the document without
		''' rows, and duplicate rows are copied as they are. Overrides should call this first, as
		''' WGAutoFeeHold does, so the header and rows are set before their own fields.
		''' </summary>
		Protected Overridable Sub InitializeDocument(bos As BusinessObjectsServer, doc As WG_ConstFeeHold)
			With doc
				.DocNum = DocumentNumber
				.DocDate = DocumentDate
				.Comment = Comment
				.FeeHoldCode = FeeHoldCode
				.Department = Department
				.AnalyticGroup1 = AnalyticGroup1
				.AnalyticGroup2 = AnalyticGroup2

				If Specification IsNot Nothing Then
					For Each row As WGConstFeeHoldSpecificationRow In Specification
						.EmplList.Add(New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(doc) With
						{.EmplCode = row.EmployeeCode, .Department = row.Department,
						 .Days = row.Days, .Hours = row.Hours,
						 .Summa = row.Amount, .SummaR = row.AmountR})
					Next
				End If

			End With
		End Sub

		''' <summary>
		''' Creates the list lazily and returns a row that is already added to it, so a caller fills
		''' the returned object in place. Every call appends a fresh row.
		''' </summary>
		Public Function AddRow() As WGConstFeeHoldSpecificationRow
			If Specification Is Nothing Then
				Specification = New List(Of WGConstFeeHoldSpecificationRow)()
			End If

			Dim val = New WGConstFeeHoldSpecificationRow()
			Specification.Add(val)
			Return val
		End Function
	End Class

End Namespace
