' Shows a grid of account balances broken down by partner, currency and up to two analytic groups
' as of one report date, and lets the user start closing or revaluation documents from selected
' rows. The constructor reads the configured analytics count once and uses it to pick the data
' provider and decide which analytic columns exist. The "Date" parameter is the shared state: the
' dialog writes it, the caption reads it, and ApplyParametersToDataProvider copies it to the
' provider. Before loading, a default sort is applied. The context-menu actions read the panel's
' selection or focused row and build new documents from those rows.
Option Explicit On

Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports System.Windows
Imports DevExpress.Data
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core

Namespace Reports
    Public Class AccRemsByAnalyticsDataView
        Inherits DataView(Of AccRemByAnalyticsRow, BusinessObjectsServer)
        ''' <summary>
        ''' SyntheticAcc and PartnerID are accepted, but the constructor body does not use them; the
        ''' rows loaded depend only on the date parameter.
        ''' </summary>
        Public Sub New(Optional ByVal SyntheticAcc As String = "", Optional ByVal PartnerID As Integer = 0)
            ' An AnalyticsCount of 0 leaves both analytic groups off. A count of 1 turns on only
            ' the first group, and a count of 2 turns on both. For example, a count of 1 gives
            ' True here and False on the next line.
            IsAnalytic1Enabled = Main.BOS.Params().AnalyticsCount <> 0
            IsAnalytic2Enabled = (Main.BOS.Params().AnalyticsCount = 2)
            ' The provider is created with the same two flags that decide the analytic columns
            ' below, so the fields it returns match the columns that are shown.
            DataProvider = Main.BOS.Data().GetAccountsAnalyticRemsDataProvider(IsAnalytic1Enabled, IsAnalytic2Enabled)
            ' The key "Date" must match the key used by the Date property and by the dialog's date
            ' control. Its default value is the host environment's current date.
            AddParameter("Date", Core.Resources.DateWord, UI.Settings.HostingEnvironment.CurrentDate, "dd/MM/yy")
            With Columns
                .Add("SyntAcc", Core.Resources.Account)
                .Add("AccCaption", Core.Resources.Name)
                .Add("PartCode", Core.Resources.Partner)
                .Add("PartCaption", Core.Resources.Name)
                .Add("PartGroup", Core.Resources.Group)
                .Add("CurrCode", Core.Resources.CurrShort)
                If IsAnalytic1Enabled Then
                    .Add("Analytic1Code", BusinessObjects.Resources.Resources.AnalyticGroup1Short)
                    .Add("Analytic1Caption", Core.Resources.Name)
                End If
                If IsAnalytic2Enabled Then
                    .Add("Analytic2Code", BusinessObjects.Resources.Resources.AnalyticGroup2Short)
                    .Add("Analytic2Caption", Core.Resources.Name)
                End If

                ' The four balance columns are added after the analytic columns, and each gets a
                ' footer total.
                .Add("CurrRemDb", BusinessObjects.Resources.Resources.InitRemDb).FooterSum = True
                .Add("CurrRemCr", BusinessObjects.Resources.Resources.InitRemCr).FooterSum = True
                .Add("NCCRemDb", BusinessObjects.Resources.Resources.InitRemDbNC).FooterSum = True
                .Add("NCCRemCr", BusinessObjects.Resources.Resources.InitRemCrNC).FooterSum = True
            End With
        End Sub

        ''' <summary>
        ''' This fixed identifier is also passed to the dialog window as its Name.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "AnalyticRems"
            End Get
        End Property

        Public Overrides Function Caption() As String
            Return InnerCaption
        End Function

        Private ReadOnly Property InnerCaption As String
            Get
                ' Builds the view caption from a resource format string and the current report
                ' date in dd/MM/yy form, so it changes whenever Date is set.
                Return String.Format(BusinessObjects.Resources.Resources.AnalyticRemainsByDate, Me.Date.FormatDDMMYY)
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Accounting_Reports_OpeningBalances"
            End Get
        End Property

        Private IsAnalytic1Enabled As Boolean
        Private IsAnalytic2Enabled As Boolean

        ''' <summary>
        ''' Exposes the base DataProvider typed as AccRemByAnalyticsDataProvider, so its Date member
        ''' can be set.
        ''' </summary>
        Public ReadOnly Property InnerDataProvider As AccRemByAnalyticsDataProvider
            Get
                Return DataProvider
            End Get
        End Property

        ''' <summary>
        ''' Stores the value in the shared parameter collection rather than in a field. Setting it
        ''' from the dialog therefore also changes the caption and the value later sent to the
        ''' provider.
        ''' </summary>
        Public Property [Date] As Date
            Get
                Return Parameters("Date").Value
            End Get
            Set(ByVal value As Date)
                Parameters("Date").Value = value
            End Set
        End Property

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.None
            End Get
        End Property

        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                ' The default order by account, partner, analytics and currency is applied only
                ' when the user has not already sorted the panel, so user choices survive a
                ' reload.
                If Not .IsSorted Then
                    .ColumnSortOrder("SyntAcc") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("PartCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    If IsAnalytic2Enabled Then .ColumnSortOrder("Analytic1Code") = DevExpress.Data.ColumnSortOrder.Ascending
                    If IsAnalytic2Enabled Then .ColumnSortOrder("Analytic2Code") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("CurrCode") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' UseParamValues seeds the date box with the current report date instead of today's date.
        ''' IsRefreshMode hides the store-values button. The method returns True only when the user
        ''' confirms, and only then is Date updated.
        ''' </summary>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Dim dw As New UI.DialogWindow
            dw.Caption = String.Format(BusinessObjects.Resources.Resources.RemainsforDate, Me.Date.FormatDDMMYY)

            dw.Name = Name
            dw.HelpId = HelpID

            Dim lg As LayoutGroup = dw.AddHorizontalLayoutGroup()
            Dim DateEdit As DateEditControl = dw.AddDateControl(lg, "Date", Core.Resources.DateWord)
            DateEdit.EditValue = If(UseParamValues, Me.Date, Core.UI.Settings.HostingEnvironment.CurrentDate)
            dw.AddSpecialDateButton(lg, DateEdit)

            If Not IsRefreshMode Then dw.AddStoreValuesButton(lg)

            If dw.ShowDialog() Then
                ' Reads the value back under the same "Date" key that was given to AddDateControl
                ' above.
                Me.Date = dw.Value("Date")
                Return True
            Else
                Return False
            End If
        End Function


        ''' <summary>
        ''' Copies the report date onto the typed provider, so the data query uses the date chosen
        ''' in the dialog.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            InnerDataProvider.Date = Me.Date
        End Sub

        Protected Overrides Sub InitContextFunctions()

            Dim dvp As DataViewPanel = Main.CurrentViewPanel

            ' Context functions are registered only while the panel has a focused row.
            If Not IsNothing(dvp.FocusedRow) AndAlso DirectCast(dvp.FocusedRow, AccRemByAnalyticsRow) IsNot Nothing Then
                dvp.AddContextFunction(
                    "ContextFunctions",
                    "CloseAnalytics",
                    BusinessObjects.Resources.Resources.ClosingOfAnalytics,
                    AddressOf myFuncCloseAnalyticAccounts,
                    , , , True)

                ' Both branches register the same function id and handler, and that handler
                ' branches on the selection count again. The checks here only pick the caption and
                ' the required access right: single revaluation for at most one selected row,
                ' group revaluation for more.
                If dvp.GetSelectedCount() <= 1 AndAlso Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerRevaluation, True) Then
                    dvp.AddContextFunction(
                        "ContextFunctions",
                        "CreateAnalyticRevaluation",
                        BusinessObjects.Resources.Resources.AnalyticRevaluation,
                        AddressOf myFuncCreateAnalyticRevaluation,
                        , , , True)
                ElseIf dvp.GetSelectedCount() > 1 AndAlso Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersGroupRevaluation, True) Then
                    dvp.AddContextFunction(
                        "ContextFunctions",
                        "CreateAnalyticRevaluation",
                        BusinessObjects.Resources.Resources.AnalyticGroupRevaluation,
                        AddressOf myFuncCreateAnalyticRevaluation,
                        , , , True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Collects the rows to close. The first selected row is used if exactly one is selected,
        ''' the focused row if none is selected, and every selected row if several are. If no row is
        ''' found, an empty list is still passed on, together with the report date.
        ''' </summary>
        Private Sub myFuncCloseAnalyticAccounts()
            Dim closeAnalitic As AccRemByAnalyticsRow
            Dim closeAnaliticList As New List(Of AccRemByAnalyticsRow)
            Dim item As AccRemByAnalyticsRow
            If Main.CurrentViewPanel.GetSelectedCount() <= 1 Then
                If Main.CurrentViewPanel.GetSelectedCount() = 1 Then
                    item = Main.CurrentViewPanel.GetSelectedRows(Of AccRemByAnalyticsRow)()(0)
                Else
                    item = Main.CurrentViewPanel.FocusedRow
                End If
                If Not item Is Nothing Then
                    ' Builds a fresh row holding only the identifying fields, with SyntAcc
                    ' trimmed, and no balance amounts. For example, three selected rows produce
                    ' three such entries.
                    closeAnalitic = New AccRemByAnalyticsRow()
                    closeAnalitic.SyntAcc = item.SyntAcc.Trim()
                    closeAnalitic.CurrCode = item.CurrCode
                    closeAnalitic.PartID = item.PartID
                    closeAnalitic.PartCode = item.PartCode
                    closeAnalitic.Analytic1Code = item.Analytic1Code
                    closeAnalitic.Analytic2Code = item.Analytic2Code
                    closeAnaliticList.Add(closeAnalitic)
                End If
            Else
                For Each item In Main.CurrentViewPanel.GetSelectedRows(Of AccRemByAnalyticsRow)()
                    closeAnalitic = New AccRemByAnalyticsRow()
                    closeAnalitic.SyntAcc = item.SyntAcc.Trim()
                    closeAnalitic.CurrCode = item.CurrCode
                    closeAnalitic.PartID = item.PartID
                    closeAnalitic.PartCode = item.PartCode
                    closeAnalitic.Analytic1Code = item.Analytic1Code
                    closeAnalitic.Analytic2Code = item.Analytic2Code
                    closeAnaliticList.Add(closeAnalitic)
                Next
            End If
            CreateMemOrderDocForClosingAnalytics(closeAnaliticList, Me.Date)
        End Sub

        ''' <summary>
        ''' With at most one selected row, it opens a single revaluation document. With several,
        ''' rows already in Main.BOS.NCC are dropped first. If none remain, an exception is raised;
        ''' if one remains, a single document opens; if more remain, one group document opens. For
        ''' example, four selected rows with one in Main.BOS.NCC give a group document with three
        ''' entries.
        ''' </summary>
        Private Sub myFuncCreateAnalyticRevaluation()
            If Main.CurrentViewPanel.GetSelectedCount() <= 1 Then
                Dim row As AccRemByAnalyticsRow
                If Main.CurrentViewPanel.GetSelectedCount() = 1 Then
                    row = Main.CurrentViewPanel.GetSelectedRows(Of AccRemByAnalyticsRow)()(0)
                Else
                    row = Main.CurrentViewPanel.FocusedRow
                End If
                If Not row Is Nothing Then
                    ' A blank currency or one equal to Main.BOS.NCC stops the action with an
                    ' exception whose message includes Main.BOS.NCC.
                    If String.IsNullOrWhiteSpace(row.CurrCode.Trim) OrElse row.CurrCode = Main.BOS.NCC Then Throw New ASException(String.Format(Core.Resources.RvlAMDisntCurrency, Main.BOS.NCC))
                    ' The new document is dated with the host environment's current date, not the
                    ' report date, and is filled with the row's account, partner, currency and
                    ' analytic codes.
                    GetDocumentWindow(New SyntAccRevaluation(Main.BOS) With {.DocDate = Core.UI.Settings.HostingEnvironment.CurrentDate, .SyntAcc = row.SyntAcc, .PartnerCode = row.PartCode, .CurrCode = row.CurrCode, .AnalyticGroup1 = row.Analytic1Code, .AnalyticGroup2 = row.Analytic2Code}).Show(False)
                End If
            Else
                Dim rows As New List(Of AccRemByAnalyticsRow)
                For Each row As AccRemByAnalyticsRow In Main.CurrentViewPanel.GetSelectedRows(Of AccRemByAnalyticsRow)()
                    If row.CurrCode <> Main.BOS.NCC Then rows.Add(row)
                Next
                If rows.Count = 0 Then Throw New ASException(BusinessObjects.Resources.Resources.NotExistRev)
                If rows.Count = 1 Then
                    GetDocumentWindow(New SyntAccRevaluation(Main.BOS) With {.DocDate = Core.UI.Settings.HostingEnvironment.CurrentDate, .SyntAcc = rows.Item(0).SyntAcc, .PartnerCode = rows.Item(0).PartCode, .CurrCode = rows.Item(0).CurrCode, .AnalyticGroup1 = rows.Item(0).Analytic1Code, .AnalyticGroup2 = rows.Item(0).Analytic2Code}).Show(False)
                Else
                    Dim SyntAccPartGroupRevaluationDoc As New SyntAccPartGroupRevaluation(Main.BOS)
                    With SyntAccPartGroupRevaluationDoc
                        .DocDate = Core.UI.Settings.HostingEnvironment.CurrentDate
                        .RevaluationList = New List(Of SyntAccPartGroupRevaluation.RevaluationSpecificationRow)
                        For Each row As AccRemByAnalyticsRow In rows
                            ' Each specification row is built with the parent document and also
                            ' carries the analytic captions as names, which the single-document
                            ' path does not pass.
                            .RevaluationList.Add(New SyntAccPartGroupRevaluation.RevaluationSpecificationRow(SyntAccPartGroupRevaluationDoc) With {.SyntAcc = row.SyntAcc, .CurrCode = row.CurrCode, .PartCode = row.PartCode, .PartID = row.PartID, .Analytic1Code = row.Analytic1Code, .Analytic1Name = row.Analytic1Caption, .Analytic2Code = row.Analytic2Code, .Analytic2Name = row.Analytic2Caption})
                        Next
                    End With
                    GetDocumentWindow(SyntAccPartGroupRevaluationDoc).Show(False)
                End If
            End If
        End Sub

    End Class
End Namespace
