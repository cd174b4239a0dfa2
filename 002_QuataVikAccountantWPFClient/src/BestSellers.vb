' Ranks the best-selling items over a date range and shows them both as a three-column table and
' as a chart. Every setting lives in the inherited Parameters collection under a string key, and
' the typed properties read and write those entries. The constructor registers the keys with
' defaults, and ShowDialog loads the dialog from them and writes them back when the user confirms.
' BeforeShowReport then reads them to call BOS.CS.CreateBestSellersList and fill ReportPanel,
' while ReportTitle turns the same values into caption text. The sum-type combo and the group
' drop-down are fields so that cmb2_SelectionChanged can lock or clear the group picker while the
' dialog is open.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.LayoutControl

Public Class BestSellers
	Inherits AsReport

#Region "Fields"
	''' <summary>
	''' Replaced with a new chart on every BeforeShowReport run and then handed to
	''' ReportPanel.Chart.
	''' </summary>
	Private ch As AsChart
	''' <summary>
	''' Set from the constructor flag; when False, ShowDialog returns True without opening the
	''' dialog unless it is called in refresh mode.
	''' </summary>
	Private _BringDialog As Boolean
#End Region

#Region "Properties"
	''' <summary>
	''' Its numeric value is used directly as the diagram-kind combo's SelectedIndex, so enum order
	''' and combo item order must agree.
	''' </summary>
	Property ChartKind() As QuataVik.Core.UI.ChartType
		Set(ByVal value As QuataVik.Core.UI.ChartType)
			Parameters("ChartKind").Value = value
		End Set
		Get
			Return CType(Parameters("ChartKind").Value, QuataVik.Core.UI.ChartType)
		End Get
	End Property

	''' <summary>
	''' ShowDialog maps this to the sum-type combo index explicitly rather than by numeric value.
	''' </summary>
	Property SumType() As QuataVik.Accountant.BusinessObjects.Reports.SalesSumType
		Set(ByVal value As QuataVik.Accountant.BusinessObjects.Reports.SalesSumType)
			Parameters("SumType").Value = value
		End Set
		Get
			Return CType(Parameters("SumType").Value, QuataVik.Accountant.BusinessObjects.Reports.SalesSumType)
		End Get
	End Property

	''' <summary>
	''' The enum value is cast straight to and from the compare combo's index, so it must follow the
	''' order of CompareFeaturesList.
	''' </summary>
	Property CompareMode() As QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode
		Set(ByVal value As QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode)
			Parameters("CompareMode").Value = value
		End Set
		Get
			Return CType(Parameters("CompareMode").Value, QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode)
		End Get
	End Property

	''' <summary>
	''' The dialog only accepts a stored value from 1 to 20 and shows 5 for anything else.
	''' </summary>
	Property TopCount() As Integer
		Set(ByVal value As Integer)
			Parameters("TopCount").Value = value
		End Set
		Get
			Return CType(Parameters("TopCount").Value, Integer)
		End Get
	End Property

	''' <summary>
	''' An empty string is shown as "All" by ReportTitle and is passed unchanged to
	''' CreateBestSellersList.
	''' </summary>
	Property MTGroup() As String
		Set(ByVal value As String)
			Parameters("MTGroup").Value = value
		End Set
		Get
			Return CType(Parameters("MTGroup").Value, String)
		End Get
	End Property

	Private Property BringDialog() As Boolean
		Set(ByVal value As Boolean)
			_BringDialog = value
		End Set
		Get

			Return _BringDialog
		End Get
	End Property

#End Region

