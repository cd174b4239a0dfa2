' Builds a report view that lists material availability as of a date, optionally for one storage
' and with a price column chosen by price-list type. The same view also works as a drop-down
' picker of material codes. The constructor stores every input as a named parameter and then
' builds the column set from those parameters, so the parameters must exist before the columns are
' added. Before each load, ApplyParametersToDataProvider copies the current parameter values into
' the data provider, and BeforeLoadData applies a default sort. In picker mode, AddNew and Edit
' open the material editor and hand back the chosen code and caption.
Imports System.Windows.Controls
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Reports

Namespace Reports
	Public Class MTAvailabilityListDataView
		Inherits QuataVik.Core.UI.DataView(Of QuataVik.Accountant.BusinessObjects.Reports.MTAvailabilityListRow, QuataVik.Accountant.BusinessObjects.BusinessObjectsServer)

		''' <summary>
		''' A Nothing currency falls back to Main.BOS.NCC. The currency is not passed to the
		''' provider factory below; it reaches the provider only through
		''' ApplyParametersToDataProvider.
		''' </summary>
		Public Sub New(ByVal AsOfDate As Date, ByVal Storage As String, Optional sPriceListType As String = "", Optional Curr As String = Nothing)
			MyBase.New()
			If Curr Is Nothing Then Curr = Main.BOS.NCC

			DataProvider = Main.BOS.Data.GetMTAvailabilityListDataProvider(AsOfDate, Storage, sPriceListType)
			mAllowOperationWithAdditionButtons = Main.BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.Materials, False) 'Allow to add/edit addition data, but not have to allow to use this report

			AddParameter("AsOfDate", QuataVik.Core.Resources.DateWord, AsOfDate, "", True, Nothing)
			AddParameter("Storage", QuataVik.Core.Resources.Storage, Storage, "", True, Nothing)
			AddParameter("PriceListType", QuataVik.Core.Resources.PriceListType, sPriceListType, "", True, Nothing)
			AddParameter("Curr", QuataVik.Core.Resources.Curr, Curr, "", True, Nothing)

			With Columns 'Properties at presentation level:
				.Add("MTCode", QuataVik.Core.Resources.Code)
				.Add("Caption", QuataVik.Core.Resources.Name)
				.Add("UnitBrief", QuataVik.Accountant.BusinessObjects.Resources.QntUnit)
				' The availability column shows a footer total and uses the same
				' GetCurrencyFormat(18, 4) format as the price columns.
				With .Add("Quantity", QuataVik.Core.Resources.Availability) : .FooterSum = True
					.Format = QuataVik.Core.DecimalExtension.GetCurrencyFormat(18, 4)
				End With

				' PriceListType here reads the parameter added above, so it equals sPriceListType.
				' "1" and "2" each add one price column with a different caption, "3" adds a
				' currency column before the price, and any other non-blank value adds no price
				' column.
				If Not String.IsNullOrWhiteSpace(PriceListType) Then
					Select Case PriceListType
						Case "2"
							.Add("Price", QuataVik.Accountant.BusinessObjects.Resources.RetailSalePriceWithNCC).Format = QuataVik.Core.DecimalExtension.GetCurrencyFormat(18, 4)
						Case "1"
							.Add("Price", QuataVik.Core.GE.Resources.SalePriceWithNCC).Format = QuataVik.Core.DecimalExtension.GetCurrencyFormat(18, 4)
						Case "3"
							.Add("Curr", QuataVik.Core.Resources.Currency)
							.Add("Price", QuataVik.Core.GE.Resources.SalePriceWithCurrency).Format = QuataVik.Core.DecimalExtension.GetCurrencyFormat(18, 4)
					End Select
				End If

				' The account column appears only when no storage is given; a specific storage
				' leaves it out.
				If (String.IsNullOrWhiteSpace(Storage)) Then .Add("MTAccCode", QuataVik.Core.Resources.Account)

				.Add("Group", QuataVik.Core.Resources.Group)
				.Add("Description", QuataVik.Core.Resources.Specification)

			End With

		End Sub


		''' <summary>
		''' Each of these properties reads and writes the parameter added in the constructor, so
		''' setting one changes what the next ApplyParametersToDataProvider sends to the provider.
		''' </summary>
		Public Property AsOfDate() As Date
			Get
				Return CDate(Me.Parameters("AsOfDate").Value)
			End Get
			Set(value As Date)
				Me.Parameters("AsOfDate").Value = value
			End Set
		End Property

		Public Property Storage() As String
			Get
				Return CStr(Me.Parameters("Storage").Value)
			End Get
			Set(value As String)
				Me.Parameters("Storage").Value = value
			End Set
		End Property

		Public Property PriceListType() As String
			Get
				Return CStr(Me.Parameters("PriceListType").Value)
			End Get
			Set(value As String)
				Me.Parameters("PriceListType").Value = value
			End Set
		End Property

		Public Property Curr() As String
			Get
				Return CStr(Me.Parameters("Curr").Value)
			End Get
			Set(value As String)
				Me.Parameters("Curr").Value = value
			End Set
		End Property

		Public Overrides ReadOnly Property Name As String
			Get
				Return "MTAvailabilityList"
			End Get
		End Property


		Public Overrides Function Caption() As String
			Return QuataVik.Accountant.BusinessObjects.Resources.Materials
		End Function

		''' <summary>
		''' The cast to MTAvailabilityListDataProvider expects the provider created in the
		''' constructor; any other provider type would make CType throw.
		''' </summary>
		Protected Overrides Sub ApplyParametersToDataProvider()
			With CType(DataProvider, BusinessObjects.Reports.MTAvailabilityListDataProvider)
				.AsOfDate = Me.AsOfDate
				.Storage = Me.Storage
				.PriceListType = Me.PriceListType
				.Curr = Me.Curr
			End With
		End Sub

		''' <summary>
		''' The sort is set only when the panel has no sort yet, so an existing sort order is left
		''' as it is.
		''' </summary>
		Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
			With dvp
				If Not .IsSorted Then
					.ColumnSortOrder("MTCode") = DevExpress.Data.ColumnSortOrder.Ascending
				End If
			End With
		End Sub


		Protected Overrides ReadOnly Property DropDownSupported() As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' In picker mode the value is the material code, the comment is its caption, and the value
		''' length reported is 20.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 20
		End Function

		Protected Overrides Function ValueMember(ByVal Index As Integer) As String
			Return Data(Index).MTCode
		End Function

		Protected Overrides Function CommentMember(ByVal Index As Integer) As String
			Return Data(Index).Caption
		End Function


		Protected Overrides ReadOnly Property AddNewSupported() As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' Adding and editing are always offered but are enabled only when the access check in the
		''' constructor returned True.
		''' </summary>
		Protected Overrides ReadOnly Property AddNewEnabled() As Boolean
			Get
				Return mAllowOperationWithAdditionButtons
			End Get
		End Property

		Protected Overrides ReadOnly Property EditSupported() As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Overrides ReadOnly Property EditEnabled() As Boolean
			Get
				Return mAllowOperationWithAdditionButtons
			End Get
		End Property

		''' <summary>
		''' Opens the material editor as a modal dialog on a new Material, positioned at Top and
		''' Left. On confirmation it returns True and passes the new code and caption back through
		''' the ByRef arguments; otherwise it returns False and leaves them untouched.
		''' </summary>
		Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, ByVal Owner As System.Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
			Dim f As New WPFClient.MaterialDocumentWindow()
			f.Doc = New BusinessObjects.Material(Main.BOS)
			f.Owner = Owner : f.Top = Top : f.Left = Left
			If f.ShowDialog Then
				AddNew = True
				Value = f.Doc.MTCode : Comment = f.Doc.Caption
			Else
				AddNew = False
			End If
		End Function

		Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, ByVal Owner As System.Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
			Dim f As New WPFClient.MaterialDocumentWindow()
			' Loads the existing material whose code is Value. After confirmation, Value is
			' overwritten with the document's code.
			f.Doc = New BusinessObjects.Material(Main.BOS, Value, False, True)
			f.Owner = Owner : f.Top = Top : f.Left = Left
			If f.ShowDialog Then
				Edit = True
				Value = f.Doc.MTCode : Comment = f.Doc.Caption
			Else
				Edit = False
			End If
		End Function

		''' <summary>
		''' Set once in the constructor and read by AddNewEnabled and EditEnabled.
		''' </summary>
		Private mAllowOperationWithAdditionButtons As Boolean

	End Class
End Namespace
