' Hosts a dashboard document panel with four analytical charts (best sellers, sales, cash and bank
' balances, debtors and creditors), each backed by its own parameter object held in a field. Each
' Load method fills its parameters in one of three ways: from a report object passed in, from the
' user's saved dialog values on the first call, or from hosting-environment defaults. It then
' queries the data, turns it into chart rows and binds them to its chart. The Show…ReportDialog
' methods build a report from the current parameters, show its dialog, and reload the chart only
' when the dialog is confirmed. A shared context menu and HandleButtonClick send refresh, dialog,
' details and help actions to whichever panel is active, and a dictionary of home dock positions
' lets the maximize, hide and restore handlers put panels back where they started.
Imports System.Windows
Imports System.Collections.Generic
Imports System.ComponentModel
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Charts
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports QuataVik.Accountant.BusinessObjects

Public Class DashBoardWindow
    Inherits DevExpress.Xpf.Docking.DocumentPanel

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' InitializeComponent must run first because every later step touches controls created from
    ''' the XAML. No chart data is loaded here, so the charts stay empty until InitResresh or one of
    ''' the Load methods runs.
    ''' </summary>
    Public Sub New()

        ' Вызов необходим для конструктора форм Windows.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().

        InitMenu()
        Settings.LoadBarItemsTitles(BarManager)
        ' Ribbon and help captions come from the shared resources, so they follow the current UI
        ' language rather than the XAML text.
        RibbonPageHome.Caption = QuataVik.Core.Resources.Home
        RibbonPageGroupDataView.Caption = QuataVik.Core.Resources.DataView
        BarButtonHelp.Content = QuataVik.Core.Resources.Help
        RibbonPageHelp.Caption = QuataVik.Core.Resources.Help
        RibbonPageGroupHelp.Caption = QuataVik.Core.Resources.Help
        ' Home dock positions are registered here, before any maximize, hide or restore handler
        ' can read dctPanels.
        InitPanelsDct()
        Settings.SetCoreImages(BarManager)
        Settings.SetCoreImages(RibbonPageHome)
    End Sub

#End Region

    ''' <summary>
    ''' Last-used best sellers settings. The object is created on the first LoadBestSellers call and
    ''' then reused, so a plain refresh repeats the same query.
    ''' </summary>
    Private Class BestSellersParams
        Public Property repDate1() As Date
        Public Property repDate2() As Date
        Public Property ChartSumType() As SalesSumType
        Public Property ChartCompareMode() As BestSellersCompareMode
        Public Property TopCount() As Integer
        Public Property ChartKind() As ChartType
    End Class

    ''' <summary>
    ''' Last-used sales settings, kept between LoadSales calls just as BestSellersParams is.
    ''' </summary>
    Private Class SalesParams
        Public Property repDate1() As Date
        Public Property repDate2() As Date
        Public Property SumType() As SalesSumType
        Public Property PeriodType() As ReportPeriod
        Public Property DiagramKind() As ChartType
    End Class

    ''' <summary>
    ''' Last-used cash/bank settings. The fields match DebtorsParams, but each chart keeps its own
    ''' copy so they can differ.
    ''' </summary>
    Private Class CashBankParams
        Public Property repDate1() As Date
        Public Property repDate2() As Date
        Public Property PeriodType() As ReportPeriod
        Public Property DiagramKind() As ChartType
    End Class

    Private Class DebtorsParams
        Public Property repDate1() As Date
        Public Property repDate2() As Date
        Public Property PeriodType() As ReportPeriod
        Public Property DiagramKind() As ChartType
    End Class

    ''' <summary>
    ''' Where a panel belongs when it is docked back: the layout group that holds it and the side of
    ''' that group.
    ''' </summary>
    Private Class DockPosition
        Public Sub New()
            Group = Nothing
        End Sub

        Public Property Group() As LayoutGroup
        Public Property DockType() As DevExpress.Xpf.Layout.Core.DockType
    End Class

    ''' <summary>
    ''' A single popup menu shared by the whole docking area, holding links to the four report
    ''' actions.
    ''' </summary>
    Private ReportContextMenu As New PopupMenu()
    ''' <summary>
    ''' These four fields stay Nothing until the matching Load method first runs; that Nothing state
    ''' is what triggers loading saved dialog values. The Init…Report functions read them, so each
    ''' Load must have run before its dialog, details or help action is used.
    ''' </summary>
    Private BSParams As BestSellersParams
    Private CBParams As CashBankParams
    Private DBParams As DebtorsParams
    Private SParams As SalesParams
    ''' <summary>
    ''' Keys are the four chart panels and values their home positions; the panel handlers iterate
    ''' only over these keys.
    ''' </summary>
    Private dctPanels As New Generic.Dictionary(Of LayoutPanel, DockPosition)

    ''' <summary>
    ''' Builds the context menu from links to existing bar buttons rather than new items, so the
    ''' menu runs the same actions as the ribbon buttons with the same captions.
    ''' </summary>
    Public Sub InitMenu()
        Dim bci As New BarButtonItemLink
        With ReportContextMenu
            bci = bRefreshDataView.CreateLink
            bci.IsEnabled = True
            .ItemLinks.Add(bci)

            bci = New BarButtonItemLink
            bci = bShowDataViewDialog.CreateLink
            bci.IsEnabled = True
            .ItemLinks.Add(bci)

            bci = New BarButtonItemLink
            bci = bRefreshAll.CreateLink
            bci.IsEnabled = True
            .ItemLinks.Add(bci)

            bci = New BarButtonItemLink
            bci = bDetails.CreateLink
            bci.IsEnabled = True
            .ItemLinks.Add(bci)

        End With
        ' Attaching the menu to dockManager makes it appear on a right-click anywhere inside the
        ' docked panels.
        BarManager.SetDXContextMenu(dockManager, ReportContextMenu)
    End Sub

    ''' <summary>
    ''' Reloads all four charts, each with its stored parameters. On the very first call each one
    ''' instead reads the user's saved dialog values or the defaults.
    ''' </summary>
    Public Sub InitResresh()
        LoadBestSellers()
        LoadCashBank()
        LoadSales()
        LoadDebtorsCreditors()
    End Sub

    ''' <summary>
    ''' Gets its parameters from rep if one is given; otherwise from saved values or defaults on the
    ''' first call only. On later calls with no rep, SParams is left as it is, so the same range is
    ''' queried again and new data shows up.
    ''' </summary>
    Public Sub LoadSales(Optional ByVal rep As SalesAnalysisReport1 = Nothing)
        Dim IsNewParams As Boolean = IsNothing(SParams)
        If IsNewParams Then SParams = New SalesParams
        If IsNothing(rep) Then
            If IsNewParams Then
                Dim dict As Generic.Dictionary(Of String, String) = BOS.CS.LoadDialogValues(BOS.UserId, "SalesCalculationReport")
                ' Saved values are used only when the dictionary exists and is non-empty. Each key
                ' read below must then be present, because the dictionary indexer throws on a
                ' missing key.
                If Not dict Is Nothing AndAlso dict.Count > 0 Then
                    With SParams
                        ' Saved dates are strings in year-month-day order, turned into Date values
                        ' by the YYYYMMDDToDate extension.
                        .repDate1 = dict("DATEBEGIN").YYYYMMDDToDate
                        .repDate2 = dict("DATEEND").YYYYMMDDToDate
                        .DiagramKind = CType(dict("CMBDIAGRAMKIND"), QuataVik.Core.UI.ChartType)
                        .SumType = CType(dict("SUMTYPE"), SalesSumType)
                        ' The saved string is converted implicitly to ReportPeriod, which works
                        ' only when the string holds the enum's numeric value rather than its
                        ' name.
                        .PeriodType = dict("PERIODTYPE")

                    End With
                Else
                    ' With nothing saved, the chart covers the hosting environment's working
                    ' range, with SumNA totals, a 2D bar chart and monthly grouping.
                    With SParams
                        .repDate1 = Settings.HostingEnvironment.DateBegin
                        .repDate2 = Settings.HostingEnvironment.DateEnd
                        .SumType = SalesSumType.SumNA
                        .DiagramKind = ChartType.Bars2d
                        .PeriodType = ReportPeriod.Month
                    End With
                End If

            End If
        Else
            ' Values confirmed in the dialog overwrite the stored ones, so later refreshes without
            ' a report keep the user's latest choice.
            With SParams
                .repDate1 = rep.DateBegin
                .repDate2 = rep.DateEnd
                .PeriodType = rep.CalcPeriod
                .DiagramKind = rep.ChartKind
                .SumType = rep.SumType
            End With

        End If


        SalesPanel.Caption = QuataVik.Core.Resources.Sales & " " & SParams.repDate1.FormatDDMMYY & " - " & SParams.repDate2.FormatDDMMYY

        Dim st As String = BestSellers.SumTypeText(SParams.SumType)
        txtSalesCaption.Text = st
        ' The query takes a one-letter period code: Day gives "D", Year gives "Y", and every other
        ' period value, Month included, falls through to "M".
        Dim sPeriod As String = "M"
        If SParams.PeriodType = ReportPeriod.Day Then
            sPeriod = "D"
        ElseIf SParams.PeriodType = ReportPeriod.Year Then
            sPeriod = "Y"
        End If

        Dim GroupByDayData As List(Of SalesAnalysis1) = BOS.CS.CreateRSForSalesAnalysisGroupByDay(SParams.repDate1, SParams.repDate2, sPeriod, SParams.SumType)
        ' Each period group becomes three rows (self cost, income and profit) that share the same
        ' ChartDate and differ by Code. For example, twelve monthly groups produce 36 rows in
        ' three series.
        Dim Dt As BindingList(Of ChartRow) = New BindingList(Of ChartRow)
        For i As Integer = 0 To GroupByDayData.Count - 1
            Dim Row As SalesAnalysis1 = GroupByDayData(i)
            Dim NewRow As New ChartRow
            NewRow.Code = QuataVik.Core.Resources.SelfCost
            NewRow.Sum = Row.Summ
            NewRow.ChartDate = Row.strDate
            Dt.Add(NewRow)
            NewRow = New ChartRow
            NewRow.Code = QuataVik.Core.Resources.Income
            NewRow.Sum = Row.SaleSumm
            NewRow.ChartDate = Row.strDate
            Dt.Add(NewRow)
            NewRow = New ChartRow
            NewRow.Code = QuataVik.Core.Resources.ProfitWord
            NewRow.Sum = Row.Profit
            NewRow.ChartDate = Row.strDate
            Dt.Add(NewRow)
        Next

        With chtSales
            .ShowLegend = True
            .Legend.HorizontalPosition = HorizontalPosition.Left
            .Legend.VerticalPosition = VerticalPosition.Top
            .Type = SParams.DiagramKind
            .ShowAxisXLabels = True
            .AxisXTitle = BestSellers.GetPeriodName(SParams.PeriodType, False)
            .AxisYTitle = QuataVik.Core.Resources.Summa
            .DataSource = Dt
            ' ChartDate, Sum and Code are the ChartRow properties filled above. Code holds the
            ' series label, so rows with the same Code form one line or bar series across the
            ' dates.
            .SetSeriesInfo("ChartDate", "Sum", "Code")
            .VerticalAlignment = VerticalAlignment.Stretch
        End With
    End Sub

    ''' <summary>
    ''' Follows the same three-way parameter selection as LoadSales, but also fills the ranked list
    ''' beside the chart. The query runs on every call.
    ''' </summary>
    Public Sub LoadBestSellers(Optional ByVal rep As BestSellers = Nothing)
        Dim dt As New BindingList(Of BestSellers.BestSellersChartRow)
        ' Column headers for the ranked list; the sum column header is set further down because it
        ' depends on the compare mode.
        txtCode.Text = QuataVik.Core.Resources.Code
        txtCaption.Text = QuataVik.Core.Resources.Name
        Dim IsNewParams As Boolean = IsNothing(BSParams)
        If IsNewParams Then BSParams = New BestSellersParams
        Dim BestSellesList As List(Of BestSalesRow)
        If rep Is Nothing Then
            If IsNewParams Then

                Dim dict As Generic.Dictionary(Of String, String) = BOS.CS.LoadDialogValues(BOS.UserId, "BestSellersReport")
                If Not dict Is Nothing AndAlso dict.Count > 0 Then
                    With BSParams
                        .repDate1 = dict("DATEBEGIN").YYYYMMDDToDate
                        .repDate2 = dict("DATEEND").YYYYMMDDToDate
                        .ChartKind = CType(dict("CMBDIAGRAMKIND"), QuataVik.Core.UI.ChartType)
                        .ChartSumType = CType(dict("SUMTYPE"), SalesSumType)
                        ' TopCount is taken from the saved string by implicit conversion, so the
                        ' stored value must be numeric.
                        .TopCount = dict("TOPCOUNT")
                        .ChartCompareMode = CType(dict("COMPARETYPE"), BestSellersCompareMode)
                    End With
                Else
                    With BSParams
                        .repDate1 = Settings.HostingEnvironment.DateBegin
                        .repDate2 = Settings.HostingEnvironment.DateEnd
                        .ChartSumType = SalesSumType.SumNA
                        ' Defaults show the top 5 items by income over the hosting environment's
                        ' range, as a 2D bar chart.
                        .TopCount = 5
                        .ChartKind = ChartType.Bars2d
                        .ChartCompareMode = BestSellersCompareMode.Income
                    End With
                End If

            End If
        Else
            With BSParams
                .repDate1 = rep.DateBegin
                .repDate2 = rep.DateEnd
                .ChartKind = rep.ChartKind
                .ChartSumType = rep.SumType
                .TopCount = rep.TopCount
                .ChartCompareMode = rep.CompareMode
            End With

        End If
        BestSellesList = BOS.CS.CreateBestSellersList(BSParams.repDate1, BSParams.repDate2, BSParams.ChartCompareMode, BSParams.TopCount, BSParams.ChartSumType, "")

        ' The sum column header and the Y-axis title both come from GetRepColName, so they always
        ' name the same measure.
        txtSumm.Text = BestSellers.GetRepColName(BSParams.ChartCompareMode)

        txtBestSellersCaption.Text = BestSellers.SumTypeText(BSParams.ChartSumType)

        BestSellersPanel.Caption = QuataVik.Core.Resources.BestSellers & " " & BSParams.repDate1.FormatDDMMYY & " - " & BSParams.repDate2.FormatDDMMYY

        ' In profit-percent mode the rows are copied into BestSalesPercRow objects (caption, code
        ' and sum only), so the list binds to that row type instead of BestSalesRow.
        If BSParams.ChartCompareMode = BestSellersCompareMode.ProfitPercent OrElse BSParams.ChartCompareMode = BestSellersCompareMode.ProfitPercent Then
            Dim BestSellesListPerc As New List(Of BestSalesPercRow)
            For Each Bsr As BestSalesRow In BestSellesList
                Dim Bspr As New BestSalesPercRow
                Bspr.Caption = Bsr.Caption
                Bspr.strCode = Bsr.strCode
                Bspr.Summ = Bsr.Summ
                BestSellesListPerc.Add(Bspr)
            Next

            BestSellersList.ItemsSource = BestSellesListPerc
            For i As Integer = 0 To BestSellesListPerc.Count - 1
                Dim Row As BestSalesPercRow = BestSellesListPerc(i)
                Dim NewRow As New BestSellers.BestSellersChartRow
                NewRow.Code = Row.strCode & " " & Row.Caption
                ' In this branch the chart value uses the parameterless CurrencyFormat overload,
                ' while the amount branch below calls CurrencyFormat(20, 2).
                NewRow.Sum = Row.Summ.CurrencyFormat
                NewRow.Caption = Row.strCode
                ' Every row has the same ForPie value, so when ForPie is used as the series key,
                ' all items fall into one series.
                NewRow.ForPie = "1"
                dt.Add(NewRow)
            Next
        Else
            BestSellersList.ItemsSource = BestSellesList
            For Each Row As BestSalesRow In BestSellesList
                Dim NewRow As New BestSellers.BestSellersChartRow
                NewRow.Code = Row.strCode & " " & Row.Caption
                NewRow.Sum = Row.Summ.CurrencyFormat(20, 2)
                NewRow.Caption = Row.strCode
                NewRow.ForPie = "1"
                dt.Add(NewRow)
            Next

        End If

        With chtBestsellers
            .Type = BSParams.ChartKind
            .ShowLegend = True
            ' The legend template is fetched from application resources under "ChartLegendWrap".
            ' DirectCast throws if that resource is missing or is not a ControlTemplate.
            DirectCast(chtBestsellers.Legend, System.Windows.Controls.Control).Template = DirectCast(Application.Current.Resources("ChartLegendWrap"), System.Windows.Controls.ControlTemplate)
            .Legend.HorizontalPosition = HorizontalPosition.Left
            .Legend.VerticalPosition = VerticalPosition.Top
            .ShowAxisXLabels = True
            .AxisXTitle = BestSellers.SumTypeText(BSParams.ChartSumType)
            .AxisYTitle = BestSellers.GetRepColName(BSParams.ChartCompareMode)
            .DataSource = dt
            ' Pie charts use Code as the argument and the constant ForPie as the series, giving
            ' one pie with a slice per item. Other chart types use the item code as the argument
            ' and "code name" as the series, so each item becomes its own legend entry.
            If BSParams.ChartKind = ChartType.Pie2D OrElse BSParams.ChartKind = ChartType.Pie3D Then
                .SetSeriesInfo("Code", "Sum", "ForPie")
            Else
                .SetSeriesInfo("Caption", "Sum", "Code")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Unlike LoadSales, when no report is passed this always builds a new CashBank from the stored
    ''' parameters, including on later refreshes. The InitData call on that report produces the
    ''' balances to chart.
    ''' </summary>
    Public Sub LoadCashBank(Optional ByVal rep As CashBank = Nothing)
        Dim IsNewParams As Boolean = IsNothing(CBParams)
        If IsNewParams Then CBParams = New CashBankParams
        If IsNothing(rep) Then
            If IsNewParams Then
                Dim dict As Generic.Dictionary(Of String, String) = BOS.CS.LoadDialogValues(BOS.UserId, "AnalysisCashBank")
                If Not dict Is Nothing AndAlso dict.Count > 0 Then
                    With CBParams
                        .repDate1 = dict("DATEBEGIN").YYYYMMDDToDate
                        .repDate2 = dict("DATEEND").YYYYMMDDToDate
                        .PeriodType = dict("PERIODTYPE")
                        .DiagramKind = CType(dict("CMBDIAGRAMKIND"), QuataVik.Core.UI.ChartType)
                    End With
                Else
                    With CBParams
                        .repDate1 = Settings.HostingEnvironment.DateBegin
                        .repDate2 = Settings.HostingEnvironment.DateEnd
                        .PeriodType = ReportPeriod.Month
                        .DiagramKind = ChartType.Lines

                    End With
                End If
            End If
            ' The third constructor argument is True only for a 2D pie. A Pie3D choice passes
            ' False here.
            rep = New CashBank(CBParams.repDate1, CBParams.repDate2, CBParams.DiagramKind = ChartType.Pie2D)
        Else
            With CBParams
                .repDate1 = rep.DateBegin
                .repDate2 = rep.DateEnd
                .PeriodType = rep.CalcPeriod
                .DiagramKind = rep.ChartKind
            End With

        End If

        CashBankPanel.Caption = QuataVik.Core.Resources.CashBankReport & " " & CBParams.repDate1.FormatDDMMYY & " - " & CBParams.repDate2.FormatDDMMYY
        ' InitData returns balances keyed by string. Each entry becomes two chart rows, one for
        ' the debit balance and one for the credit balance, labelled with their own captions, so
        ' the chart shows one series per caption.
        Dim rems As Generic.Dictionary(Of String, CashBank.RemByDbCr) = rep.InitData(CBParams.repDate1, CBParams.repDate2, CBParams.PeriodType)
        Dim Dt As BindingList(Of ChartRow) = New BindingList(Of ChartRow)
        For Each r As CashBank.RemByDbCr In rems.Values

            Dim row As New ChartRow
            row.ChartDate = r.sDate
            row.Sum = r.DbRem
            row.Code = r.DbCaption
            Dt.Add(row)
            row = New ChartRow
            row.ChartDate = r.sDate
            row.Sum = r.CrRem
            row.Code = r.CrCaption
            Dt.Add(row)
        Next

        ' Clears any application-wide cursor override, so the normal pointer returns once the data
        ' has loaded.
        System.Windows.Input.Mouse.OverrideCursor = Nothing

        With chtCashBank
            .ShowLegend = True
            .Type = CBParams.DiagramKind
            .ShowAxisXLabels = True
            .AxisXTitle = BestSellers.GetPeriodName(CBParams.PeriodType, False)
            .AxisYTitle = QuataVik.Core.Resources.Summa
            .DataSource = Dt
            .SetSeriesInfo("ChartDate", "Sum", "Code")
            .Legend.HorizontalPosition = HorizontalPosition.Left
            .Legend.VerticalPosition = VerticalPosition.Top
        End With
    End Sub

    ''' <summary>
    ''' Mirrors LoadCashBank, except that InitData returns a list, so rows are added in list order
    ''' rather than by enumerating dictionary values.
    ''' </summary>
    Public Sub LoadDebtorsCreditors(Optional ByVal rep As DebitorsCreditors = Nothing)
        Dim IsNewParams As Boolean = IsNothing(DBParams)
        If IsNewParams Then DBParams = New DebtorsParams
        If IsNothing(rep) Then
            If IsNewParams Then
                Dim dict As Generic.Dictionary(Of String, String) = BOS.CS.LoadDialogValues(BOS.UserId, "AnalysisDebitorsCreditors")
                If Not dict Is Nothing AndAlso dict.Count > 0 Then
                    With DBParams
                        .repDate1 = dict("DATEBEGIN").YYYYMMDDToDate
                        .repDate2 = dict("DATEEND").YYYYMMDDToDate
                        .PeriodType = dict("PERIODTYPE")
                        .DiagramKind = CType(dict("CMBDIAGRAMKIND"), QuataVik.Core.UI.ChartType)
                    End With
                Else
                    With DBParams
                        .repDate1 = Settings.HostingEnvironment.DateBegin
                        .repDate2 = Settings.HostingEnvironment.DateEnd
                        .PeriodType = ReportPeriod.Month
                        .DiagramKind = ChartType.Lines

                    End With
                End If
            End If
            ' As with cash/bank, the pie flag is True only for Pie2D, and a fresh report is built
            ' on every call that has no report passed in.
            rep = New DebitorsCreditors(DBParams.repDate1, DBParams.repDate2, DBParams.DiagramKind = ChartType.Pie2D)
        Else
            With DBParams
                .repDate1 = rep.DateBegin
                .repDate2 = rep.DateEnd
                .PeriodType = rep.CalcPeriod
                .DiagramKind = rep.ChartKind
            End With

        End If

        Dim rems As List(Of DebitorsCreditors.RemByDbCr) = rep.InitData(DBParams.repDate1, DBParams.repDate2, DBParams.PeriodType)

        DebtorsPanel.Caption = QuataVik.Core.Resources.DbCrRems & " " & DBParams.repDate1.FormatDDMMYY & " - " & DBParams.repDate2.FormatDDMMYY
        Dim Dt As BindingList(Of ChartRow) = New BindingList(Of ChartRow)
        For Each r As DebitorsCreditors.RemByDbCr In rems
            Dim row As New ChartRow
            row.ChartDate = r.sDate
            row.Sum = r.DbRem
            row.Code = r.DbCaption
            Dt.Add(row)
            row = New ChartRow
            row.ChartDate = r.sDate
            row.Sum = r.CrRem
            row.Code = r.CrCaption
            Dt.Add(row)
        Next

        System.Windows.Input.Mouse.OverrideCursor = Nothing

        With chtDebtors
            .ShowLegend = True
            .Type = DBParams.DiagramKind
            .ShowAxisXLabels = True
            .AxisXTitle = BestSellers.GetPeriodName(DBParams.PeriodType, False)
            .AxisYTitle = QuataVik.Core.Resources.Summa
            .DataSource = Dt
            .SetSeriesInfo("ChartDate", "Sum", "Code")
            .Legend.HorizontalPosition = HorizontalPosition.Left
            .Legend.VerticalPosition = VerticalPosition.Top
        End With
    End Sub

    ''' <summary>
    ''' Builds a report with the hosting environment range and False, then overwrites its dates and
    ''' options from BSParams through the object initializer. BSParams must already be set, or this
    ''' throws a NullReferenceException.
    ''' </summary>
    Private Function InitBestSellersReport() As BestSellers
        Dim rep As New BestSellers(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd, False) With _
                {.DateBegin = BSParams.repDate1, .DateEnd = BSParams.repDate2, .ChartKind = BSParams.ChartKind,
                .CompareMode = BSParams.ChartCompareMode, .TopCount = BSParams.TopCount, .SumType = BSParams.ChartSumType}
        Return rep
    End Function

    ''' <summary>
    ''' Same pattern for cash/bank: the constructor range is replaced at once by CBParams, which
    ''' must already be set.
    ''' </summary>
    Private Function InitCashBankReport() As CashBank
        Dim rep As New CashBank(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd, False) With _
            {.DateBegin = CBParams.repDate1, .DateEnd = CBParams.repDate2, .ChartKind = CBParams.DiagramKind, .CalcPeriod = CBParams.PeriodType}
        Return rep
    End Function

    ''' <summary>
    ''' Same pattern for debtors/creditors, reading DBParams.
    ''' </summary>
    Private Function InitDbCrReport() As DebitorsCreditors
        Dim rep As New DebitorsCreditors(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd, False) With _
           {.DateBegin = DBParams.repDate1, .DateEnd = DBParams.repDate2, .ChartKind = DBParams.DiagramKind, .CalcPeriod = DBParams.PeriodType}
        Return rep
    End Function

    ''' <summary>
    ''' Same pattern for sales, copying sum type, chart kind and period from SParams.
    ''' </summary>
    Private Function InitsalesReport() As SalesAnalysisReport1
        Dim rep As New SalesAnalysisReport1(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd, False) With _
            {.DateBegin = SParams.repDate1, .DateEnd = SParams.repDate2, .SumType = SParams.SumType, .ChartKind = SParams.DiagramKind, .CalcPeriod = SParams.PeriodType}
        Return rep
    End Function

    ''' <summary>
    ''' The chart reloads only when ShowDialog returns True. LoadBestSellers then copies the
    ''' report's values into BSParams, so a cancelled dialog leaves the current settings unchanged.
    ''' </summary>
    Private Sub ShowBSReportDialog(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rep As BestSellers = InitBestSellersReport()
        If rep.ShowDialog(True, False) Then
            LoadBestSellers(rep)
        End If
    End Sub

    Private Sub ShowCBReportDialog(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rep As CashBank = InitCashBankReport()
        If rep.ShowDialog(True, False) Then
            LoadCashBank(rep)
        End If
    End Sub

    Private Sub ShowDbReportDialog(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rep As DebitorsCreditors = InitDbCrReport()
        If rep.ShowDialog(True, False) Then
            LoadDebtorsCreditors(rep)
        End If
    End Sub

    Private Sub ShowSalesReportDialog(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rep As SalesAnalysisReport1 = InitsalesReport()
        If rep.ShowDialog(True, False) Then
            LoadSales(rep)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the action by which bar button raised the event, then the target by which panel is
    ''' active. Panels are checked in the order best sellers, sales, cash/bank, debtors; the first
    ''' active one wins, and if none is active nothing happens.
    ''' </summary>
    Private Sub HandleButtonClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        If sender Is bRefreshDataView Then
            If BestSellersPanel.IsActive Then
                LoadBestSellers()
            ElseIf SalesPanel.IsActive Then
                LoadSales()
            ElseIf CashBankPanel.IsActive Then
                LoadCashBank()

            ElseIf DebtorsPanel.IsActive Then
                LoadDebtorsCreditors()

            End If
        ElseIf sender Is bRefreshAll Then
            InitResresh()
        ElseIf sender Is bShowDataViewDialog Then
            If BestSellersPanel.IsActive Then
                ShowBSReportDialog(Nothing, Nothing)
            ElseIf SalesPanel.IsActive Then
                ShowSalesReportDialog(Nothing, Nothing)
            ElseIf CashBankPanel.IsActive Then
                ShowCBReportDialog(Nothing, Nothing)

            ElseIf DebtorsPanel.IsActive Then
                ShowDbReportDialog(Nothing, Nothing)
            End If
        ElseIf sender Is bDetails Then
            ' All four Init functions return types that can be stored as AsReport. rep stays
            ' Nothing when no panel is active, and then no report is shown.
            Dim rep As AsReport = Nothing
            If BestSellersPanel.IsActive Then
                rep = InitBestSellersReport()
            ElseIf SalesPanel.IsActive Then
                rep = InitsalesReport()
            ElseIf CashBankPanel.IsActive Then
                rep = InitCashBankReport()
            ElseIf DebtorsPanel.IsActive Then
                rep = InitDbCrReport()
            End If
            If Not IsNothing(rep) Then
                rep.Show(False, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Home layout: best sellers at the top and cash/bank at the bottom of LeftGroup; sales at the
    ''' top and debtors at the bottom of RightGroup.
    ''' </summary>
    Private Sub InitPanelsDct()
        Dim dp As DockPosition = New DockPosition With {.Group = LeftGroup, .DockType = DevExpress.Xpf.Layout.Core.DockType.Top}
        dctPanels.Add(BestSellersPanel, dp)
        dp = New DockPosition With {.Group = LeftGroup, .DockType = DevExpress.Xpf.Layout.Core.DockType.Bottom}
        dctPanels.Add(CashBankPanel, dp)
        dp = New DockPosition With {.Group = RightGroup, .DockType = DevExpress.Xpf.Layout.Core.DockType.Top}
        dctPanels.Add(SalesPanel, dp)
        dp = New DockPosition With {.Group = RightGroup, .DockType = DevExpress.Xpf.Layout.Core.DockType.Bottom}
        dctPanels.Add(DebtorsPanel, dp)
    End Sub

    ''' <summary>
    ''' A context-menu request on the dashboard itself is passed to ContextMenuManager, separate
    ''' from the popup attached to the dock manager.
    ''' </summary>
    Private Sub DashBoardWindow_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles Me.ContextMenuOpening
        ContextMenuManager.ShowElementContextMenu(Me)
    End Sub

    ''' <summary>
    ''' First brings the active panel back if it is auto-hidden, restoring it and docking it at its
    ''' home position. Then it hides every other panel that is not auto-hidden, leaving the active
    ''' one alone in view. The first loop must run first so the active panel is docked before the
    ''' others disappear.
    ''' </summary>
    Private Sub MaximizePanel(ByVal sender As Object, ByVal e As RoutedEventArgs)
        For Each pnl As LayoutPanel In dctPanels.Keys
            Dim dp As DockPosition = dctPanels(pnl)
            If pnl.IsActive AndAlso pnl.IsAutoHidden Then
                dockManager.DockController.Restore(pnl)
                dockManager.DockController.Dock(pnl, dp.Group, dp.DockType)
            End If
        Next
        For Each pnl As LayoutPanel In dctPanels.Keys
            If (Not pnl.IsActive) And (Not pnl.IsAutoHidden) Then
                dockManager.DockController.Hide(pnl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Docks every auto-hidden panel back to its home group and side, whether or not it is active.
    ''' </summary>
    Private Sub RestorePanel(ByVal sender As Object, ByVal e As RoutedEventArgs)
        For Each pnl As LayoutPanel In dctPanels.Keys
            Dim dp As DockPosition = dctPanels(pnl)
            If pnl.IsAutoHidden Then
                dockManager.DockController.Dock(pnl, dp.Group, dp.DockType)
            End If

        Next
    End Sub
    ''' <summary>
    ''' Puts each active panel that is not already auto-hidden into a new auto-hide group docked
    ''' along the top edge of the dock manager.
    ''' </summary>
    Private Sub HidePanel(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim agb As DevExpress.Xpf.Docking.AutoHideGroup

        agb = New AutoHideGroup
        agb.DockType = System.Windows.Controls.Dock.Top
        For Each pnl As LayoutPanel In dctPanels.Keys
            If pnl.IsActive And (Not pnl.IsAutoHidden) Then
                agb.Add(pnl)
                dockManager.AutoHideGroups.Add(agb)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike RestorePanel, this docks back only the active panel, and only when it is auto-hidden.
    ''' </summary>
    Private Sub UnHidePanel(ByVal sender As Object, ByVal e As RoutedEventArgs)
        For Each pnl As LayoutPanel In dctPanels.Keys
            Dim dp As DockPosition = dctPanels(pnl)
            If pnl.IsActive AndAlso pnl.IsAutoHidden Then
                dockManager.DockController.Dock(pnl, dp.Group, dp.DockType)
            End If

        Next
    End Sub

    Private Sub BarButtonHelp_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonHelp.ItemClick
        Try
            ' This general topic is used when no chart panel is active; otherwise the active
            ' panel's report supplies its own topic.
            Dim HelpId As String = "Accounting_Reports_AnalyticalReports"
            If BestSellersPanel.IsActive Then
                ' Building the report reads the stored parameters, so any exception from that, or
                ' from HelpProvider, is passed to Settings.ErrorHandler instead of escaping.
                HelpId = InitBestSellersReport.HelpId
            ElseIf SalesPanel.IsActive Then
                HelpId = InitsalesReport.HelpId
            ElseIf CashBankPanel.IsActive Then
                HelpId = InitCashBankReport.HelpId
            ElseIf DebtorsPanel.IsActive Then
                HelpId = InitDbCrReport.HelpId
            End If
            HelpProvider.Show(HelpId)

        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
        ' Marked handled on both the success and the error path, so no other ItemClick handler
        ' acts on this click.
        e.Handled = True
    End Sub


End Class
