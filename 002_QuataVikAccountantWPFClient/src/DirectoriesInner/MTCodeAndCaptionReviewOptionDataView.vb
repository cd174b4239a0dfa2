' Defines the lookup views that list small inner directories, each a subclass of
' DataViewInnerDirectories tied to one row type. Every constructor calls MyBase.New first, then
' assigns DataProvider, then adds display columns and stores the reflected properties of the code
' column and the description column in piValueMember and piCommentMember. Most providers come from
' factory members on Main.BOS.Data. A few views build their rows from data handed in or read from
' a grid or the template cache. Caption returns a localized title from resources, and Name returns
' a fixed key that does not depend on the UI language.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.UI.DirectoriesInner

Namespace DirectoriesInner
	''' <summary>
	''' Lists code and name pairs supplied by the Main.BOS.Data factory. Its layout is the common
	''' one reused by most views below.
	''' </summary>
	Public Class MTCodeAndCaptionReviewOptionDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' The view does not build this provider; it only describes how the provider's rows are
			' shown and which of their properties act as value and description.
			DataProvider = Main.BOS.Data.GetMTCodeCaptionReivewOptionDataProviderInnerDir
			With Columns
				' The first argument of Add names a row property, so renaming Code on
				' CodeCaptionPairsRow means changing this string as well.
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			' The title joins two resource strings with one space between them, so it follows the
			' current UI language.
			Return Core.Resources.Code & " " & Core.Resources.Name
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				' This literal, unlike Caption, is the same in every language, which makes it the
				' stable key for the view.
				Return "CodeCaptionReviewOption"
			End Get
		End Property

	End Class

	''' <summary>
	''' Unlike most views here, its rows are not fetched by a factory but passed in by the caller as
	''' a list of declaration summary rows.
	''' </summary>
	Public Class CNFEASummsForDeclarationDataView
		Inherits DataViewInnerDirectories(Of MTImportDeclaration.MTImportDeclarationSummsRow, BusinessObjectsServer)

		Public Sub New(source As List(Of MTImportDeclaration.MTImportDeclarationSummsRow))
			MyBase.New()
			' The caller's list goes straight to the provider together with Main.BOS; the view
			' keeps no field of its own for it.
			DataProvider = New QuataVik.Accountant.BusinessObjects.DirectoriesInner.CNFEASummsForDeclarationDataProvider(Main.BOS, source)
			With Columns
				piValueMember = GetPropertyInfo(.Add("CNFEACode", Accountant.BusinessObjects.Resources.Resources.CNFEACodeShort).Source)
				' Value and comment point to the same property, so the code is both what is stored
				' and what is shown as the description.
				piCommentMember = piValueMember
				' These three totals columns are for display only; neither member field refers to
				' them.
				.Add("TotalCustomsValue", Accountant.BusinessObjects.Resources.Resources.CustomsValue)
				.Add("TotalCustomsDutyPercent", Accountant.BusinessObjects.Resources.Resources.CustomsDutyPercent)
				.Add("TotalVATPercent", QuataVik.Core.Resources.VATPercent)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.MTImpDeclCNFEARows
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "CNFEASummsForDeclaration"
			End Get
		End Property

	End Class

	Public Class FamilyMembersDataView
		Inherits QuataVik.Core.UI.DirectoriesInner.DataViewInnerDirectories(Of QuataVik.Core.DirectoriesInner.CodeCaptionPairsRow, QuataVik.Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' Same layout as the first view; only the provider factory, title and key differ.
			DataProvider = Main.BOS.Data.GetFamilyMembersTypesDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.FamilyMembers
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "FamilyMembers"
			End Get
		End Property
	End Class

	Public Class MonthsDataView
		Inherits QuataVik.Core.UI.DirectoriesInner.DataViewInnerDirectories(Of QuataVik.Core.DirectoriesInner.CodeCaptionPairsRow, QuataVik.Core.BusinessObjectsServerBase)

		''' <summary>
		''' Both flags are set once in the constructor and read again by Caption and Name, so the
		''' title and key always describe the rows the provider was built for.
		''' </summary>
		Dim bShowMonths As Boolean
		Dim bShowQrt As Boolean

		Public Sub New(Optional ShowMonths As Boolean = True, Optional ShowQrt As Boolean = False)
			MyBase.New()

			bShowMonths = ShowMonths
			bShowQrt = ShowQrt

			' The flags are passed to the factory, so the choice between months, quarters or both
			' is fixed for the life of this instance.
			DataProvider = Main.BOS.Data.GetMonthsDataProviderInnerDir(bShowMonths, bShowQrt)
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			' For example, (True, True) gives MonthsQuarters and (True, False) gives Months; any
			' call with ShowMonths False, including (False, False), falls to Quarters.
			If bShowQrt AndAlso bShowMonths Then
				Return Accountant.BusinessObjects.Resources.Resources.MonthsQuarters
			ElseIf bShowMonths Then
				Return Core.Resources.Months
			Else
				Return Accountant.BusinessObjects.Resources.Resources.Quarters
			End If
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				' Uses the same branching as Caption, so both must change together to keep key and
				' title in step.
				If bShowQrt AndAlso bShowMonths Then
					Return "MonthsQuarters"
				ElseIf bShowMonths Then
					Return "Months"
				Else
					Return "Quarters"
				End If
			End Get
		End Property

		''' <summary>
		''' Overrides the base length with 2 for this view; the other overrides here return 3 or 20,
		''' and the remaining views keep the base value.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 2
		End Function
	End Class

	Public Class BenefitTypesDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			DataProvider = Main.BOS.Data.GetBenefitTypesDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.WgInsBenefits
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "BenefitTypes"
			End Get
		End Property

		''' <summary>
		''' Overrides the base length with 3 for this view.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 3
		End Function
	End Class

	Public Class AbsenceTypesDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' Same layout as the first view, with an override of the value length below.
			DataProvider = Main.BOS.Data.GetAbsenceTypesDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.AbsenceTypes
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "AbsenceTypes"
			End Get
		End Property

		''' <summary>
		''' Also returns 3, like the benefit types and document types views.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 3
		End Function
	End Class

	Public Class EmployeesStatusDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' No length override, so the base value length applies.
			DataProvider = Main.BOS.Data.GetEmployeesStatusDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.WgEmplListType
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "EmployeesStatus"
			End Get
		End Property

	End Class

	Public Class WGContractsDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' The factory takes a Boolean, and False is passed here.
			DataProvider = Main.BOS.Data.GetWGContractsDataProviderInnerDir(False)
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.WagesContractType
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "WGContracts"
			End Get
		End Property
	End Class

	Public Class IDDocTypesDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' The factory member name differs from the class name; Name below still returns
			' IDDocTypes as the key.
			DataProvider = Main.BOS.Data.GetGEIDDocTypesDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.IDDocTypes
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "IDDocTypes"
			End Get
		End Property

	End Class

	Public Class FeeHoldAverageWageModeDataView
		Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			DataProvider = Main.BOS.Data.GetFeeHoldAverageWageModeDataProviderInnerDir
			With Columns
				' fCode becomes the value member and fCaption the description.
				piValueMember = GetPropertyInfo(.Add("fCode", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("fCaption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.HoldsAverageWages
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "FeeHoldAverageWageMode"
			End Get
		End Property

	End Class

	Public Class PensionParticipationTypeDataView
		Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' Same fCode and fCaption layout as the previous view.
			DataProvider = Main.BOS.Data.GetPensionParticipationTypeDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("fCode", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("fCaption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.ParticipationTypes
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "PensionParticipationType"
			End Get
		End Property

	End Class

	Public Class IncomeTypesDataView
		Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' Same fCode and fCaption layout; only factory, title and key differ.
			DataProvider = Main.BOS.Data.GetIncomeTypesDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("fCode", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("fCaption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.WgIncomeTypes
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "IncomeTypes"
			End Get
		End Property

	End Class

	Public Class PaymentTypesDataView
		Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New
			' The provider is created directly with Main.BOS instead of through the factory, so
			' every view instance gets its own new provider object.
			DataProvider = New QuataVik.Accountant.BusinessObjects.DirectoriesInner.PaymentTypesDataProvider(Main.BOS)
			With Columns
				piValueMember = GetPropertyInfo(.Add("fCode", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("fCaption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.PaymentType
		End Function
		Public Overrides ReadOnly Property Name As String
			Get
				Return "PaymentTypes"
			End Get
		End Property
	End Class

	Public Class FADocTypeDataView
		Inherits DataViewInnerDirectories(Of fTypefCommentPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			DataProvider = Main.BOS.Data.GetFADocumentTypesDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("fType", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("fComment", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.FAOperTypes
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "FADocTypes"
			End Get
		End Property

		''' <summary>
		''' Value length 3, as in the benefit and absence views.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 3
		End Function

	End Class

	Public Class FACalculationsDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' Code and Caption layout over rows from the factory.
			DataProvider = Main.BOS.Data.GetFACalculationsDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.FACalculations
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "FACalculations"
			End Get
		End Property

	End Class

	Public Class FAGroupByListDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' Code and Caption layout over rows from the factory.
			DataProvider = Main.BOS.Data.GetFAGroupByListDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Accountant.BusinessObjects.Resources.Resources.FAGroupBy
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "FAGroupByList"
			End Get
		End Property

	End Class

	Public Class FAStatesDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			DataProvider = Main.BOS.Data.GetFAStatesDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			' The title reuses a core resource rather than an accountant resource.
			Return Core.Resources.State
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "FAStates"
			End Get
		End Property

	End Class
	Public Class FADocWordTemplateTypesDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			DataProvider = Main.BOS.Data.GetFADocWordTemplateTypesDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			' This view and the next share the Preview caption, so only Name tells them apart.
			Return Core.Resources.Preview
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "FADocWordTemplateTypes"
			End Get
		End Property

	End Class

	Public Class FAStockTakingWordTemplatesDataProviderDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			DataProvider = Main.BOS.Data.GetFAStockTakingWordTemplateTypesDataProviderInnerDir
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			' Same title as the previous view; its Name key differs.
			Return Core.Resources.Preview
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "FAStockTakingWordTemplates"
			End Get
		End Property
	End Class

	''' <summary>
	''' Offers the visible columns of a DevExpress grid table as a pick list, pairing each column's
	''' Name with its header text.
	''' </summary>
	Public Class GridColumnsDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		Public Sub New(tbl As DevExpress.Xpf.Grid.TableView)
			MyBase.New()
			Dim dict As New Dictionary(Of String, String)()
			' Only VisibleColumns are read, so hidden columns are not offered.
			For Each col As DevExpress.Xpf.Grid.GridColumn In tbl.VisibleColumns
				' Dictionary.Add throws ArgumentException when two visible columns share a Name
				' and ArgumentNullException when a Name is Nothing, so either case stops
				' construction. CStr also throws if a header holds an object that cannot convert
				' to String.
				dict.Add(col.Name, CStr(col.Header))
			Next
			' The name to header map is the whole data set; it is taken once here, so later column
			' changes are not reflected.
			DataProvider = New DynamicColumnsProvider(dict)
			With Columns
				' The same Code and Caption columns are declared as in the factory-backed views.
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Core.Resources.Column
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "GridVisibleColumns"
			End Get
		End Property

	End Class

	Public Class PrintTemplatesDataView
		Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

		''' <summary>
		''' Builds the list from the "D" entry of the template cache, choosing the lookup by
		''' TemplateKind.
		''' </summary>
		Public Sub New(TemplateKind As Byte)
			MyBase.New()
			Dim dict As New Dictionary(Of String, String)()
			Dim templates As List(Of Core.Directories.PrintTemplate)
			' For example, TemplateKind 120 calls GetReportPrintTemplates(120, "", ""), while
			' TemplateKind 5 calls GetDocumentPrintTemplates(5, "").
			If TemplateKind >= 100 Then
				templates = Main.BOS.Cache.Templates("D").GetReportPrintTemplates(TemplateKind, "", "")
			Else
				templates = Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(TemplateKind, "")
			End If
			For Each template In templates
				' Template Name is the dictionary key, so two templates with the same Name make
				' Add throw ArgumentException.
				dict.Add(template.Name, template.Caption)
			Next
			DataProvider = New DynamicColumnsProvider(dict)
			With Columns
				piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		''' <summary>
		''' This overload uses the caller's list as given and does not touch the template cache.
		''' </summary>
		Public Sub New(Templates As List(Of Core.Directories.PrintTemplate))
			MyBase.New()
			Dim dict As New Dictionary(Of String, String)()
			For Each template In Templates
				dict.Add(template.Name, template.Caption)
			Next
			DataProvider = New DynamicColumnsProvider(dict)
			With Columns
				Dim col As DataViewColumn = .Add("Code", Core.Resources.Code)
				' Only this overload types the Code column as Integer; the TemplateKind overload
				' keeps the default column type.
				col.Type = DataColumnType.Integer
				piValueMember = GetPropertyInfo(col.Source)
				piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Core.Resources.PrintTemplate
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "PrintTemplates"
			End Get
		End Property

		''' <summary>
		''' This is the only view here that turns drop-down support on.
		''' </summary>
		Protected Overrides ReadOnly Property DropDownSupported As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' Value length 20, the largest of the overrides here.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 20
		End Function


		''' <summary>
		''' Reads Code from the row at Index in Data directly instead of through piValueMember, so
		''' Index must address an existing row.
		''' </summary>
		Protected Overrides Function ValueMember(Index As Integer) As String
			Return Data.Item(Index).Code
		End Function

		''' <summary>
		''' Reads Caption from the row at Index in the same way, pairing with ValueMember for the
		''' same Index.
		''' </summary>
		Protected Overrides Function CommentMember(Index As Integer) As String
			Return Data.Item(Index).Caption
		End Function
	End Class

End Namespace
