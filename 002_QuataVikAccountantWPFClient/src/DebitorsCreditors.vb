' Builds a report of debtor and creditor balances for a date range, split into day, month or other
' periods, shown as a three-column table plus a chart. Its settings live in the base report's
' Parameters collection, and the typed properties read and write those entries. ShowDialog lets
' the user edit them unless the dialog is suppressed. BeforeShowReport then calls InitData, which
' walks the range day by day and evaluates two formulas once per new period name. Each resulting
' row feeds one table row and two chart points.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Core
Imports System.Windows
Imports System.Windows.Input


Public Class DebitorsCreditors
    Inherits QuataVik.Core.UI.AsReport
    ''' <summary>
    ''' Rebuilt on every BeforeShowReport call and handed to ReportPanel.Chart.
    ''' </summary>
    Private ch As QuataVik.Core.UI.AsChart

    ''' <summary>
    ''' Backing value for BringDialog, set once from the constructor's ShowDialogOnNew argument.
    ''' </summary>
    Private _BringDialog As Boolean

    Private cmb As QuataVik.Core.UI.ComboBoxExt
    ''' <summary>
    ''' Period combo built by hand in ShowDialog; its SelectedIndex is read back as the CalcPeriod
    ''' value after the dialog closes.
    ''' </summary>
    Private cmb2 As QuataVik.Core.UI.ComboBoxExt


    ''' <summary>
    ''' The stored value is read as a Short before the enum cast, so whatever is stored must convert
    ''' to Short; ShowDialog stores the diagram combo's selection this way.
    ''' </summary>
    Public Property ChartKind() As QuataVik.Core.UI.ChartType
        Set(ByVal value As QuataVik.Core.UI.ChartType)
            Parameters("ChartKind").Value = value
        End Set
        Get
            Return CType(CShort(Parameters("ChartKind").Value), QuataVik.Core.UI.ChartType)
        End Get
    End Property

    ''' <summary>
    ''' ShowDialog stores the period combo's SelectedIndex here, so the order of
    ''' BestSellers.PeriodList must match the ReportPeriod numbering.
    ''' </summary>
    Public Property CalcPeriod As ReportPeriod
        Get
            Return CType(CInt(Parameters("CalcPeriod").Value), ReportPeriod)
        End Get
        Set(ByVal value As ReportPeriod)
            Parameters("CalcPeriod").Value = value
        End Set
    End Property

    Private Property BringDialog() As Boolean
        Get
            Return _BringDialog
        End Get
        Set(ByVal value As Boolean)
            _BringDialog = value
        End Set
    End Property

    ''' <summary>
    ''' Registers the four parameters that every typed property and ReportTitle depend on; the
    ''' property getters index Parameters by these exact names.
    ''' </summary>
    Public Sub New(DateStart As Date, DateEnd As Date, Optional ShowDialogOnNew As Boolean = True)
        DialogSupported = True
        ReportPanel.IsSPreadSheetMode = False

        ' When False, ShowDialog skips the dialog on first open and the report runs with the
        ' constructor's values.
        BringDialog = ShowDialogOnNew
        HelpId = "Accounting_Reports_AnalyticalReportsDbCrRems"

        AddParameter("DateBegin", QuataVik.Core.Resources.DatePeriodBegin, DateStart, "dd/MM/yy", True, Nothing)
        AddParameter("DateEnd", QuataVik.Core.Resources.DatePeriodEnd, DateEnd, "dd/MM/yy", True, Nothing)
        ' The chart kind starts at enum value 0 and grouping starts at Month.
        AddParameter("ChartKind", QuataVik.Core.Resources.DiagramKind, CType(0, QuataVik.Core.UI.ChartType), "", True, Nothing)
        AddParameter("CalcPeriod", QuataVik.Core.Resources.ChartsBy, ReportPeriod.Month, "", True, Nothing)
    End Sub

    ''' <summary>
    ''' The caption is the report name plus whatever NCC returns from the business-object server,
    ''' and it is reused as the table heading and chart title.
    ''' </summary>
    Public Overrides Function Caption() As String
        Return QuataVik.Core.Resources.DbCrRems & " " & CType(Main.BOS, QuataVik.Core.BusinessObjectsServerBase).NCC()
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "AnalysisDebitorsCreditors"
        End Get
    End Property

    ''' <summary>
    ''' Starts from CaptionToolTip and adds one indented "caption  - value" line for each parameter
    ''' flagged IncludeCaptionToolTip. The value text is chosen by the first matching case in this
    ''' order: CalcPeriod as a period name, strings, Nothing, Booleans, and finally plain or
    ''' formatted text.
    ''' </summary>
    Public Overrides Function ReportTitle() As String
        Dim Answer As New System.Text.StringBuilder
        Answer.Append(CaptionToolTip)
        Dim TempDictionary As Dictionary(Of String, String)
        For Each p In Parameters.Values
            If p.IncludeCaptionToolTip Then
                Answer.AppendLine()
                Answer.Append(Space(3))
                Answer.Append(p.Caption)
                Answer.Append("  - ")
                ' Matched by name before any type test, so the grouping shows as a readable period
                ' name rather than its enum number.
                If p.Name = "CalcPeriod" Then
                    Answer.Append(BestSellers.GetPeriodName(DirectCast(p.Value, ReportPeriod), True))
                ElseIf TypeOf (p.Value) Is String Then
                    ' An empty string means no filter and shows the "All" text. A string is quoted
                    ' as typed unless a data view maps it to display text.
                    If p.Value.ToString = "" Then
                        Answer.Append(QuataVik.Core.Resources.All)
                    ElseIf IsNothing(p.DataView) Then
                        Answer.Append("""")
                        Answer.Append(p.Value.ToString)
                        Answer.Append("""")
                    Else
                        ' A key missing from the lookup, or a Nothing dictionary, falls back to
                        ' the quoted raw value.
                        TempDictionary = p.DataView.GetKeyValuesDict
                        If TempDictionary Is Nothing OrElse Not TempDictionary.ContainsKey(p.Value.ToString) Then
                            Answer.Append("""")
                            Answer.Append(p.Value.ToString)
                            Answer.Append("""")
                        Else
                            Answer.Append(TempDictionary.Item(p.Value.ToString))
                        End If
                    End If
                ElseIf IsNothing(p.Value) Then
                    Answer.Append(QuataVik.Core.Resources.All)
                ElseIf TypeOf (p.Value) Is Boolean Then
                    Answer.Append(If(CBool(p.Value), QuataVik.Core.Resources.Yes, QuataVik.Core.Resources.No))
                ElseIf String.IsNullOrWhiteSpace(p.Format) Then
                    Answer.Append(p.Value.ToString())
                Else
                    Answer.Append(Format(p.Value, p.Format))
                End If
            End If
        Next
        Return Answer.ToString
    End Function

    Public Property DateBegin As Date
        Get
            Return CDate(Me.Parameters("DateBegin").Value)
        End Get
        Set(ByVal value As Date)
            Parameters("DateBegin").Value = value
        End Set
    End Property

    Public Property DateEnd As Date
        Get
            Return CDate(Me.Parameters("DateEnd").Value)
        End Get
        Set(ByVal value As Date)
            Parameters("DateEnd").Value = value
        End Set
    End Property

    ''' <summary>
    ''' One output row: the period label and the two balances. The captions later become the chart
    ''' series names.
    ''' </summary>
    Public Class RemByDbCr
        Public Property sDate As String
        Public Property DbRem As Decimal
        Public Property CrRem As Decimal
        Public Property DbCaption As String = QuataVik.Core.Resources.DebitorRems
        Public Property CrCaption As String = QuataVik.Core.Resources.CreditorRems
    End Class

    ''' <summary>
    ''' Steps one day at a time from DateStart to DateEnd inclusive, adding a row only when the
    ''' period name differs from the previous day's name. With monthly names, a range from the first
    ''' of one month to the last day of the second month after it gives 3 rows. Because only the
    ''' previous name is compared, a name that recurs after a different one adds a new row. An empty
    ''' range, with DateStart after DateEnd, returns an empty list.
    ''' </summary>
    Public Function InitData(DateStart As Date, DateEnd As Date, Mode As ReportPeriod) As List(Of DebitorsCreditors.RemByDbCr)
        Dim sd As New DirectoriesInner.ReportCurrsDataView()
        Dim Answer As New List(Of DebitorsCreditors.RemByDbCr)
        Dim InnerDate As Date = DateStart
        Dim sPeriod As String
        Dim PeriodBegin As Date = DateStart
        Dim PrevStrPeriod As String = ""
        ' The engine is built from the DateBegin and DateEnd properties rather than the arguments,
        ' and it is registered on the server before any formula is evaluated.
        Dim fe = New FormulaEngine(Main.BOS, DateBegin, DateEnd, 1, 2)
        Main.BOS.SetFormulaEngine(fe)

        Do While InnerDate <= DateEnd
            sPeriod = CashBank.GetPeriodName(InnerDate, Mode, PeriodBegin)
            ' PrevStrPeriod starts empty, so the first day always produces a row.
            If sPeriod <> PrevStrPeriod Then
                PrevStrPeriod = sPeriod
                Dim newRow As New DebitorsCreditors.RemByDbCr
                With newRow
                    .sDate = sPeriod
                    Try
                        ' Both balances are evaluated with PeriodBegin as both date arguments.
                        .DbRem = fe.F("07/101", PeriodBegin, PeriodBegin)
                        .CrRem = fe.F("07/102", PeriodBegin, PeriodBegin)
                    Catch ex As Exception
                        ' Any failure while evaluating either formula is reported as missing
                        ' formulas, naming both codes, and the original exception is dropped.
                        Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.FormulasNotFound, "07/101,07/102"))
                    End Try
                End With
                Answer.Add(newRow)
            End If
            InnerDate = InnerDate.AddDays(1)
        Loop

        Return Answer
    End Function

    ''' <summary>
    ''' Returns True to go ahead with the report and False when the user cancels. In refresh mode
    ''' the dialog always appears, but it has no store-values button.
    ''' </summary>
    Public Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
        ' First open with the dialog suppressed: accept the constructor's parameters unchanged.
        If BringDialog = False AndAlso Not IsRefreshMode Then
            Return True
        End If
        Dim dlg As New QuataVik.Core.UI.DialogWindow(Nothing)
        With dlg
            .Caption = QuataVik.Core.Resources.DbCrRems
            .Name = Name
            .HelpId = HelpId
            Dim area As LayoutGroup = .AddHorizontalLayoutGroup(Nothing)
            If Not IsRefreshMode Then
                .AddStoreValuesButton(area)
            End If

            Dim dctrlDateStart As QuataVik.Core.UI.DateEditControl = .AddDateControl(area, "DateBegin", QuataVik.Core.Resources.DatePeriod, False)
            ' With UseParamValues False, the dates come from the hosting environment instead of
            ' this report's parameters.
            dctrlDateStart.EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment.DateBegin)
            Dim dctrlDateEnd As QuataVik.Core.UI.DateEditControl = .AddDateControl(area, "DateEnd", "", False)
            dctrlDateEnd.EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment.DateEnd)
            .AddSpecialDateButton(area, dctrlDateStart, dctrlDateEnd)
            .AddLine()

            cmb = .AddDiagramKind(Nothing, "cmbDiagramKind", True)
            ' ChartKind's numeric value is used as the combo index, so the combo items must follow
            ' the ChartType order.
            cmb.SelectedIndex = ChartKind
            cmb2 = New QuataVik.Core.UI.ComboBoxExt
            cmb2.ItemsSource = BestSellers.PeriodList
            .AddControl("PeriodType", QuataVik.Core.Resources.ChartsBy, cmb2, True)
            cmb2.IsEnabled = True
            cmb2.SelectedIndex = Me.CalcPeriod
            ' CashBank.ValidatePeriod checks the dialog before it can close with OK.
            AddHandler dlg.WindowValidation, AddressOf CashBank.ValidatePeriod
            If dlg.ShowDialog = True Then
                DateBegin = DirectCast(.Value("DateBegin"), Date)
                DateEnd = DirectCast(.Value("DateEnd"), Date)

                ' Values are written back only on OK, so cancelling leaves every parameter as it
                ' was.
                ChartKind = CShort(.Value("cmbDiagramKind"))
                CalcPeriod = cmb2.SelectedIndex
                Return True
            End If
        End With
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the report panel from scratch: a title line, a three-column table definition and
    ''' header, one row per period from InitData, then a chart over the same data.
    ''' </summary>
    Public Overrides Function BeforeShowReport() As Boolean
        Dim ChartData As New System.ComponentModel.BindingList(Of ChartRow)
        Dim AsCols As New List(Of AsRepColumn)
        Dim sWidth As Short = 130               'Caption width
        Dim rWidth As Short = 120               'Debit width
        Dim pWidth As Short = 120               'Credit width

        ' The period name in its short form labels both the first column and the chart's X axis.
        Dim s = BestSellers.GetPeriodName(CalcPeriod, False)

        Dim ColCap0 As New AsRepColumn(s, sWidth)
        ColCap0.ValuesStyle = AsRepColStyle.TextStyle
        ColCap0.CaptionAlignment = TextAlignment.Left
        Dim ColCap1 As New AsRepColumn(QuataVik.Core.Resources.DebitorRems, rWidth)
        ColCap1.ValuesStyle = AsRepColStyle.CurrencyStyle
        ColCap1.CaptionAlignment = TextAlignment.Center
        Dim ColCap2 As New AsRepColumn(QuataVik.Core.Resources.CreditorRems, pWidth)
        ColCap2.ValuesStyle = AsRepColStyle.CurrencyStyle
        ColCap2.CaptionAlignment = TextAlignment.Center
        AsCols.Add(ColCap0)
        AsCols.Add(ColCap1)
        AsCols.Add(ColCap2)
        With ReportPanel
            .ClearAll()
            ' Keeps the title string and column header added just below fixed while scrolling.
            .UnmovableHeaderLinesCount = 2
            .AddString(Caption() & "  " & DateBegin.FormatDDMMYY & " - " & DateEnd.FormatDDMMYY)
            .AddTableDefinition("Table", AsCols)
            .AddTableColumnsHeader("Table")

            Dim newRow As List(Of Object)

            ' Shows a wait cursor while InitData evaluates formulas for every period, then clears
            ' it after the rows are added.
            Mouse.OverrideCursor = Cursors.Wait
            Dim ps As List(Of DebitorsCreditors.RemByDbCr) = InitData(DateBegin, DateEnd, CalcPeriod)
            For Each r In ps
                newRow = New List(Of Object)
                newRow.Add(r.sDate)
                newRow.Add(r.DbRem)
                newRow.Add(r.CrRem)
                .AddTableRow("Table", newRow)
                ' Each period adds two chart points with the same ChartDate, one for debit and one
                ' for credit. Their Code captions split them into two series.
                Dim ChartRow As New ChartRow
                ChartRow.ChartDate = r.sDate
                ChartRow.Sum = r.DbRem
                ChartRow.Code = r.DbCaption
                ChartData.Add(ChartRow)

                ChartRow = New ChartRow
                ChartRow.ChartDate = r.sDate
                ChartRow.Sum = r.CrRem
                ChartRow.Code = r.CrCaption
                ChartData.Add(ChartRow)
            Next
            .EvenOddStyle = True
            Mouse.OverrideCursor = Nothing

            ch = New AsChart
            ch.ChartTitle = Caption()

            ch.ShowLegend = True
            ch.Type = ChartKind
            ch.ShowAxisXLabels = True
            ch.AxisXTitle = s
            ch.AxisYTitle = QuataVik.Core.Resources.Summa
            ch.DataSource = ChartData
            ' Binds ChartRow's property names: ChartDate for the argument, Sum for the value and
            ' Code for the series.
            ch.SetSeriesInfo("ChartDate", "Sum", "Code")
            .Chart = ch
            ch.UpdateLayout()
        End With
        Return True
    End Function

End Class