#Region "New"
	''' <summary>
	''' Every key read by the properties is registered here, so a property used on a key not added
	''' below would fail at lookup. Enum parameters start at their zero member, TopCount at 5 and
	''' MTGroup empty.
	''' </summary>
	Public Sub New(DateStart As Date, DateEnd As Date, Optional ByVal ShowDialogOnNew As Boolean = True)

		DialogSupported = True
		ReportPanel.IsSPreadSheetMode = False

		BringDialog = ShowDialogOnNew
		HelpId = "Accounting_Reports_AnalyticalReportsBestSellers"

		' ReportTitle passes this format string to Format when it prints the parameter.
		AddParameter("DateBegin", Core.Resources.DatePeriodBegin, DateStart, "dd/MM/yy", True, Nothing)
		AddParameter("DateEnd", Core.Resources.DatePeriodEnd, DateEnd, "dd/MM/yy", True, Nothing)
		AddParameter("ChartKind", Core.Resources.DiagramKind, CType(0, QuataVik.Core.UI.ChartType), "", True, Nothing)
		AddParameter("SumType", Core.Resources.TypeWord, CType(0, QuataVik.Accountant.BusinessObjects.Reports.SalesSumType), "", True, Nothing)
		AddParameter("CompareMode", Core.Resources.CompareFeature, CType(0, QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode), "", True, Nothing)
		AddParameter("TopCount", Core.Resources.Top, 5, "", True, Nothing)
		AddParameter("MTGroup", Core.Resources.Group, String.Empty, "", True, Nothing)
	End Sub
#End Region

#Region "Public Methods"
	Public Overrides Function Caption() As String
		Return BusinessObjects.Resources.Resources.BestSellers
	End Function

	Public Overrides ReadOnly Property Name() As String
		Get
			Return "BestSellersReport"
		End Get
	End Property

	''' <summary>
	''' Starts from CaptionToolTip and adds one indented "caption  - value" line for each parameter
	''' flagged IncludeCaptionToolTip. For example, TopCount 5 with an empty format gives a line
	''' ending in "  - 5".
	''' </summary>
	Public Overrides Function ReportTitle() As String

		Dim cptn As New System.Text.StringBuilder
		cptn.Append(CaptionToolTip)
		For Each par In Parameters.Values
			If par.IncludeCaptionToolTip Then
				cptn.AppendLine()
				cptn.Append(Space(3))
				cptn.Append(par.Caption)
				cptn.Append("  - ")

				' The two enums are handled first so that they print resource text through
				' SumTypeText and GetRepColName rather than their raw values.
				If par.Name = "SumType" Then
					cptn.Append(SumTypeText(DirectCast(par.Value, QuataVik.Accountant.BusinessObjects.Reports.SalesSumType)))
				Else
					If par.Name = "CompareMode" Then
						cptn.Append(GetRepColName(DirectCast(par.Value, QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode)))
					Else
						' For strings, an empty value reads as "All". A value with no DataView, or
						' with no matching key, is quoted. Otherwise the code is swapped for its
						' display text from the DataView dictionary.
						If TypeOf (par.Value) Is String Then
							If par.Value.ToString = "" Then
								cptn.Append(Core.Resources.All)
							Else
								If IsNothing(par.DataView) Then
									cptn.Append("""") : cptn.Append(par.Value.ToString()) : cptn.Append("""")
								Else
									Dim d As Dictionary(Of String, String) = par.DataView.GetKeyValuesDict()
									If d Is Nothing OrElse Not d.ContainsKey(par.Value.ToString()) Then
										cptn.Append("""") : cptn.Append(par.Value.ToString()) : cptn.Append("""")
									Else
										cptn.Append(d(par.Value.ToString()))
									End If
								End If
							End If
						Else
							' For other values, Nothing reads as "All" and Booleans read as Yes or
							' No. Anything else uses ToString, or Format when the parameter has a
							' format.
							If IsNothing(par.Value) Then
								cptn.Append(Core.Resources.All)
							Else
								If TypeOf (par.Value) Is Boolean Then
									cptn.Append(If(CBool(par.Value), Core.Resources.Yes, Core.Resources.No))
								Else
									If String.IsNullOrWhiteSpace(par.Format) Then
										cptn.Append(par.Value.ToString)
									Else
										cptn.Append(Format(par.Value, par.Format))
									End If
								End If
							End If
						End If
					End If
				End If
			End If
		Next
		Return cptn.ToString
	End Function

	Public Property DateBegin() As Date
		Set(ByVal value As Date)
			Parameters("DateBegin").Value = value
		End Set
		Get
			Return CType(Parameters("DateBegin").Value, Date)
		End Get
	End Property

	Public Property DateEnd() As Date
		Set(ByVal value As Date)
			Parameters("DateEnd").Value = value
		End Set
		Get
			Return CType(Parameters("DateEnd").Value, Date)
		End Get
	End Property

	''' <summary>
	''' The item order matches GetRepColName (Qty, Income, Profit, then ProfitPercent), because
	''' ShowDialog casts the selected index directly to BestSellersCompareMode.
	''' </summary>
	Private Function CompareFeaturesList() As List(Of String)
		Dim lst As New List(Of String)
		lst.Add(Core.Resources.Quantity)
		lst.Add(Core.Resources.Income)
		lst.Add(Core.Resources.ProfitWord)
		lst.Add(Core.Resources.ProfitPercent)
		Return lst
	End Function

	''' <summary>
	''' WithEvents is what connects cmb2_SelectionChanged to this combo.
	''' </summary>
	Private WithEvents cmb2 As ComboBoxExt

	Dim cmb As ComboBoxExt
	Dim cmb3 As ComboBoxExt
	''' <summary>
	''' Kept as a field so the selection handler can reach the group picker created inside
	''' ShowDialog.
	''' </summary>
	Dim DD_MTGroup As DropDownControl

	''' <summary>
	''' Returns True after OK, once the dialog values have been written back to Parameters. Returns
	''' False on cancel and leaves the parameters untouched.
	''' </summary>
	Public Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean

		If Not BringDialog AndAlso Not IsRefreshMode Then Return True
		Dim dlg As New DialogWindow(Nothing)
		With dlg
			.Caption = BusinessObjects.Resources.Resources.BestSellers
			.Name = Name
			.HelpId = HelpId
			Dim g = .AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
			Dim dPicker1 = .AddDateControl(g, "DateBegin", Core.Resources.DatePeriod, False, True, True)
			' UseParamValues chooses between the report's stored period and the hosting
			' environment's current period.
			dPicker1.EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment.DateBegin)
			Dim dPicker2 = .AddDateControl(g, "DateEnd", "", False, True, True)
			dPicker2.EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment.DateEnd)
			.AddSpecialDateButton(g, dPicker1, dPicker2)
			If Not IsRefreshMode Then .AddStoreValuesButton(g)
			.AddLine()
			cmb = .AddDiagramKind(Nothing, "cmbDiagramKind", True, False)
			cmb.SelectedIndex = ChartKind
			cmb2 = New ComboBoxExt
			cmb2.ItemsSource = SumTypeList()
			.AddControl("SumType", Core.Resources.TypeWord, cmb2, True)
			cmb2.IsEnabled() = True
			' SumNA maps to index 0, SumSrv to 1 and any other value to 2, which follows the order
			' of SumTypeList.
			If SumType = QuataVik.Accountant.BusinessObjects.Reports.SalesSumType.SumNA Then
				cmb2.SelectedIndex = 0
			ElseIf SumType = QuataVik.Accountant.BusinessObjects.Reports.SalesSumType.SumSrv Then
				cmb2.SelectedIndex = 1
			Else
				cmb2.SelectedIndex = 2
			End If
			cmb3 = New ComboBoxExt
			cmb3.ItemsSource = CompareFeaturesList()
			.AddControl("CompareType", Core.Resources.CompareFeature, cmb3, True)
			cmb3.IsEnabled() = True
			cmb3.SelectedIndex = CompareMode
			Dim mtgroupDataView As New Accountant.WPFClient.Directories.MTGroupDataView("", True)
			DD_MTGroup = .AddDropDownControl("MTGroup", Core.Resources.Group, mtgroupDataView, False, False, True, True, -1)
			DD_MTGroup.Code = MTGroup
			' The initial lock state is set here because SelectedIndex was assigned before this
			' drop-down existed. The group filter is editable only for the first sum type.
			If cmb2.SelectedIndex = 0 Then
				DD_MTGroup.IsReadOnly = False
			Else : DD_MTGroup.IsReadOnly = True
			End If

			Dim spn As SpinEditExt = .AddSpinEdit("TopCount", Core.Resources.Top, 1, 20, 50, True)
			' A stored count outside 1 to 20 falls back to 5, so a stored 25 shows as 5.
			If CType(Parameters("TopCount").Value, Integer) >= 1 AndAlso CType(Parameters("TopCount").Value, Integer) <= 20 Then
				spn.EditValue = CType(Parameters("TopCount").Value, Integer)
			Else
				spn.EditValue = 5
			End If

			' ValidatePeriod checks the chosen dates when the window validates.
			AddHandler .WindowValidation, AddressOf ValidatePeriod
			If .ShowDialog Then

				DateBegin = DirectCast(.Value("DateBegin"), Date)
				DateEnd = DirectCast(.Value("DateEnd"), Date)
				ChartKind = CType(.Value("cmbDiagramKind"), ChartType)
				' Reverses the mapping used when the dialog opened: index 0 gives SumNA, 1 gives
				' SumSrv and anything else gives SumHM.
				If cmb2.SelectedIndex = 0 Then
					SumType = QuataVik.Accountant.BusinessObjects.Reports.SalesSumType.SumNA
				ElseIf cmb2.SelectedIndex = 1 Then
					SumType = QuataVik.Accountant.BusinessObjects.Reports.SalesSumType.SumSrv
				Else
					SumType = QuataVik.Accountant.BusinessObjects.Reports.SalesSumType.SumHM
				End If
				MTGroup = CType(.Value("MTGroup"), String)
				CompareMode = CType(cmb3.SelectedIndex, QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode)
				Parameters("TopCount").Value = CType(.Value("TopCount"), Integer)
				Return True
			Else
				Return False
			End If
		End With
	End Function

	''' <summary>
	''' Rebuilds the whole panel. It adds three caption rows (title with period, sum type, top
	''' count), a code/name/value table filled from the service rows in returned order, and a chart
	''' from the same rows. It always returns True.
	''' </summary>
	Public Overrides Function BeforeShowReport() As Boolean

		Dim Colms = New List(Of AsRepColumn)
		Dim CDWt As Short = 80
		Dim CHWt As Short = 100
		Dim colCode As New AsRepColumn(Core.Resources.Code, CDWt) With {.ValuesStyle = AsRepColStyle.TextStyle, .CaptionAlignment = TextAlignment.Left}
		Dim colName As New AsRepColumn(Core.Resources.Name, 240) With {.ValuesStyle = AsRepColStyle.TextStyle, .CaptionAlignment = TextAlignment.Left}
		Dim colSum As New AsRepColumn(GetRepColName(CompareMode), CHWt) With {.ValuesStyle = AsRepColStyle.CurrencyStyle, .CaptionAlignment = TextAlignment.Center}
		With colSum
			' Quantity and profit percent show three decimals and money values two, the same split
			' used when the chart strings are formatted below.
			If CompareMode = BusinessObjects.Reports.BestSellersCompareMode.ProfitPercent OrElse CompareMode = BusinessObjects.Reports.BestSellersCompareMode.Qty Then
				.CurrencyPrecision = 3
			Else : .CurrencyPrecision = 2
			End If
		End With

		Colms.Add(colCode)
		Colms.Add(colName)
		Colms.Add(colSum)

		With ReportPanel
			.ClearAll()
			.UnmovableHeaderLinesCount = 3
			.AddString(Caption() & "  " & DateBegin.FormatDDMMYY & " - " & DateEnd.FormatDDMMYY, AsRepRowStyle.CaptionRow, Nothing, 0D)

			Dim strSum = SumTypeText(SumType)
			.AddString(strSum, AsRepRowStyle.CaptionRow, Nothing, 0D)
			.AddString(String.Format(Core.Resources.BestSellersTopCount, CType(Parameters("TopCount").Value, Integer)), AsRepRowStyle.CaptionRow, Nothing, 0D)
			.AddTableDefinition("Table", Colms)
			.AddTableColumnsHeader("Table", Nothing, Nothing)
			Mouse.OverrideCursor = Cursors.Wait
			' The wait cursor covers only this fetch and the table fill. TopCount, SumType and
			' MTGroup are passed through as stored.
			Dim lstRow As List(Of BusinessObjects.Reports.BestSalesRow) = BOS.CS.CreateBestSellersList(DateBegin, DateEnd, CompareMode, TopCount, SumType, MTGroup)
			Dim row As List(Of Object)
			For Each oBestSellerRow As BusinessObjects.Reports.BestSalesRow In lstRow
				row = New List(Of Object)
				row.Add(oBestSellerRow.strCode)
				row.Add(oBestSellerRow.Caption)
				row.Add(oBestSellerRow.Summ)
				.AddTableRow("Table", row, Nothing)
			Next
			.EvenOddStyle = True
			Mouse.OverrideCursor = Nothing
			'Chart
			Dim rows As New BindingList(Of BestSellersChartRow)
			' Each chart row puts the item name in Code, a formatted string of the value in Sum
			' and "code name" in Caption. ForPie holds the same "1" for every row.
			For i As Integer = 0 To lstRow.Count - 1
				Dim rw As BusinessObjects.Reports.BestSalesRow = lstRow.Item(i)
				Dim chartRW As New BestSellersChartRow
				With chartRW
					.Code = rw.Caption
					If CompareMode = QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode.ProfitPercent Then
						.Sum = CurrencyFormat(rw.Summ, 6, 3)
					Else
						If CompareMode = QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode.Qty Then
							.Sum = CurrencyFormat(rw.Summ, 20, 3)
						Else
							.Sum = CurrencyFormat(rw.Summ, 20, 2)
						End If
					End If
					.Caption = rw.strCode & " " & rw.Caption
					.ForPie = "1"
				End With
				rows.Add(chartRW)
			Next
			ch = New AsChart
			ch.ChartTitle = Caption()
			ch.ShowLegend = True
			ch.Type = ChartKind
			ch.ShowAxisXLabels = True
			ch.AxisXTitle = strSum
			ch.AxisYTitle = GetRepColName(CompareMode)
			ch.DataSource = rows
			' For Pie2D the third field is ForPie, so every row carries the same value there.
			' Other chart kinds use Caption, which differs per row, with the item name as the
			' first field.
			If ChartKind = ChartType.Pie2D OrElse ChartKind = ChartType.Pie2D Then
				ch.SetSeriesInfo("Caption", "Sum", "ForPie")
			Else
				ch.SetSeriesInfo("Code", "Sum", "Caption")
			End If
			ReportPanel.Chart = ch
			ch.UpdateLayout()
		End With
		Return True
	End Function

	''' <summary>
	''' Any mode other than Qty, Income or Profit falls through to the profit-percent caption.
	''' </summary>
	Public Shared Function GetRepColName(ByVal Mode As QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode) As String
		If Mode = QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode.Qty Then
			Return Core.Resources.Quantity
		ElseIf Mode = QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode.Income Then
			Return Core.Resources.Income
		ElseIf Mode = QuataVik.Accountant.BusinessObjects.Reports.BestSellersCompareMode.Profit Then
			Return Core.Resources.ProfitWord
		Else
			Return Core.Resources.ProfitPercent
		End If
	End Function
	''' <summary>
	''' Any value other than SumNA or SumSrv is labelled as fixed assets.
	''' </summary>
	Public Shared Function SumTypeText(ByVal SumTypePar As QuataVik.Accountant.BusinessObjects.Reports.SalesSumType) As String
		If SumTypePar = QuataVik.Accountant.BusinessObjects.Reports.SalesSumType.SumNA Then
			Return BusinessObjects.Resources.Resources.Materials
		ElseIf SumTypePar = QuataVik.Accountant.BusinessObjects.Reports.SalesSumType.SumSrv Then
			Return Core.Resources.Services
		Else
			Return BusinessObjects.Resources.Resources.FixedAssets
		End If
	End Function

	''' <summary>
	''' IsReturnDialogValue picks the adverb form ("monthly") over the noun. Every period other than
	''' Day or Month is treated as a year.
	''' </summary>
	Public Shared Function GetPeriodName(ByVal PeriodType As ReportPeriod, Optional ByVal IsReturnDialogValue As Boolean = False) As String
		Select Case PeriodType
			Case ReportPeriod.Day
				Return If(IsReturnDialogValue, Core.Resources.Dayly, Core.Resources.DateWord)
			Case ReportPeriod.Month
				Return If(IsReturnDialogValue, Core.Resources.Monthly, Core.Resources.Month)
			Case Else
				Return If(IsReturnDialogValue, Core.Resources.Yearly, Core.Resources.Year)
		End Select

	End Function

	Public Shared Function PeriodList() As List(Of String)
		Dim lst As New List(Of String)
		lst.Add(Core.Resources.Dayly)
		lst.Add(Core.Resources.Monthly)
		lst.Add(Core.Resources.Yearly)
		Return lst
	End Function

	''' <summary>
	''' The order must stay materials, service, fixed assets, to match the index mapping in
	''' ShowDialog.
	''' </summary>
	Public Shared Function SumTypeList() As List(Of String)
		Dim lst As New List(Of String)
		lst.Add(BusinessObjects.Resources.Resources.Materials)
		lst.Add(Core.Resources.Service)
		lst.Add(BusinessObjects.Resources.Resources.FixedAssets)
		Return lst
	End Function
#End Region

#Region "Private Methods"

	''' <summary>
	''' Only reads both dates and delegates the check to Settings.ValidateWrongPeriod. It does not
	''' change args.
	''' </summary>
	Private Sub ValidatePeriod(ByVal window As DialogWindow, ByVal args As DialogWindowValidationArgs)

		With window
			Dim startPeriod As Date = DirectCast(.Value("DateBegin"), Date)
			Dim endPeriod As Date = DirectCast(.Value("DateEnd"), Date)
			Settings.ValidateWrongPeriod(startPeriod, endPeriod, True)
		End With

	End Sub

#End Region

	''' <summary>
	''' Does nothing until DD_MTGroup exists. Choosing a non-material type clears any selected group
	''' before locking the picker, so a stale group is not saved with that type.
	''' </summary>
	Private Sub cmb2_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmb2.SelectionChanged
		If DD_MTGroup IsNot Nothing Then
			If DirectCast(sender, System.Windows.Controls.ComboBox).SelectedIndex = 0 Then
				DD_MTGroup.IsReadOnly = False
			Else
				DD_MTGroup.Code = String.Empty
				DD_MTGroup.IsReadOnly = True
			End If
		End If
	End Sub

	''' <summary>
	''' Bound to the chart through a BindingList. SetSeriesInfo names these properties as strings,
	''' so renaming one means updating those calls.
	''' </summary>
	Class BestSellersChartRow

#Region "Properties"

		Property Code As String
		Property Caption As String
		Property Sum As String
		Property ForPie As String
#End Region

	End Class

End Class
