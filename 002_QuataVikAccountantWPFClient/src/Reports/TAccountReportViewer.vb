Imports System.Windows
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Reports

Namespace Reports

''' <summary>
''' T-account of a synthetic account for a period: opening balance, the entries with their
''' corresponding accounts, the turnovers and the closing balance. By partner it is the partner's
''' T-account on the account; by analytic the corresponding analytics of the chosen group are
''' shown. With a list of selected rows, one block per row (account, partner, currency).
''' </summary>
Public Class TAccountReportViewer : Inherits AsReport

    ''' <summary>
    ''' Chooses the partner variant: it makes the PartnerCode parameter active and selects the
    ''' report name, caption, help topic, dialog control and title suffix.
    ''' </summary>
    Private ReadOnly bByPartner As Boolean
    ''' <summary>
    ''' This is True only when FromSelection was passed and a list was given, so mSelectedRows is
    ''' never read while it is Nothing.
    ''' </summary>
    Private ReadOnly bSelectedRows As Boolean
    Private ReadOnly bShowCurrCode As Boolean
    Private ReadOnly mSelectedRows As List(Of BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode)
    ''' <summary>
    ''' When both analytic flags are set, analytic 1 wins in Name, Caption, the parameter label and
    ''' the dialog. In TAccountForOneItem, however, both flags are sent to the data call.
    ''' </summary>
    Private ReadOnly bByAnalytic1 As Boolean
    Private ReadOnly bByAnalytic2 As Boolean
    Private ReadOnly bMiniDialog As Boolean
    ''' <summary>
    ''' This is set through ShowFromTurns before the report is shown. When True, ShowDialog returns
    ''' at once and the parameters set by the caller are used as they are.
    ''' </summary>
    Private IsShowFromTurns As Boolean = False

    ''' <summary>
    ''' This one key links the column definition, the header row and every data and total row added
    ''' to ReportPanel, so all of these must use the same name.
    ''' </summary>
    Private Const TableName As String = "TAccount"

    ''' <summary>
    ''' SelectedRows is read only when FromSelection is True; ShowCurrCode then says whether each
    ''' row's currency is taken (otherwise the report's CurrCode applies to every row).
    ''' </summary>
    Public Sub New(Optional ByPartner As Boolean = False,
                   Optional FromSelection As Boolean = False,
                   Optional ShowCurrCode As Boolean = False,
                   Optional SelectedRows As List(Of BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode) = Nothing,
                   Optional ByAnalytic1 As Boolean = False,
                   Optional ByAnalytic2 As Boolean = False,
                   Optional MiniDialog As Boolean = False)
        bByPartner = ByPartner
        ' Both conditions are checked here so the later code can trust bSelectedRows alone before
        ' it touches mSelectedRows.
        bSelectedRows = FromSelection AndAlso SelectedRows IsNot Nothing
        bShowCurrCode = ShowCurrCode
        mSelectedRows = SelectedRows
        bByAnalytic1 = ByAnalytic1
        bByAnalytic2 = ByAnalytic2
        bMiniDialog = MiniDialog

        ' Each parameter is registered under the key that its property below reads and writes. The
        ' last argument is True for the always-needed ones, and follows the variant flags for
        ' PartnerCode and AnalyticCode.
        DialogSupported = True

        AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True)
        AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True)
        AddParameter("AccountCode", Core.Resources.Account, "", , True)
        AddParameter("PartnerCode", Core.Resources.Partner, "", , bByPartner)
        ' The label falls back to analytic group 2 whenever bByAnalytic1 is False, even when no
        ' analytic variant is chosen.
        AddParameter("AnalyticCode", If(bByAnalytic1, BusinessObjects.Resources.Resources.AnalyticGroup1, BusinessObjects.Resources.Resources.AnalyticGroup2), "", , bByAnalytic1 OrElse bByAnalytic2)
        AddParameter("CurrCode", Core.Resources.Curr, "", , True)
        ' The default "3" is not "1", so ShowCurrAmounts is True and the currency-amount columns
        ' appear unless a caller sets "1".
        AddParameter("ReportCurrTypes", Core.Resources.Curr, "3", , False)
        AddParameter("GroupByCorrObject", BusinessObjects.Resources.Resources.MTTAccDlgGroupByCorObj, False, , True)
        HelpId = If(bByPartner, "Accounting_Reports_PartnerTAccount", "Accounting_Reports_TAccount")
    End Sub

    ''' <summary>
    ''' This is write-only, so the flag can be set from outside but is read only inside ShowDialog.
    ''' </summary>
    Public WriteOnly Property ShowFromTurns As Boolean
        Set
            IsShowFromTurns = Value
        End Set
    End Property

    ''' <summary>
    ''' Each property below is a thin wrapper over its entry in Parameters. The dialog, the report
    ''' builder and external callers all share one stored value this way.
    ''' </summary>
    Public Property DateBegin As Date
        Get
            Return Parameters("DateBegin").Value
        End Get
        Set(value As Date)
            Parameters("DateBegin").Value = value
        End Set
    End Property

    Public Property DateEnd As Date
        Get
            Return Parameters("DateEnd").Value
        End Get
        Set(value As Date)
            Parameters("DateEnd").Value = value
        End Set
    End Property

    Public Property AccountCode As String
        Get
            Return Parameters("AccountCode").Value
        End Get
        Set(value As String)
            Parameters("AccountCode").Value = value
        End Set
    End Property

    Public Property PartnerCode As String
        Get
            Return Parameters("PartnerCode").Value
        End Get
        Set(value As String)
            Parameters("PartnerCode").Value = value
        End Set
    End Property

    Public Property AnalyticCode As String
        Get
            Return Parameters("AnalyticCode").Value
        End Get
        Set(value As String)
            Parameters("AnalyticCode").Value = value
        End Set
    End Property

    Public Property CurrCode As String
        Get
            Return Parameters("CurrCode").Value
        End Get
        Set(value As String)
            Parameters("CurrCode").Value = value
        End Set
    End Property

    ''' <summary>
    ''' "1" shows the national currency amounts only; any other value also shows the amounts in
    ''' the account's currency.
    ''' </summary>
    Public Property ReportCurrTypes As String
        Get
            Return Parameters("ReportCurrTypes").Value
        End Get
        Set(value As String)
            Parameters("ReportCurrTypes").Value = value
        End Set
    End Property

    Public Property GroupByCorrObject As Boolean
        Get
            Return Parameters("GroupByCorrObject").Value
        End Get
        Set(value As Boolean)
            Parameters("GroupByCorrObject").Value = value
        End Set
    End Property

    ''' <summary>
    ''' The order of precedence is partner, then analytic 1, then analytic 2, then the plain
    ''' T-account. Caption keeps the same order so that the name and the caption always match.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return If(bByPartner, "PartnerTAccount", If(bByAnalytic1, "Analytic1TAccount", If(bByAnalytic2, "Analytic2TAccount", "TAccount")))
        End Get
    End Property

    Public Overrides Function Caption() As String
        If bByPartner Then Return BusinessObjects.Resources.Resources.PartTAccount
        If bByAnalytic1 Then Return BusinessObjects.Resources.Resources.Analytic1TAccount
        If bByAnalytic2 Then Return BusinessObjects.Resources.Resources.Analytic2TAccount
        Return BusinessObjects.Resources.Resources.TAccount
    End Function

    ''' <summary>
    ''' Opened from a remains or turnover report (ShowFromTurns), or with a selection, the
    ''' parameters are already set and no dialog is shown.
    ''' </summary>
    Public Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
        ' A refresh rebuilds with the stored parameters. A turnover launch or a selection has its
        ' parameters already set, so True means "go on building".
        If IsShowFromTurns OrElse bSelectedRows OrElse IsRefreshMode Then Return True
        Dim dialog As New DialogWindow(Nothing)
        With dialog
            .Caption = Caption()
            .Name = Name
            .HelpId = HelpId
            Dim group As DevExpress.Xpf.LayoutControl.LayoutGroup = .AddHorizontalLayoutGroup()
            Dim dateControlBegin = .AddDateControl(group, "DateBegin", Core.Resources.DatePeriod, False, True, True)
            Dim dateControlEnd = .AddDateControl(group, "DateEnd", "", False, True, True)
            .AddSpecialDateButton(group, dateControlBegin, dateControlEnd)
            ' The dialog is seeded from the current parameter values, so reopening it shows the
            ' last choices.
            dateControlBegin.EditValue = DateBegin
            dateControlEnd.EditValue = DateEnd
            .AddLine()
            .AddDropDownControl("AccountCode", Core.Resources.Account, New Directories.ChartOfAccountsDataView(True), True, False, True, True, -1).Code = AccountCode
            If bByPartner Then
                .AddDropDownControl("PartnerCode", Core.Resources.Partner, New Directories.PartnersDataView(), False, False, True, True, -1).Code = PartnerCode
            End If
            If bByAnalytic1 Then
                ' Both analytic lists are built with an empty filter and the InnerNode node type.
                ' Only one analytic control is added, and bByAnalytic1 takes priority.
                .AddDropDownControl("AnalyticCode", BusinessObjects.Resources.Resources.AnalyticGroup1, New Directories.AnalyticGroup1ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.InnerNode, True), True, False, True, True, -1).Code = AnalyticCode
            ElseIf bByAnalytic2 Then
                .AddDropDownControl("AnalyticCode", BusinessObjects.Resources.Resources.AnalyticGroup2, New Directories.AnalyticGroup2ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.InnerNode, True), True, False, True, True, -1).Code = AnalyticCode
            End If
            .AddDropDownControl("CurrCode", Core.Resources.Curr, New Core.UI.Directories.CurrencyDataView(True), False, False, True, True, -1).Code = CurrCode
            .AddBooleanControl("GroupByCorrObject", BusinessObjects.Resources.Resources.MTTAccDlgGroupByCorObj, True).IsChecked = GroupByCorrObject
            ' If the dialog is cancelled, False is returned and every parameter keeps its previous
            ' value.
            If Not .ShowDialog() Then Return False
            ' The period is checked before any parameter is written, so a rejected period does not
            ' leave half of the values updated.
            Settings.ValidateWrongPeriod(.Value("DateBegin"), .Value("DateEnd"), True)
            DateBegin = .Value("DateBegin")
            DateEnd = .Value("DateEnd")
            AccountCode = .Value("AccountCode")
            ' Partner and analytic values are read back only for the variant that added their
            ' control above.
            If bByPartner Then PartnerCode = .Value("PartnerCode")
            If bByAnalytic1 OrElse bByAnalytic2 Then AnalyticCode = .Value("AnalyticCode")
            CurrCode = .Value("CurrCode")
            GroupByCorrObject = .Value("GroupByCorrObject")
        End With
        Return True
    End Function

    Public Overrides Function BeforeShowReport() As Boolean
        ' The panel is cleared and the columns are rebuilt on each run, because the column set
        ' depends on GroupByCorrObject and ReportCurrTypes as they are now.
        With ReportPanel
            .ClearAll()
            .AddTableDefinition(TableName, GetListOfRepColumns())
            If bSelectedRows Then
                ' An empty selection builds nothing and returns False.
                If mSelectedRows.Count = 0 Then Return False
                For Each row In mSelectedRows
                    ' With bShowCurrCode each row uses its own currency; otherwise every block
                    ' uses the report's CurrCode.
                    TAccountForOneItem(row.AccCode, row.PartID, If(bShowCurrCode, row.CurrCode, CurrCode))
                    ' Cancelling keeps the blocks already built and still reports success.
                    If IsCanceled Then Return True
                    ' The row is compared by reference with the last list element. A blank line
                    ' and a page break labelled with the account go between blocks, but none
                    ' follows the final one.
                    If Not row Is mSelectedRows(mSelectedRows.Count - 1) Then
                        .AddString("")
                        .AddPageBreak(row.AccCode)
                    End If
                Next
            Else
                ' A partID of 0 builds the account-level T-account. This happens both when
                ' PartnerCode is blank and when no partner matches the code.
                Dim partID As Integer = 0
                If Not String.IsNullOrWhiteSpace(PartnerCode) Then
                    Dim partner = BOS.Cache.Partners.GetPartnerByCode(PartnerCode, True)
                    If partner IsNot Nothing Then partID = partner.PartID
                End If
                TAccountForOneItem(AccountCode, partID, CurrCode)
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' This is re-evaluated on every use, so columns and rows stay in step only while
    ''' ReportCurrTypes does not change during a build.
    ''' </summary>
    Private ReadOnly Property ShowCurrAmounts As Boolean
        Get
            Return ReportCurrTypes <> "1"
        End Get
    End Property

    ''' <summary>
    ''' One block: the title, the opening balance, one row per entry (or per corresponding object),
    ''' the turnovers and the closing balance. A partner ID of 0 builds the account's T-account;
    ''' the analytic variants build the T-account of their analytic.
    ''' </summary>
    Private Sub TAccountForOneItem(ByVal accCode As String, ByVal partID As Integer, ByVal curr As String)
        Dim data As TAccountData
        ' The analytic path takes no partner ID. AnalyticCode goes into the group-1 slot or the
        ' group-2 slot by flag, and the other slot gets an empty string.
        If bByAnalytic1 OrElse bByAnalytic2 Then
            ' The If(x, "") wrappers turn a Nothing account or currency into an empty string
            ' before Trim and the data call.
            data = BOS.CS.GetTAccountDataByAnalytics(DateBegin, DateEnd, If(accCode, "").Trim, If(curr, ""), If(bByAnalytic1, AnalyticCode, ""), If(bByAnalytic2, AnalyticCode, ""), bByAnalytic1, bByAnalytic2, GroupByCorrObject, False, False)
        Else
            data = BOS.CS.GetTAccountData(DateBegin, DateEnd, If(accCode, "").Trim, partID, If(curr, ""), bByAnalytic1, bByAnalytic2, GroupByCorrObject, False, False)
        End If
        With ReportPanel
            ' For example, account "411", partner "P01" and currency "EUR" give the title "411
            ' <account caption> / P01 <partner caption> (EUR)".
            Dim title As String = data.AccountCode.Trim & " " & data.AccCaption
            If partID <> 0 Then title &= " / " & data.PartCode.Trim & " " & data.PartCaption
            ' This uses the report-level AnalyticCode even when the block comes from a selected
            ' row.
            If bByAnalytic1 OrElse bByAnalytic2 Then title &= " / " & AnalyticCode.Trim & " " & If(bByAnalytic1, data.Analytic1Caption, data.Analytic2Caption)
            If Not String.IsNullOrWhiteSpace(curr) Then title &= " (" & curr.Trim & ")"
            .AddString(title, AsRepRowStyle.CaptionRow)
            .AddString(String.Format("{0} - {1}", DateBegin.ToShortDateString, DateEnd.ToShortDateString), AsRepRowStyle.SubCaptionRow)
            .AddTableColumnsHeader(TableName)

            ' The opening balance comes first, laid out by TotalRow so that it lines up with the
            ' entry rows.
            .AddTableRow(TableName, TotalRow(Core.Resources.DatePeriodBegin, data.StartRemDbCurr, data.StartRemCrCurr, data.StartRemDbNCC, data.StartRemCrNCC))
            For Each row As TAccountRow In data.TAccountRows
                Dim values As New List(Of Object)
                ' The order of the values must match GetListOfRepColumns. Ungrouped with currency
                ' amounts gives 10 values: date, document, account, object, name, debit and credit
                ' in currency, debit and credit, and comment. Grouped without currency amounts
                ' gives 5 values.
                If Not GroupByCorrObject Then
                    values.Add(row.OpDate)
                    values.Add(row.DocNum)
                End If
                values.Add(row.AccountCodeCorr)
                ' The corresponding object is the partner when there is one; otherwise the
                ' analytic code is shown, and the name falls back in the same way.
                values.Add(If(String.IsNullOrWhiteSpace(row.PartCodeCorr), row.AnalyticCorr, row.PartCodeCorr))
                values.Add(If(String.IsNullOrWhiteSpace(row.PartCaptionCorr), row.AnalyticCaptionCorr, row.PartCaptionCorr))
                If ShowCurrAmounts Then
                    values.Add(row.SummDbCurr)
                    values.Add(row.SummCrCurr)
                End If
                values.Add(row.SummDbNCC)
                values.Add(row.SummCrNCC)
                If Not GroupByCorrObject Then values.Add(row.Comment)
                ' The TAccountRow is attached as row info only for ungrouped rows. Grouped rows
                ' and totals carry Nothing, so Edit and View do nothing for them.
                .AddTableRow(TableName, values, If(GroupByCorrObject, Nothing, row))
                ' Cancelling leaves the block without its turnover and closing-balance rows.
                If IsCanceled Then Exit Sub
            Next
            .AddTableRow(TableName, TotalRow(Core.Resources.TurnOver, data.TurnOverDbCurr, data.TurnOverCrCurr, data.TurnOverDbNCC, data.TurnOverCrNCC))
            .AddTableRow(TableName, TotalRow(Core.Resources.DatePeriodEnd, data.EndRemDbCurr, data.EndRemCrCurr, data.EndRemDbNCC, data.EndRemCrNCC))
        End With
    End Sub

    ''' <summary>
    ''' This builds a totals line with the same shape as an entry row. The caption goes in the
    ''' account column, and empty or Nothing values fill the date, document, object and comment
    ''' columns.
    ''' </summary>
    Private Function TotalRow(ByVal caption As String, ByVal dbCurr As Decimal, ByVal crCurr As Decimal, ByVal dbNCC As Decimal, ByVal crNCC As Decimal) As List(Of Object)
        Dim values As New List(Of Object)
        If Not GroupByCorrObject Then
            values.Add(Nothing)
            values.Add("")
        End If
        values.Add(caption)
        values.Add("")
        values.Add("")
        If ShowCurrAmounts Then
            values.Add(dbCurr)
            values.Add(crCurr)
        End If
        values.Add(dbNCC)
        values.Add(crNCC)
        If Not GroupByCorrObject Then values.Add("")
        Return values
    End Function

    ''' <summary>
    ''' The optional date, document, currency and comment columns appear under the same conditions
    ''' that TotalRow and the entry rows use for their values.
    ''' </summary>
    Private Function GetListOfRepColumns() As List(Of AsRepColumn)
        Dim columns As New List(Of AsRepColumn)
        If Not GroupByCorrObject Then
            columns.Add(New AsRepColumn(Core.Resources.DateWord, 90) With {.ValuesStyle = AsRepColStyle.DateStyle})
            columns.Add(New AsRepColumn(Core.Resources.DocNumber, 100))
        End If
        columns.Add(New AsRepColumn(Core.Resources.Account, 90))
        columns.Add(New AsRepColumn(BusinessObjects.Resources.Resources.MTTAccCorObject, 100))
        columns.Add(New AsRepColumn(BusinessObjects.Resources.Resources.MTTAccCorObjectName, 180))
        If ShowCurrAmounts Then
            columns.Add(New AsRepColumn(Core.Resources.Debit & " " & Core.Resources.Curr, 120) With {.ValuesStyle = AsRepColStyle.CurrencyStyle, .DataAlignment = TextAlignment.Right})
            columns.Add(New AsRepColumn(Core.Resources.Credit & " " & Core.Resources.Curr, 120) With {.ValuesStyle = AsRepColStyle.CurrencyStyle, .DataAlignment = TextAlignment.Right})
        End If
        columns.Add(New AsRepColumn(Core.Resources.Debit, 120) With {.ValuesStyle = AsRepColStyle.CurrencyStyle, .DataAlignment = TextAlignment.Right})
        columns.Add(New AsRepColumn(Core.Resources.Credit, 120) With {.ValuesStyle = AsRepColStyle.CurrencyStyle, .DataAlignment = TextAlignment.Right})
        If Not GroupByCorrObject Then columns.Add(New AsRepColumn(Core.Resources.Comment, 250))
        Return columns
    End Function

#Region "Row functions"
    Public Overrides ReadOnly Property AllowView As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Editing follows the base class's AllowOperation, while viewing is always allowed.
    ''' </summary>
    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    ''' <summary>
    ''' This opens the posting's source document through the row's Base value. Nothing arrives for
    ''' grouped rows and total rows, so those are ignored.
    ''' </summary>
    Public Overrides Sub Edit(RowInfo As Object)
        If RowInfo Is Nothing Then Exit Sub
        ShowDocument(CType(RowInfo, TAccountRow).Base)
    End Sub

    Public Overrides Sub View(RowInfo As Object)
        If RowInfo Is Nothing Then Exit Sub
        ' This makes the same call as Edit but passes True as the third argument of ShowDocument.
        ShowDocument(CType(RowInfo, TAccountRow).Base, , True)
    End Sub
#End Region

End Class

End Namespace
