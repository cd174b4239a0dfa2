' Maps an exchanged wage-affirmation document onto a WG_AffirmWages business document. Both
' classes are exposed to COM with fixed GUIDs and dual interfaces, and AddRow lets a caller grow
' the specification one row at a time without building a List itself. Import validates the member
' attributes and creates the business document, InitializeDocument copies the header and rows into
' it, and StoreDocument stores it. Only DocumentDate is required in the header, and each row
' requires EmployeeCode.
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
	''' The fixed Guid keeps the COM class identity stable across builds, and AutoDual exposes the
	''' public members to both early-bound and late-bound COM clients.
	''' </summary>
	<ComVisible(True), Guid("BB4E6235-BD84-4CF2-BC39-7BE6FDBDA76A"), ClassInterface(ClassInterfaceType.AutoDual)>
	<System.Runtime.Serialization.DataContract([Namespace] := "http://www.quatavik.am/Accountant/6.0")>
	Public Class WGAffirmWagesSpecificationRow

		#Region " Declarations "
		Private _EmployeeCode As String
		Private _EmployeeName As String
		Private _Amount As Decimal
		Private _IsDefault As Boolean
		#End Region

		''' <summary>
		''' Gives rows created through AddRow empty strings rather than Nothing; Amount starts at 0.
		''' </summary>
		Public Sub New()
		EmployeeCode = String.Empty
		EmployeeName = String.Empty
		IsDefault = False
		End Sub
		
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := True,  Order := 0)> _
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
		''' EmployeeName travels in the data, but InitializeDocument does not copy it into the
		''' business row.
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 1)>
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
		''' Optional and mapped to Summa on the business row, so a row that omits it contributes 0.
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 2)>
		<NumberValidator(16, 2, False, True)>
		Public Property Amount As Decimal
			Get
				Return _Amount
			End Get
			Set(ByVal value As Decimal)
				_Amount = value
			End Set
		End Property

		''' <summary>
		''' Copied unchanged to the business row's IsDefault; when absent from the data it stays
		''' False.
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 3)>
		Public Property IsDefault As Boolean
			Get
				Return _IsDefault
			End Get
			Set(ByVal value As Boolean)
				_IsDefault = value
			End Set
		End Property

	End Class

	<ComVisible(True), Guid("081A6880-B72B-4D94-A6BF-731405AA42C0"), ClassInterface(ClassInterfaceType.AutoDual)>
	<System.Runtime.Serialization.DataContract([Namespace] := "http://www.quatavik.am/Accountant/6.0")>
	Public Class WGAffirmWages
		Inherits ExchangeBaseDoc

		#Region " Declarations "
		Private _DocumentDate As DateTime
		Private _DocumentNumber As String
		Private _Comment As String
		Private _FeeHold As String
		Private _Department As String
		Private _Specification As List(Of WGAffirmWagesSpecificationRow)
		#End Region

		Public Sub New()
		DocumentNumber = String.Empty
		Comment = String.Empty
		FeeHold = String.Empty
		Department = String.Empty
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
		Public Property FeeHold As String
			Get
				Return _FeeHold
			End Get
			Set(ByVal value As String)
				_FeeHold = value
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

		''' <summary>
		''' Order 15 leaves a gap after Department's 4, but members are still written in ascending
		''' Order, so the specification comes last.
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute(IsRequired := False, Order := 15)>
		Public Property Specification As List(Of WGAffirmWagesSpecificationRow)
			Get
				Return _Specification
			End Get
			Set(ByVal value As List(Of WGAffirmWagesSpecificationRow))
				_Specification = value
			End Set
		End Property

		''' <summary>
		''' Runs the same sequence as the other exchange documents here. It validates with a flag
		''' that is true for drafts or deleted objects, casts the server, builds a WG_AffirmWages,
		''' fills it and then stores it. The CType fails with InvalidCastException for any other
		''' server type.
		''' </summary>
		Public Overrides Sub Import(bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As ImportMode)
			Dim request As StoreRequest = CreateStoreRequest(mode)
			DoAttributeValidations(request.MakeDraft OrElse IsDeleted)
			Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)
			Dim doc As WG_AffirmWages = New WG_AffirmWages(bos)
			InitializeDocument(bos, doc)
			Me.StoreDocument(bos, doc, request, False)
		End Sub

		''' <summary>
		''' Reads the current header values and appends one business row per specification row in
		''' list order, binding each row to doc. The loop is skipped when Specification is Nothing.
		''' Unlike WGConstFeeHold, this method is not overridable.
		''' </summary>
		Protected Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As WG_AffirmWages)
			With doc
				.DocNum = Me.DocumentNumber
				.DocDate = Me.DocumentDate
				.Comment = Me.Comment
				.FeeHold = Me.FeeHold
				.Department = Me.Department

				If Me.Specification IsNot Nothing Then
					For Each row As WGAffirmWagesSpecificationRow In Me.Specification
						.EmplList.Add(New WG_AffirmWages.WGAffirmWagesSpecificationRow(doc) With _
						{.EmplCode = row.EmployeeCode,
						 .Summa = row.Amount,
						 .IsDefault = row.IsDefault})
					Next
				End If

			End With
		End Sub

		''' <summary>
		''' Creates the list on first use, so callers need not initialise Specification. The
		''' returned row is already in the list, so values set on it afterwards are what Import
		''' copies. Each call adds a new row, with no check for duplicates.
		''' </summary>
		Public Function AddRow() As WGAffirmWagesSpecificationRow
			If Specification Is Nothing Then
				Specification = New List(Of WGAffirmWagesSpecificationRow)()
			End If

			Dim val = New WGAffirmWagesSpecificationRow()
			Specification.Add(val)
			Return val
		End Function
	End Class

End Namespace
