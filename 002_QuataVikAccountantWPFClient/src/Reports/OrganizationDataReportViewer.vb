' Builds a static two-column report of the organization's details, one label/value row per item.
' BeforeShowReport clears the panel, defines the table with the columns from GetListOfRepColumns,
' adds a centered bold title spanning both columns, and then appends rows read from the
' business-object parameters. The settlement account is fetched once and reused to look up the
' matching bank.
Option Explicit On


Imports QuataVik.Core.UI
Imports System.Windows
Imports QuataVik.Core

Namespace Reports
    Public Class OrganizationDataReportViewer
        Inherits AsReport

        ''' <summary>
        ''' This help id is set in the constructor, while Name and Caption are supplied by
        ''' overrides.
        ''' </summary>
        Public Sub New()
            HelpId = "Accounting_Reports_OrganizationData"
        End Sub

        Public Overrides Function Caption() As String
            Return Core.Resources.OrganizationData
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "OrganizationData"
            End Get
        End Property

        ''' <summary>
        ''' The panel is cleared first, so each call rebuilds the report from scratch instead of
        ''' appending to an earlier one. The method then returns True.
        ''' </summary>
        Public Overrides Function BeforeShowReport() As Boolean

            ' The same table name links the table definition to every row added below, so all the
            ' rows land in that one table.
            Const tablename As String = "OrganizationData"
            With ReportPanel
                ReportPanel.ClearAll()
                .AddString("")
                .AddTableDefinition(tablename, GetListOfRepColumns())
                Dim cells As New List(Of AsRepRowCell)
                ' ColumnSpan 2 matches the two columns defined in GetListOfRepColumns. The font
                ' size is the configured size plus 2; for example, a configured size of 12 gives a
                ' 14-point title.
                Dim row As New AsRepRowCell() With
                            {
                            .ColumnSpan = 2, .sValue = Core.Resources.OrganizationData,
                            .Alignment = TextAlignment.Center, .FontWeight = FontWeights.Bold, .FontSize = UI.Settings.GetFontSize() + 2}
                cells.Add(row)
                ReportPanel.AddTableSpanRow(tablename, cells)


                .AddString("")
                ' Each row list holds exactly two values, a resource label and its value, matching
                ' the two table columns.
                Dim rowvals As List(Of Object) = New List(Of Object)
                rowvals.Add(Core.Resources.CompanyName)
                rowvals.Add(Main.BOS.CoreParams.CompanyName)
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.SettlementAccount)
                ' The default settlement account is kept in strAcc so that the bank row below
                ' describes the bank of this same account.
                Dim strAcc As String = Main.BOS.CS().GetDefaultSettlementAccount()
                rowvals.Add(strAcc)
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.Bank)
                rowvals.Add(Main.BOS.CS.GetBankCaptionBySettlementAccount(strAcc))
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.BusinessAddresses)
                rowvals.Add(Main.BOS.Params.CompanyBusAddr)
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.LegalAddresses)
                rowvals.Add(Main.BOS.Params.CompanyAddress)
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.Phone)
                rowvals.Add(Main.BOS.Params.Phone)
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.Email)
                rowvals.Add(Main.BOS.Params.Email)
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.OptionsTaxCode)
                rowvals.Add(Main.BOS.Params.TaxCode)
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.ManagerPost)
                rowvals.Add(Main.BOS.Params.ManagerPost)
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.ManagerFIO)
                rowvals.Add(Main.BOS.Params.ManagerName)
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.AccountantPost)
                rowvals.Add(Main.BOS.Params.ChiefAccountantPost)
                ReportPanel.AddTableRow(tablename, rowvals)

                rowvals = New List(Of Object)
                rowvals.Add(Core.Resources.ChAccFIO)
                rowvals.Add(Main.BOS.Params.ChiefAccountantName)
                ReportPanel.AddTableRow(tablename, rowvals)
            End With
            Return True
        End Function
        ''' <summary>
        ''' The first column is 250 wide for labels and the second is 400 wide with bold data for
        ''' values. Both are left-aligned text columns, and their order decides which value of each
        ''' row goes where.
        ''' </summary>
        Private Function GetListOfRepColumns() As List(Of AsRepColumn)
            Dim listCaptions As New List(Of AsRepColumn)
            Dim Caption As New AsRepColumn(250) With
                   {.ValuesStyle = AsRepColStyle.TextStyle,
                    .CaptionAlignment = TextAlignment.Left,
                    .DataAlignment = TextAlignment.Left}
            listCaptions.Add(Caption)
            Caption = New AsRepColumn(400) With
                    {.ValuesStyle = AsRepColStyle.TextStyle,
                     .CaptionAlignment = TextAlignment.Left,
                     .DataAlignment = TextAlignment.Left,
                     .DataFontWeight = FontWeights.Bold}
            listCaptions.Add(Caption)


            Return listCaptions
        End Function

    End Class
End Namespace
