' Shows the chart of accounts as a grid or tree and opens account windows for add, edit, view,
' copy and delete. Every action reads the focused or selected ChartOfAccountsRow from
' CurrentViewPanel, reloads the account by code as a SyntheticAccount or a cache row, and then
' opens a window or calls a server method on BOS.CS. InitContextFunctions decides per focused
' account which restructuring actions to offer: making it a parent, partner-based or
' analytic-based, plus initial remainders, a description print and group editing of extension
' fields. Multi-row deletes first export the rows to an XML file, and nothing is deleted if that
' export fails.
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Windows
Imports QuataVik.Core
Imports QuataVik.Core.DBCache
Imports QuataVik.Core.Directories
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.WPFClient.Converters
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources
Imports MessageBox = QuataVik.Core.UI.MessageBox


Namespace Directories
    Public Class ChartOfAccountsDataView
        Inherits DataView(Of ChartOfAccountsRow, BusinessObjectsServer)

        ''' <summary>
        ''' Set once from the constructor. TreeViewAllowed returns its inverse, so asking for a tree
        ''' here turns the base class's tree option off.
        ''' </summary>
        Private mShowAsTree As Boolean
        ''' <summary>
        ''' Cached at construction: true when at least one data view definition exists for the
        ''' "Accounts" group.
        ''' </summary>
        Private mDialogSupported As Boolean
        ''' <summary>
        ''' Loaded only when AllowEdit is true at construction time. While it is Nothing, the
        ''' group-edit menu item is never added and SyntAccountExtensionsGroupEdit returns at once.
        ''' </summary>
        Private mDocExtensionDef As DocumentExtensionDefinition
        ''' <summary>
        ''' Filled by ConstructExtensionUIDialog in SyntAccountExtensionsGroupEdit. It is shared
        ''' with GroupEditExtDialogValidation and EditOneSyntAccountExt, so it has to be rebuilt
        ''' before the dialog is shown.
        ''' </summary>
        Private mExtensionDataItems As List(Of DataItem)

        ''' <summary>
        ''' ShortMode gives a narrow column set: the plain "Acc" code, name and type. The full mode
        ''' shows the tree-formatted code and adds the parent, off-balance, partner, analytic and
        ''' description columns.
        ''' </summary>
        Public Sub New(ByVal ShortMode As Boolean, Optional ByVal ShowAsTree As Boolean = False)
            mShowAsTree = ShowAsTree
            ' DataViewGroup is an overridden constant property, so it already returns "Accounts"
            ' while this constructor runs.
            mDialogSupported = BOS.CS.GetDataViewDefinitionsCount(DataViewGroup) > 0
            MyBase.DataProvider = BOS.Data.GetChartOfAccountsDataProvider()
            With Columns
                If Not ShortMode Then
                    'Arrange all columns width "AccCodeForTree" to show in tree view
                    .Add("AccCodeForTree", Core.Resources.Account)
                Else
                    .Add("Acc", Core.Resources.Account)
                End If
                .Add("Caption", Core.Resources.Name)
                .Add("TypeName", Core.Resources.TypeWord)
                If Not ShortMode Then
                    .Add("ParentAcc", Core.Resources.Parent)
                    .Add("OffBalance", Resources.Resources.AccOffBalanceShort)
                    .Add("Ident", Resources.Resources.PartnerShort)
                    ' The analytics count gates the columns. With a count of 1 only Analytic1 is
                    ' added, with 2 both are added, and with 0 neither is.
                    If BOS.Params.AnalyticsCount() <> 0 Then
                        .Add("Analytic1", Resources.Resources.AnalyticGroup1Short)
                    End If
                    If BOS.Params.AnalyticsCount() = 2 Then
                        .Add("Analytic2", Resources.Resources.AnalyticGroup2Short)
                    End If
                    ' The description flag is turned into an image by BooleanToDescrExists instead
                    ' of being shown as text.
                    With .Add("DescrExists", Core.Resources.Description)
                        .Converter = New BooleanToDescrExists
                        .Format = "Image"
                    End With
                End If
            End With

            ' AllowEdit returns AllowOperation as it stands now. The extension definition is not
            ' loaded again if AllowOperation changes later.
            If AllowEdit Then
                mDocExtensionDef = BOS.MetaDataInfo.GetDocumentExtensionDefinition("Account")
            End If
        End Sub

        ''' <summary>
        ''' SetIsDefault comes out False on both branches. Only the return value depends on
        ''' mShowAsTree: False when a tree was requested, True otherwise.
        ''' </summary>
        Public Overrides Function TreeViewAllowed(ByRef SetIsDefault As Boolean) As Boolean
            If Not mShowAsTree Then
                SetIsDefault = False
            Else
                SetIsDefault = False
            End If
            Return Not mShowAsTree
        End Function

        ''' <summary>
        ''' The key, parent and leaf names match the Acc, ParentAcc and Leaf properties that this
        ''' class reads from ChartOfAccountsRow.
        ''' </summary>
        Public Overrides Function KeyFieldName() As String
            Return "Acc"
        End Function

        Public Overrides Function ParentFieldName() As String
            Return "ParentAcc"
        End Function

        Public Overrides Function IsLeafFieldName() As String
            Return "Leaf"
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Accounts"
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup() As String
            Get
                Return "Accounts"
            End Get
        End Property

        ''' <summary>
        ''' Falls back to the fixed chart-of-accounts title when the schema has no data view
        ''' extension name (null, empty or blank). Otherwise the schema's own caption is used.
        ''' </summary>
        Public Overrides Function Caption() As String
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName()) Then
                Return Resources.Resources.ChartOfAccount
            Else
                Return DataProvider.Schema.Caption()
            End If
        End Function

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Accounting_Lists_ChartOfAccounts"
            End Get
        End Property

        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Viewing is the only action not tied to AllowOperation. Add, edit, copy, delete and
        ''' export all follow it.
        ''' </summary>
        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property


        ''' <summary>
        ''' Seeds a new account from the focused row. A non-leaf row becomes the parent (focusing
        ''' group "20" presets ParentAcc "20"), and the caption is copied whether or not the row is
        ''' a leaf. RTrim strips trailing padding from the row values.
        ''' </summary>
        Public Overrides Sub Add()
            Dim syntAcc As New SyntheticAccountWindow()
            syntAcc.Doc = New SyntheticAccount(BOS)

            If Not CurrentViewPanel Is Nothing Then
                If Not CurrentViewPanel.FocusedRow Is Nothing Then
                    Dim chartOfAccountRow = DirectCast(CurrentViewPanel.FocusedRow, ChartOfAccountsRow)
                    If Not chartOfAccountRow Is Nothing Then
                        With chartOfAccountRow
                            If Not .Leaf Then
                                syntAcc.Doc.ParentAcc = RTrim(.Acc)
                            End If
                            syntAcc.Doc.Caption = RTrim(.Caption)
                        End With
                    End If
                End If
                ' The panel id is passed to the window whenever a panel exists, even when no row
                ' is focused.
                syntAcc.dvpID = CurrentViewPanel.Id
            End If

            syntAcc.Show(False)
        End Sub

        ''' <summary>
        ''' Loads the account fresh by code instead of using the grid row, so the window works on
        ''' current stored data.
        ''' </summary>
        Public Overrides Sub Edit()
            If Not CurrentViewPanel Is Nothing Then
                Dim chartOfAccountRow = DirectCast(CurrentViewPanel.FocusedRow, ChartOfAccountsRow)
                If Not chartOfAccountRow Is Nothing Then
                    Dim accountCode As String = chartOfAccountRow.Acc
                    Dim syntAcc As New SyntheticAccountWindow()
                    syntAcc.Doc = New SyntheticAccount(BOS, accountCode)
                    syntAcc.dvpID = CurrentViewPanel.Id
                    syntAcc.Show(False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Differs from Edit only in passing True to Show.
        ''' </summary>
        Public Overrides Sub View()
            If Not CurrentViewPanel Is Nothing Then
                Dim chartOfAccountRow = DirectCast(CurrentViewPanel.FocusedRow, ChartOfAccountsRow)
                If Not chartOfAccountRow Is Nothing Then
                    Dim syntAcc As New SyntheticAccountWindow()
                    syntAcc.Doc = New SyntheticAccount(BOS, chartOfAccountRow.Acc)
                    syntAcc.dvpID = CurrentViewPanel.Id
                    syntAcc.Show(True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The window gets a clone of the loaded account, so the form edits a separate copy and the
        ''' loaded account object itself is never shown.
        ''' </summary>
        Public Overrides Sub CreateCopy()
            If Not CurrentViewPanel Is Nothing Then
                Dim chartOfAccountRow = DirectCast(CurrentViewPanel.FocusedRow, ChartOfAccountsRow)
                If Not chartOfAccountRow Is Nothing Then
                    Dim tmpSyntAcc = New SyntheticAccount(BOS, chartOfAccountRow.Acc)
                    Dim syntAcc As New SyntheticAccountWindow()
                    syntAcc.Doc = tmpSyntAcc.Clone()
                    syntAcc.dvpID = CurrentViewPanel.Id
                    syntAcc.Show(False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The bulk path needs more than one selected row and an admin user, and two confirmations.
        ''' In every other case, including a non-admin with many rows selected, only the focused row
        ''' is deleted.
        ''' </summary>
        Public Overrides Sub Delete()
            If Not CurrentViewPanel Is Nothing Then
                If CurrentViewPanel.GetSelectedCount() > 1 AndAlso BOS.IsAdmin Then
                    If BOS.IsAdmin AndAlso
                                MessageBox.Show(String.Format(Resources.Resources.WarningDeleteSelectedRows, Resources.Resources.Accounts),
                                           CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.Yes AndAlso
                            MessageBox.Show(Core.Resources.ConfirmDeleteSelectedRows, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        ' The wait cursor covers the export as well. Both the success and the
                        ' failure branch below reset it.
                        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                        Dim syntAccsRowsList As List(Of ChartOfAccountsRow) = CurrentViewPanel.GetSelectedRows(Of ChartOfAccountsRow)()
                        ' Deleting starts only after the selected rows were written to an export
                        ' file. If that fails, the user has already seen a message and no account
                        ' is touched.
                        If ExportDeletedRowsToXML(syntAccsRowsList) Then
                            ' Descending Path order visits a row whose Path extends another row's
                            ' string before that shorter row. This is the reverse of the ascending
                            ' order used in the export.
                            Dim syntAccRowsOrdered = From row In syntAccsRowsList Order By row.Path Descending
                            Dim syntAcc As SyntheticAccount
                            For Each syntAccRow In syntAccRowsOrdered
                                syntAcc = New SyntheticAccount(BOS, syntAccRow.Acc)
                                syntAcc.Delete(False)
                            Next
                            If Not CurrentViewPanel Is Nothing Then
                                ' The whole panel is refreshed because many rows may have
                                ' disappeared. The single-row path below only updates one code.
                                CurrentViewPanel.Refresh(False)
                            End If
                            System.Windows.Input.Mouse.OverrideCursor = Nothing
                        Else
                            If Not System.Windows.Input.Mouse.OverrideCursor Is Nothing Then
                                System.Windows.Input.Mouse.OverrideCursor = Nothing
                            End If
                        End If

                    End If
                Else
                    Dim chartOfAccountRow = DirectCast(CurrentViewPanel.FocusedRow, ChartOfAccountsRow)
                    If Not chartOfAccountRow Is Nothing Then

                        Dim syntAcc As New SyntheticAccount(BOS, chartOfAccountRow.Acc)
                        Dim DeleteByOverdraft As Boolean
                        ' ValidateDelete reports through its ByRef argument whether the account
                        ' would be deleted with its remainders. That flag picks the warning text
                        ' instead of the plain deletion confirmation.
                        syntAcc.ValidateDelete(DeleteByOverdraft)
                        If (MessageBox.Show(If(DeleteByOverdraft, String.Format(Resources.Resources.ValidateAccHaveZRemains, syntAcc.AccountCode),
                                String.Format(Core.Resources.ConfRecordDel, syntAcc.AccountCode)), CommonConst.ProgramName,
                                MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No) Then
                            syntAcc.Delete(False)
                            CurrentViewPanel.Update(syntAcc.AccountCode(), True)
                        End If

                    End If
                End If

            End If
        End Sub

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return mDialogSupported
            End Get
        End Property

        ''' <summary>
        ''' In refresh mode nothing is shown and False is returned. Otherwise the private parameters
        ''' dialog decides the result.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            '! Refresh
            If IsRefreshMode Then
                Return False
            End If

            Return (New CharOfAccDialog(Me)).ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' A parameters dialog with no controls of its own. Prepare only copies the caption, name
        ''' and help id from the owning data view and ignores both flags.
        ''' </summary>
        Private Class CharOfAccDialog
            Inherits DataViewParametersDialogWindow

            Private mDataView As ChartOfAccountsDataView

            Public Sub New(ByVal dataView As ChartOfAccountsDataView)
                MyBase.New(dataView, Nothing)
                mDataView = dataView
            End Sub

            Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
                Caption = BusinessObjects.Resources.Resources.ChartOfAccount
                Name = mDataView.Name
                HelpId = mDataView.HelpID
            End Sub
        End Class

        ''' <summary>
        ''' Rebuilds the context menu for the focused row, whose account is reloaded as a
        ''' SyntheticAccount so its Leaf, Ident, analytic flags and usage can be checked. A row that
        ''' does not cast to ChartOfAccountsRow gets no account actions, but the group-edit entry
        ''' below can still be added.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            Dim dvp As DataViewPanel

            dvp = CurrentViewPanel

            If Not dvp Is Nothing Then
                With dvp
                    If Not IsNothing(.FocusedRow()) Then
                        Dim chofAccountRow = DirectCast(CurrentViewPanel.FocusedRow(), ChartOfAccountsRow)
                        If Not chofAccountRow Is Nothing Then

                            Dim AnalyticCount As Integer = BOS.Params.AnalyticsCount()
                            ' Analytic group 1 is available whenever the count is non-zero, and
                            ' group 2 only when the count is exactly 2.
                            Dim StaticAnalytic1 As Boolean = (AnalyticCount <> 0)
                            Dim StaticAnalytic2 As Boolean = (AnalyticCount = 2)
                            Dim SyntAccount As String = chofAccountRow.Acc
                            Dim SynthAcc As New SyntheticAccount(BOS, SyntAccount)

                            ' Initial remainders are offered only for leaf accounts. Partner-based
                            ' accounts are checked against the analytics-remainders permission and
                            ' the others against the synthetic-remainders permission.
                            If SynthAcc.Leaf Then
                                If ((Not SynthAcc.Ident) AndAlso BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.SyntheticAccountsInitialRems, True)) OrElse
                                    ((SynthAcc.Ident) AndAlso BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AnalyticsInitialRems, True)) Then
                                    .AddContextFunction("ContextFunctions", "ShowInitRemIn",
                                                    Resources.Resources.InitRemIn, New ButtonClickFunction(AddressOf myFuncShowInitRemIn), "", "", False, True)
                                End If
                            End If

                            '! Parent/Identif

                            If SynthAcc.Leaf OrElse (Not SynthAcc.Ident) Then

                                If AllowOperation Then
                                    ' GetUsage reports whether the account has remainders and MT
                                    ' rows. Both conversion actions below depend on it.
                                    Dim Usage As SyntheticAccount.AccountUsage = SynthAcc.GetUsage()

                                    ' Combined with the enclosing condition, MakeItParent appears
                                    ' for any leaf account with remainders, when operations are
                                    ' allowed.
                                    If SynthAcc.Leaf AndAlso Usage.Remainders Then
                                        .AddContextFunction("ContextFunctions", "MakeItParent",
                                            Resources.Resources.MakeParentAndMoveTurnover, New ButtonClickFunction(AddressOf MakeItParent),
                                            "", "", True, True)
                                    End If
                                    ' MakeItIdent appears only for accounts that are not yet
                                    ' partner-based, have remainders and have no MT rows.
                                    If (Not SynthAcc.Ident) AndAlso (Not Usage.MTRows) AndAlso
                                                Usage.Remainders Then
                                        .AddContextFunction("ContextFunctions", "MakeItIdent",
                                        Resources.Resources.MakeIdentAccount, New ButtonClickFunction(AddressOf MakeItIdent), "", "", True, True)
                                    End If
                                End If
                            End If

                            '! Analytic groups
                            If StaticAnalytic1 OrElse StaticAnalytic2 Then
                                If AllowOperation AndAlso SynthAcc.Leaf Then
                                    ' AndAlso binds tighter than OrElse, so this reads (group 1
                                    ' not set and available) or (group 2 not set and available).
                                    ' The inner checks then add one item per group that qualifies.
                                    If (Not SynthAcc.Analytic1) AndAlso StaticAnalytic1 OrElse (Not SynthAcc.Analytic2) AndAlso StaticAnalytic2 Then
                                        If Not SynthAcc.Analytic1 Then
                                            If StaticAnalytic1 Then
                                                .AddContextFunction("ContextFunctions", "MakeItByAnalytic1",
                                                        String.Format(Resources.Resources.MakeItByAnalytic, Resources.Resources.AnalyticGroup1),
                                                    New ButtonClickFunction(AddressOf MakeItByAnalytic1), "", "", True, True)
                                            End If
                                        End If
                                        If Not SynthAcc.Analytic2 Then
                                            If StaticAnalytic2 Then
                                                .AddContextFunction("ContextFunctions", "MakeItByAnalytic2",
                                                        String.Format(Resources.Resources.MakeItByAnalytic, Resources.Resources.AnalyticGroup2),
                                                    New ButtonClickFunction(AddressOf MakeItByAnalytic2), "", "", True, True)
                                            End If
                                        End If
                                    End If
                                End If
                            End If


                            '! Description
                            If CBool(chofAccountRow.DescrExists) Then
                                .AddContextFunction("ContextFunctions", "Description", Core.Resources.Description,
                                    New ButtonClickFunction(AddressOf myFuncShowDescr), "", "", False, True)
                            End If

                        End If

                        ' The group-edit entry needs edit rights, at least one selected row and a
                        ' loaded extension definition.
                        If AllowEdit() AndAlso .GetSelectedAny() AndAlso (Not mDocExtensionDef Is Nothing) Then

                            .AddContextSeparator("SyntAccountsGroupEdit")
                            .AddContextMenuGroup("SyntAccountsGroupEdit", Core.Resources.EditSelected, "groupEdit_16.png")
                            .AddContextFunction("SyntAccountsGroupEdit", "SyntAccountExtensionsGroupEdit",
                                    Core.Resources.DocExtensionsGroupEdit, New ButtonClickFunction(AddressOf SyntAccountExtensionsGroupEdit), "groupEdit_16.png", "", True, True)

                        End If
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Turns the focused account into a partner-based one. It checks the account in the cache,
        ''' asks for confirmation, lets the user pick a partner, checks that partner's code in the
        ''' cache and then passes the partner's PartID to the server.
        ''' </summary>
        Private Sub MakeItIdent()
            If Not CurrentViewPanel Is Nothing Then
                Dim chofAccountRow = DirectCast(CurrentViewPanel.FocusedRow(), ChartOfAccountsRow)
                If Not chofAccountRow Is Nothing Then
                    Dim AccCode As String = chofAccountRow.Acc
                    Dim accRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(AccCode, True)
                    ' An account missing from the cache ends the action with an ASException naming
                    ' the code.
                    If (accRow Is Nothing) Then
                        Throw New ASException(String.Format(Resources.Resources.AccNotExist, AccCode))
                    End If
                    ' An account that is already partner-based is silently skipped, with no
                    ' prompt.
                    If Not accRow.Ident AndAlso MessageBox.Show(Resources.Resources.ConfirmAccByPartFlag, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        Dim dWin As New DialogWindow(Nothing)
                        dWin.Caption = Core.Resources.Account & Core.Resources.CaptionEdit
                        dWin.AddTextBlock(String.Format(Resources.Resources.PartnerLable, accRow.Acc), TextBlockImage.None)
                        ' The 12-character width matches ValueMemberLength. The field is read-only
                        ' and only shows which account is being changed.
                        Dim accountEdit As TextEditExt = dWin.AddStringControl("Account", Core.Resources.Account, 12, True, False)
                        accountEdit.EditValue = accRow.Acc
                        accountEdit.IsReadOnly = True
                        dWin.AddDropDownControl("Partner", Core.Resources.Partner, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True, False, False, True, -1)

                        If dWin.ShowDialog() Then
                            Dim PartnerCode As String
                            PartnerCode = CStr(dWin.Value("Partner"))
                            Dim PartnerRow As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartnerCode, True)
                            ' The partner code picked in the dialog is checked again against the
                            ' cache before the server call. An unknown code raises ASException.
                            If PartnerRow Is Nothing Then
                                Throw New ASException(String.Format(Resources.Resources.PartnerCodeIsNotExist, PartnerCode))
                            End If
                            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                            BOS.CS.MakeAccountPartnerBased(accRow.Acc, PartnerRow.PartID)
                            System.Windows.Input.Mouse.OverrideCursor = Nothing
                            ' Only this account's row is updated. The conversion changes one
                            ' existing account and adds no rows.
                            CurrentViewPanel.Update(AccCode, True)
                        End If
                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Shared by both analytic groups: IsAnalytic1 selects group 1, otherwise group 2. It picks
        ''' the flag that is checked, the drop-down's list view, the cache used to check the code,
        ''' the error message and the flag passed to the server.
        ''' </summary>
        Private Sub MakeItByAnalytic(ByVal IsAnalytic1 As Boolean)
            If Not CurrentViewPanel Is Nothing Then
                Dim chofAccountRow = DirectCast(CurrentViewPanel.FocusedRow(), ChartOfAccountsRow)
                If Not chofAccountRow Is Nothing Then
                    Dim AccCode As String = chofAccountRow.Acc
                    Dim accRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(AccCode, True)
                    If (accRow Is Nothing) Then
                        Throw New ASException(String.Format(Resources.Resources.AccNotExist, AccCode))
                    End If
                    ' Runs only when the selected group is not yet enabled on the account. For
                    ' example, IsAnalytic1 = False with Analytic2 already set does nothing.
                    If (IsAnalytic1 AndAlso Not accRow.Analytic1) OrElse (Not IsAnalytic1 AndAlso Not accRow.Analytic2) Then
                        If MessageBox.Show(Resources.Resources.ConfirmAccByAnalyticFlag, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                            Dim dWin As New DialogWindow(Nothing)
                            dWin.Caption = Core.Resources.Account & Core.Resources.CaptionEdit
                            dWin.AddTextBlock(String.Format(Resources.Resources.AnalyticLable, accRow.Acc), TextBlockImage.None)
                            Dim accountEdit As TextEditExt = dWin.AddStringControl("Account", Core.Resources.Account, 12, True, False)
                            accountEdit.EditValue = accRow.Acc
                            accountEdit.IsReadOnly = True

                            ' Both branches use the control name "AnalyticGroup", so the value is
                            ' read back the same way whichever group was chosen.
                            If IsAnalytic1 Then
                                dWin.AddDropDownControl("AnalyticGroup", Resources.Resources.AnalyticGroup1, New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), True, False, False, True, -1)
                            Else
                                dWin.AddDropDownControl("AnalyticGroup", Resources.Resources.AnalyticGroup2, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), True, False, False, True, -1)
                            End If

                            If dWin.ShowDialog() Then
                                Dim AnalyticCode As String
                                AnalyticCode = CStr(dWin.Value("AnalyticGroup"))
                                Dim AnalyticObject As Object = Nothing
                                If IsAnalytic1 Then
                                    AnalyticObject = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(AnalyticCode, True)
                                Else
                                    AnalyticObject = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(AnalyticCode, True)
                                End If
                                ' The chosen code must exist in the matching group cache.
                                ' Otherwise ASException is raised with the group-specific message.
                                If AnalyticObject Is Nothing Then
                                    Throw New ASException(String.Format(If(IsAnalytic1, Resources.Resources.Analytic1CodeIsNotExist, Resources.Resources.Analytic2CodeIsNotExist), AnalyticCode))
                                End If
                                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                                BOS.CS.MakeAccountAnalyticBased(accRow.Acc, AnalyticCode, IsAnalytic1)
                                System.Windows.Input.Mouse.OverrideCursor = Nothing
                                CurrentViewPanel.Update(AccCode, True)
                            End If
                        End If
                    End If

                End If
            End If
        End Sub

        Private Sub MakeItByAnalytic1()
            MakeItByAnalytic(True)
        End Sub

        Private Sub MakeItByAnalytic2()
            MakeItByAnalytic(False)
        End Sub

        ''' <summary>
        ''' Makes a leaf account into a parent under a new sub-account code that the user enters.
        ''' After the server moves the turnover, the panel is refreshed and the new code is focused.
        ''' </summary>
        Private Sub MakeItParent()
            If Not CurrentViewPanel Is Nothing Then
                Dim chofAccountRow = DirectCast(CurrentViewPanel.FocusedRow(), ChartOfAccountsRow)
                If Not chofAccountRow Is Nothing Then
                    Dim AccCode As String = chofAccountRow.Acc
                    Dim accRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(AccCode, True)
                    If (accRow Is Nothing) Then
                        Throw New ASException(String.Format(Resources.Resources.AccNotExist, AccCode))
                    End If
                    If accRow.Leaf Then
                        Dim dWin As New DialogWindow(Nothing)
                        dWin.Caption = Core.Resources.Account & Core.Resources.CaptionEdit
                        dWin.AddTextBlock(String.Format(Resources.Resources.ParentLable1, accRow.Acc), TextBlockImage.None)
                        ' The current code is shown read-only as "Parent", because the existing
                        ' account becomes the parent. NewAccountDialoqValidation reads it back
                        ' under that name.
                        Dim parentEdit As TextEditExt = dWin.AddStringControl("Parent", Core.Resources.Parent, 12, True, False)
                        parentEdit.EditValue = accRow.Acc
                        parentEdit.IsReadOnly = True
                        dWin.AddStringControl("Account", Core.Resources.Account, 12, True, False)
                        ' The caption is prefilled with the current account's trimmed name, and
                        ' the user can change it.
                        dWin.AddStringControl("Caption", Core.Resources.Name, 255, True, False).EditValue = Trim(accRow.Caption)
                        ' The validation handler rejects a new code that already exists or that
                        ' breaks the prefix rule before the dialog can be accepted.
                        AddHandler dWin.WindowValidation, AddressOf NewAccountDialoqValidation
                        If dWin.ShowDialog() Then
                            ' The new code is trimmed before it is sent to the server and used to
                            ' find the row again.
                            Dim NewSyntAccCode As String = DirectCast(dWin.Value("Account"), String).Trim()
                            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                            BOS.CS.MakeAccountParentAndMoveTurnover(accRow.Acc, NewSyntAccCode, CStr(dWin.Value("Caption")))
                            System.Windows.Input.Mouse.OverrideCursor = Nothing
                            ' A full refresh is needed because the server created a new account
                            ' row. Focusing by value then selects that new row.
                            CurrentViewPanel.Refresh(False)
                            CurrentViewPanel.FocusRowByValue(NewSyntAccCode)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Raises ASException to reject the entered code. The code must not already be in the
        ''' account cache. When CheckSyntheticSubAccountCode is on, it must also start with the
        ''' trimmed parent code: with parent "20", "2001" passes and "3001" fails.
        ''' </summary>
        Private Sub NewAccountDialoqValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Dim SyntAccCode As String = DirectCast(dialog.Value("Account"), String)
            If (BOS.Cache.Accounts.GetAccountByCode(SyntAccCode, True) IsNot Nothing) Then
                Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, SyntAccCode, Core.Resources.Account))
            End If
            If BOS.Params.CheckSyntheticSubAccountCode() Then
                Dim ParentAccCode As String = DirectCast(dialog.Value("Parent"), String)
                If Left(SyntAccCode, Len(ParentAccCode.Trim)) <> ParentAccCode.Trim Then
                    Throw New ASException(Resources.Resources.SyntheticSubAccountAndParentAccountCodesInconsistency)
                End If
            End If
        End Sub

        Private Sub myFuncShowDescr()
            If Not CurrentViewPanel Is Nothing Then
                Try
                    Dim chofAccountRow = DirectCast(CurrentViewPanel.FocusedRow(), ChartOfAccountsRow)
                    If Not chofAccountRow Is Nothing Then
                        ' Uses the first print template returned for report type 150 from the "D"
                        ' template cache.
                        Dim p As Core.Directories.PrintTemplate = BOS.Cache.Templates("D").GetReportPrintTemplates(150, "", "")(0)
                        Dim xrep As New XtraReportTemplate
                        ' The layout stream is used only inside this block. The report document is
                        ' fully built before the stream is disposed.
                        Using ms As IO.MemoryStream = BOS.CS.LoadPrintTemplate(p)
                            Dim descrPrint As New SyntAccDescriptionPrint(chofAccountRow.Acc, BOS)
                            xrep.InitByReportType(New DocPrint(150), descrPrint)
                            xrep.LoadLayout(ms)
                            xrep.Name = "SyntAccDescr"
                            xrep.CreateDocument()
                        End Using
                        ShowDescr(xrep, chofAccountRow.Acc)
                    End If
                Catch ex As Exception
                    ' Any exception while finding, loading or building the report goes to the
                    ' shared error handler instead of reaching the menu command.
                    Settings.ErrorHandler(ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Opens a print preview titled with the trimmed account code. Win32Exception is wrapped in
        ''' ASException, and other exceptions are rethrown unchanged.
        ''' </summary>
        Private Sub ShowDescr(
                    ByVal xrep As XtraReportTemplate, ByVal SyntAcc As String)

            Try
                ModPrint.DocumentPrint(xrep, PrintMode.PrintPreview, 0,
                                      String.Format(Resources.Resources.SyntAccDescrTitle, SyntAcc.Trim), True, "")

            Catch ex As ComponentModel.Win32Exception
                Throw New ASException(ex.Message, ex)
            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Opens the initial-remainders view for a leaf account, set up with its partner and
        ''' analytic flags. A non-leaf account raises ValidateParentAcc instead.
        ''' </summary>
        Private Sub myFuncShowInitRemIn()
            If Not CurrentViewPanel Is Nothing Then
                Dim chofAccountRow = DirectCast(CurrentViewPanel.FocusedRow(), ChartOfAccountsRow)
                If Not chofAccountRow Is Nothing Then
                    Dim AccCode As String = chofAccountRow.Acc
                    Dim accRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(AccCode, True)
                    If (accRow Is Nothing) Then
                        Throw New ASException(String.Format(Resources.Resources.AccNotExist, AccCode))
                    End If
                    If accRow.Leaf Then
                        With New AccountsInitialRemsDataView(accRow.Ident,
                            accRow.Analytic1,
                            accRow.Analytic2,
                            accRow.Acc, 0) With {
                                .AllowOperation = IIf(accRow.Ident, BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AnalyticsInitialRems, False), BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.SyntheticAccountsInitialRems, False))
                            }
                            .Show(False, True)
                        End With
                    Else
                        Throw New ASException(Resources.Resources.ValidateParentAcc)
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Applies one set of extension field values to every selected account, or to the focused
        ''' account when nothing is selected. Each account is saved on its own, failures are
        ''' collected into one error report, and every processed row is then updated.
        ''' </summary>
        Private Sub SyntAccountExtensionsGroupEdit()
            If mDocExtensionDef Is Nothing Then
                Return
            End If

            Dim chartOfAccountsRows As New List(Of ChartOfAccountsRow)()
            Dim errorRepViewer As New EnumerateErrorsReportViewer(Core.Resources.ASerrWindow, "SyntAccountExtensionsGroupEdit")

            Dim dWin As New DialogWindow(Nothing)
            ' The handler is attached before the item list exists. It is only called once the
            ' dialog is shown, by which time mExtensionDataItems has been rebuilt.
            AddHandler dWin.WindowValidation, AddressOf GroupEditExtDialogValidation

            With CurrentViewPanel
                If .GetSelectedAny() Then
                    chartOfAccountsRows = .GetSelectedRows(Of ChartOfAccountsRow)()
                Else
                    chartOfAccountsRows.Add(DirectCast(.FocusedRow(), ChartOfAccountsRow))
                End If
            End With

            dWin.Caption = Core.Resources.EditSelected
            dWin.Name = "SyntAccountExtensionsGroupEdit"

            mExtensionDataItems = New List(Of DataItem)()
            ' Fills mExtensionDataItems and adds matching controls to the dialog. Validation and
            ' apply steps later depend on that list.
            MetaDataModule.ConstructExtensionUIDialog(mDocExtensionDef, mExtensionDataItems, dWin, Resources.Resources.ChartOfAccount)

            If dWin.ShowDialog() Then
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                For Each accountRow As ChartOfAccountsRow In chartOfAccountsRows
                    ' Each account is reloaded by code. A failure on one account is logged and the
                    ' loop goes on with the rest.
                    EditOneSyntAccountExt(New SyntheticAccount(BOS, accountRow.Acc), dWin, errorRepViewer)
                Next
                System.Windows.Input.Mouse.OverrideCursor = Nothing

                If errorRepViewer.HasErrors Then
                    errorRepViewer.Show(False, True)
                End If

                ' Every row is updated, including rows whose save failed.
                For Each accountRow As ChartOfAccountsRow In chartOfAccountsRows
                    CurrentViewPanel.Update(accountRow.Acc, True)
                Next
            End If
        End Sub

        Private Sub GroupEditExtDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            MetaDataModule.CheckGroupEditExtDialogValidation(mExtensionDataItems, dialog, args)
        End Sub

        ''' <summary>
        ''' Copies the dialog's extension values into the account and saves it in its own
        ''' transaction with a log comment. On any exception it rolls back if a transaction is open
        ''' and records the message instead of rethrowing.
        ''' </summary>
        Private Sub EditOneSyntAccountExt(ByVal syntAccountDoc As SyntheticAccount, ByVal dialog As DialogWindow, ByVal errorRepViewer As EnumerateErrorsReportViewer)
            Try
                'Apply doc extension changes from dialog to account doc.
                MetaDataModule.ApplyExtensionValuesFromDialog(syntAccountDoc, mExtensionDataItems, dialog)

                'Store doc ext changes. Commit & Rollback (if error occurs) transaction.
                BOS.BeginTrans()
                Dim storeRequest As New StoreRequest()
                storeRequest.DocLogComment = Core.Resources.DocExtensionsGroupEdit
                syntAccountDoc.Store(storeRequest)
                BOS.CommitTrans()
            Catch ex As Exception
                ' The check is needed because a failure while applying values happens before
                ' BeginTrans, when no transaction is open yet.
                If BOS.ActiveTrans() Then
                    BOS.RollBackTrans()
                End If
                errorRepViewer.AddError(ex.Message)
            End Try
        End Sub

        Public Overrides ReadOnly Property AllowExport() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property


        ''' <summary>
        ''' Reloads the account by the row's code and returns its exchange objects.
        ''' ExportDeletedRowsToXML writes these before a bulk delete.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As ChartOfAccountsRow) As ExchangeBase()
            Dim syntAcc As New SyntheticAccount(BOS, row.Acc)
            Return syntAcc.PrepareToExport()
        End Function

        ''' <summary>
        ''' Writes the exchange objects of all given rows into one new XML file in the export
        ''' directory. It returns False after showing a message for access, IO or other errors, and
        ''' True once the file is complete.
        ''' </summary>
        Private Function ExportDeletedRowsToXML(ByVal SyntAccountsList As List(Of ChartOfAccountsRow)) As Boolean
            Dim ExportDestFolder As String = Settings.GetExportDirectory()
            ' The name ends in month, day and time to the second. Two exports in the same second
            ' produce the same name.
            Dim FullFileName = ExportDestFolder & "\" & "Export_DeletedChartOfAccountsRows" & Format(DateTime.Now, "MMdd_HHmmss") & ".xml"
            Try

                ' CreateNew refuses to overwrite. An existing file raises an IOException, which
                ' the handler below reports as FileAlreadyExists.
                Using fs As New FileStream(FullFileName, FileMode.CreateNew)
                    Dim writerSettings As New XmlWriterSettings()
                    writerSettings.Encoding = Encoding.UTF8
                    writerSettings.NamespaceHandling = NamespaceHandling.OmitDuplicates
                    writerSettings.Indent = True

                    ' The writer is created over the FileStream. The inner Using disposes the
                    ' writer and the outer Using disposes the stream.
                    Dim xwr As XmlWriter = XmlWriter.Create(fs, writerSettings)
                    Dim ACExchProc As New ExchangeProcessor()

                    Dim arrayToExport As ExchangeBase()

                    Using xwr
                        xwr.WriteStartDocument()
                        ' All objects go under one root "Exchange" element in the ExchangeBase
                        ' namespace.
                        xwr.WriteStartElement("Exchange", ExchangeBase.NamespaceURI)

                        'sort list according path
                        Dim syntAccRowsOrdered = From row In SyntAccountsList Order By row.Path
                        For Each syntAccRow As ChartOfAccountsRow In syntAccRowsOrdered
                            If Not syntAccRow Is Nothing Then
                                arrayToExport = PrepareToExport(syntAccRow)
                                ' Rows whose PrepareToExport returns Nothing or an empty array add
                                ' nothing to the file.
                                If Not arrayToExport Is Nothing AndAlso arrayToExport.Count > 0 Then
                                    For Each expObj As ExchangeBase In arrayToExport
                                        ACExchProc.Serialize(expObj, xwr)
                                    Next
                                End If
                            End If
                        Next
                        xwr.WriteEndElement()
                        xwr.WriteEndDocument()
                        xwr.Flush()

                    End Using
                End Using

            Catch exAccess As UnauthorizedAccessException
                MessageBox.Show(Core.Resources.IBAccessDenied & vbNewLine & ExportDestFolder,
                            CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            Catch exIO As IO.IOException
                MessageBox.Show(String.Format(Core.Resources.FileAlreadyExists, FullFileName),
                            CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            Catch ex As Exception
                Core.UI.Settings.ErrorHandler(ex)
                Return False
            End Try
            Return True
        End Function

        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Matches the 12-character account code fields used in the dialogs of this class.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Return 12
        End Function

        ''' <summary>
        ''' The drop-down stores the account code as its value and shows the caption as its comment,
        ''' both read by index from Data.
        ''' </summary>
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).Acc
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption
        End Function

    End Class

End Namespace
