' Builds a cash-versus-bank report over a date range, shown as a table and a chart. The four
' settings live in the base class's Parameters collection, registered in the constructor and read
' or written through the typed properties. ShowDialog collects the dates, chart kind and grouping
' period, with ValidatePeriod checking them before the dialog closes. BeforeShowReport then calls
' InitData, which groups days into periods via GetPeriodName and evaluates two formulas at each
' period end. Each resulting period becomes one table row and two chart points.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Charts
Imports QuataVik.Accountant.BusinessObjects
Public Class CashBank
    Inherits QuataVik.Core.UI.AsReport
    Private ch As Core.UI.AsChart
    ''' <summary>
    ''' Reads and writes the "ChartKind" entry registered in the constructor. ShowDialog fills it
    ''' from the diagram-kind combo, and BeforeShowReport passes it to the chart.
    ''' </summary>
    Public Property ChartKind() As Core.UI.ChartType
        Set(value As Core.UI.ChartType)
            Me.Parameters("ChartKind").Value = value
        End Set
        Get
            Return Me.Parameters("ChartKind").Value
        End Get
    End Property

    ''' <summary>
    ''' Backed by the "CalcPeriod" parameter. ShowDialog moves it to and from a combo's
    ''' SelectedIndex, so the item order of BestSellers.PeriodList has to match the ReportPeriod
    ''' values.
    ''' </summary>
    Public Property CalcPeriod As ReportPeriod
        Get
            Return Me.Parameters("CalcPeriod").Value
        End Get
        Set(value As ReportPeriod)
            Me.Parameters("CalcPeriod").Value = value
        End Set
    End Property
    Private _BringDialog As Boolean

    ''' <summary>
    ''' When False, ShowDialog skips the window on first display but still shows it in refresh mode.
    ''' </summary>
    Private Property BringDialog() As Boolean
        Get
            Return _BringDialog
        End Get
        Set(value As Boolean)
            _BringDialog = value
        End Set
    End Property

    ''' <summary>
    ''' Registers the four parameters with their defaults: the given dates, a 2D bar chart and
    ''' monthly grouping. The properties above index Parameters by these same names, so the names
    ''' must stay in step.
    ''' </summary>
    Public Sub New(ByVal DateStart As Date, ByVal DateEnd As Date, Optional ByVal ShowDialogOnNew As Boolean = True)

        MyBase.New

        Me.DialogSupported = True
        Me.ReportPanel.IsSPreadSheetMode = False
        BringDialog = ShowDialogOnNew

        Me.HelpId = "Accounting_Reports_AnalyticalReportsCashBank"

        Me.AddParameter("DateBegin", Core.Resources.DatePeriodBegin, DateStart, "dd/MM/yy", True, Nothing)
        Me.AddParameter("DateEnd", Core.Resources.DatePeriodEnd, DateEnd, "dd/MM/yy", True, Nothing)
        Me.AddParameter("ChartKind", Core.Resources.DiagramKind, Core.UI.ChartType.Bars2d, "", True, Nothing)
        Me.AddParameter("CalcPeriod", Core.Resources.ChartsBy, ReportPeriod.Month, "", True, Nothing)
    End Sub

    ''' <summary>
    ''' Used both as the chart title and at the start of the table's caption row.
    ''' </summary>
    Public Overrides Function Caption() As String
        Return Core.Resources.CashBankReport & " " & BOS.NCC
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "AnalysisCashBank"
        End Get
    End Property
    ''' <summary>
    ''' Starts from CaptionToolTip and adds one indented "caption - value" line per parameter
    ''' flagged IncludeCaptionToolTip. CalcPeriod is named through BestSellers.GetPeriodName. An
    ''' empty string or Nothing prints the "All" resource, and Booleans print Yes/No. Other values
    ''' go through Format when a format is set, so a date parameter with "dd/MM/yy" prints as
    ''' day/month/two-digit year.
    ''' </summary>
    Public Overrides Function ReportTitle() As String
        Dim CaptionStr As New System.Text.StringBuilder
        CaptionStr.Append(CaptionToolTip)
        Dim ParamValue As String
        For Each p As Core.UI.AsReport.ReportViewerParameter In Me.Parameters.Values
            If p.IncludeCaptionToolTip Then
                CaptionStr.AppendLine()
                CaptionStr.Append(Space(3))
                CaptionStr.Append(p.Caption)
                CaptionStr.Append("  - ")
                If p.Name = "CalcPeriod" Then
                    CaptionStr.Append(BestSellers.GetPeriodName(CType(p.Value, ReportPeriod), True))
                Else
                    If TypeOf p.Value Is String Then
                        If p.Value.ToString = "" Then
                            CaptionStr.Append(Core.Resources.All)
                        Else
                            If IsNothing(p.DataView) Then
                                CaptionStr.Append(ControlChars.Quote)
                                CaptionStr.Append(p.Value.ToString)
                                CaptionStr.Append(ControlChars.Quote)
                            Else
                                ' A string value with a DataView is shown by its lookup text. If
                                ' the dictionary is missing or lacks the key, the raw value is
                                ' printed in quotes instead.
                                Dim kv As System.Collections.Generic.Dictionary(Of String, String) = p.DataView.GetKeyValuesDict
                                If kv Is Nothing OrElse Not kv.ContainsKey(p.Value.ToString) Then
                                    CaptionStr.Append(ControlChars.Quote)
                                    CaptionStr.Append(p.Value.ToString)
                                    CaptionStr.Append(ControlChars.Quote)
                                Else
                                    CaptionStr.Append(kv(p.Value.ToString))
                                End If
                            End If
                        End If
                    Else
                        If Not IsNothing(p.Value) Then
                            If TypeOf p.Value Is Boolean Then
                                CaptionStr.Append(If(CBool(p.Value), Core.Resources.Yes, Core.Resources.No))
                            Else
                                If String.IsNullOrWhiteSpace(p.Format) Then
                                    CaptionStr.Append(p.Value.ToString)
                                Else
                                    CaptionStr.Append(Format(p.Value, p.Format))
                                End If
                            End If
                        Else
                            CaptionStr.Append(Core.Resources.All)
                        End If
                    End If
                End If
            End If
        Next
        Return CaptionStr.ToString
    End Function

    Public Property DateBegin() As Date
        Get
            Return Me.Parameters("DateBegin").Value
        End Get
        Set(value As Date)
            Me.Parameters("DateBegin").Value = value
        End Set
    End Property

    Public Property DateEnd() As Date
        Get
            Return Me.Parameters("DateEnd").Value
        End Get
        Set(value As Date)
            Me.Parameters("DateEnd").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the display label of the period containing dDate and, through CalcDate, the last day
    ''' of that period. Day gives the date itself. Month gives the month name and year, with
    ''' CalcDate set to the month's last day; for example, 14 Feb 2024 yields 29 Feb 2024. Any other
    ''' mode is treated as a year, labelled by the year number and ending on 31 December.
    ''' </summary>
    Public Shared Function GetPeriodName(ByVal dDate As Date, ByVal Period As ReportPeriod, ByRef CalcDate As Date) As String
        If Period = ReportPeriod.Day Then
            GetPeriodName = dDate.FormatDDMMYY
            CalcDate = dDate
        ElseIf Period = ReportPeriod.Month Then
            GetPeriodName = dDate.MonthName(False, False) & " " & dDate.Year
            CalcDate = DateSerial(dDate.Year, dDate.Month, Date.DaysInMonth(dDate.Year, dDate.Month))
        Else
            GetPeriodName = dDate.Year
            CalcDate = DateSerial(dDate.Year, 12, 31)
        End If
    End Function

    ''' <summary>
    ''' Holds one period's balances. The two captions default to the Cash and Bank resources and
    ''' become the chart's series names.
    ''' </summary>
    Public Class RemByDbCr
        Public Sub New()
            DbCaption = Core.Resources.Cash
            CrCaption = Core.Resources.Bank
        End Sub
        Property sDate As String
        Property DbRem As Decimal
        Property CrRem As Decimal
        Property DbCaption As String
        Property CrCaption As String
    End Class

    ''' <summary>
    ''' Steps one day at a time from DateStart to DateEnd and creates an entry only when the period
    ''' label changes. Each entry's balances are evaluated at the period end, which can lie past the
    ''' range. For example, 10 Jan–15 Feb grouped by Month gives two entries, evaluated at 31 Jan
    ''' and at the end of February.
    ''' </summary>
    Public Function InitData(DateStart As Date, DateEnd As Date,
                             Mode As ReportPeriod) As Generic.Dictionary(Of String, RemByDbCr)

        Dim CurrsDataView = New Accountant.WPFClient.DirectoriesInner.ReportCurrsDataView()

        Dim RemByDbCrs As New Generic.Dictionary(Of String, RemByDbCr)
        Dim tDate = DateStart
        Dim str As String
        Dim CalcDate As Date = DateStart
        Dim LastRowDate As String = ""

        ' The engine is installed on BOS before any formula is evaluated below.
        Dim f As New FormulaEngine(BOS, DateBegin, DateEnd, 1, 2)
        BOS.SetFormulaEngine(f)

        While tDate <= DateEnd
            str = GetPeriodName(tDate, Mode, CalcDate)
            ' Dates advance in order, so each period's days form one unbroken run. Comparing with
            ' the previous label is therefore enough to keep Dictionary.Add from meeting a
            ' duplicate key.
            If str <> LastRowDate Then
                LastRowDate = str
                Dim RemByDbCr As New RemByDbCr
                With RemByDbCr
                    .sDate = str
                    Try
                        ' Both bounds are the period end, giving the balance at that single date.
                        .DbRem = CDec(f.f("07/201", CalcDate, CalcDate))
                        .CrRem = CDec(f.f("07/202", CalcDate, CalcDate))
                    Catch ex As Exception
                        Throw New Core.ASException(String.Format(BusinessObjects.Resources.FormulasNotFound, "07/201,07/202"))
                    End Try
                End With
                RemByDbCrs.Add(str, RemByDbCr)
            End If
            tDate = tDate.AddDays(1)
        End While
        Return RemByDbCrs
    End Function

    ''' <summary>
    ''' Returns True without showing anything when BringDialog is off and this is not a refresh.
    ''' UseParamValues chooses whether the dates start from the current parameters or from the
    ''' hosting environment's dates. OK copies every control back into the parameters and returns
    ''' True. Cancel returns False and leaves the parameters unchanged.
    ''' </summary>
    Public Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
        If Not BringDialog AndAlso Not IsRefreshMode Then Return True
        Dim dlg As New Core.UI.DialogWindow(Nothing)
        With dlg
            .Caption = Core.Resources.CashBankReport
            .Name = Me.Name
            .HelpId = Me.HelpId

            Dim grp = .AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            ' The store-values button is only offered on the first display, not on refresh.
            If Not IsRefreshMode Then .AddStoreValuesButton(grp)
            Dim dtBegin As Core.UI.DateEditControl = .AddDateControl(grp, "DateBegin", Core.Resources.DatePeriod, False, True, True)
            Dim dtEnd As Core.UI.DateEditControl = .AddDateControl(grp, "DateEnd", "", False, True, True)
            dtBegin.EditValue = If(UseParamValues, DateBegin, Core.UI.Settings.HostingEnvironment.DateBegin)
            dtEnd.EditValue = If(UseParamValues, DateEnd, Core.UI.Settings.HostingEnvironment.DateEnd)
            .AddSpecialDateButton(grp, dtBegin, dtEnd)
            .AddLine()
            Me.cmb = .AddDiagramKind(Nothing, "cmbDiagramKind", True, True)
            Me.cmb.SelectedIndex = ChartKind
            cmb2 = New Core.UI.ComboBoxExt
            cmb2.ItemsSource = BestSellers.PeriodList
            .AddControl("PeriodType", Core.Resources.ChartsBy, cmb2, True)
            cmb2.IsEnabled = True
            cmb2.SelectedIndex = CalcPeriod
            ' Validation runs before the window can close with OK, so the values copied below have
            ' already passed ValidatePeriod.
            AddHandler dlg.WindowValidation, AddressOf ValidatePeriod
            If .ShowDialog().GetValueOrDefault Then
                DateBegin = .Value("DateBegin")
                DateEnd = .Value("DateEnd")
                ChartKind = .Value("cmbDiagramKind")
                CalcPeriod = cmb2.SelectedIndex
                Return True
            End If
        End With
        Return False
    End Function
    ''' <summary>
    ''' cmb2 stays a field because its SelectedIndex is read after the dialog closes.
    ''' </summary>
    Dim cmb, cmb2 As Core.UI.ComboBoxExt
    ''' <summary>
    ''' Rebuilds the whole panel on each call: a caption row, then a three-column table of period,
    ''' cash and bank. Each period adds one table row and two ChartRow items, one per balance,
    ''' tagged with its caption in Code. SetSeriesInfo splits the chart into one series per Code,
    ''' with ChartDate on X and Sum on Y.
    ''' </summary>
    Public Overrides Function BeforeShowReport() As Boolean
        Dim tbl As New System.ComponentModel.BindingList(Of ChartRow)
        Dim Cols As New List(Of Core.UI.AsRepColumn)
        Dim pWidth, sWidth, bWidth As Short
        pWidth = 130
        bWidth = 120
        sWidth = 120

        Dim strPeriod As String = BestSellers.GetPeriodName(CalcPeriod, False)
        Dim c1 As New Core.UI.AsRepColumn(strPeriod, pWidth)
        c1.ValuesStyle = Core.UI.AsRepColStyle.TextStyle
        c1.CaptionAlignment = TextAlignment.Left
        Dim c3 As New Core.UI.AsRepColumn(Core.Resources.Cash, bWidth)
        c3.ValuesStyle = Core.UI.AsRepColStyle.NumericStyle
        c3.CaptionAlignment = TextAlignment.Center

        Dim c5 As New Core.UI.AsRepColumn(Core.Resources.Bank, sWidth)
        c5.ValuesStyle = Core.UI.AsRepColStyle.NumericStyle
        c5.CaptionAlignment = TextAlignment.Center

        Cols.Add(c1)
        Cols.Add(c3)
        Cols.Add(c5)
        With ReportPanel
            .ClearAll()
            ' Matches the two header lines added next, the caption row and the column header.
            .UnmovableHeaderLinesCount = 2
            .AddString(Caption() & "  " & DateBegin.FormatDDMMYY() & " - " & DateEnd.FormatDDMMYY(), Core.UI.AsRepRowStyle.CaptionRow, Nothing, 0D)
            .AddTableDefinition("Table", Cols)
            .AddTableColumnsHeader("Table", Nothing, Nothing)

            ' The wait cursor covers InitData, which evaluates two formulas for every period.
            Mouse.OverrideCursor = Cursors.Wait

            Dim rw As List(Of Object)

            Dim Rems = InitData(DateBegin, DateEnd, CalcPeriod)

            For Each RemByDbCr In Rems.Values

                rw = New List(Of Object)
                rw.Add(RemByDbCr.sDate)
                rw.Add(RemByDbCr.DbRem)
                rw.Add(RemByDbCr.CrRem)
                .AddTableRow("Table", rw, Nothing)

                Dim RO As New ChartRow()
                RO.ChartDate = RemByDbCr.sDate
                RO.Sum = RemByDbCr.DbRem
                RO.Code = RemByDbCr.DbCaption
                tbl.Add(RO)

                RO = New ChartRow()
                RO.ChartDate = RemByDbCr.sDate
                RO.Sum = RemByDbCr.CrRem
                RO.Code = RemByDbCr.CrCaption
                tbl.Add(RO)

            Next

            .EvenOddStyle = True
            Mouse.OverrideCursor = Nothing

            ch = New Core.UI.AsChart()

            ch.ChartTitle = Caption()
            ch.ShowLegend = True
            ch.Type = ChartKind
            ch.ShowAxisXLabels = True
            ch.AxisXTitle = strPeriod
            ch.AxisYTitle = Core.Resources.Summa
            ch.DataSource = tbl
            ch.SetSeriesInfo("ChartDate", "Sum", "Code")

            .Chart = ch
            ch.UpdateLayout
        End With
        Return True
    End Function
    ''' <summary>
    ''' Shared so it can be attached as the dialog's WindowValidation handler. After the general
    ''' period check in Settings, it caps Day grouping at 31 days and Month grouping at 36 months;
    ''' Year grouping has no cap. DateDiff counts calendar boundaries, so 1 Jan 2021–31 Jan 2024
    ''' gives 36 months and passes, while ending on 1 Feb 2024 gives 37 and fails.
    ''' </summary>
    Public Shared Sub ValidatePeriod(ByVal window As Core.UI.DialogWindow, ByVal args As Core.UI.DialogWindowValidationArgs)
        With window
            Dim dt As Date = .Value("DateBegin")
            Dim dt2 As Date = .Value("DateEnd")
            Core.UI.Settings.ValidateWrongPeriod(dt, dt2, True)

            Dim Mode As ReportPeriod = .Value("PeriodType")

            If Mode = ReportPeriod.Day Then
                ' For example, 1 Jan to 1 Feb counts 31 days and is accepted, while ending on 2
                ' Feb counts 32 and is rejected.
                If DateDiff(DateInterval.Day, dt, dt2) > 31 Then
                    args.isValid = False
                    args.ErrorContent = Core.Resources.InvalidDaysCount
                End If
            ElseIf Mode = ReportPeriod.Month Then
                If DateDiff(DateInterval.Month, dt, dt2) > 36 Then
                    args.isValid = False
                    args.ErrorContent = Core.Resources.InvalidMonthsCount
                End If
            End If


        End With
    End Sub


End Class
