' Builds the home-page menu of commands for one subsystem and runs the command a user picks from
' it. Setting SubSystem stores the subsystem in SubSys, gets its navigation tree from the hosting
' environment and passes it to FillGroups. FillGroups makes one expander per top-level node,
' holding hyperlinks for the leaf commands found under it, with or without a per-user access
' check. Clicking a link turns its command and SubSys into a NavigationCommand for the
' NavigationBarsController. Right-clicking builds a DevExpress popup whose Opening handler,
' AdjustMenu, offers adding the command to favorites or removing it.
#Region "Imports"

Imports DevExpress.Xpf.LayoutControl
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Navigation
Imports DevExpress.Xpf.Bars
Imports System.ServiceModel
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports System.Windows
Imports DevExpress.XtraPrinting.Control
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Core
Imports QuataVik.Core

#End Region

Public Class MetroNavigationPage

#Region "Constructor"

    ''' <summary>
    ''' Font size, font family and theme come from Settings after InitializeComponent, so they
    ''' replace whatever the XAML set.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.FontSize = Settings.GetFontSize(False)
            Me.FontFamily = New Windows.Media.FontFamily(Settings.GetFontFamily(False))
        ThemeManager.SetTheme(Me, New Theme(Settings.GetApplicationTheme(False)))
    End Sub

#End Region

#Region "Functions"

        ''' <summary>
        ''' Subsystem shared by every handler that builds a NavigationCommand, so it must be set
        ''' through SubSystem before any link is clicked.
        ''' </summary>
        Dim SubSys As BusinessObjects.Common.SubSystemTypes


    ''' <summary>
    ''' Write-only: assigning it rebuilds the whole page; only CheckConnectionState and FillGroups
    ''' run inside the Try, so their exceptions go to Settings.ErrorHandler.
    ''' </summary>
    Public WriteOnly Property SubSystem() As BusinessObjects.Common.SubSystemTypes
        Set(ByVal value As BusinessObjects.Common.SubSystemTypes)
            SubSys = value
            Dim T As AsNavigationTreeNode = Settings.HostingEnvironment().GetSubSysTree(SubSys)
            Try
                Settings.CheckConnectionState()
                FillGroups(T)
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Walks the tree depth-first and appends only leaves (Nothing or empty ChildrenList) to arr,
    ''' flattening any depth into one list. The access check runs on branches too, so a denied
    ''' branch hides its whole subtree: branch A denied with leaves B and C adds neither.
    ''' </summary>
    Private Sub FillSubGroups(T As AsNavigationTreeNode, arr As List(Of NavigationNode))
            For Each n As AsNavigationTreeNode In T.ChildrenList
                If (Main.BOS.CS().CurrentUserHasAccess(SubSys, n.Command, True)) Then
                    If (IsNothing(n.ChildrenList) OrElse n.ChildrenList.Count = 0) Then
                        Dim nn As New NavigationNode
                        nn.Command = n.Command
                        nn.Header = n.Header
                        nn.Image = Settings.GetImage(n.Image, False, "")
                        arr.Add(nn)
                    Else
                        FillSubGroups(n, arr)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same flattening as FillSubGroups but with no access check; used when checks can be
        ''' skipped.
        ''' </summary>
        Private Sub FillSubGroupsWithoutAccessCheck(T As AsNavigationTreeNode, arr As List(Of NavigationNode))
            For Each n As AsNavigationTreeNode In T.ChildrenList
                If (IsNothing(n.ChildrenList) OrElse n.ChildrenList.Count = 0) Then
                    Dim nn As New NavigationNode
                    nn.Command = n.Command
                    nn.Header = n.Header
                    nn.Image = Settings.GetImage(n.Image, False, "")
                    arr.Add(nn)
                Else
                    FillSubGroupsWithoutAccessCheck(n, arr)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Clears FlowList and rebuilds it: a vertical FlowLayoutControl is added first as the
        ''' first column, and each later group expander is added either inside it or straight to
        ''' FlowList after it.
        ''' </summary>
        Public Sub FillGroups(T As AsNavigationTreeNode)
            FlowList.Children.Clear()

            Dim resCol As New FlowLayoutControl()
            resCol.Orientation = Orientation.Vertical
            resCol.BreakFlowToFit = False
            resCol.Padding = New Thickness(0, 0, 0, 0)
            Dim FirstColumn As FlowLayoutControl = resCol
            FlowList.Children.Add(FirstColumn)

            ' Groups are ordered by their Command value, not by header text.
            For Each n As AsNavigationTreeNode In T.ChildrenList.OrderBy(Function(x) x.Command)
                Dim commandsPanel As StackPanel = New StackPanel()
                commandsPanel.Orientation = Orientation.Vertical

                Dim subcommands As New List(Of NavigationNode)
                ' Admins, and users whose access was never modified, skip the per-command
                ' CurrentUserHasAccess calls.
                If (Main.BOS.IsAdmin OrElse Not Main.BOS.CS().CurrentUserAccessHasBeenModified()) Then
                    FillSubGroupsWithoutAccessCheck(n, subcommands)
                Else
                    FillSubGroups(n, subcommands)
                End If
                ' A group whose filtered list is empty gets no expander at all.
                If subcommands.Count > 0 Then
                    For Each sc As NavigationNode In subcommands
                        Dim commandLink As New Documents.Hyperlink()
                        Dim text1 As New TextBlock
                        Dim Subimg1 As New Image
                        Subimg1.Width = 16
                        Subimg1.Height = 16
                        Subimg1.Source = sc.Image
                        Subimg1.Stretch = Stretch.Fill
                        Subimg1.Margin = New Thickness(0, 2, 5, -5)

                        ' Nearest-neighbour scaling keeps the 16x16 icons sharp instead of
                        ' blurred.
                        RenderOptions.SetBitmapScalingMode(Subimg1, BitmapScalingMode.NearestNeighbor)


                        Dim run1 As Run = New Run(sc.Header)
                        ' Clearing TextDecorations removes the usual hyperlink underline.
                        commandLink.TextDecorations = Nothing
                        commandLink.Inlines.Add(run1)
                        text1.Inlines.Add(Subimg1)
                        text1.Inlines.Add(commandLink)


                        ' A WPF Hyperlink raises RequestNavigate only when NavigateUri is set, so
                        ' a URI is assigned here; NavigateToCommand marks the event handled and
                        ' runs the command instead.
                        If SettingsHelper.Localization = Localizations.Armenia Then
                            commandLink.NavigateUri = New Uri("http://www.vendor-ge.example")
                        Else
                            commandLink.NavigateUri = New Uri("http://www.vendor.example")
                        End If
                        ' The command travels in Tag and is read back by NavigateToCommand.
                        commandLink.Tag = sc.Command
                    ' The whole NavigationNode goes on the TextBlock so CommandContextMenuOpening
                    ' can read header, command and image.
                    text1.Tag = sc
                    ' ConvertFrom returns Object; the assignment relies on late conversion to
                    ' SolidColorBrush.
                    Dim brush As SolidColorBrush = (New BrushConverter()).ConvertFrom("#3C3C3C")
                    If (Not IsNothing(brush)) Then
                        commandLink.Foreground = brush
                    End If
                    commandLink.FontSize() = Settings.GetFontSize(False)
                    AddHandler text1.ContextMenuOpening, AddressOf CommandContextMenuOpening

                    AddHandler commandLink.RequestNavigate, AddressOf NavigateToCommand
                        text1.Margin = New Thickness(5)

                        commandsPanel.Children.Add(text1)
                    Next

                    Dim ex1 As New System.Windows.Controls.Expander()
                    ex1.Header = n.Header
                    ex1.Foreground = Brushes.DarkGray
                    ex1.ExpandDirection = ExpandDirection.Down
                    ex1.IsExpanded = True
                    ex1.Margin = New Thickness(0, 0, 0, 5)
                    ex1.Content = commandsPanel

                    With ex1
                        ' Group headers are drawn two points larger than the current font size.
                        .FontSize += 2
                    End With


                    RenderOptions.SetBitmapScalingMode(ex1, BitmapScalingMode.HighQuality)

                    ' IsInFirstColumnInHomePage decides whether the group stacks in the first
                    ' column or flows in FlowList.
                    If n.IsInFirstColumnInHomePage Then
                        FirstColumn.Children.Add(ex1)
                    Else
                        FlowList.Children.Add(ex1)
                    End If

                End If
            Next
        End Sub

    ''' <summary>
    ''' Builds a new popup on every right-click. Its single hidden item carries the command data,
    ''' and AdjustMenu later adds the visible favorites button.
    ''' </summary>
    Private Sub CommandContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
            Dim ctxMenu As New PopupMenu()
            Dim ctx As TextBlock
            ctx = TryCast(sender, TextBlock)
            Dim nn As NavigationNode
            nn = TryCast(ctx.Tag, NavigationNode)

            Dim btnPopupAddToFavorites As New BarButtonItem()
            btnPopupAddToFavorites.Content = nn.Header
        ' The command is always marked SystemCall here, which is the only type btn_click and
        ' AdjustMenu act on.
        btnPopupAddToFavorites.Tag = New QuataVik.Core.UI.Navigation.NavigationCommand() With {.Command = nn.Command, .Subsystem = SubSys, .CommandType = Core.MetaData.AWPCommandType.SystemCall, .CommandTag = nn.Header}
            btnPopupAddToFavorites.Name = Settings.HostingEnvironment().UserAccessManager().GetCommandName(nn.Command)
            btnPopupAddToFavorites.Glyph = nn.Image

        ctx.FontFamily = New Windows.Media.FontFamily(Settings.GetFontFamily(False))
        ctx.FontSize = Settings.GetFontSize(False)

        ' A new button is made each time, but it is registered in the BarManager only when no item
        ' with that name exists yet, so repeated right-clicks add no duplicates.
        If IsNothing(MainWindowBase.FindBarItemByName(Settings.HostingEnvironment().BarManager, btnPopupAddToFavorites.Name)) Then
            Settings.HostingEnvironment().BarManager.Items.Add(btnPopupAddToFavorites)
        End If
        AddHandler btnPopupAddToFavorites.ItemClick, AddressOf btn_click

        ctxMenu.ItemLinks.Add(btnPopupAddToFavorites.CreateLink())
            ' Kept hidden: it only stores data for AdjustMenu to read from ItemLinks(0).
            ctxMenu.ItemLinks(0).IsVisible = False
            AddHandler ctxMenu.Opening, AddressOf AdjustMenu

            DevExpress.Xpf.Bars.BarManager.SetDXContextMenu(ctx, ctxMenu)

            DevExpress.Xpf.Bars.BarPopupBase.ShowElementContextMenu(ctx)

        End Sub

        ''' <summary>
        ''' Runs the command in the button's Tag, but only for SystemCall commands.
        ''' </summary>
        Private Sub btn_click(sender As Object, e As ItemClickEventArgs)
            Dim nn As Navigation.NavigationCommand = CType(CType(sender, DevExpress.Xpf.Bars.BarButtonItem).Tag, Navigation.NavigationCommand)
            If nn.CommandType = Core.MetaData.AWPCommandType.SystemCall Then
                Settings.HostingEnvironment().NavigationBarsController.ExecuteCommand(nn)
            End If
        End Sub

        ''' <summary>
        ''' Index 0 is always the hidden data item. Any second link left from an earlier opening is
        ''' removed first, so the menu shows one favorites action.
        ''' </summary>
        Private Sub AdjustMenu(sender As Object, e As CancelEventArgs)
            Dim popup As PopupMenu = CType(sender, PopupMenu)
            Dim link As BarButtonItemLink = CType(popup.ItemLinks(0), BarButtonItemLink)
            Dim fav As BarButtonItem = CType(link.Item, BarButtonItem)
            If (popup.ItemLinks.Count() > 1) Then
                popup.ItemLinks.RemoveAt(1)
            End If


            ' Favorites are matched by item name, the value GetCommandName gave the button.
            Dim favoriteLink As BarButtonItemLink = MainWindowBase.FindBarItemByNameInFavorites(fav.Name)
            If IsNothing(favoriteLink) Then
                Dim cm As Navigation.NavigationCommand = CType(fav.Tag, Navigation.NavigationCommand)
                If cm.CommandType = Core.MetaData.AWPCommandType.SystemCall Then
                    ' The shared add button gets the NavigationCommand; the shared remove button
                    ' gets the existing favorites link instead.
                    Settings.HostingEnvironment().btnAddToFavorites.Tag = fav.Tag
                    popup.ItemLinks.Add(Settings.HostingEnvironment().btnAddToFavorites.CreateLink())
                End If
            Else
                Settings.HostingEnvironment().btnRemoveFromFavorites.Tag = favoriteLink
                popup.ItemLinks.Add(Settings.HostingEnvironment().btnRemoveFromFavorites.CreateLink())
            End If

        End Sub

        ''' <summary>
        ''' Mouse handler for a ListBoxEdit whose items are NavigationNode; does nothing when no
        ''' item is selected.
        ''' </summary>
        Private Sub ExecuteNavCommand(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
            Dim lb As DevExpress.Xpf.Editors.ListBoxEdit = CType(sender, DevExpress.Xpf.Editors.ListBoxEdit)
            If Not IsNothing(lb.SelectedItem) Then
                Dim cm As NavigationNode = CType(lb.SelectedItem, NavigationNode)

                If (Not IsNothing(cm.Command)) Then
                Dim cmnd As New Navigation.NavigationCommand() With {.Command = cm.Command, .Subsystem = SubSys}

                Settings.HostingEnvironment().NavigationBarsController.ExecuteCommand(cmnd)
            End If
            End If
        End Sub

        Private Sub NavigateToCommand(sender As Object, e As Windows.Navigation.RequestNavigateEventArgs)
            Dim hll As Documents.Hyperlink = CType(sender, Documents.Hyperlink)

            ' hll.Tag is Object and is converted to the command type on assignment.
            Dim cmnd As New Navigation.NavigationCommand() With {.Command = hll.Tag, .Subsystem = SubSys}

            Settings.HostingEnvironment().NavigationBarsController.ExecuteCommand(cmnd)

            ' Handling the event keeps the hyperlink from navigating to its NavigateUri.
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Hover colour handlers: red on enter, orange on leave.
        ''' </summary>
        Private Sub SetHyperlinkColor(sender As Object, e As Input.MouseEventArgs)
            Dim hll As Documents.Hyperlink = CType(sender, Documents.Hyperlink)
            hll.Foreground = Brushes.Red
        End Sub
        Private Sub UnSetHyperlinkColor(sender As Object, e As Input.MouseEventArgs)
            Dim hll As Documents.Hyperlink = CType(sender, Documents.Hyperlink)
            hll.Foreground = Brushes.Orange
        End Sub

#End Region

End Class

''' <summary>
''' One leaf command shown on the page: its command, display header and 16x16 icon.
''' </summary>
Public Class NavigationNode
    Public Sub New()
    End Sub
    Public Property Command As BusinessObjects.NavigationBarCommands
    Public Property Header As String
    Public Property Image As ImageSource
End Class
