' Builds a report view of start balances, turnovers and end balances per synthetic account,
' optionally split by currency, partner and up to two analytic groups, either for the current
' database or across a list of databases passed to the constructor. The constructor fixes the
' mode, picks the data provider, and registers named parameters and grid columns. The typed
' properties read and write those parameters, ApplyParametersToDataProvider copies them onto the
' provider, and BeforeLoadData uses the same values to set column visibility, footer sums and
' sorting. Context functions open T-account and partner turnover views for the focused or selected
' rows, passing on this view's period and currency settings. A nested dialog edits the parameters
' and keeps the tree, last-level, partner and analytic check boxes consistent.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports HFW = QuataVik.Core

Namespace Reports

    ''' <summary>
    ''' The mode flag and the two analytic flags are set once in the constructor and never
    ''' reassigned. Parameters, columns, dialog controls, menu entries and provider settings all
    ''' branch on them, so any new member that touches analytics or databases must check the same
    ''' flags.
    ''' </summary>
    Public Class SyntheticAccountsTurnoversDataView : Inherits DataView(Of BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow, BusinessObjects.BusinessObjectsServer)

#Region " Private "

        ''' <summary>
        ''' A single instance serves two roles: it is the lookup view registered for the
        ''' ReportCurrTypes parameter, and the nested dialog reuses it as its drop-down source.
        ''' </summary>
        Dim mReportCurrsDataView As DirectoriesInner.ReportCurrsDataView
        Dim mSyntheticAccountsBalanceTypesDataView As DirectoriesInner.SyntheticAccountsBalanceTypesDataView
        ''' <summary>
        ''' When false, no ShowAnalytic1 parameter, column or dialog box is created. Every read of
        ''' ShowAnalytic1 is therefore guarded by this flag, so the code never looks up a parameter
        ''' that was never added.
        ''' </summary>
        Dim IsAnalytic1Enabled As Boolean
        Dim IsAnalytic2Enabled As Boolean

#End Region

        ''' <summary>
        ''' Passing any list, even an empty one, switches to databases mode. Passing Nothing gives
        ''' the single-database report.
        ''' </summary>
        Public Sub New(Optional listOfDatabases As List(Of Core.Directories.DatabasesRow) = Nothing)

            ' This must be set first. The provider choice, the analytic flags, the DatabaseName
            ' column and the partner cache columns all depend on it.
            _isFromDatabasesDataView = (listOfDatabases IsNot Nothing)

            mReportCurrsDataView = New DirectoriesInner.ReportCurrsDataView
            mSyntheticAccountsBalanceTypesDataView = New DirectoriesInner.SyntheticAccountsBalanceTypesDataView

            If _isFromDatabasesDataView Then
                ' In databases mode both analytics are enabled whatever the current database's
                ' AnalyticsCount is.
                IsAnalytic1Enabled = True
                IsAnalytic2Enabled = True

                ' ApplyParametersToDataProvider later casts DataProvider to
                ' SyntheticAccountsTurnoversDataProvider, so this provider is used through that
                ' type in both modes.
                DataProvider = New BusinessObjects.Reports.SyntheticAccountsTurnoversByDatabasesDataProvider(BOS, listOfDatabases)
            Else
                ' An AnalyticsCount of 0 enables neither analytic, 2 enables both, and any other
                ' value enables only the first.
                IsAnalytic1Enabled = BOS.Params.AnalyticsCount <> 0
                IsAnalytic2Enabled = BOS.Params.AnalyticsCount = 2

                DataProvider = New BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider(BOS)
            End If

            ' These parameter names are the keys used by the typed properties below and by the
            ' dialog's Value(...) lookups, so a rename must be made in all three places. The dates
            ' start from the hosting environment's period, and the text and flag parameters start
            ' empty or False.
            AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True, Nothing)
            AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True, Nothing)
            AddParameter("AccountCode", Core.Resources.Account, "", "", True, Nothing)
            AddParameter("CurrCode", Core.Resources.Curr, "", "", True, Nothing)
            AddParameter("ReportCurrTypes", Core.Resources.ReportCurr, "", "", True, mReportCurrsDataView)
            AddParameter("SyntAccBalanceTypes", BusinessObjects.Resources.AccTypeBalance, "", "", True, mSyntheticAccountsBalanceTypesDataView)
            AddParameter("ShowLastLevel", BusinessObjects.Resources.ShowLastLevel, False, "", True, Nothing)
            AddParameter("ShowNames", Core.Resources.ShowNames, False, "", True, Nothing)
            AddParameter("ShowPartners", Core.Resources.ShowPartners, False, "", True, Nothing)
            ' The analytic parameters exist only when enabled. This keeps Parameters in step with
            ' the dialog check boxes created under the same conditions.
            If IsAnalytic1Enabled Then
                AddParameter("ShowAnalytic1", BusinessObjects.Resources.ShowAnalytics1, False, "", True, Nothing)
            End If
            If IsAnalytic2Enabled Then
                AddParameter("ShowAnalytic2", BusinessObjects.Resources.ShowAnalytics2, False, "", True, Nothing)
            End If
            AddParameter("ShowNullRows", Core.Resources.ShowZeroRows, False, "", True, Nothing)

            AddParameter("ShowAsTree", Core.Resources.TreeView, False, "", True, Nothing)

            ' Every column is flagged isSystem. The DatabaseName column exists only in databases
            ' mode, ahead of the account column.
            With Columns
                If _isFromDatabasesDataView Then
                    .Add("DatabaseName", Core.Resources.Database).isSystem = True
                End If
                .Add("AccCode", Core.Resources.Account).isSystem = True
                .Add("CurrCode", Core.Resources.Curr).isSystem = True
                .Add("Caption", Core.Resources.Name).isSystem = True
                .Add("PartCode", BusinessObjects.Resources.PartnerShort).isSystem = True
                .Add("PartCaption", Core.Resources.Name).isSystem = True
                If IsAnalytic1Enabled Then
                    .Add("Analytic1Code", BusinessObjects.Resources.AnalyticGroup1Short).isSystem = True
                    .Add("Analytic1Caption", Core.Resources.Name).isSystem = True
                End If
                If IsAnalytic2Enabled Then
                    .Add("Analytic2Code", BusinessObjects.Resources.AnalyticGroup2Short).isSystem = True
                    .Add("Analytic2Caption", Core.Resources.Name).isSystem = True
                End If
                .Add("StartRemDbCurr", BusinessObjects.Resources.TurnStartRemDBCur).isSystem = True
                .Add("StartRemCrCurr", BusinessObjects.Resources.TurnStartRemCRCur).isSystem = True
                ' The variable is reused so each NCC amount column can also get a footer sum. The
                ' Curr amount columns get no footer sum here; BeforeLoadData switches theirs on
                ' and off per load.
                Dim c As DataViewColumn
                c = .Add("StartRemDbNCC", BusinessObjects.Resources.InitRemDbNC) : c.FooterSum = True : c.isSystem = True
                c = .Add("StartRemCrNCC", BusinessObjects.Resources.InitRemCrNC) : c.FooterSum = True : c.isSystem = True
                .Add("TurnOverDbCurr", BusinessObjects.Resources.TurnOverDBCur).isSystem = True
                .Add("TurnOverCrCurr", BusinessObjects.Resources.TurnOverCRCur).isSystem = True
                c = .Add("TurnOverDbNCC", BusinessObjects.Resources.TurnOverDBAmd) : c.FooterSum = True : c.isSystem = True
                c = .Add("TurnOverCrNCC", BusinessObjects.Resources.TurnOverCRAmd) : c.FooterSum = True : c.isSystem = True
                .Add("EndRemDbCurr", BusinessObjects.Resources.TurnEndRemDBCur).isSystem = True
                .Add("EndRemCrCurr", BusinessObjects.Resources.TurnEndRemCRCur).isSystem = True
                c = .Add("EndRemDbNCC", BusinessObjects.Resources.TurnEndRemDBAmd) : c.FooterSum = True : c.isSystem = True
                c = .Add("EndRemCrNCC", BusinessObjects.Resources.TurnEndRemCRAmd) : c.FooterSum = True : c.isSystem = True
                ' Ident, Analytic1 and Analytic2 are the tree-mode counterparts of the
                ' code/caption pairs. BeforeLoadData shows one set or the other depending on
                ' ShowAsTree.
                .Add("Ident", BusinessObjects.Resources.PartnerShort).isSystem = True
                If IsAnalytic1Enabled Then .Add("Analytic1", BusinessObjects.Resources.AnalyticGroup1).isSystem = True
                If IsAnalytic2Enabled Then .Add("Analytic2", BusinessObjects.Resources.AnalyticGroup2).isSystem = True
                .Add("OffBalance", BusinessObjects.Resources.AccOffBalanceShort).isSystem = True

                ' The list is filled from ViewList at this point, so it holds the columns added
                ' above. In single-database mode it also gets the partner columns from the partner
                ' cache, marked with True in the DataViewColumn constructor.
                mPotentiallyColumns = New List(Of DataViewColumn)
                mPotentiallyColumns.AddRange(.ViewList)
                If Not _isFromDatabasesDataView Then
                    For Each col In BOS.Cache.Partners.GetDataViewColumns(HFW.Resources.Partner, "", "", False, False, True, False)
                        mPotentiallyColumns.Add(New DataViewColumn(col, True))
                    Next
                End If

            End With

        End Sub

#Region " Default columns "
        ''' <summary>
        ''' Filled only in the constructor. The property below returns this same list instance.
        ''' </summary>
        Private mPotentiallyColumns As List(Of DataViewColumn)
        Public Overrides ReadOnly Property PotentiallyColumns() As System.Collections.Generic.List(Of DataViewColumn)
            Get
                Return mPotentiallyColumns
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Sorting is driven by BeforeLoadData from the parameters, not changed by the user.
        ''' </summary>
        Public Overrides ReadOnly Property AllowChangeSorting() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' SetAsDefault is set to True on every call. The result simply follows the ShowAsTree
        ''' parameter, so tree display tracks the dialog's tree check box.
        ''' </summary>
        Public Overrides Function TreeViewAllowed(ByRef SetAsDefault As Boolean) As Boolean
            SetAsDefault = True
            Return ShowAsTree
        End Function

        ''' <summary>
        ''' The tree display links rows through these three row fields: key AccCodeForTree, parent
        ''' Parent and leaf flag Leaf. The provider's rows must supply them whenever ShowAsTree is
        ''' on.
        ''' </summary>
        Public Overrides Function KeyFieldName() As String
            Return "AccCodeForTree"
        End Function

        Public Overrides Function ParentFieldName() As String
            Return "Parent"
        End Function

        Public Overrides Function IsLeafFieldName() As String
            Return "Leaf"
        End Function

        Public Overrides Function ShowExpanded() As Boolean
            Return True
        End Function

