' Handles the main window's ribbon buttons, the document panels in the DevExpress docking layout,
' the status bar and date properties, Ctrl+F6 panel cycling, saving the navigator tree state,
' update prompts and automatic backup. PopulatePanelsForClosing is the shared way to gather
' panels: it walks the docked layout root and then each float group. Its list is used both to
' close everything and to cycle through panels, so both follow the same order. MainWindowLoaded,
' called from the Loaded event, must run for the keyboard shortcuts to exist. SyncVar is shared by
' the two cycling handlers to stop one gesture from moving the focus twice.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports QuataVik.Core.UI.Navigation
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.NavBar
Imports ru = QuataVik.Core.Resources

Partial Public MustInherit Class MainWindowBase
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

    ''' <summary>
    ''' Hands the work to the shared AsSpreadSheet.OpenFile; this window keeps no reference to the
    ''' result.
    ''' </summary>
    Private Sub OpenFile(sender As Object, e As ItemClickEventArgs) Handles btnSpreadSheetOpen.ItemClick
        AsSpreadSheet.OpenFile()
    End Sub

    Private Sub NewSpreadSheet(sender As Object, e As ItemClickEventArgs) Handles btnSpreadSheet.ItemClick
        ' Each click creates a separate spreadsheet instance; earlier ones are not reused.
        Dim spreadSheet As New AsSpreadSheet
        spreadSheet.Show(True)
    End Sub

    Private Sub ShowWindowsCalculator(sender As Object, e As ItemClickEventArgs) Handles btnCalc.ItemClick
        ' The file name has no directory, so the system finds the executable when the process
        ' starts.
        Dim calcProcess As New Process
        calcProcess.StartInfo.FileName = "Calc.exe"
        calcProcess.Start()
    End Sub

    Private Sub CloseAllWindows(sender As Object, e As ItemClickEventArgs) Handles btnCloseWindows.ItemClick
        ' Any exception from closing, including one raised after the user confirms, goes to
        ' ErrorHandler instead of reaching the ribbon.
        Try
            ClosePanels()
        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks only in the first group of the favorites ribbon page, so that page must have at least
    ''' one group. Returns the first button link whose item Name equals ItmName, or Nothing.
    ''' </summary>
    Public Shared Function FindBarItemByNameInFavorites(ItmName As String) As BarButtonItemLink
        For Each itemLink As BarItemLink In Settings.HostingEnvironment().RibbonPageFavorites.Groups(0).ItemLinks
            If Not IsNothing(TryCast(itemLink, BarButtonItemLink)) AndAlso itemLink.Item.Name = ItmName Then
                Return CType(itemLink, BarButtonItemLink)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Linear scan of the manager's items. An item with a matching Name that is not a BarButtonItem
    ''' is skipped.
    ''' </summary>
    Public Shared Function FindBarItemByName(BarManager As BarManager, ItmName As String) As BarButtonItem
        For Each item As BarItem In BarManager.Items
            If Not IsNothing(TryCast(item, BarButtonItem)) AndAlso item.Name = ItmName Then
                Return TryCast(item, BarButtonItem)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches on the text of Content, not on Name. Items with Nothing content are skipped. For
    ''' example, a button whose Content is the string "Save" matches ItmName "Save".
    ''' </summary>
    Public Shared Function FindBarItemByContent(BarManager As BarManager, ItmName As String) As BarButtonItem
        For Each item As BarItem In BarManager.Items
            If Not IsNothing(TryCast(item, BarButtonItem)) AndAlso item.Content IsNot Nothing AndAlso item.Content.ToString() = ItmName Then
                Return TryCast(item, BarButtonItem)
            End If
        Next
        Return Nothing
    End Function

    Public Function MainWindowRibbon() As DevExpress.Xpf.Ribbon.RibbonControl
        Return Ribbon
    End Function

    ''' <summary>
    ''' A panel already in the group is ignored. With no selected item, or with bOpenAsChild False,
    ''' the panel is added at the end. Otherwise it goes right after the selected item: A,B,C with B
    ''' selected becomes A,B,New,C. If the selected item is not among Items, the loop ends without
    ''' adding anything.
    ''' </summary>
    Public Sub AddPanelToDocumentGroup(NewPanel As DocumentPanel, Optional bOpenAsChild As Boolean = True)
        If Not DocGroupPanels.Items.Contains(NewPanel) Then
            Dim row As BaseLayoutItem = DocGroupPanels.SelectedItem
            If IsNothing(row) OrElse Not bOpenAsChild Then
                DocGroupPanels.Add(NewPanel)
            Else
                For i = 0 To DocGroupPanels.Items.Count - 1
                    If DocGroupPanels.Items(i) Is row Then
                        DocGroupPanels.Insert(i + 1, NewPanel)
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub

    Public Sub ClosePanel(Panel As DocumentPanel)
        LayoutManager.DockController.Close(Panel)
    End Sub

    Public Sub ClosePanels()
        ' Without CheckOpenWindows, closing proceeds silently. With it, only a Yes answer closes
        ' anything.
        If Not CheckOpenWindows OrElse
        MessageBox.Show(ru.CloseAllWnds, ru.Windows, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
            ' Panels are collected first and closed afterwards, so the layout collections are not
            ' changed while they are being enumerated.
            Dim lstItems As New List(Of BaseLayoutItem)
            PopulatePanelsForClosing(LayoutManager.LayoutRoot, lstItems)
            For Each fGroup As FloatGroup In LayoutManager.FloatGroups
                PopulatePanelsForClosing(fGroup, lstItems)
            Next
            For Each panel As BaseLayoutItem In lstItems
                LayoutManager.DockController.Close(panel)
            Next

            ' Every other application window is closed too, except this one and any window whose
            ' runtime type name is AdornerLayerWindow.
            For Each w As Window In Application.Current.Windows
                If Not (w Is Me) AndAlso Not (w.GetType.Name = "AdornerLayerWindow") Then
                    w.Close()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The base returns False. A derived window that overrides it adds its home panel to closing
    ''' and cycling.
    ''' </summary>
    Public Overridable ReadOnly Property AllowHomePanel As Boolean
        Get
            Return False
        End Get
    End Property

    Public Property CurrentPanel As Object
        Get
            Return mCurrentPanel
        End Get
        Set(value As Object)
            mCurrentPanel = value
        End Set
    End Property

    Public Sub ErrorHandler(ex As Exception)
        Settings.ErrorHandler(ex)
    End Sub

    Public Function FindDataViewPanel(id As Integer) As DataViewPanel
        Return FindDataViewPanelInner(id)
    End Function

    Private Sub LoadBarItemsTitles(MyBarManager As BarManager)
        Settings.LoadBarItemsTitles(MyBarManager)
    End Sub

    Public Overridable Property DateBegin As DateTime
        Get
            Return mDateBegin
        End Get
        Set(value As DateTime)
            mDateBegin = value
        End Set
    End Property

    Public Sub StatusBarCurrentRow(msg As Object)
        StatusBarCurrentRowInner.Content = msg
    End Sub

    Public Property StatusBarDBName As Object
        Get
            Return StatusBarDBNameInner.Content
        End Get
        Set(value As Object)
            StatusBarDBNameInner.Content = value
        End Set
    End Property

    Public Property StatusBarLogin As Object
        Get
            Return StatusBarLoginInner.Content
        End Get
        Set(value As Object)
            StatusBarLoginInner.Content = value
        End Set
    End Property

    Public Sub StatusBarSelectedRows(msg As Object)
        StatusBarSelectedRowsInner.Content = msg
    End Sub

    Public Property UserColor As SolidColorBrush
        Get
            Return gUserColor
        End Get
        Set(value As SolidColorBrush)
            gUserColor = value
        End Set
    End Property

    ''' <summary>
    ''' The base returns Nothing and ignores assignments. It is meaningful only in subclasses that
    ''' also override AllowHomePanel.
    ''' </summary>
    Public Overridable Property HomePanel As DocumentPanel
        Get
            Return Nothing
        End Get
        Set(value As DocumentPanel)
        End Set
    End Property

    Public Overridable Property DateEnd As DateTime
        Get
            Return mDateEnd
        End Get
        Set(value As DateTime)
            mDateEnd = value
        End Set
    End Property


    ''' <summary>
    ''' Recursive walk. A nested LayoutGroup is descended into rather than added. A leaf is added
    ''' once for each PanelsForClosing entry equal to its exact runtime type; a subclass of a listed
    ''' type is not matched. List order follows the layout tree, which also sets the cycling order.
    ''' </summary>
    Public Sub PopulatePanelsForClosing(lg As LayoutGroup, ItemsList As List(Of BaseLayoutItem))
        For Each blItem As BaseLayoutItem In lg.Items
            If AllowHomePanel AndAlso blItem.GetType() Is HomePanel Then
                ItemsList.Add(blItem)
            ElseIf TypeOf blItem Is LayoutGroup Then
                PopulatePanelsForClosing(blItem, ItemsList)
            Else
                For Each _type In PanelsForClosing
                    If blItem.GetType() Is _type Then
                        ItemsList.Add(blItem)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Overrides should call this base method, or Ctrl+F6 and Ctrl+Shift+F6 stop working. Each
    ''' binding is added to this window and also registered as a class binding for Window, so the
    ''' gestures reach handlers from other windows as well.
    ''' </summary>
    Public Overridable Sub MainWindowLoaded()
        Dim ngr As New RoutedCommand
        ngr.InputGestures.Add(New KeyGesture(Key.F6, ModifierKeys.Control))
        Dim nCommandBinding = New CommandBinding(ngr, AddressOf ShowNextWindow)
        CommandBindings.Add(nCommandBinding)
        CommandManager.RegisterClassCommandBinding(GetType(Window), nCommandBinding)
        Dim pgr As New RoutedCommand
        pgr.InputGestures.Add(New KeyGesture(Key.F6, ModifierKeys.Control Or ModifierKeys.Shift))
        Dim pCommandBinding = New CommandBinding(pgr, AddressOf ShowPrevWindow)
        CommandBindings.Add(pCommandBinding)
        CommandManager.RegisterClassCommandBinding(GetType(Window), pCommandBinding)
    End Sub

    Public Property ActiveRibbonPage As RibbonPage
        Get
            Return mActiveRibbonPage
        End Get
        Set(value As RibbonPage)
            mActiveRibbonPage = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first access-tree node whose Command equals cmd, or Nothing. It scans the whole
    ''' tree instead of looking up by key.
    ''' </summary>
    Public Function GetSubSysTree(cmd As Short) As AsNavigationTreeNode
        For Each item In UserAccessManager().AccessTree
            If item.Value.Command = cmd Then Return item.Value
        Next
        Return Nothing
    End Function

    Private Function FindDataViewPanelInner(id As Integer) As DataViewPanel
        ' An id of -1 means no panel and returns Nothing without searching.
        If id = -1 Then Return Nothing
        ' Docked panels are searched first, and float groups only when the docked search finds
        ' nothing. When an Id appears in both, the docked panel wins.
        Dim dvp = FindDataViewPanelInner(id, LayoutManager.LayoutRoot)
        If dvp Is Nothing Then
            For Each fGroup As FloatGroup In LayoutManager.FloatGroups
                dvp = FindDataViewPanelInner(id, fGroup)
                If dvp IsNot Nothing Then Return dvp
            Next
        End If
        Return dvp
    End Function

    ''' <summary>
    ''' Depth-first search by Id. The first matching DataViewPanel at any depth is returned. Groups
    ''' are searched only after being checked against DataViewPanel, and only if they are not one.
    ''' </summary>
    Private Function FindDataViewPanelInner(id As Integer, lg As LayoutGroup) As DataViewPanel
        Dim dvp As DataViewPanel = Nothing
        For Each bli As BaseLayoutItem In lg.Items
            If TypeOf bli Is DataViewPanel Then
                Dim cdvp As DataViewPanel = bli
                If cdvp.Id <> id Then Continue For
                Return cdvp
            End If

            If TypeOf bli Is LayoutGroup Then
                Dim clg As LayoutGroup = bli
                dvp = FindDataViewPanelInner(id, clg)
                If dvp IsNot Nothing Then Return dvp
            End If
        Next
        Return dvp
    End Function

    ''' <summary>
    ''' Does the same closing work as ClosePanels but never asks. It also closes the navigator,
    ''' clears and closes the recents panel, and closes the home panel when that panel is enabled.
    ''' </summary>
    Private Sub CloseAllPanels()
        Dim lstItems As New List(Of BaseLayoutItem)
        PopulatePanelsForClosing(LayoutManager.LayoutRoot, lstItems)
        For Each fGroup As FloatGroup In LayoutManager.FloatGroups
            PopulatePanelsForClosing(fGroup, lstItems)
        Next

        For Each panel As BaseLayoutItem In lstItems
            LayoutManager.DockController.Close(panel)
        Next

        For Each w As Window In Application.Current.Windows
            If Not (w Is Me) AndAlso Not (w.GetType.Name = "AdornerLayerWindow") Then
                w.Close()
            End If
        Next

        NavigatorPanel.Close()
        If Not IsNothing(RecentsPanel) Then
            RecentsPanel.ClearList(Nothing, Nothing)
            LayoutManager.DockController.Close(RecentsPanel)
        End If
        If AllowHomePanel Then
            LayoutManager.DockController.Close(HomePanel)
        End If
    End Sub

    Private Sub ShowDates(sender As Object, e As ItemClickEventArgs) Handles btnDates.ItemClick
        ShowReportDates()
    End Sub

    ''' <summary>
    ''' The Static flag keeps its value between calls. So only the first activation fixes Height and
    ''' Width to the rendered size, and later activations change nothing.
    ''' </summary>
    Private Sub MainWindowBase_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Static bDisableRecalc As Boolean = True
        If bDisableRecalc Then
            Me.Height = Me.ActualHeight
            Me.Width = Me.ActualWidth
            bDisableRecalc = False
        End If

    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        MainWindowLoaded()
    End Sub

    ''' <summary>
    ''' SyncVar blocks a second move while one is in progress. Setting Handled stops further routing
    ''' after one step. When IsActiveWindowOptionsWindow returns True, the handler exits without
    ''' marking the event handled.
    ''' </summary>
    Private Sub ShowNextWindow(sender As Object, e As ExecutedRoutedEventArgs)
        If Not SyncVar Then
            If IsActiveWindowOptionsWindow("ShowNextWindow") Then Exit Sub
            SyncVar = True
            ShowNextPrevWindow(True)
            SyncVar = False
            e.Handled = True
        End If
    End Sub

    Private Sub ShowPrevWindow(sender As Object, e As ExecutedRoutedEventArgs)
        If Not SyncVar Then
            If IsActiveWindowOptionsWindow("ShowPrevWindow") Then Exit Sub
            SyncVar = True
            ShowNextPrevWindow(False)
            SyncVar = False
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Restore lost connection
    ''' </summary>
    Private Sub btnRestoreConnection_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnRestoreConnection.ItemClick
        ' Connection errors are reported through ErrorHandler instead of escaping the click
        ' handler.
        Try
            BOS().RestoreConnection()
        Catch ex As Exception
            ErrorHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Cycle order: closable panels, docked ones before floating ones. Then the home panel, only if
    ''' enabled and visible. Then the recents panel, if present.
    ''' </summary>
    Private Sub ShowNextPrevWindow(ByVal MoveForward As Boolean)
        Dim lstItems As New List(Of BaseLayoutItem)
        PopulatePanelsForClosing(LayoutManager.LayoutRoot, lstItems)
        For Each fGroup As FloatGroup In LayoutManager.FloatGroups
            PopulatePanelsForClosing(fGroup, lstItems)
        Next

        If AllowHomePanel AndAlso Not IsNothing(HomePanel) Then
            If HomePanel.IsVisible Then
                lstItems.Add(HomePanel)
            End If
        End If
        If Not IsNothing(RecentsPanel) Then
            lstItems.Add(RecentsPanel)
        End If

        ' Finds the active item and moves cyclically. With 3 items and index 2 active, forward
        ' goes to index 0. With index 0 active, backward goes to index 2. If no item is active,
        ' nothing happens.
        For i As Integer = 0 To lstItems.Count - 1
            If lstItems(i).IsActive Then
                Dim blItem As BaseLayoutItem
                If MoveForward Then
                    If i = lstItems.Count - 1 Then
                        blItem = lstItems(0)
                    Else
                        blItem = lstItems(i + 1)
                    End If
                Else
                    If i = 0 Then
                        blItem = lstItems(lstItems.Count - 1)
                    Else
                        blItem = lstItems(i - 1)
                    End If
                End If
                ' A floating panel is activated directly, because it is not managed by the docked
                ' layout. Docked panels go through the dock controller.
                If blItem.IsFloating Then
                    blItem.IsActive = True
                Else
                    LayoutManager.DockController.Activate(blItem)
                End If

                ' Data-view and tree-view panels set their own inner focus and return. Any other
                ' panel gets both logical and keyboard focus below.
                Dim p As DataViewPanel = TryCast(blItem, DataViewPanel)
                If Not IsNothing(p) Then
                    p.setFocus()
                    Exit Sub
                Else
                    Dim pTreeView As TreeViewPanel = TryCast(blItem, TreeViewPanel)
                    If Not IsNothing(pTreeView) Then
                        pTreeView.SetFocus()
                        Exit Sub
                    End If
                End If

                FocusManager.SetFocusedElement(Me, blItem)
                Keyboard.Focus(blItem)

                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a comma-separated list of tokens. Each token is E (expanded) or C (collapsed)
    ''' followed by the node's command number, in depth-first pre-order. Only nodes with children
    ''' produce a token. An expanded top node with command 5 and a collapsed child with command 12
    ''' gives "E5,C12". Returns an empty string when the navigator panel has no content.
    ''' </summary>
    Private Function CollectNodesState() As String
        If IsNothing(NavigatorPanel.NavPanel) Then Return ""
        Dim sb As New StringBuilder()
        ' Suppresses the separator before the first token across all groups, so the string never
        ' starts with a comma.
        Dim comma = True
        For Each group As NavBarGroup In NavigatorPanel.NavPanel.navBar.Groups
            ' Each group's Content is treated as a TreeView, and each item is cast to
            ' NavigationBarCommand to read its Command.
            Dim navTree As TreeView = group.Content
            For Each item As TreeViewItem In navTree.Items
                If item.HasItems Then
                    If comma Then
                        comma = False
                    Else
                        sb.Append(","c)
                    End If
                    If item.IsExpanded Then
                        sb.Append("E"c)
                    Else
                        sb.Append("C"c)
                    End If
                    Dim _navItemCommand = CType(item, NavigationBarCommand)
                    sb.Append(_navItemCommand.Command.ToString())

                    CollectChildsNodesState(item, sb)
                End If
            Next
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Every child token starts with a comma, because its parent's token has already been written.
    ''' </summary>
    Private Sub CollectChildsNodesState(root As TreeViewItem, sb As StringBuilder)
        For Each item As TreeViewItem In root.Items
            If item.HasItems Then
                sb.Append(","c)
                If item.IsExpanded Then
                    sb.Append("E"c)
                Else
                    sb.Append("C"c)
                End If
                Dim _navItemCommand = CType(item, NavigationBarCommand)
                sb.Append(_navItemCommand.Command.ToString())
                CollectChildsNodesState(item, sb)
            End If
        Next
    End Sub

    Public Sub UpdateAvailableClick(messageBoxText As String, isUpdateAvailable As Boolean, forcedKeyUpdate As Boolean)
        ' A non-forced update asks for confirmation. Otherwise the given text is shown, with a
        ' title that depends on whether an update exists.
        If isUpdateAvailable AndAlso Not forcedKeyUpdate Then
            If MessageBox.Show(ru.ThereAreUpdatesAvailable, ru.UpdateAvailable, MessageBoxButton.YesNo, MessageBoxImage.[Question], MessageBoxResult.Yes) =
               MessageBoxResult.[Yes] Then
                ' Logs out before closing the window and starting the updater. For the
                ' InternetTradeAdmin system type the window closes but no updater starts.
                If (BOS().IsLoggedIn) Then BOS().Logout()
                Close()
                If SettingsHelper.SystemType <> SystemTypes.InternetTradeAdmin Then
                    Process.Start(GetUpdateFilePath())
                End If
            End If
        Else
            MessageBox.Show(messageBoxText, If(isUpdateAvailable, ru.UpdateAvailable, ru.CheckForUpdates))
        End If

    End Sub


    Public Function GetUpdateFilePath() As String
        ' The updater is expected next to the application files. BaseDirectory is joined without
        ' adding a separator.
        Return AppDomain.CurrentDomain.BaseDirectory & "wyUpdate.exe"
    End Function

#Region "AutoBackup"


    Public Sub AutoBackup()
        ' Only one backup window is started while AutoBackupWindow is set.
        If AutoBackupWindow Is Nothing Then
            Dim dblist As New List(Of String)
            ' A single master-database connection checks both the master database and the current
            ' database. It is disposed before the window opens.
            Using connection = BOS().ConnectionManager().CreateSQLMasterDBConnection()
                If BOS().CSBase().CheckLastBackup(SettingsHelper.SQLMasterDB, connection) Then
                    dblist.Add(SettingsHelper.SQLMasterDB)
                End If
                If BOS().CSBase().CheckLastBackup(BOS().DatabaseName, connection) Then
                    dblist.Add(BOS().DatabaseName)
                End If
            End Using
            ' When neither database needs a backup, no window is created.
            If dblist.Count > 0 Then
                Dim transferMode As BackgroundBackupWindow.TransferModes
                ' Online backup takes priority over local backup. With neither set, the transfer
                ' mode is None.
                If BOS().CoreParams().OnlineBackUp Then
                    transferMode = BackgroundBackupWindow.TransferModes.DropBox
                ElseIf BOS().CoreParams().LocalBackUp Then
                    transferMode = BackgroundBackupWindow.TransferModes.LocalDirectory
                Else
                    transferMode = BackgroundBackupWindow.TransferModes.None
                End If
                AutoBackupWindow = New BackgroundBackupWindow(dblist, transferMode)
                AutoBackupWindow.Show()
            End If
        End If

    End Sub

#End Region

End Class
