' Keeps a single navigator panel of navigation bar groups in the main layout and saves its state
' under the current user's registry key. Restore uses the saved state and the login mode to decide
' whether to create the panel. RestoreSettings then fills the groups, applies the stored width,
' group visibility and active group, and docks the panel. SaveSettings writes these values back,
' or only the closed state when no panel exists. Close undocks the panel and clears the shared
' NavPanel. FirstCall lets a panel saved as closed stay undocked on the first restore only.
Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Win32
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.Xpf.NavBar

Namespace Navigation

    Public Class NavigatorPanel
        Inherits LayoutPanel

        ''' <summary>
        ''' The one live instance; Nothing means the panel is closed, which the shared SaveSettings
        ''' records as state C.
        ''' </summary>
        Public Shared WithEvents NavPanel As NavigatorPanel

        Public navBar As NavBarControl
        Private navPanelView As NavigationPaneView


        ''' <summary>
        ''' Cleared by the first RestoreSettings; after that, a saved closed state no longer keeps
        ''' the panel undocked.
        ''' </summary>
        Public Shared FirstCall As Boolean = True

        'restore Navigator and its state
        Public Shared Sub Restore(ConsiderPanelState As Boolean)
            ' OpenSubKey returns Nothing when the key does not exist; the panel is then created
            ' with default settings.
            Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey)
            'exit if not exists registry
            If rk Is Nothing Then
                'restore NavPanel
                NavPanel = New NavigatorPanel
                ' rk is Nothing here, so RestoreSettings takes its defaults branch and there is no
                ' key to close.
                NavPanel.RestoreSettings(rk)
                Exit Sub
            End If

            Dim RestorePanel As Boolean

            ' After login in emergency mode the panel is always restored. Otherwise a stored state
            ' of C suppresses it only when the caller asks for the saved state to be respected. A
            ' missing value reads as 0, which restores the panel.
            If Settings.HostingEnvironment.BOS.IsLoggedIn AndAlso Settings.HostingEnvironment.BOS.EmergencyMode Then
                RestorePanel = True
            ElseIf ConsiderPanelState Then
                RestorePanel = (CStr(rk.GetValue("NavPanelState", "0")) <> "C")
            Else
                RestorePanel = True
            End If
            If RestorePanel Then
                'restore NavPanel
                NavPanel = New NavigatorPanel
                NavPanel.RestoreSettings(rk)
            End If
            ' The key is closed on every path that gets past the missing-key check.
            rk.Close()
        End Sub

        Public Shared Sub Close()
            If NavPanel IsNot Nothing Then
                ' The panel is closed through the dock controller before NavPanel is cleared, so a
                ' later SaveSettings writes state C.
                Settings.HostingEnvironment.LayoutManager.DockController.Close(NavPanel)
                NavPanel = Nothing
            End If
        End Sub

        Public Shared Sub SaveSettings()
            ' CreateSubKey opens the key or creates it, so saving also works on a first run.
            Dim rk As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
            If NavPanel IsNot Nothing Then
                NavPanel.SaveSettings(rk)
            Else
                rk.SetValue("NavPanelState", "C")
            End If
            rk.Close()
        End Sub

        'This is singleton
        Private Sub New()
            ' The constructor is private, so instances come only from Restore, which stores them
            ' in NavPanel; this 220 width is replaced by RestoreSettings.
            ItemWidth = New GridLength(220)
            Caption = Core.Resources.Explorer
            navBar = New NavBarControl
            navBar.Margin = New Thickness(0)
            navBar.UseLayoutRounding = True
            Content = navBar
            navPanelView = New NavigationPaneView
            navPanelView.HeaderTemplate = DirectCast(FindResource("ControlPanelGroupHeaderButtonTemplate"), DataTemplate)
            ' The view shows at most four groups until RestoreSettings applies the stored count;
            ' the expand button is hidden, and PreventCollapsing cancels collapsing.
            navPanelView.MaxVisibleGroupCount = 4
            navPanelView.IsExpandButtonVisible = False
            navBar.View = navPanelView

            AddHandler navPanelView.NavPaneExpandedChanging, AddressOf PreventCollapsing

            AllowFloat = False
            AllowMove = False
        End Sub

        'save settings for this instance
        Private Sub SaveSettings(ByVal rk As RegistryKey)
            If rk IsNot Nothing Then
                Dim panelSize As GridLength
                panelSize = ItemWidth
                ' Width is saved only when ItemWidth is absolute; an auto-hidden panel saves the
                ' pane view's own width, and otherwise the width of the hosting navigator group is
                ' saved.
                If (panelSize.IsAbsolute) Then
                    If IsAutoHidden Then
                        rk.SetValue("NavPanelWidth", navPanelView.ActualWidth)
                    Else
                        rk.SetValue("NavPanelWidth", Settings.HostingEnvironment.NavigatorGroup.ActualWidth)
                    End If
                End If

                ' State codes are H for auto-hidden, C for not in the layout (no Parent) and A for
                ' attached; Restore and RestoreSettings read the same codes.
                If IsAutoHidden Then
                    rk.SetValue("NavPanelState", "H")
                Else
                    If Parent Is Nothing Then
                        rk.SetValue("NavPanelState", "C")
                    Else
                        rk.SetValue("NavPanelState", "A")
                    End If
                End If
                If navBar.ActiveGroup IsNot Nothing Then
                    rk.SetValue("NavPanelCurrent", navBar.ActiveGroup.Name)
                End If
                rk.SetValue("VisibleGroupCount", navPanelView.MaxVisibleGroupCount)
                ' Each group's visibility is stored as "1" or "0" under the group's Name, so group
                ' names must be unique and stay the same between runs.
                For Each group As NavBarGroup In navBar.Groups
                    rk.SetValue(group.Name, If(group.ActualIsVisible, "1", "0"))
                Next

            End If
        End Sub

        'restore settings for this instance
        Private Sub RestoreSettings(ByVal rk As RegistryKey)
            Dim navBarItemSize As Double
            Dim navPanelState As String
            Dim visibleGroupCount As Integer
            Dim ActiveGroupName As String = ""
            Dim ActiveGroup As NavBarGroup = Nothing
            ' Groups are filled for the current user's access first, so the stored per-group
            ' visibility and active group name can be matched against them.
            Settings.HostingEnvironment.NavigationBarsController().Fill(navBar, Settings.HostingEnvironment.UserAccessManager())
            If rk Is Nothing Then
                'restore defaults
                navBarItemSize = 0
                ' Defaults are width 0 (which becomes 300 below), state A, four visible groups and
                ' every group shown.
                navPanelState = "A"
                visibleGroupCount = 4
                For Each group As NavBarGroup In navBar.Groups
                    group.IsVisible = True
                Next
            Else
                Dim navBarWidth As String
                navBarWidth = CStr(rk.GetValue("NavPanelWidth", "0"))
                ' A stored width that does not parse falls back to 0, which becomes 300 below; a
                ' stored "250" gives a panel 250 wide.
                If Not Double.TryParse(navBarWidth, navBarItemSize) Then
                    navBarItemSize = 0
                End If

                visibleGroupCount = CInt(rk.GetValue("VisibleGroupCount", 4))
                navPanelState = CStr(rk.GetValue("NavPanelState", "0"))
                ActiveGroupName = CStr(rk.GetValue("NavPanelCurrent", ""))
                For Each group As NavBarGroup In navBar.Groups
                    ' Groups with no stored value default to visible.
                    Dim val As String = CStr(rk.GetValue(group.Name, "1"))
                    group.IsVisible = (val = "1")
                Next
            End If

            navBar.BorderBrush = Brushes.Transparent
            ' 0 means there is no usable stored width.
            If navBarItemSize = 0 Then navBarItemSize = 300
            ItemWidth = New GridLength(navBarItemSize)
            navPanelView.MaxVisibleGroupCount = visibleGroupCount
            For Each b As NavBarGroup In navBar.Groups
                If b.Name = ActiveGroupName Then ActiveGroup = b : Exit For
            Next
            ' Falls back to the first group when the stored name is empty or matches no group.
            If ActiveGroup Is Nothing Then ActiveGroup = navBar.Groups(0)
            Visibility = Visibility.Visible
            ' The panel is docked only when it is not already in the layout.
            If IsNothing(Me.Parent) Then
                ' A panel saved as closed stays undocked only on the first call; later calls dock
                ' it anyway.
                If Not (navPanelState = "C" AndAlso FirstCall) Then

                    If Not IsNothing(Settings.HostingEnvironment.RecentsPanel) AndAlso Not IsNothing(Settings.HostingEnvironment.RecentsPanel.Parent) Then
                        ' NavPanel is assigned before RestoreSettings runs, so it refers to this
                        ' instance; when the recents panel is docked, the navigator is docked into
                        ' it with Fill.
                        Settings.HostingEnvironment.LayoutManager.DockController.Dock(NavPanel, Settings.HostingEnvironment.RecentsPanel, DockType.Fill)
                    ElseIf navPanelState = "H" Then
                        Settings.HostingEnvironment.LayoutManager.DockController.Dock(Me, Settings.HostingEnvironment.AutoHideLeft, DockType.Left)
                    Else
                        ' Inserted at position 0 so the navigator becomes the first item of its
                        ' group, and the group takes the restored width.
                        DirectCast(Settings.HostingEnvironment.NavigatorGroup, LayoutGroup).Items.Insert(0, Me)
                        Settings.HostingEnvironment.NavigatorGroup.ItemWidth = ItemWidth
                    End If
                End If
            End If
            ' Cleared after the first restore, whichever branch ran.
            FirstCall = False
            Settings.HostingEnvironment.LayoutManager.Activate(Me)
            ' The panel is activated before its active group is set and focused.
            navBar.ActiveGroup = ActiveGroup
            ActiveGroup.Focus()
        End Sub

        Private Sub PreventCollapsing(sender As Object, e As NavPaneExpandedChangingEventArgs)
            ' Only collapse requests are cancelled, so the pane stays expanded.
            If Not e.IsExpanded Then e.Cancel = True
        End Sub
    End Class


    ''' <summary>
    ''' A plain data holder for a tree item's image, text and tooltip.
    ''' </summary>
    Public Class MyTreeItem
        Public Property ItemImage As System.Windows.Media.ImageSource
        Public Property ItemText As String
        Public Property ItemToolTip As String
    End Class

End Namespace