#Region " Public Parameters "

        ''' <summary>
        ''' Each typed property is a thin wrapper over the parameter of the same name. The getters
        ''' return the stored Value, which is converted to the property type.
        ''' </summary>
        Public Property DateBegin() As DateTime
            Get
                Return Parameters("DateBegin").Value
            End Get
            Set(ByVal Value As DateTime)
                Parameters("DateBegin").Value = Value
            End Set
        End Property

        Public Property DateEnd() As DateTime
            Get
                Return Parameters("DateEnd").Value
            End Get
            Set(ByVal Value As DateTime)
                Parameters("DateEnd").Value = Value
            End Set
        End Property

        Public Property AccountCode() As String
            Get
                Return Parameters("AccountCode").Value
            End Get
            Set(ByVal Value As String)
                Parameters("AccountCode").Value = Value
            End Set
        End Property

        Public Property CurrCode() As String
            Get
                Return Parameters("CurrCode").Value
            End Get
            Set(ByVal Value As String)
                Parameters("CurrCode").Value = Value
            End Set
        End Property

        Public Property ReportCurrTypes() As String
            Get
                Return Parameters("ReportCurrTypes").Value
            End Get
            Set(ByVal Value As String)
                Parameters("ReportCurrTypes").Value = Value
            End Set
        End Property

        Public Property SyntAccBalanceTypes() As String
            Get
                Return Parameters("SyntAccBalanceTypes").Value
            End Get
            Set(ByVal Value As String)
                Parameters("SyntAccBalanceTypes").Value = Value
            End Set
        End Property

        Public Property ShowLastLevel() As Boolean
            Get
                Return Parameters("ShowLastLevel").Value
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowLastLevel").Value = Value
            End Set
        End Property

        Public Property ShowNames() As Boolean
            Get
                Return Parameters("ShowNames").Value
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowNames").Value = Value
            End Set
        End Property

        Public Property ShowPartners() As Boolean
            Get
                Return Parameters("ShowPartners").Value
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowPartners").Value = Value
            End Set
        End Property

        Public Property ShowAnalytic1() As Boolean
            Get
                Return Parameters("ShowAnalytic1").Value
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowAnalytic1").Value = Value
            End Set
        End Property

        Public Property ShowAnalytic2() As Boolean
            Get
                Return Parameters("ShowAnalytic2").Value
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowAnalytic2").Value = Value
            End Set
        End Property

        Public Property ShowNullRows() As Boolean
            Get
                Return Parameters("ShowNullRows").Value
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowNullRows").Value = Value
            End Set
        End Property

        Public Property ShowAsTree() As Boolean
            Get
                Return Parameters("ShowAsTree").Value
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowAsTree").Value = Value
            End Set
        End Property

