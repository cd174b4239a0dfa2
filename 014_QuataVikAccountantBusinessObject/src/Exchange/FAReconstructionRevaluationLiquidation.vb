' Maps incoming exchange records for fixed-asset revaluation, reconstruction and partial
' liquidation onto matching server-side documents, and defines two row types for stock-taking and
' surplus specifications. Each of the three import classes runs Import in the same order: build a
' store request from the import mode, run attribute validations, cast the server to
' BusinessObjectsServer, create the document bound to that server, copy header and amount fields
' onto it, then store it. InitializeDocument must run before StoreDocument, since it is the only
' step that fills the newly created document. The two row classes carry data only and have no
' import logic.
Imports System.Data.SqlClient
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.Utilities
Imports QuataVik.Core.Utilities.Attributes
Imports System.Runtime.Serialization
Imports QuataVik.Core.BusinessObjectsServerBase

Namespace Exchange

	''' <summary>
	''' Only this class in the file is exposed to COM. The fixed Guid keeps its COM identity stable,
	''' and AutoDual builds a dual interface from its public members, so reordering, adding or
	''' removing public members changes that interface for COM callers.
	''' </summary>
	<System.Runtime.InteropServices.ComVisible(True)>
	<System.Runtime.InteropServices.Guid("3FE2EC66-FF21-43A6-AFBB-A3B44EBBAEE1")>
	<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
	<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
	Public Class FARevaluation
		Inherits FAREC_RVL_PRT_inner
		''Old
		<DataMember(IsRequired:=False, Order:=20), NumberValidator(4, 0)>
		Public Property OldFinUsefulLife As Int16
		''' <summary>
		''' Each of the old, new and tax groups pairs a useful life with balance, depreciation and
		''' liquidation sums. Of the balance sums, OldFinBalSum, NewFinBalSum and NewTaxBalSum are
		''' marked required, so a payload lacking any of them fails deserialization, while
		''' OldTaxBalSum may be omitted and then stays zero.
		''' </summary>
		<DataMember(IsRequired:=True, Order:=21), NumberValidator(16, 2, True)>
		Public Property OldFinBalSum As Decimal
		<DataMember(IsRequired:=False, Order:=22), NumberValidator(16, 2)>
		Public Property OldFinDepSum As Decimal
		<DataMember(IsRequired:=False, Order:=23), NumberValidator(16, 2)>
		Public Property OldFinLiqSum As Decimal
		'' New
		<DataMember(IsRequired:=False, Order:=24), NumberValidator(4, 0)>
		Public Property NewFinUsefulLife As Int16
		<DataMember(IsRequired:=True, Order:=25), NumberValidator(16, 2, True)>
		Public Property NewFinBalSum As Decimal
		<DataMember(IsRequired:=False, Order:=26), NumberValidator(16, 2)>
		Public Property NewFinDepSum As Decimal
		<DataMember(IsRequired:=False, Order:=27), NumberValidator(16, 2)>
		Public Property NewFinLiqSum As Decimal
		'' Tax
		'' Old
		<DataMember(IsRequired:=False, Order:=28), NumberValidator(4, 0)>
		Public Property OldTaxUsefulLife As Int16
		<DataMember(IsRequired:=False, Order:=29), NumberValidator(16, 2)>
		Public Property OldTaxBalSum As Decimal
		<DataMember(IsRequired:=False, Order:=30), NumberValidator(16, 2)>
		Public Property OldTaxDepSum As Decimal
		<DataMember(IsRequired:=False, Order:=31), NumberValidator(16, 2)>
		Public Property OldTaxLiqSum As Decimal
		'' New
		<DataMember(IsRequired:=False, Order:=32), NumberValidator(4, 0, True)>
		Public Property NewTaxUsefulLife As Int16
		<DataMember(IsRequired:=True, Order:=33), NumberValidator(16, 2, True)>
		Public Property NewTaxBalSum As Decimal
		<DataMember(IsRequired:=False, Order:=34), NumberValidator(16, 2)>
		Public Property NewTaxDepSum As Decimal
		<DataMember(IsRequired:=False, Order:=35), NumberValidator(16, 2)>
		Public Property NewTaxLiqSum As Decimal

		''' <summary>
		''' DoAttributeValidations receives True when the request is a draft or the record is
		''' flagged deleted, and False otherwise. Validation runs before the document is created.
		''' </summary>
		Public Overrides Sub [Import](bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As QuataVik.Core.Exchange.ImportMode)
			Dim request As QuataVik.Core.StoreRequest = CreateStoreRequest(mode)
			DoAttributeValidations(request.MakeDraft OrElse Me.IsDeleted)
			' DirectCast performs no conversion and throws InvalidCastException if bosBase is not
			' a BusinessObjectsServer.
			Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)

			Dim doc As New FARVL_Revaluation(bos)
			InitializeDocument(doc)
			StoreDocument(bos, doc, request, False)
		End Sub

		''' <summary>
		''' Copies the header fields, which are not declared in this class, and all sixteen amount
		''' and life values onto the document. Exchange names ending in UsefulLife map onto document
		''' properties ending in UslLife.
		''' </summary>
		Private Sub InitializeDocument(ByVal doc As FARVL_Revaluation)
			With doc
				.DocNum = DocumentNumber
				.DocDate = DocumentDate
				.InvNumCode = Me.InvNumCode
				.Department = Me.Department
				.ResponsePersonCode = Me.ResponsePersonCode
				.AnalyticGroup1 = Me.AnalyticGroup1
				.AnalyticGroup2 = Me.AnalyticGroup2
				.Comment = Me.Comment
				.NewFinBalSum = Me.NewFinBalSum
				.NewFinUslLife = Me.NewFinUsefulLife
				.NewFinDepSum = Me.NewFinDepSum
				.NewFinLiqSum = Me.NewFinLiqSum
				.OldFinBalSum = Me.OldFinBalSum
				.OldFinUslLife = Me.OldFinUsefulLife
				.OldFinDepSum = Me.OldFinDepSum
				.OldFinLiqSum = Me.OldFinLiqSum

				.NewTaxBalSum = Me.NewTaxBalSum
				.NewTaxUslLife = Me.NewTaxUsefulLife
				.NewTaxDepSum = Me.NewTaxDepSum
				.NewTaxLiqSum = Me.NewTaxLiqSum
				.OldTaxBalSum = Me.OldTaxBalSum
				.OldTaxUslLife = Me.OldTaxUsefulLife
				.OldTaxDepSum = Me.OldTaxDepSum
				.OldTaxLiqSum = Me.OldTaxLiqSum
			End With

		End Sub
	End Class

	''' <summary>
	''' Reconstruction carries only balance sums and useful lives, and all eight are required, so a
	''' payload must supply every member. No depreciation or liquidation sums reach the
	''' reconstruction document.
	''' </summary>
	<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
	Public Class FAReconstuction
		Inherits FAREC_RVL_PRT_inner
		<DataMember(IsRequired:=True, Order:=20), NumberValidator(16, 2, True)>
		Public Property OldFinBalSum As Decimal
		<DataMember(IsRequired:=True, Order:=21), NumberValidator(4, 0, True)>
		Public Property OldFinUsefulLife As Int16
		<DataMember(IsRequired:=True, Order:=22), NumberValidator(16, 2, True)>
		Public Property NewFinBalSum As Decimal
		<DataMember(IsRequired:=True, Order:=23), NumberValidator(4, 0, True)>
		Public Property NewFinUsefulLife As Int16
		<DataMember(IsRequired:=True, Order:=24), NumberValidator(16, 2, True)>
		Public Property OldTaxBalSum As Decimal
		<DataMember(IsRequired:=True, Order:=25), NumberValidator(4, 0, True)>
		Public Property OldTaxUsefulLife As Int16
		<DataMember(IsRequired:=True, Order:=26), NumberValidator(16, 2, True)>
		Public Property NewTaxBalSum As Decimal
		<DataMember(IsRequired:=True, Order:=27), NumberValidator(4, 0, True)>
		Public Property NewTaxUsefulLife As Int16

		''' <summary>
		''' Follows the same sequence as FARevaluation.Import and differs only in the document type
		''' it creates.
		''' </summary>
		Public Overrides Sub [Import](bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As QuataVik.Core.Exchange.ImportMode)
			Dim request As QuataVik.Core.StoreRequest = CreateStoreRequest(mode)
			DoAttributeValidations(request.MakeDraft OrElse Me.IsDeleted)
			Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)

			Dim doc As New FAREC_Reconstruction(bos)
			InitializeDocument(doc)
			StoreDocument(bos, doc, request, False)
		End Sub

		''' <summary>
		''' Copies the header fields and the eight balance and life values. Nothing else on the
		''' document is assigned here.
		''' </summary>
		Private Sub InitializeDocument(ByVal doc As FAREC_Reconstruction)
			With doc
				.DocNum = DocumentNumber
				.DocDate = DocumentDate
				.InvNumCode = Me.InvNumCode
				.Department = Me.Department
				.ResponsePersonCode = Me.ResponsePersonCode
				.AnalyticGroup1 = Me.AnalyticGroup1
				.AnalyticGroup2 = Me.AnalyticGroup2
				.Comment = Me.Comment
				.NewFinBalSum = Me.NewFinBalSum
				.NewFinUslLife = Me.NewFinUsefulLife
				.OldFinBalSum = Me.OldFinBalSum
				.OldFinUslLife = Me.OldFinUsefulLife
				.NewTaxBalSum = Me.NewTaxBalSum
				.NewTaxUslLife = Me.NewTaxUsefulLife
				.OldTaxBalSum = Me.OldTaxBalSum
				.OldTaxUslLife = Me.OldTaxUsefulLife
			End With
		End Sub
	End Class


	''' <summary>
	''' Partial liquidation FAPartialLiquidation
	''' </summary>
	<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
	Public Class FAPartialLiquidation
		Inherits FAREC_RVL_PRT_inner
		'Old
		<DataMember(IsRequired:=True, Order:=20), NumberValidator(4, 0, True)>
		Public Property OldFinUsefulLife As Int16
		''' <summary>
		''' Useful lives and balance sums are required in both the financial and tax groups, while
		''' depreciation sums are optional and stay zero when omitted. This class has no liquidation
		''' sums.
		''' </summary>
		<DataMember(IsRequired:=True, Order:=21), NumberValidator(16, 2, True)>
		Public Property OldFinBalSum As Decimal
		<DataMember(IsRequired:=False, Order:=22), NumberValidator(16, 2)>
		Public Property OldFinDepSum As Decimal

		'New 
		<DataMember(IsRequired:=True, Order:=23), NumberValidator(4, 0, True)>
		Public Property NewFinUsefulLife As Int16
		<DataMember(IsRequired:=True, Order:=24), NumberValidator(16, 2, True)>
		Public Property NewFinBalSum As Decimal
		<DataMember(IsRequired:=False, Order:=25), NumberValidator(16, 2)>
		Public Property NewFinDepSum As Decimal

		'Tax 
		'Old
		<DataMember(IsRequired:=True, Order:=26), NumberValidator(4, 0, True)>
		Public Property OldTaxUsefulLife As Int16
		<DataMember(IsRequired:=True, Order:=27), NumberValidator(16, 2, True)>
		Public Property OldTaxBalSum As Decimal
		<DataMember(IsRequired:=False, Order:=28), NumberValidator(16, 2)>
		Public Property OldTaxDepSum As Decimal

		'New 
		<DataMember(IsRequired:=True, Order:=29), NumberValidator(4, 0, True)>
		Public Property NewTaxUsefulLife As Int16
		<DataMember(IsRequired:=True, Order:=30), NumberValidator(16, 2, True)>
		Public Property NewTaxBalSum As Decimal
		<DataMember(IsRequired:=False, Order:=31), NumberValidator(16, 2)>
		Public Property NewTaxDepSum As Decimal

		''' <summary>
		''' Follows the same sequence as the other two Import methods, creating a partial
		''' liquidation document.
		''' </summary>
		Public Overrides Sub [Import](bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As QuataVik.Core.Exchange.ImportMode)
			Dim request As QuataVik.Core.StoreRequest = CreateStoreRequest(mode)
			DoAttributeValidations(request.MakeDraft OrElse Me.IsDeleted)
			Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)

			Dim doc As New FAPRT_PartialLiquidation(bos)
			InitializeDocument(doc)
			StoreDocument(bos, doc, request, False)
		End Sub

		''' <summary>
		''' Copies the header fields and twelve values: balance, useful life and depreciation for
		''' the old and new states, in both the financial and tax groups.
		''' </summary>
		Private Sub InitializeDocument(ByVal doc As FAPRT_PartialLiquidation)
			With doc
				.DocNum = DocumentNumber
				.DocDate = DocumentDate
				.InvNumCode = Me.InvNumCode
				.Department = Me.Department
				.ResponsePersonCode = Me.ResponsePersonCode
				.AnalyticGroup1 = Me.AnalyticGroup1
				.AnalyticGroup2 = Me.AnalyticGroup2
				.Comment = Me.Comment
				.NewFinBalSum = Me.NewFinBalSum
				.NewFinUslLife = Me.NewFinUsefulLife
				.NewFinDepSum = Me.NewFinDepSum
				.OldFinBalSum = Me.OldFinBalSum
				.OldFinUslLife = Me.OldFinUsefulLife
				.OldFinDepSum = Me.OldFinDepSum

				.NewTaxBalSum = Me.NewTaxBalSum
				.NewTaxUslLife = Me.NewTaxUsefulLife
				.NewTaxDepSum = Me.NewTaxDepSum
				.OldTaxBalSum = Me.OldTaxBalSum
				.OldTaxUslLife = Me.OldTaxUsefulLife
				.OldTaxDepSum = Me.OldTaxDepSum
			End With
		End Sub
	End Class

	''' <summary>
	''' Describes one stock-taking line for a single inventory number, pairing estimated and actual
	''' quantity with estimated and actual value. Only InvNumCode is required.
	''' </summary>
	<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
	Public Class FAStockTakingSpecificationRow
		''' <summary>
		''' DataContractSerializer does not call this constructor when deserializing, so the
		''' empty-string default applies only to rows built in code. A deserialized row takes
		''' InvNumCode solely from the payload, where it is required.
		''' </summary>
		Public Sub New()
			InvNumCode = String.Empty
		End Sub

		<DataMember(IsRequired:=True, Order:=0), StringValidator(12, True)>
		Public Property InvNumCode As String
		<DataMember(IsRequired:=False, Order:=1), NumberValidator(13, 3)>
		Public Property EstimatedQuantity As Decimal
		<DataMember(IsRequired:=False, Order:=2), NumberValidator(13, 3)>
		Public Property ActualQuantity As Decimal
		<DataMember(IsRequired:=False, Order:=3), NumberValidator(16, 2)>
		Public Property EstimatedValue As Decimal
		<DataMember(IsRequired:=False, Order:=4), NumberValidator(16, 2)>
		Public Property ActualValue As Decimal
	End Class

	<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
	Public Class FASurplusSpecificationRow
		''' <summary>
		''' As with the stock-taking row, these empty defaults hold only for instances created in
		''' code. In a deserialized row, the optional SerialNum and Passport stay Nothing when
		''' absent from the payload.
		''' </summary>
		Public Sub New()
			InvNumCode = String.Empty
			Name = String.Empty
			SerialNum = String.Empty
			Passport = String.Empty
		End Sub

		<DataMember(IsRequired:=True, Order:=0), StringValidator(12, True)>
		Public Property InvNumCode As String
		<DataMember(IsRequired:=True, Order:=1), StringValidator(50, True)>
		Public Property Name As String
		<DataMember(IsRequired:=False, Order:=2), NumberValidator(16, 2)>
		Public Property ActualValue As Decimal
		''' <summary>
		''' MakeYear has no validator attribute, so only the Int16 range limits it, and an omitted
		''' value stays zero.
		''' </summary>
		<DataMember(IsRequired:=False, Order:=3)>
		Public Property MakeYear As Int16
		<DataMember(IsRequired:=False, Order:=4), StringValidator(20)>
		Public Property SerialNum As String
		<DataMember(IsRequired:=False, Order:=5), StringValidator(25)>
		Public Property Passport As String
	End Class

End Namespace
