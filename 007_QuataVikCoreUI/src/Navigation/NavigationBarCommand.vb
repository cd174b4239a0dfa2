' Builds the navigation panel, where each tree item carries a command number, subsystem, command
' type and tag. A controller derived from NavigationBarsControllerBase adds NavBar groups with
' AddGroup, each holding a TreeView. It then fills each TreeView from AsNavigationTreeNode lists
' through AddSubTree, which calls AddNavigationBarCommand and recurses into child nodes. Leaf
' items run their command on double-click or Enter through ExecuteCommandInner, which dispatches
' on the command type, while Ctrl+digit jumps to a group. Each item also builds its own favorites
' context menu and can start a drag. Two shared fields tie all items together: the header template
' cached by the first item built, and the item that last received a left-button press.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.NavBar
Imports QuataVik.Core.MetaData

Namespace Navigation
	''' <summary>
	''' A tree item that stores one navigation command; its header is a MyTreeItem drawn through a
	''' template shared by every instance.
	''' </summary>
	Public Class NavigationBarCommand
		Inherits TreeViewItem

		''' <summary>
		''' Looked up from resources by the first item constructed and reused by all later ones.
		''' </summary>
		Private Shared mHeaderTemplate As DataTemplate
		''' <summary>
		''' Kept so the context menu can reuse the item's icon as the glyph of its bar button.
		''' </summary>
		Private img As Image
		Private sTitle As String
		''' <summary>
		''' Shared by all items: set on left-button press and compared in MouseMove, so only the
		''' item where the press began can start a drag.
		''' </summary>
		Private Shared mOriginalSource As NavigationBarCommand

		''' <summary>
		''' Only meaningful for SystemCall items; the other constructor sets it to 0.
		''' </summary>
		Public Property Command As Short
		''' <summary>
		''' Neither constructor sets this; AddSubTree assigns it after the item is created.
		''' </summary>
		Public Property Subsystem As Short
		Public Property CommandType As AWPCommandType
		''' <summary>
		''' Identifies the report or tree to open for non-SystemCall types; stays empty for
		''' SystemCall items.
		''' </summary>
		Public Property CommandTag As String

		Public ReadOnly Property GetImage() As Image
			Get
				Return img
			End Get
		End Property

		Public ReadOnly Property Caption As String
			Get
				Return sTitle
			End Get
		End Property

		''' <summary>
		''' Builds a SystemCall item whose command is identified by number alone.
		''' </summary>
		Public Sub New(ByVal title As String, ByVal cmd As Short, Optional ByVal imgUri As String = Nothing, Optional ByVal isTopLevel As Boolean = True, Optional ByVal ToolTip As String = "")
			Me.CommandTag = ""
			Me.Command = cmd
			Me.CommandType = AWPCommandType.SystemCall
			Initialize(title, imgUri, isTopLevel, ToolTip)
		End Sub

		''' <summary>
		''' Builds an item of any other type; CommandTag is cleared and then overwritten, so the
		''' cmdTag argument is what remains.
		''' </summary>
		Public Sub New(ByVal title As String, ByVal cmdType As AWPCommandType, ByVal cmdTag As String, Optional ByVal imgUri As String = Nothing, Optional ByVal isTopLevel As Boolean = True, Optional ByVal ToolTip As String = "")
			Me.CommandTag = ""
			Me.Command = 0
			Me.CommandType = cmdType
			Me.CommandTag = cmdTag
			Initialize(title, imgUri, isTopLevel, ToolTip)
		End Sub

		''' <summary>
		''' A Nothing imgUri becomes the default icon, but an empty or whitespace string leaves the
		''' image source Nothing. For example, Nothing shows action_16.png, while "" shows no icon.
		''' An empty tooltip falls back to the title.
		''' </summary>
		Private Sub Initialize(ByVal title As String, Optional ByVal imgUri As String = Nothing, Optional ByVal isTopLevel As Boolean = True, Optional ByVal ToolTip As String = "")
			If imgUri Is Nothing Then imgUri = "action_16.png"

			Dim newItem As MyTreeItem = New MyTreeItem
			Dim src As ImageSource = Nothing
			If Not String.IsNullOrWhiteSpace(imgUri) Then
				src = Settings.GetImage(imgUri, False, "")
			End If

			img = New Image
			img.Source = src
			img.Width = 16
			img.Height = 16

			newItem.ItemImage = src
			newItem.ItemText = title
			newItem.ItemToolTip = If(String.IsNullOrWhiteSpace(ToolTip), title, ToolTip)
			Me.ToolTip = newItem.ItemToolTip
			sTitle = title

			If mHeaderTemplate Is Nothing Then
				mHeaderTemplate = Me.FindResource(New ComponentResourceKey(GetType(MainWindowBase), "TreeItemTemplate"))
			End If
			Me.HeaderTemplate = mHeaderTemplate
			Me.Header = newItem

			' Non-top-level items lose their margin; both AddNavigationBarCommand overloads pass
			' True, so they keep the default margin.
			If Not isTopLevel Then
				Me.Margin = New System.Windows.Thickness(0, 0, 0, 0)
			End If
		End Sub

		''' <summary>
		''' Items with children suppress the menu. Leaves are selected first, so the menu acts on
		''' the item under the pointer. A new PopupMenu and bar button are built on every opening,
		''' and the button's Tag carries a NavigationCommand copy of this item.
		''' </summary>
		Private Sub NavigationBarCommand_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles Me.ContextMenuOpening
			Dim PopupMenu As New DevExpress.Xpf.Bars.PopupMenu
			Dim nb As NavigationBarCommand = TryCast(sender, NavigationBarCommand)
			Dim tvi As TreeViewItem = nb

			If tvi.HasItems Then
				e.Handled = True
				Exit Sub
			Else
				tvi.IsSelected = True
			End If

			Dim barButton As New DevExpress.Xpf.Bars.BarButtonItem
			barButton.Content = nb.ToolTip
			barButton.Tag = New NavigationCommand() With {.Command = nb.Command, .Subsystem = nb.Subsystem, .CommandType = nb.CommandType, .CommandTag = nb.CommandTag}
			barButton.Name = Settings.HostingEnvironment().UserAccessManager.GetCommandName(nb.Command)
			barButton.Glyph = nb.GetImage.Source
			' Registers the button with the BarManager only when no item with that command name
			' exists yet, so repeated openings do not add duplicates.
			If IsNothing(MainWindowBase.FindBarItemByName(Settings.HostingEnvironment().BarManager, barButton.Name)) Then
				Settings.HostingEnvironment().BarManager.Items.Add(barButton)
			End If

			AddHandler barButton.ItemClick, AddressOf btn_click

			PopupMenu.ItemLinks.Add(barButton.CreateLink())
			' The command button stays hidden and only carries data: AdjustMenu reads its Tag and
			' Name through ItemLinks(0).
			PopupMenu.ItemLinks(0).IsVisible = False

			AddHandler PopupMenu.Opening, AddressOf AdjustMenu
			DevExpress.Xpf.Bars.BarManager.SetDXContextMenu(nb, PopupMenu)
			DevExpress.Xpf.Bars.BarPopupBase.ShowElementContextMenu(nb)
		End Sub

		''' <summary>
		''' Only SystemCall commands are forwarded to the controller; clicks on other types do
		''' nothing.
		''' </summary>
		Private Sub btn_click(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
			Dim nc As NavigationCommand = CType(CType(sender, DevExpress.Xpf.Bars.BarButtonItem).Tag, NavigationCommand)
			If nc.CommandType = AWPCommandType.SystemCall Then
				Settings.HostingEnvironment().NavigationBarsController().ExecuteCommand(nc)
			End If
		End Sub

		''' <summary>
		''' Runs on each menu opening. It first drops any link at index 1, so the menu holds at most
		''' one favorites entry besides the hidden carrier. It then adds either "add" (SystemCall
		''' only) or "remove", depending on whether the command name is already in favorites.
		''' </summary>
		Private Sub AdjustMenu(sender As Object, e As System.ComponentModel.CancelEventArgs)
			Dim Menu As DevExpress.Xpf.Bars.PopupMenu = DirectCast(sender, DevExpress.Xpf.Bars.PopupMenu)
			Dim btn As DevExpress.Xpf.Bars.BarButtonItem = DirectCast(CType(Menu.ItemLinks(0), DevExpress.Xpf.Bars.BarButtonItemLink).Item, DevExpress.Xpf.Bars.BarButtonItem)
			If Menu.ItemLinks.Count > 1 Then
				Menu.ItemLinks.RemoveAt(1)
			End If

			Dim bl As DevExpress.Xpf.Bars.BarButtonItemLink = MainWindowBase.FindBarItemByNameInFavorites(btn.Name)
			If IsNothing(bl) Then
				If CType(btn.Tag, NavigationCommand).CommandType = AWPCommandType.SystemCall Then
					' The favorites buttons belong to the hosting environment and are shared, so
					' their Tag is rewritten on each opening to point at the current command.
					Settings.HostingEnvironment().btnAddToFavorites.Tag = btn.Tag
					Menu.ItemLinks.Add(CType(Settings.HostingEnvironment().btnAddToFavorites, DevExpress.Xpf.Bars.BarItem).CreateLink())
				End If
			Else
				' Remove is tagged with the existing favorites link, not with the command.
				Settings.HostingEnvironment().btnRemoveFromFavorites.Tag = bl
				Menu.ItemLinks.Add(CType(Settings.HostingEnvironment().btnRemoveFromFavorites, DevExpress.Xpf.Bars.BarItem).CreateLink())
			End If
		End Sub

		''' <summary>
		''' MouseMove bubbles to ancestor items, whose sender differs from mOriginalSource, so only
		''' the pressed item starts a drag. Items with children cannot be dragged. The item itself
		''' travels under the "MyTreeViewItem" format as a Move.
		''' </summary>
		Private Sub NavigationBarCommand_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
			If e.LeftButton = MouseButtonState.Pressed Then
				If mOriginalSource Is sender Then
					Dim sibl As TreeViewItem = sender
					If DirectCast(sender, NavigationBarCommand).Items.Count > 0 Then
						e.Handled = True
						Exit Sub
					End If
					Dim dataObj As New DataObject("MyTreeViewItem", sibl)
					DragDrop.DoDragDrop(sender, dataObj, DragDropEffects.Move)
				End If
			End If
		End Sub

		''' <summary>
		''' The preview event tunnels from the outermost item inward, so the innermost item under
		''' the pointer writes last. Leaving Handled False lets selection and double-click proceed.
		''' </summary>
		Private Sub NavigationBarCommand_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
			mOriginalSource = Me
			e.Handled = False
		End Sub
	End Class

	'''*********  group created
	'''*********  then treeview
	'''*********  then treeview items must be added

	Public Class NavigationBarsControllerBase
		''' <summary>
		''' The base controller adds nothing to the bar, ignores every command and denies every
		''' access check; a derived controller overrides these.
		''' </summary>
		Public Overridable Sub Fill(ByVal navBar As NavBarControl, ByVal userAccessManager As UserAccessManagerBase)
		End Sub

		Public Overridable Sub ExecuteCommand(ByVal nc As NavigationCommand)
		End Sub

		Public Overridable Function CheckUserAccess(ByVal command As Short) As Boolean
			Return False
		End Function

		''' <summary>
		''' Searches each subsystem's child list in AccessTree order, depth-first, and returns the
		''' first node with the command. The matching key is written to SubSustem; on no match,
		''' SubSustem is left unchanged and Nothing is returned. The subsystem root nodes themselves
		''' are never compared.
		''' </summary>
		Public Function GetTreeNodeByCommand(ByVal cmd As Short, ByVal mUserAccessManager As UserAccessManagerBase, ByRef SubSustem As Int16) As AsNavigationTreeNode
			Dim tn As AsNavigationTreeNode = Nothing
			For Each lItem As KeyValuePair(Of Int16, AsNavigationTreeNode) In mUserAccessManager.AccessTree
				tn = GetTreeNodeByCommand(cmd, lItem.Value.ChildrenList)
				If tn IsNot Nothing Then
					SubSustem = lItem.Key
					Return tn
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Pre-order search: a node is tested before its children, so for duplicate command numbers
		''' the earliest one in tree order wins. ChildrenList.Count converts to Boolean, true when
		''' nonzero.
		''' </summary>
		Private Function GetTreeNodeByCommand(ByVal cmd As Short, ByVal list As List(Of AsNavigationTreeNode)) As AsNavigationTreeNode
			For Each tn As AsNavigationTreeNode In list
				If tn.Command = cmd Then Return tn
				If tn.ChildrenList.Count Then
					Dim foundTN As AsNavigationTreeNode = GetTreeNodeByCommand(cmd, tn.ChildrenList)
					If foundTN IsNot Nothing Then
						Return foundTN
					End If
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Nodes the current user cannot access are skipped together with their whole subtree.
		''' Because Parent is an Object, the AddNavigationBarCommand overload is picked at run time
		''' from its actual type.
		''' </summary>
		Protected Sub AddSubTree(ByVal Parent As Object, ByVal list As List(Of AsNavigationTreeNode), ByVal Subsystem As Int16)
			Dim tvi As NavigationBarCommand = Nothing
			For Each stn As AsNavigationTreeNode In list
				tvi = Nothing
				With stn
					If Settings.HostingEnvironment().BOS().CSBase().CurrentUserHasAccess(Subsystem, .Command, True) Then
						If TypeOf (Parent) Is TreeView Then
							tvi = AddNavigationBarCommand(Parent, .Header, .CommandType, .Command, .CommandTag, .Image, .ChildrenList.Count = 0, .FullHeader)
						ElseIf TypeOf (Parent) Is NavigationBarCommand Then
							tvi = AddNavigationBarCommand(Parent, .Header, .CommandType, .Command, .CommandTag, .Image, .ChildrenList.Count = 0, .FullHeader)
						End If
						tvi.Subsystem = Subsystem
						If .ChildrenList.Count Then
							AddSubTree(tvi, .ChildrenList, Subsystem)
							' Applied after the children are added, replacing the IsExpanded =
							' True set while adding them.
							tvi.IsExpanded = .IsExpanded
						End If

						' Removes a folder that has child nodes but received no items. For
						' example, a folder whose two commands are both denied disappears, while a
						' real leaf stays because its ChildrenList is empty.
						If .ChildrenList.Count AndAlso tvi.Items.Count = 0 Then
							If TypeOf (Parent) Is TreeView Then
								Parent.Items.Remove(tvi)
							ElseIf TypeOf (Parent) Is NavigationBarCommand Then
								Parent.Items.Remove(tvi)
							End If
						End If
					End If
				End With
			Next
		End Sub

		''' <summary>
		''' Configures the group with a 32x32 image through a style setter and puts a new TreeView
		''' in it as content. The group is appended to the bar, and the TreeView is returned for the
		''' caller to fill. A name of "5000" is stored as "UserAPW".
		''' </summary>
		Protected Function AddGroup(ByVal navBar As NavBarControl, ByRef group As NavBarGroup, ByVal name As String,
						ByVal Header As String, ByVal ImageUri As String) As TreeView

			group.Name = If(name = CShort(5000).ToString, "UserAPW", name)
			group.Header = Header

			Dim src As ImageSource = Nothing
			If Not String.IsNullOrWhiteSpace(ImageUri) Then src = Settings.GetImage(ImageUri, False, "")
			Dim style As Style = New System.Windows.Style()
			Dim imgSetting As New ImageSettings
			imgSetting.Width = 32
			imgSetting.Height = 32

			style.Setters.Add(New Setter(NavBarViewBase.ImageSettingsProperty, imgSetting))
			group.VisualStyle = style
			group.ImageSource = src
			group.DisplaySource = CType(1, DevExpress.Xpf.NavBar.DisplaySource)

			Dim tv As New TreeView
			tv.Background = Settings.GetBackgroundBrush()
			group.GroupScrollMode = CType(2, DevExpress.Xpf.NavBar.ScrollMode)
			' Long captions are not scrolled sideways inside the tree.
			ScrollViewer.SetHorizontalScrollBarVisibility(tv, ScrollBarVisibility.Disabled)
			tv.FontFamily = New FontFamily(Settings.GetFontFamily(False))
			tv.FontSize = Settings.GetFontSize(False)
			tv.Margin = New System.Windows.Thickness(0, 0, 5, 0)
			tv.BorderBrush = System.Windows.Media.Brushes.Transparent
			tv.BorderThickness = New System.Windows.Thickness(0)
			tv.VerticalAlignment = System.Windows.VerticalAlignment.Stretch
			group.Content = tv

			navBar.Groups.Add(group)
			Return tv
		End Function

		''' <summary>
		''' Adds a top-level item. The default imgUri here is "", which the constructor turns into
		''' no icon, unlike the child overload. Leaves run their command on double-click and Enter;
		''' folders only get Ctrl+digit group switching.
		''' </summary>
		Protected Function AddNavigationBarCommand(ByVal xTreeView As TreeView, ByVal header As String,
							ByVal cmdType As AWPCommandType, ByVal cmd As Short, ByVal cmdTag As String, Optional ByVal imgUri As String = "",
							Optional ByVal isLeaf As Boolean = True, Optional ByVal toolTipText As String = "") As NavigationBarCommand

			toolTipText = If(String.IsNullOrWhiteSpace(toolTipText), header, toolTipText)
			Dim newCmd As NavigationBarCommand = Nothing
			If cmdType = AWPCommandType.SystemCall Then
				newCmd = New NavigationBarCommand(header, cmd, imgUri, True, toolTipText)
			Else
				newCmd = New NavigationBarCommand(header, cmdType, cmdTag, imgUri, True, toolTipText)
			End If
			xTreeView.Items.Add(newCmd)
			newCmd.IsExpanded = True
			If isLeaf Then
				AddHandler newCmd.MouseDoubleClick, AddressOf MouseDoubleClick
				AddHandler newCmd.KeyDown, AddressOf KeyDown
			Else
				AddHandler newCmd.KeyDown, AddressOf KeyDownShort
			End If
			Return newCmd
		End Function

		Protected Function AddNavigationBarCommand(ByVal parentCommand As NavigationBarCommand, ByVal header As String,
							ByVal cmdType As AWPCommandType, ByVal cmd As Short, ByVal cmdTag As String, Optional ByVal imgUri As String = "action_16.png",
							Optional ByVal isLeaf As Boolean = True, Optional ByVal toolTipText As String = "") As NavigationBarCommand

			' Child items always get an icon: empty or whitespace falls back to action_16.png.
			If String.IsNullOrWhiteSpace(imgUri) Then imgUri = "action_16.png"
			toolTipText = If(String.IsNullOrWhiteSpace(toolTipText), header, toolTipText)
			Dim newCmd As NavigationBarCommand = Nothing
			If cmdType = AWPCommandType.SystemCall Then
				newCmd = New NavigationBarCommand(header, cmd, imgUri, True, toolTipText)
			Else
				newCmd = New NavigationBarCommand(header, cmdType, cmdTag, imgUri, True, toolTipText)
			End If
			parentCommand.Items.Add(newCmd)
			parentCommand.IsExpanded = True
			If isLeaf Then
				' Child leaves use the tunneling preview event, and MouseDoubleClick marks it
				' handled so the double-click stops at this item.
				AddHandler newCmd.PreviewMouseDoubleClick, AddressOf MouseDoubleClick
				AddHandler newCmd.KeyDown, AddressOf KeyDown
			Else
				AddHandler newCmd.KeyDown, AddressOf KeyDownShort
			End If
			Return newCmd
		End Function

		''' <summary>
		''' Same as AddSubTree but adds every node and never removes empty folders.
		''' </summary>
		Protected Sub AddSubTreeWithoutAccessCheck(ByVal Parent As Object, ByVal list As List(Of AsNavigationTreeNode), ByVal Subsystem As Int16)
			Dim tvi As NavigationBarCommand = Nothing
			For Each stn As AsNavigationTreeNode In list
				tvi = Nothing
				With stn
					If TypeOf (Parent) Is TreeView Then
						tvi = AddNavigationBarCommand(Parent, .Header, .CommandType, .Command, .CommandTag, .Image, .ChildrenList.Count = 0, .FullHeader)
					ElseIf TypeOf (Parent) Is NavigationBarCommand Then
						tvi = AddNavigationBarCommand(Parent, .Header, .CommandType, .Command, .CommandTag, .Image, .ChildrenList.Count = 0, .FullHeader)
					End If
					tvi.Subsystem = Subsystem
					If .ChildrenList.Count Then
						AddSubTreeWithoutAccessCheck(tvi, .ChildrenList, Subsystem)
						tvi.IsExpanded = .IsExpanded
					End If
				End With
			Next
		End Sub

		''' <summary>
		''' The sender is the item the handler was attached to, so it is passed straight on as the
		''' command source.
		''' </summary>
		Private Sub MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
			e.Handled = True
			ExecuteCommandInner(sender)
		End Sub

		''' <summary>
		''' Enter with no modifier runs the command. Ctrl plus 1..9 on the top row or keypad selects
		''' the group at index key minus one; for example, Ctrl+3 picks group 2. Any other key stays
		''' unhandled for normal TreeView navigation.
		''' </summary>
		Private Sub KeyDown(sender As Object, e As KeyEventArgs)
			If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.None Then
				ExecuteCommandInner(sender)
				e.Handled = True
			ElseIf (Key.D1 <= e.Key AndAlso e.Key <= Key.D9) OrElse (Key.NumPad1 <= e.Key AndAlso e.Key <= Key.NumPad9) Then
				If Keyboard.Modifiers = ModifierKeys.Control Then
					Dim NavBarGroupRowNumber As Integer
					If Key.D1 <= e.Key AndAlso e.Key <= Key.D9 Then
						NavBarGroupRowNumber = e.Key - Key.D1
					Else
						NavBarGroupRowNumber = e.Key - Key.NumPad1
					End If
					FocusNavBarGroup(NavigatorPanel.NavPanel.navBar, NavBarGroupRowNumber)
					e.Handled = True
				Else
					e.Handled = False
				End If
			Else
				e.Handled = False
			End If
		End Sub

		''' <summary>
		''' Report and tree commands check the connection and the active transaction first. Their
		''' errors go to Settings.ErrorHandler instead of propagating, and an empty CommandTag does
		''' nothing. SystemCall commands go to the overridable ExecuteCommand without a handler.
		''' </summary>
		Private Sub ExecuteCommandInner(ByVal nbc As NavigationBarCommand)
			' Copies the item's command fields into a plain NavigationCommand, which is what
			' ExecuteCommand receives.
			Dim nc As New NavigationCommand() With {.Command = nbc.Command, .Subsystem = nbc.Subsystem, .CommandType = nbc.CommandType, .CommandTag = nbc.CommandTag}
			Select Case nc.CommandType
				Case AWPCommandType.UserReport
					Try
						Settings.CheckConnectionState()
						Settings.HostingEnvironment().BOS().CheckActiveTrans()
						If (Not String.IsNullOrWhiteSpace(nc.CommandTag)) Then
							Dim form As UserReportDataView = New UserReportDataView(nc.CommandTag, Settings.HostingEnvironment().BOS())
							form.Show(False, False)
						End If
					Catch ex As Exception
						Settings.ErrorHandler(ex)
					End Try
				Case AWPCommandType.Tree
					Try
						Settings.CheckConnectionState()
						Settings.HostingEnvironment().BOS().CheckActiveTrans()
						If (Not String.IsNullOrWhiteSpace(nc.CommandTag)) Then
							Dim uc = New Directories.TreeNodesDataView(Settings.HostingEnvironment().BOS().GetTree(nc.CommandTag), "", True, True, True, False, True)
							uc.AllowOperation = True
							uc.Show(False, False)
						End If
					Catch ex As Exception
						Settings.ErrorHandler(ex)
					End Try
				Case AWPCommandType.SystemCall
					ExecuteCommand(nc)
			End Select
		End Sub

		''' <summary>
		''' An index past the last group is ignored; for example, Ctrl+9 with four groups does
		''' nothing.
		''' </summary>
		Private Sub FocusNavBarGroup(ByVal navBar As NavBarControl, ByVal NavBarGroupRowNumber As Integer)
			Dim groups = navBar.Groups
			If groups.Count > NavBarGroupRowNumber Then
				Dim navBarGroup = groups(NavBarGroupRowNumber)
				navBar.ActiveGroup = navBarGroup
				navBar.ActiveGroup.Focus()
				FocusActiveBarFirstRow(navBar)
			End If
		End Sub
		''' <summary>
		''' Attached to folders: only Ctrl+digit is handled here; Enter and all other keys fall
		''' through to the TreeView.
		''' </summary>
		Private Sub KeyDownShort(ByVal sender As Object, ByVal e As KeyEventArgs)
			If (Key.D1 <= e.Key AndAlso e.Key <= Key.D9) OrElse (Key.NumPad1 <= e.Key AndAlso e.Key <= Key.NumPad9) Then
				If Keyboard.Modifiers = ModifierKeys.Control Then
					Dim NavBarGroupRowNumber As Integer
					If Key.D1 <= e.Key AndAlso e.Key <= Key.D9 Then
						NavBarGroupRowNumber = e.Key - Key.D1
					Else
						NavBarGroupRowNumber = e.Key - Key.NumPad1
					End If
					FocusNavBarGroup(NavigatorPanel.NavPanel.navBar, NavBarGroupRowNumber)
					e.Handled = True
				End If
			End If
		End Sub

		''' <summary>
		''' Expects the active group's content to be a TreeView whose first item is a
		''' NavigationBarCommand. That item is selected, and keyboard focus goes to the tree. The
		''' item becomes the focused element in the host window's focus scope, and the navigator
		''' panel is activated in the layout manager.
		''' </summary>
		Public Sub FocusActiveBarFirstRow(ByVal navBar As NavBarControl)
			Dim tv As TreeView = navBar.ActiveGroup.Content
			Dim trItem As NavigationBarCommand = tv.Items(0)
			trItem.IsSelected = True
			Keyboard.Focus(tv)
			FocusManager.SetFocusedElement(Settings.HostingEnvironment(), trItem)
			Settings.HostingEnvironment().LayoutManager.Activate(NavigatorPanel.NavPanel)
		End Sub

		''' <summary>
		''' Runs a command by its visible path, with segments separated by "\". For example,
		''' "Reports\Sales" matches "Reports" among the group's top-level items and then "Sales"
		''' among its children. The group is found by header text, with the first match winning, and
		''' each step takes the first caption match. An ASException names the first missing group or
		''' segment. The found item then follows the same dispatch as a double-click.
		''' </summary>
		Public Sub ExecuteCommandForTest(ByVal GroupName As String, ByVal CommandPath As String)
			If NavigatorPanel.NavPanel Is Nothing OrElse NavigatorPanel.NavPanel.navBar Is Nothing Then
				Throw New ASException("Navigator Panel not Activated")
			End If

			Dim arr() As String = Split(CommandPath, "\")
			Dim root As TreeView = Nothing
			For Each grp As NavBarGroup In NavigatorPanel.NavPanel.navBar.Groups
				If grp.Header.ToString = GroupName Then
					root = grp.Content
					Exit For
				End If
			Next

			If root Is Nothing Then
				Throw New ASException(String.Format("Group {0} not found", GroupName))
			End If

			Dim i As Integer = 0
			Dim foundNode As NavigationBarCommand = Nothing
			For Each item As NavigationBarCommand In root.Items
				If item.Parent Is root AndAlso item.Caption.ToString = arr(i) Then
					foundNode = item
					Exit For
				End If
			Next

			If foundNode Is Nothing Then Throw New ASException(String.Format("Node {0} not found", arr(i)))
			i += 1
			While i < arr.Count
				Dim tmpNode As NavigationBarCommand = Nothing
				For Each item As NavigationBarCommand In foundNode.Items
					If item.Caption.ToString = arr(i) Then
						tmpNode = item
						Exit For
					End If
				Next
				If tmpNode Is Nothing Then Throw New ASException(String.Format("Node {0} not found", arr(i)))
				foundNode = tmpNode
				i += 1
			End While

			ExecuteCommandInner(foundNode)
		End Sub

		''' <summary>
		''' The first group whose header text equals the name becomes active; when none matches, the
		''' active group stays as it was and nothing is thrown.
		''' </summary>
		Public Sub SelectGroup(GroupName As String)
			If NavigatorPanel.NavPanel Is Nothing OrElse NavigatorPanel.NavPanel.navBar Is Nothing Then
				Throw New ASException("Navigator Panel not Activated")
			End If
			For Each grp As NavBarGroup In NavigatorPanel.NavPanel.navBar.Groups
				If grp.Header.ToString = GroupName Then
					NavigatorPanel.NavPanel.navBar.ActiveGroup = grp
					Exit For
				End If
			Next
		End Sub

	End Class

	''' <summary>
	''' Plain data copy of an item's command fields, carried in bar button Tags and passed to
	''' ExecuteCommand instead of the tree item itself.
	''' </summary>
	Public Class NavigationCommand
		Public Property Command As Short
		Public Property Subsystem As Short
		Public Property CommandType As AWPCommandType
		Public Property CommandTag As String = ""
	End Class
End Namespace