#End Region

#Region " Public DataView overrides "

        ''' <summary>
        ''' The name and help id differ between the two modes. The dialog copies both in Prepare, so
        ''' the dialog window follows the view's mode.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return If(_isFromDatabasesDataView, "AccountsTurnOverByDatabases", "AccountsTurnOver")
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return If(_isFromDatabasesDataView, "Accounting_Reports_TurnOver_By_Databases", "Accounting_Reports_TurnOver")
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup() As String
            Get
                Return "AccountsTurnOver"
            End Get
        End Property

        ''' <summary>
        ''' Without a schema extension name, the title is the generic turnover text. Otherwise the
        ''' schema caption is used. Either way the period from DateBegin and DateEnd is appended in
        ''' FormatDDMMYY form, joined by " - ".
        ''' </summary>
        Public Overrides Function Caption() As String
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return Core.Resources.TurnOver & " " & DateBegin.FormatDDMMYY() & " - " & DateEnd.FormatDDMMYY()
            Else
                Return DataProvider.Schema.Caption & " " & DateBegin.FormatDDMMYY() & " - " & DateEnd.FormatDDMMYY()
            End If
        End Function

        Public Overrides Function CaptionToolTip() As String
            ' The currency suffix is added only when CurrCode is not blank and ReportCurrTypes is
            ' "1". For example, CurrCode " XYZ " with type "1" appends " - (XYZ)", while the same
            ' code with type "2" appends nothing.
            Return String.Format(BusinessObjects.Resources.TurnOverforDate, DateBegin.FormatDDMMYY(), DateEnd.FormatDDMMYY()) & If(Not String.IsNullOrWhiteSpace(CurrCode) AndAlso (ReportCurrTypes = "1"), " - (" & CurrCode.Trim() & ")", "")
        End Function

        ''' <summary>
        ''' Mirrors Caption's test. With no schema extension the indication is forced to Allways;
        ''' otherwise the base class decides.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
            Get
                If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                    Return QuataVik.Core.UI.LoadIndication.Allways
                Else
                    Return MyBase.LoadingIndication
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A new dialog is built on every call, bound to this view so its ApplyParams writes
        ''' straight back into these parameters.
        ''' </summary>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Return (New TurnOversShowDialog(Me)).ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Copies every parameter the provider reads. ShowNames is not copied; here it only drives
        ''' the Caption column's visibility in BeforeLoadData.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With CType(DataProvider, BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider)
                .DateBegin = DateBegin
                .DateEnd = DateEnd
                .AccountCode = AccountCode
                .CurrCode = CurrCode
                .ReportCurrTypes = ReportCurrTypes
                .SyntAccBalanceTypes = SyntAccBalanceTypes
                .ShowLastLevel = ShowLastLevel
                .ShowPartners = ShowPartners
                ' The AndAlso short-circuits, so when an analytic is disabled its parameter is
                ' never read and the provider gets False.
                .ShowAnalytic1 = IsAnalytic1Enabled AndAlso ShowAnalytic1
                .ShowAnalytic2 = IsAnalytic2Enabled AndAlso ShowAnalytic2
                .ShowNullRows = ShowNullRows
                .ShowAsTree = ShowAsTree
            End With
        End Sub

        ''' <summary>
        ''' The base class runs first, and the settings below then override its column visibility
        ''' and footer sums for this load.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            MyBase.BeforeLoadData(dvp)

            With dvp

                ' Traced by value: ReportCurrTypes "1" hides CurrCode and the six Curr amount
                ' columns; "2" hides the six NCC amount columns; any other value, including the
                ' constructor's empty default, shows all of them.
                .ColumnVisible("CurrCode") = (ReportCurrTypes <> "1")
                .ColumnVisible("StartRemDbCurr") = (ReportCurrTypes <> "1")
                .ColumnVisible("StartRemCrCurr") = (ReportCurrTypes <> "1")
                .ColumnVisible("TurnOverDbCurr") = (ReportCurrTypes <> "1")
                .ColumnVisible("TurnOverCrCurr") = (ReportCurrTypes <> "1")
                .ColumnVisible("EndRemDbCurr") = (ReportCurrTypes <> "1")
                .ColumnVisible("EndRemCrCurr") = (ReportCurrTypes <> "1")
                .ColumnVisible("StartRemDbNCC") = (ReportCurrTypes <> "2")
                .ColumnVisible("StartRemCrNCC") = (ReportCurrTypes <> "2")
                .ColumnVisible("TurnOverDbNCC") = (ReportCurrTypes <> "2")
                .ColumnVisible("TurnOverCrNCC") = (ReportCurrTypes <> "2")
                .ColumnVisible("EndRemDbNCC") = (ReportCurrTypes <> "2")
                .ColumnVisible("EndRemCrNCC") = (ReportCurrTypes <> "2")

                ' Partner and analytic details use single Ident/Analytic columns in tree mode and
                ' code plus caption pairs in flat mode. Exactly one set is visible when its Show
                ' flag is on, and neither when it is off.
                .ColumnVisible("Caption") = ShowNames
                .ColumnVisible("Ident") = (ShowPartners AndAlso ShowAsTree)
                .ColumnVisible("PartCode") = (ShowPartners AndAlso Not ShowAsTree)
                .ColumnVisible("PartCaption") = (ShowPartners AndAlso Not ShowAsTree)
                If IsAnalytic1Enabled Then
                    .ColumnVisible("Analytic1") = (ShowAnalytic1 AndAlso ShowAsTree)
                    .ColumnVisible("Analytic1Code") = (ShowAnalytic1 AndAlso Not ShowAsTree)
                    .ColumnVisible("Analytic1Caption") = (ShowAnalytic1 AndAlso Not ShowAsTree)
                End If
                If IsAnalytic2Enabled Then
                    .ColumnVisible("Analytic2") = (ShowAnalytic2 AndAlso ShowAsTree)
                    .ColumnVisible("Analytic2Code") = (ShowAnalytic2 AndAlso Not ShowAsTree)
                    .ColumnVisible("Analytic2Caption") = (ShowAnalytic2 AndAlso Not ShowAsTree)
                End If
                ' The off-balance column is shown only when SyntAccBalanceTypes is "3".
                .ColumnVisible("OffBalance") = (SyntAccBalanceTypes = "3")

                ' Currency footer sums are on only when ShowLastLevel is set and a currency code
                ' is given. With ShowLastLevel off, they stay off even if CurrCode is filled in.
                Dim _hasCurr As Boolean = Not String.IsNullOrWhiteSpace(CurrCode)
                .ColumnFooterSum("StartRemDbCurr") = If(ShowLastLevel, _hasCurr, False)
                .ColumnFooterSum("StartRemCrCurr") = If(ShowLastLevel, _hasCurr, False)
                .ColumnFooterSum("TurnOverDbCurr") = If(ShowLastLevel, _hasCurr, False)
                .ColumnFooterSum("TurnOverCrCurr") = If(ShowLastLevel, _hasCurr, False)
                .ColumnFooterSum("EndRemDbCurr") = If(ShowLastLevel, _hasCurr, False)
                .ColumnFooterSum("EndRemCrCurr") = If(ShowLastLevel, _hasCurr, False)

                ' Trace: with no existing sort, ShowLastLevel on and ShowPartners off, the rows
                ' sort by AccCode and then by CurrCode, the latter only when ReportCurrTypes is
                ' not "1" and the currency column is shown. With an existing sort, it is removed
                ' when ShowLastLevel is off and kept when it is on.
                If Not .IsSorted Then
                    If (ShowLastLevel AndAlso Not ShowPartners) Then
                        .ColumnSortOrder("AccCode") = DevExpress.Data.ColumnSortOrder.Ascending
                        If (ReportCurrTypes <> "1") Then
                            .ColumnSortOrder("CurrCode") = DevExpress.Data.ColumnSortOrder.Ascending
                        End If
                    End If
                Else
                    If Not ShowLastLevel Then .RemoveSort()
                End If

            End With
        End Sub

#End Region

#Region " Context Functions "

        ''' <summary>
        ''' This must match the function name registered for the T-account entries in
        ''' InitContextFunctions.
        ''' </summary>
        Protected Overrides Function GetDefaultFunction() As String
            Return "ShowTAccount"
        End Function

        ''' <summary>
        ''' No entries are added in databases mode or without a current panel. With several rows
        ''' selected, all three entries are offered, subject to access, and the partner T-account
        ''' uses the tree mapping when ShowAsTree is on. With one row, the entries depend on the
        ''' kind of focused row.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Main.CurrentViewPanel Is Nothing OrElse _isFromDatabasesDataView Then Return
            With Main.CurrentViewPanel
                If Not IsNothing(.FocusedRow) Then
                    ' The cast is needed only by the single-row branch. The multi-row branch
                    ' ignores _row.
                    Dim _row As BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow = CType(.FocusedRow, BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow)
                    If .GetSelectedCount() > 1 Then
                        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.TAccount, True) Then
                            .AddContextFunction("ContextFunctions", "ShowTAccount", BusinessObjects.Resources.TAccount,
                                                New HFW.ButtonClickFunction(AddressOf myFuncShowTAccount), "", "",
                                                False, True)
                        End If
                        If ShowAsTree Then
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnerTAccount, True) Then
                                .AddContextFunction("ContextFunctions", "ShowPartTAccount", BusinessObjects.Resources.PartTAccount,
                                                    New HFW.ButtonClickFunction(AddressOf myFuncShowPartTAccountForTree), "", "",
                                                    False, True)
                            End If
                        Else
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnerTAccount, True) Then
                                .AddContextFunction("ContextFunctions", "ShowPartTAccount", BusinessObjects.Resources.PartTAccount,
                                                    New HFW.ButtonClickFunction(AddressOf myFuncShowPartTAccount), "", "",
                                                    False, True)
                            End If
                        End If

                        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnersTurnOvers, True) Then
                            .AddContextFunction("ContextFunctions", "ShowPartnerTurnovers", BusinessObjects.Resources.OLAPPartTurnOver,
                                                New HFW.ButtonClickFunction(AddressOf myFuncShowPartnerTurnovers), "", "",
                                                False, True)
                        End If

                    Else
                        If Not IsNothing(_row) Then
                            ' An account row, meaning one that is neither a partner nor an
                            ' analytic row, gets the T-account and partner turnover entries, plus
                            ' the partner T-account when it carries a partner code. A partner row
                            ' gets only the tree-mapped partner T-account, and analytic rows get
                            ' nothing.
                            If Not _row.PartnerRow AndAlso Not _row.Analytic1Row AndAlso Not _row.Analytic2Row Then
                                If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.TAccount, True) Then
                                    .AddContextFunction("ContextFunctions", "ShowTAccount", BusinessObjects.Resources.TAccount,
                                                        New HFW.ButtonClickFunction(AddressOf myFuncShowTAccount), "", "",
                                                        False, True)
                                End If
                                If Not String.IsNullOrWhiteSpace(_row.PartCode) Then
                                    If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnerTAccount, True) Then
                                        .AddContextFunction("ContextFunctions", "ShowPartTAccount", BusinessObjects.Resources.PartTAccount,
                                                            New HFW.ButtonClickFunction(AddressOf myFuncShowPartTAccount), "", "",
                                                            False, True)
                                    End If
                                End If

                                If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnersTurnOvers, True) Then
                                    .AddContextFunction("ContextFunctions", "ShowPartnerTurnovers", BusinessObjects.Resources.OLAPPartTurnOver,
                                                        New HFW.ButtonClickFunction(AddressOf myFuncShowPartnerTurnovers), "", "",
                                                        False, True)
                                End If
                            ElseIf _row.PartnerRow Then    'Partner
                                If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnerTAccount, True) Then
                                    .AddContextFunction("ContextFunctions", "ShowPartTAccount", BusinessObjects.Resources.PartTAccount,
                                                        New HFW.ButtonClickFunction(AddressOf myFuncShowPartTAccountForTree), "", "",
                                                        False, True)
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' A parameterless wrapper bound to the flat-mode menu entry, which chooses the non-swapped
        ''' field mapping.
        ''' </summary>
        Private Sub myFuncShowPartTAccount()
            FuncShowPartTAccount(False)
        End Sub

        ''' <summary>
        ''' A parameterless wrapper bound to the tree-mode and partner-row entries, which chooses
        ''' the swapped field mapping.
        ''' </summary>
        Private Sub myFuncShowPartTAccountForTree()
            FuncShowPartTAccount(True)
        End Sub

        ''' <summary>
        ''' The parameter shadows the ShowAsTree property inside this method, so it selects the
        ''' field mapping, not the view's current tree setting. One or no selected row opens a
        ''' single viewer; several selected rows open one viewer for the whole list.
        ''' </summary>
        Private Sub FuncShowPartTAccount(Optional ShowAsTree As Boolean = False)
            If Main.CurrentViewPanel IsNot Nothing Then
                ' The access result is not used to block anything here. It is passed to the viewer
                ' as AllowOperation.
                Dim hasAccess As Boolean = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnerTAccount, False)

                ' One selected row is used directly. With none selected, the focused row is used
                ' instead.
                If Main.CurrentViewPanel.GetSelectedCount <= 1 Then
                    Dim row As BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow
                    If Main.CurrentViewPanel.GetSelectedCount = 1 Then
                        row = Main.CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow)(0)
                    Else
                        row = CType(Main.CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow)
                    End If
                    With New TAccountReportViewer(
                    True,
                    False,
                    False,
                    Nothing,
                    False,
                    False,
                    False)
                        .ShowFromTurns = True
                        .DateBegin = Me.DateBegin
                        .DateEnd = Me.DateEnd
                        ' In the tree mapping, the account code is taken from PartCode and the
                        ' partner code from the trimmed AccCode. The flat mapping reads them the
                        ' other way round.
                        If ShowAsTree Then
                            .AccountCode = row.PartCode
                            .PartnerCode = row.AccCode.Trim
                        Else
                            .AccountCode = row.AccCode.Trim
                            .PartnerCode = row.PartCode
                        End If
                        .CurrCode = row.CurrCode
                        .ReportCurrTypes = Me.ReportCurrTypes
                        .AllowOperation = hasAccess
                        .Show(True, True)
                    End With
                Else
                    ' Only partner rows qualify in tree mode, and only rows with a non-blank
                    ' PartCode in flat mode. Each partner code is resolved to a PartID through the
                    ' partner cache.
                    Dim rowList As List(Of BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode) = New List(Of BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode)
                    Dim r As BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode
                    For Each row As BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow In Main.CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow)()
                        If (ShowAsTree AndAlso row.PartnerRow) OrElse (Not ShowAsTree AndAlso Not String.IsNullOrWhiteSpace(row.PartCode)) Then
                            r = New BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode
                            With r
                                If ShowAsTree Then
                                    .AccCode = row.PartCode
                                    .PartID = BOS.Cache.Partners.GetPartnerByCode(row.AccCode, True).PartID
                                Else
                                    .AccCode = row.AccCode.Trim
                                    .PartID = BOS.Cache.Partners.GetPartnerByCode(row.PartCode, True).PartID
                                End If
                                .CurrCode = row.CurrCode
                            End With
                            rowList.Add(r)
                        End If
                    Next
                    ' The viewer is told whether the CurrCode column is visible, which depends on
                    ' ReportCurrTypes through BeforeLoadData.
                    Dim _dataView As New TAccountReportViewer(True, True, Main.CurrentViewPanel.ColumnVisible("CurrCode"), rowList, False, False, False) With {
                        .ShowFromTurns = True,
                        .DateBegin = Me.DateBegin,
                        .DateEnd = Me.DateEnd,
                        .ReportCurrTypes = Me.ReportCurrTypes,
                        .AllowOperation = hasAccess
                    }
                    _dataView.Show(True, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' For a single row, the viewer opens on the trimmed account and the row currency, and
        ''' nothing happens if no row is found. For several rows, partner rows are skipped.
        ''' </summary>
        Private Sub myFuncShowTAccount()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim hasAccess As Boolean = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.TAccount, False)

                If Main.CurrentViewPanel.GetSelectedCount() <= 1 Then
                    Dim row As BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow
                    If Main.CurrentViewPanel.GetSelectedCount() = 1 Then
                        row = Main.CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow)(0)
                    Else
                        row = CType(Main.CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow)
                    End If
                    If row IsNot Nothing Then
                        Dim dv As New TAccountReportViewer(False, False, False, Nothing, False, False, False) With {
                            .ShowFromTurns = True,
                            .DateBegin = Me.DateBegin,
                            .DateEnd = Me.DateEnd,
                            .AccountCode = row.AccCode.Trim(),
                            .CurrCode = row.CurrCode,
                            .ReportCurrTypes = Me.ReportCurrTypes,
                            .AllowOperation = hasAccess}
                        dv.Show(True, True)
                    End If
                Else
                    Dim rowList As List(Of BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode) = New List(Of BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode)
                    Dim r As BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode
                    ' When the currency column is hidden (ReportCurrTypes "1"), every non-partner
                    ' row is taken. When it is shown, rows without a currency code are dropped.
                    Dim isCurrVisible As Boolean = Main.CurrentViewPanel.ColumnVisible("CurrCode")
                    For Each row As BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow In Main.CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow)()
                        If Not row.PartnerRow Then
                            If Not isCurrVisible OrElse Not String.IsNullOrWhiteSpace(row.CurrCode) Then
                                r = New BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode
                                r.AccCode = row.AccCode.Trim
                                r.CurrCode = row.CurrCode
                                rowList.Add(r)
                            End If
                        End If
                    Next
                    Dim dv As New TAccountReportViewer(False, True, isCurrVisible, rowList, False, False, False) With {
                            .ShowFromTurns = True,
                            .DateBegin = Me.DateBegin,
                            .DateEnd = Me.DateEnd,
                            .ReportCurrTypes = Me.ReportCurrTypes,
                            .AllowOperation = hasAccess}
                    dv.Show(True, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' For a single row, it looks up the account and throws ASException if the account is
        ''' unknown. Otherwise it opens partner turnovers only for an account that is Ident or is
        ''' not a leaf, and throws NotByPartAccForTurnOver for any other.
        ''' </summary>
        Private Sub myFuncShowPartnerTurnovers()
            If Main.CurrentViewPanel IsNot Nothing Then
                If Main.CurrentViewPanel.GetSelectedCount() <= 1 Then
                    Dim row As BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow
                    If Main.CurrentViewPanel.GetSelectedCount() = 1 Then
                        row = Main.CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow)(0)
                    Else
                        row = CType(Main.CurrentViewPanel.FocusedRow, BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow)
                    End If
                    If row IsNot Nothing Then
                        Dim account As BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(row.AccCode.Trim(), True)
                        If account Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.AccNotExist, row.AccCode.Trim()))
                        If account.Ident OrElse Not account.Leaf Then
                            Dim dv As New PartnersTurnOverDataView(False, Nothing, Nothing) With {
                                .ShowFromSyntAcc = True,
                                .DateBegin = Me.DateBegin,
                                .DateEnd = Me.DateEnd,
                                .AccountCode = account.Acc,
                                .CurrCode = row.CurrCode,
                                .ReportCurrTypes = Me.ReportCurrTypes,
                                .SyntAccBalanceTypes = Me.SyntAccBalanceTypes,
                                .ShowNames = Me.ShowNames,
                                .ShowNullRows = Me.ShowNullRows
                            }
                            dv.Show(True, True)
                        Else
                            Throw New ASException(BusinessObjects.Resources.NotByPartAccForTurnOver)
                        End If

                    End If
                Else
                    Dim rowList As List(Of BusinessObjects.ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = New List(Of BusinessObjects.ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
                    Dim r As BusinessObjects.ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
                    For Each row As BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow In Main.CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Reports.SyntheticAccountsTurnoversDataProvider.DataRow)()
                        ' Only non-partner rows that are both Leaf and Ident are collected. If
                        ' none qualify, ASException with NotValidSelectionForTurnOver is thrown
                        ' rather than opening an empty view.
                        If Not row.PartnerRow AndAlso row.Leaf AndAlso row.Ident Then
                            r = New BusinessObjects.ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
                            With r
                                .AccCode = row.AccCode.Trim()
                                If (ReportCurrTypes <> "1") Then .CurrCode = row.CurrCode
                            End With
                            rowList.Add(r)
                        End If
                    Next
                    If (rowList.Count = 0) Then Throw New ASException(BusinessObjects.Resources.NotValidSelectionForTurnOver)
                    Dim dv As New PartnersTurnOverDataView(ReportCurrTypes <> "1", rowList, Nothing) With {
                        .ShowFromSyntAcc = True,
                        .DateBegin = Me.DateBegin,
                        .DateEnd = Me.DateEnd,
                        .ReportCurrTypes = Me.ReportCurrTypes,
                        .SyntAccBalanceTypes = Me.SyntAccBalanceTypes,
                        .ShowNames = Me.ShowNames,
                        .ShowNullRows = Me.ShowNullRows
                    }
                    If (ReportCurrTypes = "1") Then dv.CurrCode = Me.CurrCode
                    dv.Show(True, True)
                End If
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Prepare builds the controls and sets their starting values. ApplyParams writes them back
        ''' into the owning view. The change handlers lock and clear the partner and analytic boxes
        ''' while the tree and last-level boxes are both on.
        ''' </summary>
        Private Class TurnOversShowDialog : Inherits DataViewParametersDialogWindow

            ''' <summary>
            ''' Declared WithEvents so the Handles clauses below fire. The analytic boxes stay
            ''' Nothing when disabled, and CE_ShowAsTree stays Nothing in databases mode, which is
            ''' why the handlers check the flags before touching them.
            ''' </summary>
            Private WithEvents CE_ShowLastLevel As CheckEditExt
            Private WithEvents CE_ShowPartners As CheckEditExt
            Private WithEvents CE_ShowAnalytic1 As CheckEditExt
            Private WithEvents CE_ShowAnalytic2 As CheckEditExt
            Private WithEvents CE_ShowAsTree As CheckEditExt
            Private mDataView As SyntheticAccountsTurnoversDataView

            Public Sub New(TurnOverDataView As SyntheticAccountsTurnoversDataView)
                MyBase.New(TurnOverDataView, Nothing)
                mDataView = TurnOverDataView
            End Sub

            ''' <summary>
            ''' With useParamValues the controls show the view's current parameters; otherwise they
            ''' show defaults. With isRefreshMode the store-values button and the tree option are
            ''' left out.
            ''' </summary>
            Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)
                Caption = HFW.Resources.TurnOver
                Name = mDataView.Name
                HelpId = mDataView.HelpID

                Dim lgDate As LayoutGroup = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
                Dim deBegin As DateEditControl = AddDateControl(lgDate, "DateBegin", HFW.Resources.DatePeriod, False, True, True)
                deBegin.EditValue = If(useParamValues, mDataView.DateBegin, Settings.HostingEnvironment.DateBegin)
                Dim deEnd As DateEditControl = AddDateControl(lgDate, "DateEnd", "", False, True, True)
                deEnd.EditValue = If(useParamValues, mDataView.DateEnd, Settings.HostingEnvironment.DateEnd)
                AddSpecialDateButton(lgDate, deBegin, deEnd)
                If (Not isRefreshMode) Then
                    AddStoreValuesButton(lgDate)
                End If

                ' In databases mode both stay Nothing, so the following controls are added with a
                ' Nothing group, just like the date group above.
                Dim tabControl As DXTabControl = Nothing
                Dim tabGeneral As LayoutGroup = Nothing

                If (Not mDataView._isFromDatabasesDataView) Then
                    tabControl = AddTabControl(Nothing)
                    tabGeneral = AddTabedGroup(tabControl, HFW.Resources.General)
                End If

                AddDropDownControl(tabGeneral, "AccountCode", HFW.Resources.Account, New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, False, True, True, -1).Code = If(useParamValues, mDataView.AccountCode, String.Empty)
                AddDropDownControl(tabGeneral, "CurrCode", HFW.Resources.Curr, New Core.UI.Directories.CurrencyDataView(True, False, ""), False, False, True, True, -1).Code = If(useParamValues, mDataView.CurrCode, String.Empty)
                ' Without useParamValues, the currency type and balance type default to "1" here,
                ' while the constructor's parameter default for both is an empty string.
                AddDropDownControl(tabGeneral, "ReportCurrTypes", HFW.Resources.ReportCurr, mDataView.mReportCurrsDataView, True, False, True, True, -1).Code = If(useParamValues, mDataView.ReportCurrTypes, "1")
                AddDropDownControl(tabGeneral, "SyntAccBalanceTypes", BusinessObjects.Resources.AccTypeBalance, mDataView.mSyntheticAccountsBalanceTypesDataView, True, False, True, True, -1).Code = If(useParamValues, mDataView.SyntAccBalanceTypes, "1")

                AddLine(tabGeneral)
                ' These boxes are created without values. Their IsChecked is assigned at the end
                ' of Prepare, once every box their change handlers read has been created.
                CE_ShowLastLevel = AddBooleanControl(tabGeneral, "ShowLastLevel", BusinessObjects.Resources.ShowLastLevel, True, False)
                ' The ShowNames box defaults to checked here, although the constructor's parameter
                ' default is False.
                AddBooleanControl(tabGeneral, "ShowNames", HFW.Resources.ShowNames, True, False).IsChecked = If(useParamValues, mDataView.ShowNames, True)
                CE_ShowPartners = AddBooleanControl(tabGeneral, "ShowPartners", HFW.Resources.ShowPartners, True, False)
                If mDataView.IsAnalytic1Enabled Then
                    CE_ShowAnalytic1 = AddBooleanControl(tabGeneral, "ShowAnalytic1", BusinessObjects.Resources.ShowAnalytics1, True, False)
                End If
                If mDataView.IsAnalytic2Enabled Then
                    CE_ShowAnalytic2 = AddBooleanControl(tabGeneral, "ShowAnalytic2", BusinessObjects.Resources.ShowAnalytics2, True, False)
                End If
                AddBooleanControl(tabGeneral, "ShowNullRows", HFW.Resources.ShowZeroRows, True, False).IsChecked = If(useParamValues, mDataView.ShowNullRows, False)
                If (Not mDataView._isFromDatabasesDataView) Then
                    CE_ShowAsTree = AddBooleanControl(tabGeneral, "ShowAsTree", HFW.Resources.TreeView, True, False)
                    ' In refresh mode the tree box is collapsed, and ApplyParams then skips
                    ' ShowAsTree, so a refresh cannot switch between tree and flat display.
                    If (isRefreshMode) Then
                        CType(CE_ShowAsTree.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
                    Else
                        AddColumnsSelectionTab(tabControl, tabGeneral, tabGeneral)
                    End If
                    CE_ShowAsTree.IsChecked = If(useParamValues, mDataView.ShowAsTree, False)
                End If


                CE_ShowLastLevel.IsChecked = If(useParamValues, mDataView.ShowLastLevel, False)
                CE_ShowPartners.IsChecked = If(useParamValues, mDataView.ShowPartners, False)
                If mDataView.IsAnalytic1Enabled Then
                    CE_ShowAnalytic1.IsChecked = If(useParamValues, mDataView.ShowAnalytic1, False)
                End If
                If mDataView.IsAnalytic2Enabled Then
                    CE_ShowAnalytic2.IsChecked = If(useParamValues, mDataView.ShowAnalytic2, False)
                End If

            End Sub

            ''' <summary>
            ''' The base class applies first. The boxes held in fields are read through
            ''' IsChecked.Value, while the other controls are read by name through Value(...).
            ''' </summary>
            Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
                MyBase.ApplyParams(useParamValues, isRefreshMode)

                With mDataView
                    .DateBegin = Value("DateBegin")
                    .DateEnd = Value("DateEnd")
                    .AccountCode = Value("AccountCode")
                    .CurrCode = Value("CurrCode")
                    .ReportCurrTypes = Value("ReportCurrTypes")
                    .SyntAccBalanceTypes = Value("SyntAccBalanceTypes")

                    .ShowLastLevel = CE_ShowLastLevel.IsChecked.Value
                    .ShowPartners = CE_ShowPartners.IsChecked.Value
                    ' Skipped when the analytic is disabled, because neither the box nor the
                    ' parameter exists in that case.
                    If (.IsAnalytic1Enabled) Then .ShowAnalytic1 = CE_ShowAnalytic1.IsChecked.Value
                    If (.IsAnalytic2Enabled) Then .ShowAnalytic2 = CE_ShowAnalytic2.IsChecked.Value
                    .ShowNames = Value("ShowNames")
                    .ShowNullRows = Value("ShowNullRows")
                    If (Not isRefreshMode AndAlso Not mDataView._isFromDatabasesDataView) Then .ShowAsTree = CE_ShowAsTree.IsChecked.Value
                End With

            End Sub

            ''' <summary>
            ''' Rejects the dialog when ValidateWrongPeriod objects to the begin/end pair.
            ''' </summary>
            Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
                Settings.ValidateWrongPeriod(dialog.Value("DateBegin"), dialog.Value("DateEnd"), True)
            End Sub

            ''' <summary>
            ''' Trace: with tree on, checking ShowLastLevel clears the partner and analytic boxes
            ''' and locks them; unchecking it unlocks them. Regardless of tree, the tree box is
            ''' read-only while ShowLastLevel is checked.
            ''' </summary>
            Private Sub CE_ShowLastLevel_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowLastLevel.EditValueChanged
                Try
                    If (Not mDataView._isFromDatabasesDataView) Then
                        If (CE_ShowAsTree.IsChecked.Value) Then
                            Dim R As Boolean = CE_ShowLastLevel.IsChecked.Value
                            If R Then
                                UncheckPartnersAndAnalytics()
                            End If
                            CE_ShowPartners.IsReadOnly = R

                            If (mDataView.IsAnalytic1Enabled) Then CE_ShowAnalytic1.IsReadOnly = R
                            If (mDataView.IsAnalytic2Enabled) Then CE_ShowAnalytic2.IsReadOnly = R
                        End If
                        CE_ShowAsTree.IsReadOnly = CE_ShowLastLevel.IsChecked.Value
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' The mirror of the ShowLastLevel handler: ShowLastLevel is read-only while tree is
            ''' checked. When ShowLastLevel is checked, turning tree on clears and locks the partner
            ''' and analytic boxes, and turning it off unlocks them. This handler only fires when
            ''' CE_ShowAsTree exists, which happens only outside databases mode.
            ''' </summary>
            Private Sub CE_ShowAsTree_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowAsTree.EditValueChanged
                Try
                    CE_ShowLastLevel.IsReadOnly = CE_ShowAsTree.IsChecked.Value

                    If (CE_ShowLastLevel.IsChecked.Value) Then
                        Dim R As Boolean = CE_ShowAsTree.IsChecked.Value
                        If R Then
                            UncheckPartnersAndAnalytics()
                        End If
                        CE_ShowPartners.IsReadOnly = R

                        If (mDataView.IsAnalytic1Enabled) Then CE_ShowAnalytic1.IsReadOnly = R
                        If (mDataView.IsAnalytic2Enabled) Then CE_ShowAnalytic2.IsReadOnly = R
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Disabled analytic boxes are Nothing, so each is touched only when its flag is set.
            ''' </summary>
            Private Sub UncheckPartnersAndAnalytics()

                CE_ShowPartners.IsChecked = False
                If (mDataView.IsAnalytic1Enabled) Then CE_ShowAnalytic1.IsChecked = False
                If (mDataView.IsAnalytic2Enabled) Then CE_ShowAnalytic2.IsChecked = False

            End Sub

            Private Sub CE_ShowPartners_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowPartners.EditValueChanged
                Define_CE_ShowLastLevel_IsReadonly()
            End Sub

            Private Sub CE_ShowAnalytic1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowAnalytic1.EditValueChanged
                Define_CE_ShowLastLevel_IsReadonly()
            End Sub

            Private Sub CE_ShowAnalytic2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowAnalytic2.EditValueChanged
                Define_CE_ShowLastLevel_IsReadonly()
            End Sub

            ''' <summary>
            ''' With tree on, it locks ShowLastLevel whenever a partner or analytic box changes. It
            ''' never unlocks; unlocking happens only in the tree handler.
            ''' </summary>
            Private Sub Define_CE_ShowLastLevel_IsReadonly()
                Try
                    If (Not mDataView._isFromDatabasesDataView) Then
                        If (CE_ShowAsTree.IsChecked.Value) Then CE_ShowLastLevel.IsReadOnly = True
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub


        End Class

        ''' <summary>
        ''' Set once by the constructor. The nested dialog reads it through its mDataView reference,
        ''' because a nested class can reach the private members of its outer class.
        ''' </summary>
        Private _isFromDatabasesDataView As Boolean
    End Class

End Namespace
