' Manages the main window's login and logout from the ribbon, and saves the ribbon and home panel
' state to the current user's registry key so it can be read back when panels are set up. It also
' docks the navigator and recents panels as tabs in one left-hand group and handles the keyboard
' shortcuts that show them. It tracks which docked panel is active so the ribbon buttons can be
' enabled to match. It rebuilds tree expansion state and the favorites ribbon from comma-separated
' per-user string parameters. In LogOut the server-side saves run before the logout call, while
' the connection is still checked as usable.
Imports System.ComponentModel
Imports QuataVik.Core.UI.Dialogs
Imports QuataVik.Core.UI.Navigation
Imports QuataVik.Core.UI.Reporting
Imports QuataVik.Core.UI.Settings
Imports QuataVik.ASML
Imports QuataVik.ASML.Log
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Ribbon
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Win32
Imports QuataVik.Core.UI.Services

Partial Public MustInherit Class MainWindowBase
    Inherits DXRibbonWindow
    Implements INotifyPropertyChanged


#Region "Log in and log out"
    ''' <summary>
    ''' Clicking Login while already logged in acts as a user switch: the user may confirm, then the
    ''' session is logged out with settings saved, and LogIn runs. Declining marks the click handled
    ''' and keeps the session.
    ''' </summary>
    Private Sub bLogin_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bLogin.ItemClick
        Try
            ' The thrown ASException is caught below and passed to ErrorHandler, so nothing is
            ' logged out while the backup window is still open.
            If Not AutoBackupWindow Is Nothing Then
                Throw New ASException(Core.Resources.BackupIsNotYetComplete)
            End If

            If BOS().IsLoggedIn Then
                ' The confirmation appears only when CheckOpenWindows is true, because AndAlso
                ' short-circuits. Any answer other than Yes cancels.
                If CheckOpenWindows AndAlso MessageBox.Show(Core.Resources.ConfirmLogout, Core.Resources.Logout, MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then
                    e.Handled = True
                    Exit Sub
                End If
                LogOut(True)
            End If
            ' LogIn has an empty body here and is meant to be supplied by a derived window.
            LogIn()
        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' This runs the same backup and confirmation guards as Login, but it only logs out and does
    ''' not log in again.
    ''' </summary>
    Private Sub bLogout_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bLogout.ItemClick
        Try
            If Not AutoBackupWindow Is Nothing Then
                Throw New ASException(Core.Resources.BackupIsNotYetComplete)
            End If

            If CheckOpenWindows AndAlso MessageBox.Show(Core.Resources.ConfirmLogout, Core.Resources.Logout, MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then
                Exit Sub
            End If

            LogOut(True)
        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub


    ''
    '' Осъществява изход от системата
    ''
    Public Sub LogOut(Optional ByVal bSaveSettings As Boolean = False)
        ' Returning early when not logged in means a second call after logout does nothing.
        If Not BOS().IsLoggedIn Then Exit Sub

        ' The event is raised first, so handlers run while the session and connection are still
        ' open.
        If bSaveSettings Then RaiseEvent ResponseOnLogOut(Me)
        ' The logout is written to the database log only for the Accountant and BookKeeper system
        ' types. ProcessId is then incremented, so the next logged logout uses the following id.
        If SettingsHelper.SystemType = SystemTypes.Accountant OrElse SettingsHelper.SystemType = SystemTypes.BookKeeper Then
            BOS.CSBase.WriteToDbLog(GetKey(), Core.Resources.Logout, ProcessId)
            ProcessId += 1
        End If

        ' Server-side saving and logout need a live connection. The UI clearing below runs either
        ' way, so the window returns to the logged-out state even when the connection is gone.
        If Not BOS.Connection() Is Nothing AndAlso BOS.CheckConnectionState() Then
            If bSaveSettings Then
                Dim sNodeState As String = CollectNodesState()
                ' A blank navigator state is not stored, so an empty collection does not overwrite
                ' the value already saved.
                If Not String.IsNullOrWhiteSpace(sNodeState) Then
                    BOS().CoreParams().StoreNavigatorStateParam(BOS().UserId, sNodeState)
                End If
                SaveFavoritesRibbon()
            End If
            BOS().CheckActiveTrans()
            BOS().Logout()
        End If

        ' The status bar, application token and title are cleared whether or not the server logout
        ' above ran.
        StatusBarLoginInner.Content = ""
        StatusBarDBNameInner.Content = ""
        StatusBarWorkPeriod.Content = ""
        BOS().ClearApplicationToken()
        LogOutApp()
        setTitle("")
        ' SaveSettings reads HomePanel.Visibility and the ribbon state, so it runs before
        ' CloseAllPanels changes the layout.
        If bSaveSettings Then SaveSettings()

        CloseAllPanels()
        SetBarsStates()
        RibbonPageFavorites.IsEnabled = False
    End Sub

    ''' <summary>
    ''' The base class returns an empty key. WriteToDbLog in LogOut receives whatever an override
    ''' returns.
    ''' </summary>
    Protected Overridable Function GetKey() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' This is an overridable hook with no base behavior.
    ''' </summary>
    Public Overridable Sub RefreshWorkPeriodStatusBar()

    End Sub


    Public Overridable Sub LogIn()

    End Sub

    ''' <summary>
    ''' This is an overridable hook called from LogOut after the session data is cleared and before
    ''' the title is reset.
    ''' </summary>
    Public Overridable Sub LogOutApp()

    End Sub


    Public Delegate Sub ResponseOnLogOutEventHandler(sender As Object)

    ''' <summary>
    ''' The event is raised only from LogOut, and only when bSaveSettings is True.
    ''' </summary>
    Public Event ResponseOnLogOut As ResponseOnLogOutEventHandler

    ''
    '' Установява състоянието на лентата с инструменти
    '' 
    Protected Sub SetPanelsState()
        Dim oKey As RegistryKey
        ' The key is opened read-only. If it does not exist, the defaults below apply: ribbon not
        ' minimized, toolbar in Default mode, home panel shown with tag "Main".
        oKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
        Dim HomePageState As String = "1"
        Dim HomePageTag As String = "Main"
        Dim bMinimized As Boolean
        Dim bToolbarModeBottom As Boolean
        If oKey Is Nothing Then
            bMinimized = False
            bToolbarModeBottom = True
        Else
            ' The stored home panel values are read only when the home panel is allowed. Otherwise
            ' the defaults "1" and "Main" remain but are not used.
            If (AllowHomePanel) Then
                HomePageState = CStr(oKey.GetValue("HomePageState", "1"))
                HomePageTag = CStr(oKey.GetValue("HomePageTag", "Main"))
            End If
            ' Values are stored as the strings "1" and "0" written by SaveSettings. For example,
            ' "1" gives a minimized ribbon, and anything else leaves it expanded.
            bMinimized = DirectCast(oKey.GetValue("RibbonMinimized", "0"), String) = "1"
            bToolbarModeBottom = DirectCast(oKey.GetValue("RibbonToolbarMode", "1"), String) = "1"
            oKey.Close()
        End If

        Ribbon.IsMinimized = bMinimized
        ' A stored "1" maps to Default mode and "0" to ShowAbove, which mirrors the mapping in
        ' SaveSettings.
        Ribbon.ToolbarShowMode = If(bToolbarModeBottom, RibbonQuickAccessToolbarShowMode.Default, RibbonQuickAccessToolbarShowMode.ShowAbove)

        If (AllowHomePanel) Then
            HomePanel.Tag = HomePageTag
            ' CBool turns "1" into True, which shows the panel, and "0" into False, which
            ' collapses it.
            If CBool(HomePageState) Then
                ShowHomePanel()
            Else
                HomePanel.Visibility = Windows.Visibility.Collapsed
            End If
        End If

        Navigation.NavigatorPanel.FirstCall = True
        ShowNavigatorPanel()

        ShowHistoryPanel()

        SetBarsStates()
    End Sub


    ''
    '' Записва състоянието на лентата с инструменти
    ''
    Private Sub SaveSettings()
        Dim oKey As RegistryKey
        ' CreateSubKey opens the key for writing, creating it if needed. The same key path is read
        ' by SetPanelsState.
        oKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)

        If Not oKey Is Nothing Then
            If Ribbon.IsMinimized Then
                oKey.SetValue("RibbonMinimized", "1")
            Else
                oKey.SetValue("RibbonMinimized", "0")
            End If

            If Ribbon.ToolbarShowMode = RibbonQuickAccessToolbarShowMode.Default Then
                oKey.SetValue("RibbonToolbarMode", "1")
            Else
                oKey.SetValue("RibbonToolbarMode", "0")
            End If

            ' HomePageTag is written only when the tag is set, so otherwise the earlier stored tag
            ' stays in place.
            If (AllowHomePanel AndAlso Not IsNothing(HomePanel)) Then
                If (HomePanel.Visibility = Windows.Visibility.Visible) Then
                    oKey.SetValue("HomePageState", "1")
                Else
                    oKey.SetValue("HomePageState", "0")
                End If
                If Not IsNothing(HomePanel.Tag) Then
                    oKey.SetValue("HomePageTag", HomePanel.Tag.ToString())
                End If
            End If

            oKey.Close()

            ' The navigator and history panel settings are saved only when the registry key was
            ' obtained.
            Navigation.NavigatorPanel.SaveSettings()

            SaveHistoryPanelState()
        End If
    End Sub

    Private Sub bExit_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExit.ItemClick
        Try
            Close()
        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub


    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' When the window closes, the hosting environment is initialized with Nothing.
        InitHostingEnvironment(Nothing)
    End Sub

#End Region

#Region "Settings"
    ''
    '' Смяна на парола
    ''
    Private Sub bChangePassword_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bChangePassword.ItemClick
        ' CheckActiveTrans runs before the password dialog opens, as it does before the server
        ' logout in LogOut.
        BOS.CheckActiveTrans()
        Dim oForm = New PasswordChangeWindow
        oForm.ShowDialog()
    End Sub


    ''
    '' Форма за настайки
    ''
    Private Sub bOptionsWindow_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bOptionsWindow.ItemClick
        ' The application menu is collapsed first so it does not remain open over the options
        ' window.
        ApplicationMenu.Visibility = Windows.Visibility.Collapsed
        ShowOptionsWindow(False)
    End Sub
#End Region


#Region "Panels"
    Private Sub ExplorerPanelBarItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ExplorerPanelBarItem.ItemClick
        ShowNavigatorPanel()
        ' Marking the click handled stops further processing of the ribbon item click.
        e.Handled = True
    End Sub

    Private Sub RecentPanelBarItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles RecentPanelBarItem.ItemClick
        ShowRecentPanel()
        e.Handled = True
    End Sub


    ''
    '' ShowHomePanel
    '' Показва или активира (ако е показан) панела Начало
    ''
    Private Sub HomePanelItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles HomePanelItem.ItemClick
        ' The home panel opens only when AllowHomePanel is set, the same check used by the F11
        ' shortcut.
        If (AllowHomePanel) Then ShowHomePanel()
    End Sub


    Private Sub BarButtonCheckOnlineServices_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonCheckOnlineServices.ItemClick
        Try
            Dim FrmServices As New CheckOnlineServicesWindow
            FrmServices.ShowDialog()
        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub


    Public Overridable Sub ShowHomePanel()

    End Sub


    Private Sub ShowNavigatorPanel()
        ' The group must exist and be attached before the panel is restored or added into it.
        AddNavigatorGroup()
        ' When the panel reference was cleared on close, Restore recreates it. When it exists but
        ' has no parent, it is docked as a tab beside an attached recents panel, or else added to
        ' the group.
        If (NavigatorPanel.NavPanel Is Nothing) Then
            NavigatorPanel.Restore(False)
        Else
            If IsNothing(NavigatorPanel.NavPanel.Parent) Then
                If Not IsNothing(RecentsPanel) AndAlso Not IsNothing(RecentsPanel.Parent) Then
                    LayoutManager.DockController.Dock(NavigatorPanel.NavPanel, RecentsPanel, DevExpress.Xpf.Layout.Core.DockType.Fill)
                Else
                    NavigatorGroup.Items.Add(NavigatorPanel.NavPanel)
                End If
            End If
        End If
        ' The active nav bar group's content must be a TreeView, because DirectCast throws
        ' otherwise. That tree receives keyboard focus.
        Dim tree As TreeView = DirectCast(NavigatorPanel.NavPanel.navBar.ActiveGroup.Content, TreeView)
        FocusManager.SetFocusedElement(Me, tree)
    End Sub


    Private Sub ShowRecentPanel()
        ' The panel is shown only when its ribbon link is visible. The HistoryPanel is created
        ' once and then reused after later closes, with floating and moving disabled.
        If RecentPanelBarItemLink.IsVisible Then
            If RecentsPanel Is Nothing Then
                RecentsPanel = New HistoryPanel(RecentsController)
                With RecentsPanel
                    .Categories = InitHistoryCategories()
                    .AllowFloat = False
                    .AllowMove = False
                    .AllowClose = True
                End With
            End If

            ' An already docked panel is only activated. A detached one is docked as a tab beside
            ' an attached navigator, or else added to the navigator group, and then activated.
            If Not IsNothing(RecentsPanel.Parent) Then
                LayoutManager.Activate(RecentsPanel)
                ' The grid is focused only when it has visible rows. The current row becomes the
                ' selected one so the highlight and the keyboard position agree.
                If RecentsPanel.xGrid.VisibleRowCount > 0 Then
                    FocusManager.SetFocusedElement(RecentsPanel, RecentsPanel.xGrid)
                    RecentsPanel.xGrid.SelectedItem = RecentsPanel.xGrid.CurrentItem
                End If
            Else
                AddNavigatorGroup()
                If Not IsNothing(NavigatorPanel.NavPanel) AndAlso Not IsNothing(NavigatorPanel.NavPanel.Parent) Then
                    LayoutManager.DockController.Dock(RecentsPanel, NavigatorPanel.NavPanel, DevExpress.Xpf.Layout.Core.DockType.Fill)
                Else
                    NavigatorGroup.Items.Add(RecentsPanel)
                End If
                LayoutManager.Activate(RecentsPanel)
                If RecentsPanel.xGrid.VisibleRowCount > 0 Then
                    FocusManager.SetFocusedElement(RecentsPanel, RecentsPanel.xGrid)
                    RecentsPanel.xGrid.SelectedItem = RecentsPanel.xGrid.CurrentItem
                End If
            End If
        End If
    End Sub


    Private Sub AddNavigatorGroup()
        ' Each call is repeatable: the group is created once, and it is inserted as the first item
        ' of MainGroup only when it is detached.
        If IsNothing(NavigatorGroup) Then
            NavigatorGroup = New TabbedGroup With {.AllowDrop = False, .AllowMove = False, .ClosingBehavior = ClosingBehavior.ImmediatelyRemove}
        End If
        If IsNothing(NavigatorGroup.Parent) Then
            MainGroup.Items.Insert(0, NavigatorGroup)
        End If
        ' The 200-pixel width is set only before either panel exists, so a width chosen later by
        ' the user is not reset on each call.
        If IsNothing(NavigatorPanel.NavPanel) AndAlso IsNothing(RecentsPanel) Then
            NavigatorGroup.ItemWidth = New GridLength(200, GridUnitType.Pixel)
        End If
        NavigatorGroup.AllowFloat = False
        NavigatorGroup.AllowMove = False

        ' A detached left auto-hide group is replaced with a new one and registered with the
        ' layout manager.
        If AutoHideLeft.Parent Is Nothing Then
            AutoHideLeft = New AutoHideGroup With {.DockType = Dock.Left, .Name = "AutoHideLeft", .ClosingBehavior = ClosingBehavior.ImmediatelyRemove, .AllowFloat = False, .AllowMove = False}
            LayoutManager.AutoHideGroups.Add(AutoHideLeft)
        End If
    End Sub

#End Region

    Private Sub MainWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' Shortcuts run only when logged in, or for Ctrl+F12 and Ctrl+F9. Modifiers are compared
        ' for equality, so Ctrl+Shift+O does not match Ctrl+O.
        If BOS().IsLoggedIn OrElse (Keyboard.Modifiers = ModifierKeys.Control AndAlso (e.Key = Key.F12 OrElse e.Key = Key.F9)) Then
            Try
                If Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.O Then
                    ShowOptionsWindow(False)
                    e.Handled = True
                ElseIf Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.F10 Then
                    ShowRecentPanel()
                    e.Handled = True
                ElseIf Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.F11 Then
                    ShowNavigatorPanel()
                    e.Handled = True
                ElseIf Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.F11 Then
                    ' F11 is marked handled even when the home panel is not shown, for example for
                    ' the SalesManagement system type.
                    If AllowHomePanel AndAlso SettingsHelper.SystemType <> SystemTypes.SalesManagement Then ShowHomePanel()
                    e.Handled = True
                End If
            Catch ex As Exception
                ErrorHandler(ex)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' This sets baseline button states. Logout, password change and options need a login without
    ''' emergency mode, while the panel buttons need either one. The sender is ignored here, and all
    ''' data view commands start disabled.
    ''' </summary>
    Public Overridable Sub SetBarsStates(Optional sender As Object = Nothing)
        'File
        bLogin.IsEnabled = True
        bLogout.IsEnabled = BOS().IsLoggedIn AndAlso Not BOS.EmergencyMode
        bChangePassword.IsEnabled = bLogout.IsEnabled
        'View
        bOptionsWindow.IsEnabled = bLogout.IsEnabled
        bExit.IsEnabled = True

        ExplorerPanelBarItem.IsEnabled = BOS().IsLoggedIn OrElse BOS.EmergencyMode
        HomePanelItem.IsEnabled = AllowHomePanel AndAlso ExplorerPanelBarItem.IsEnabled
        RecentPanelBarItem.IsEnabled = ExplorerPanelBarItem.IsEnabled

        'Dataview
        bDataViewAdd.IsEnabled = False
        bDataViewEdit.IsEnabled = False
        bDataViewCreateCopy.IsEnabled = False
        bDataViewDelete.IsEnabled = False
        bShowDataViewDialog.IsEnabled = False
        bRefreshDataView.IsEnabled = False
        bExportToExcel.IsEnabled = False
        cmdGroupPanel.IsEnabled = False
        cmdFind.IsEnabled = False
        cmdAutoFilter.IsEnabled = False
        btnFilterSelected.IsEnabled = False
        cmdClearSort.IsEnabled = False
        bPrintPreview.IsEnabled = False
        bPrint.IsEnabled = False
        bPrintOptions.IsEnabled = False
        cmdShowTransactions.IsEnabled = False
        bDataViewDocument.IsEnabled = False
        bExportDocumentExcel.IsEnabled = False
        bDocumentHistory.IsEnabled = False
        ' Restore connection and close windows depend only on IsLoggedIn, not on emergency mode.
        btnRestoreConnection.IsEnabled = BOS.IsLoggedIn
        btnCloseWindows.IsEnabled = btnRestoreConnection.IsEnabled

    End Sub


    Private Sub LayoutManager_DockItemActivating(sender As Object, e As DevExpress.Xpf.Docking.Base.ItemCancelEventArgs) Handles LayoutManager.DockItemActivating
        Dim DVPanel As DataViewPanel = TryCast(e.Item, DataViewPanel)
        ' mCurrentPanel is set for any activated item. CurrentViewPanel is set only for a
        ' DataViewPanel and cleared for tree and report panels.
        mCurrentPanel = e.Item
        If Not IsNothing(DVPanel) Then
            CurrentViewPanel = DVPanel
            mCurrentPanel = DVPanel
            SetBarsStates(DVPanel)

        Else
            Dim TVPanel As TreeViewPanel = TryCast(e.Item, TreeViewPanel)
            If Not IsNothing(TVPanel) Then
                CurrentViewPanel = Nothing
                mCurrentPanel = TVPanel
                SetBarsStates(TVPanel)
            Else
                Dim rpanel As AsReportViewer = TryCast(e.Item, AsReportViewer)
                If Not IsNothing(rpanel) Then
                    CurrentViewPanel = Nothing
                    mCurrentPanel = rpanel
                    SetBarsStates(rpanel)
                Else
                    Dim HistoryPanel As HistoryPanel = TryCast(e.Item, HistoryPanel)
                    ' Activating the history panel only turns off NewItemsMode. The current panels
                    ' and the ribbon button states stay as they were.
                    If Not IsNothing(HistoryPanel) Then
                        RecentsController.NewItemsMode = False
                    End If
                End If
            End If
        End If
    End Sub


    ''
    '' Събитие LayoutManager.DockItemClosing
    ''
    Private Sub LayoutManager_DockItemClosing(sender As Object, e As DevExpress.Xpf.Docking.Base.ItemCancelEventArgs) Handles LayoutManager.DockItemClosing
        Try
            ' The home panel is collapsed rather than dropped, so SaveSettings records it as
            ' hidden and ShowHomePanel can bring it back.
            If AllowHomePanel AndAlso e.Item Is HomePanel Then
                e.Item.Visibility = Windows.Visibility.Collapsed
                e.Cancel = False
            ElseIf e.Item Is NavigatorPanel.NavPanel Then
                ' Clearing the reference makes the next ShowNavigatorPanel call Restore a new
                ' panel.
                NavigatorPanel.NavPanel = Nothing
            Else
                If e.Item Is RecentsPanel Then
                    ' The recents panel refreshes its items before closing. Its instance stays in
                    ' RecentsPanel for reuse.
                    RecentsPanel.UpdateItems()
                End If
                ' References to the closing item are cleared before SetBarsStates runs, so the
                ' buttons no longer follow a closed panel.
                If mCurrentPanel Is e.Item Then
                    mCurrentPanel = Nothing
                End If
                If CurrentViewPanel Is e.Item Then
                    CurrentViewPanel = Nothing
                End If
                SetBarsStates()

                If Not IsNothing(TryCast(e.Item, DataViewPanel)) Then
                    DirectCast(e.Item, DataViewPanel).SaveSettingsOnClose()
                End If
            End If
        Catch ex As Exception
            ' Errors while closing are only logged as warnings, and the item still closes.
            GibraltarLogWarning("LayoutManager.DockItemClosing: ", ex.Message, "System.Info")
        End Try
    End Sub


    ''
    '' Loads Nodes State in Navigator Bar Tree
    '' 
    Sub LoadNavigatorNodes()
        If BOS().EmergencyMode Then Exit Sub

        ' Each entry is a flag letter followed by a Short command. For example, "E12,C15" gives 12
        ' as expanded and 15 as collapsed. For duplicate commands the first entry wins.
        Dim sRes As String = BOS().CoreParams().GetStringParam(7000, BOS().UserId)
        If sRes <> "" Then
            Dim strArray() As String
            strArray = Split(sRes, ",")
            Dim i As Integer
            Dim nd As New Dictionary(Of Short, Boolean)
            For i = 0 To (strArray.Count - 1)
                Dim sCommand = CShort(Mid(strArray(i), 2))
                Dim IsExp = Mid(strArray(i), 1, 1) = "E"
                If Not nd.ContainsKey(sCommand) Then
                    nd.Add(sCommand, IsExp)
                End If
            Next

            For Each nb As DevExpress.Xpf.NavBar.NavBarGroup In NavigatorPanel.NavPanel.navBar.Groups
                Dim root As TreeView = DirectCast(nb.Content, TreeView)
                ' Every group tree gets the font, but only when a stored value exists.
                root.FontFamily = New Media.FontFamily(GetFontFamily(False))
                root.FontSize = GetFontSize(False)
                For Each T As TreeViewItem In root.Items
                    ' Top-level nodes with children always recurse, even when their own command is
                    ' not listed.
                    If T.Items.Count > 0 Then
                        Dim TCommand = CType(T, NavigationBarCommand).Command
                        If nd.ContainsKey(TCommand) Then
                            T.IsExpanded = nd(TCommand)
                        End If
                        LoadChildsNodesState(T, nd)
                    End If
                Next
            Next
        End If
    End Sub


    ''' <summary>
    ''' Below the top level, recursion continues only into children whose own command is in the
    ''' dictionary. A listed grandchild under an unlisted node keeps its current state.
    ''' </summary>
    Private Sub LoadChildsNodesState(root As TreeViewItem, sd As Dictionary(Of Short, Boolean))
        For Each T As TreeViewItem In root.Items
            If T.HasItems Then
                ' Every node that has children must be a NavigationBarCommand, because CType
                ' throws otherwise.
                Dim TCommand = CType(T, NavigationBarCommand).Command
                If sd.ContainsKey(TCommand) Then
                    T.IsExpanded = sd(TCommand)
                    LoadChildsNodesState(T, sd)
                End If
            End If
        Next
    End Sub


    Sub LoadFavoriteRibbon()
        If BOS().EmergencyMode Then Exit Sub

        ' The first group's links are cleared before loading, so reloading does not duplicate
        ' favorites. An empty parameter leaves the group empty.
        RibbonPageFavorites.Groups(0).ItemLinks.Clear()

        Dim sRes As String = BOS().CoreParams().GetStringParam(6000, BOS().UserId)
        If sRes <> "" Then
            Dim oLinks = RibbonPageFavorites.Groups(0).ItemLinks
            Dim strArray() As String
            strArray = Split(sRes, ",")
            Dim i As Integer
            For i = 0 To (strArray.Count - 1)
                Dim eSubsystem As Short
                ' Each entry is a command number looked up with UserAccessManager. When no node is
                ' returned, the entry is skipped; for example, "101,205" adds at most two
                ' favorites.
                Dim ANT As AsNavigationTreeNode = NavigationBarsController.GetTreeNodeByCommand(Short.Parse(strArray(i)), UserAccessManager, eSubsystem)
                If (ANT IsNot Nothing) Then
                    ' The subsystem comes from the lookup's ByRef argument. The other fields are
                    ' copied from the node.
                    Dim Cmd = New NavigationCommand With {.Command = ANT.Command, .Subsystem = eSubsystem, .CommandType = ANT.CommandType, .CommandTag = ANT.CommandTag}
                    AddCommandToFavorites(ANT.FullHeader, Cmd, Settings.GetImage(ANT.Image))
                End If
            Next
        End If

    End Sub

End Class
