' Builds a sales report that lists three currency totals per day, month or year over a date range,
' both as a table and as a chart. Each setting lives in the base class's Parameters collection
' under a string key, and typed properties wrap that collection, so the constructor must register
' every key before any property is read. ShowDialog fills a settings window from those parameters
' and writes the choices back. BeforeShowReport then reads them, fetches the grouped rows, fills
' the table and turns each row into three ChartRow points bound to a new AsChart.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Controls
Imports QuataVik.Core.UI.MenuItems
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core.UI.Grid

''' <summary>
''' Report class; its state is the parameter set plus the combo boxes and chart built during the
''' dialog and the report run.
''' </summary>
Public Class SalesAnalysisReport1
    Inherits AsReport
    ''' <summary>
    ''' Replaced with a new chart on each BeforeShowReport call, then handed to ReportPanel.Chart.
    ''' </summary>
    Private ch As AsChart
    ''' <summary>
    ''' When False, ShowDialog returns True without showing a window unless the report is being
    ''' refreshed.
    ''' </summary>
    Private _BringDialog As Boolean
    ''' <summary>
    ''' Combo boxes are created anew in every ShowDialog call and read again after the window
    ''' closes; cmb holds the diagram kind, cmb2 the sum type and cmb3 the period.
    ''' </summary>
    Private cmb As ComboBoxExt
    Private cmb2 As ComboBoxExt
    Private cmb3 As ComboBoxExt

    Public Property ChartKind() As ChartType
        Set(ByVal value As ChartType)
            Parameters("ChartKind").Value = value
        End Set
        Get
            ' The stored value is converted to Short and then widened to the ChartType enum; this
            ' works only after the constructor has added the "ChartKind" key.
            Return CShort(Parameters("ChartKind").Value)
        End Get
    End Property

    Public Property SumType() As SalesSumType
        Set(ByVal value As SalesSumType)
            Parameters("SumType").Value = value
        End Set
        Get
            Return CInt(Parameters("SumType").Value)
        End Get
    End Property

    Public Property CalcPeriod() As ReportPeriod
        Set(ByVal value As ReportPeriod)
            Parameters("CalcPeriod").Value = value
        End Set
        Get
            Return CInt(Parameters("CalcPeriod").Value)
        End Get
    End Property

    Private Property BringDialog As Boolean
        Get
            Return _BringDialog
        End Get
        Set(ByVal value As Boolean)
            _BringDialog = value
        End Set
    End Property

    ''' <summary>
    ''' Registers the five parameters with their defaults; ShowDialogOnNew decides whether the first
    ''' ShowDialog call shows a window.
    ''' </summary>
    Public Sub New(DateStart As Date, DateEnd As Date, Optional ShowDialogOnNew As Boolean = True)
        DialogSupported = True
        ReportPanel.IsSPreadSheetMode = False
        BringDialog = ShowDialogOnNew

        HelpId = "Accounting_Reports_AnalyticalReportsSales"

        ' Default dates come from the constructor's arguments, and the title shows them as
        ' dd/MM/yy.
        Me.AddParameter("DateBegin", Core.Resources.DatePeriodBegin, DateStart, "dd/MM/yy")
        Me.AddParameter("DateEnd", Core.Resources.DatePeriodEnd, DateEnd, "dd/MM/yy")
        ' Defaults are a 2D pie chart, the SumNA sum type and monthly grouping.
        Me.AddParameter("ChartKind", Core.Resources.DiagramKind, ChartType.Pie2D)
        Me.AddParameter("SumType", Core.Resources.TypeWord, SalesSumType.SumNA)
        Me.AddParameter("CalcPeriod", Core.Resources.ChartsBy, ReportPeriod.Month)
    End Sub
    Public Overrides Function Caption() As String
        Return Core.Resources.Sales
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "SalesCalculationReport"
        End Get
    End Property
    ''' <summary>
    ''' Starts from CaptionToolTip and adds one indented line per parameter flagged
    ''' IncludeCaptionToolTip, shaped as three spaces, the caption, "  - " and the value, for
    ''' example "   &lt;caption&gt;  - 01/03/24" for a date parameter.
    ''' </summary>
    Public Overrides Function ReportTitle() As String
        Dim dic As Dictionary(Of String, String)
        Dim s As New System.Text.StringBuilder
        s.Append(CaptionToolTip)

        For Each Par As ReportViewerParameter In Parameters.Values
            If Par.IncludeCaptionToolTip Then
                s.AppendLine()
                s.Append(Space(3))
                s.Append(Par.Caption)
                s.Append("  - ")
                ' SumType and CalcPeriod are shown through the BestSellers text helpers rather
                ' than as raw enum numbers.
                If Par.Name = "SumType" Then
                    s.Append(BestSellers.SumTypeText(Par.Value))
                ElseIf Par.Name = "CalcPeriod" Then
                    s.Append(BestSellers.GetPeriodName(Par.Value, True))
                ElseIf TypeOf Par.Value Is String Then
                    ' An empty string value means no filter and is shown as All.
                    If Par.Value.ToString = "" Then
                        s.Append(Core.Resources.All)
                    ElseIf IsNothing(Par.DataView) Then
                        s.Append(ControlChars.Quote)
                        s.Append(Par.Value.ToString)
                        s.Append(ControlChars.Quote)
                    Else
                        ' When a data view is attached, the stored key is swapped for its display
                        ' text; if there is no dictionary or the key is absent, the raw value is
                        ' shown in quotes.
                        dic = Par.DataView.GetKeyValuesDict()
                        If dic Is Nothing OrElse Not dic.ContainsKey(Par.Value.ToString) Then
                            s.Append(ControlChars.Quote)
                            s.Append(Par.Value.ToString)
                            s.Append(ControlChars.Quote)
                        Else
                            s.Append(dic(Par.Value.ToString))
                        End If
                    End If
                ElseIf IsNothing(Par.Value) Then
                    s.Append(Core.Resources.All)
                ElseIf TypeOf Par.Value Is Boolean Then
                    s.Append(If(CBool(Par.Value), Core.Resources.Yes, Core.Resources.No))
                ElseIf String.IsNullOrWhiteSpace(Par.Format) Then
                    s.Append(Par.Value.ToString)
                Else
                    ' Values with a format string, such as the dd/MM/yy dates, are passed through
                    ' VB's Format.
                    s.Append(Format(Par.Value, Par.Format))
                End If
            End If
        Next
        Return s.ToString
    End Function

    Public Property DateBegin() As Date
        Set(ByVal value As Date)
            Parameters("DateBegin").Value = value
        End Set
        Get
            Return CDate(Parameters("DateBegin").Value)
        End Get
    End Property

    Public Property DateEnd() As Date
        Set(ByVal value As Date)
            Parameters("DateEnd").Value = value
        End Set
        Get
            Return CDate(Parameters("DateEnd").Value)
        End Get
    End Property
    Public Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean

        ' Returning True lets the report run on the current parameter values without asking the
        ' user.
        If (Not BringDialog) AndAlso (Not IsRefreshMode) Then Return True

        Dim ReportSettings As DialogWindow
        ReportSettings = New DialogWindow(Nothing)
        With ReportSettings
            .Caption = Core.Resources.Sales
            .Name = Name
            .HelpId = HelpId

            Dim HLayoutGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = .AddHorizontalLayoutGroup(Nothing)
            If Not IsRefreshMode Then
                ' The store-values button is added only when the window is first opened, not when
                ' refreshing.
                .AddStoreValuesButton(HLayoutGroup)
            End If
            Dim deb As DateEditControl = .AddDateControl(HLayoutGroup, "DateBegin", Core.Resources.DatePeriod, False, True)
            ' UseParamValues picks the report's own dates; otherwise the hosting environment's
            ' period is used.
            deb.EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment.DateBegin)
            Dim den As DateEditControl = .AddDateControl(HLayoutGroup, "DateEnd", "", False, True)
            den.EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment.DateEnd)
            .AddSpecialDateButton(HLayoutGroup, deb, den)
            .AddLine()

            cmb = .AddDiagramKind(Nothing, "cmbDiagramKind")
            ' The enum's numeric value is used as the list position, and the same position is read
            ' back after the window closes.
            cmb.SelectedIndex = ChartKind

            cmb2 = New ComboBoxExt()
            cmb2.ItemsSource = BestSellers.SumTypeList
            .AddControl("SumType", Core.Resources.TypeWord, cmb2)
            cmb2.IsEnabled = True

            ' Maps SumNA to position 0 and SumSrv to position 1; any other value goes to position
            ' 2. The block after the dialog reverses this, with position 2 becoming SumHM.
            If SumType = SalesSumType.SumNA Then
                cmb2.SelectedIndex = 0
            ElseIf SumType = SalesSumType.SumSrv Then
                cmb2.SelectedIndex = 1
            Else
                cmb2.SelectedIndex = 2
            End If

            cmb3 = New ComboBoxExt()
            cmb3.ItemsSource = BestSellers.PeriodList
            .AddControl("PeriodType", Core.Resources.ChartsBy, cmb3)
            cmb3.IsEnabled = True
            ' CalcPeriod round-trips as a list index: the enum value selects the item here and the
            ' selected index is stored back below.
            cmb3.SelectedIndex = CalcPeriod

            AddHandler .WindowValidation, AddressOf CashBank.ValidatePeriod

            If ReportSettings.ShowDialog Then
                DateBegin = .Value("DateBegin")
                DateEnd = .Value("DateEnd")
                ' The diagram kind is read through the key "cmbDiagramKind" that AddDiagramKind
                ' was given above.
                ChartKind = CShort(.Value("cmbDiagramKind"))

                If cmb2.SelectedIndex = 1 Then
                    SumType = SalesSumType.SumSrv
                ElseIf cmb2.SelectedIndex = 2 Then
                    SumType = SalesSumType.SumHM
                Else
                    SumType = SalesSumType.SumNA
                End If
                CalcPeriod = cmb3.SelectedIndex
                Return True
            Else
                ' On cancel no parameter is changed and False is returned.
                ReportSettings = Nothing
                Return False
            End If

        End With
    End Function
    ''' <summary>
    ''' Runs after the dialog: it rebuilds the panel from scratch with two caption lines, a
    ''' four-column table and a chart.
    ''' </summary>
    Public Overrides Function BeforeShowReport() As Boolean
        Dim Columns As New List(Of AsRepColumn)

        ' Column widths: 130 for the period column and 120 for each of the three currency columns.
        Dim tc1 As Int16 = 130
        Dim tc2 As Int16 = 120
        Dim othCount As Int16 = 120

        ' The False argument gives the column-header form of the period name; ReportTitle passes
        ' True.
        Dim CaptionCol As String = BestSellers.GetPeriodName(CalcPeriod, False)
        Columns.Add(New AsRepColumn(CaptionCol, tc1) With {.ValuesStyle = AsRepColStyle.TextStyle, .CaptionAlignment = TextAlignment.Left})
        Columns.Add(New AsRepColumn(GetColName("1", SumType), tc2) With {.ValuesStyle = AsRepColStyle.CurrencyStyle, .CaptionAlignment = TextAlignment.Center})
        Columns.Add(New AsRepColumn(GetColName("2", SumType), othCount) With {.ValuesStyle = AsRepColStyle.CurrencyStyle, .CaptionAlignment = TextAlignment.Center})
        Columns.Add(New AsRepColumn(GetColName("3", SumType), othCount) With {.ValuesStyle = AsRepColStyle.CurrencyStyle, .CaptionAlignment = TextAlignment.Center})

        With ReportPanel
            .ClearAll()

            ' The two caption lines added below stay pinned while the table scrolls.
            .UnmovableHeaderLinesCount = 2
            .AddString(Caption() & "  " & DateBegin.FormatDDMMYY & " - " & DateEnd.FormatDDMMYY, AsRepRowStyle.CaptionRow)
            Dim SolesType As String = BestSellers.SumTypeText(SumType)
            .AddString(SolesType, AsRepRowStyle.CaptionRow)
            .AddTableDefinition("Table", Columns)
            .AddTableColumnsHeader("Table")

            Mouse.OverrideCursor = Cursors.Wait
            Dim sums As List(Of SalesAnalysis1)
            Dim row As List(Of Object)

            Dim strPeriod As String
            ' Month sends "M" and Day sends "D"; every other period value sends "Y".
            If CalcPeriod = ReportPeriod.Month Then
                strPeriod = "M"
            ElseIf CalcPeriod = ReportPeriod.Day Then
                strPeriod = "D"
            Else
                strPeriod = "Y"
            End If

            sums = BOS.CS.CreateRSForSalesAnalysisGroupByDay(DateBegin, DateEnd, strPeriod, SumType)
            For Each SA As SalesAnalysis1 In sums
                row = New List(Of Object)
                ' Values are added in the same order as the Columns list: period label, then the
                ' three sums.
                row.Add(SA.strDate)
                row.Add(SA.Summ)
                row.Add(SA.SaleSumm)
                row.Add(SA.Profit)

                .AddTableRow("Table", row)
            Next

            .EvenOddStyle = True
            Mouse.OverrideCursor = Nothing

            ' Each period row becomes three points that share ChartDate, one per measure, so 12
            ' monthly rows give 36 points across three series.
            Dim lst As New BindingList(Of ChartRow)
            For i As Integer = 0 To sums.Count - 1
                Dim R As SalesAnalysis1 = sums(i)

                Dim Cr As New ChartRow
                Cr.Code = GetColName("1", SumType)
                Cr.Sum = R.Summ
                Cr.ChartDate = R.strDate
                lst.Add(Cr)

                Cr = New ChartRow
                Cr.Code = GetColName("2", SumType)
                Cr.Sum = R.SaleSumm
                Cr.ChartDate = R.strDate
                lst.Add(Cr)

                Cr = New ChartRow
                Cr.Code = GetColName("3", SumType)
                Cr.Sum = R.Profit
                Cr.ChartDate = R.strDate
                lst.Add(Cr)
            Next

            ch = New AsChart
            ch.ChartTitle = Caption() & vbCrLf & SolesType
            ch.ShowLegend = True
            ch.Type = ChartKind
            ch.ShowAxisXLabels = True
            ch.AxisXTitle = CaptionCol
            ch.AxisYTitle = Core.Resources.Summa
            ch.DataSource = lst
            ' The property names are given as strings, so renaming ChartRow properties would break
            ' the binding: ChartDate is the argument, Sum the value and Code the series.
            ch.SetSeriesInfo("ChartDate", "Sum", "Code")
            ReportPanel.Chart = ch
            ch.UpdateLayout()
        End With
        Return True
    End Function
    ''' <summary>
    ''' The caption depends only on Col: "1" gives SelfCost, "2" gives Income and any other value
    ''' gives ProfitWord, so the table columns and the chart series share the same labels.
    ''' </summary>
    Private Function GetColName(Col As String, SumType As SalesSumType) As String
        If Col = "1" Then
            Return Core.Resources.SelfCost
        ElseIf Col = "2" Then
            Return Core.Resources.Income
        Else
            Return Core.Resources.ProfitWord
        End If
    End Function


End Class

''' <summary>
''' One chart point; the names of its properties are referenced by string in SetSeriesInfo.
''' </summary>
Public Class ChartRow
    Public Property Code As String
    Public Property ChartDate As String
    Public Property Sum As Decimal
End Class
