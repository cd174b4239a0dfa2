' Shows the nodes of one Tree as a flat list or a hierarchy, choosing display mode, expansion and
' columns from the tree's settings and the constructor flags, and adds extension fields as dynamic
' columns. The grid commands read the focused row of the host's current view panel, build a
' TreeNode from its code, and open it in a TreeNodeWindow that records the panel id. The same
' class also works as a drop-down source, with Code as the value and Caption as the comment, and
' opens modal windows to add or edit from a lookup. mShowAsTree is set twice in the constructor,
' so the columns and the data provider can reflect tree mode while the displayed list is flat.
Imports System.Windows

Namespace Directories
	Public Class TreeNodesDataView
		Inherits DataView(Of TreeNode, BusinessObjectsServerBase)

		Dim mTree As Tree
		Dim mShowAsTree As Boolean 'Вывод в виде дерева
		Dim mShowExpanded As Boolean 'Показывать развернутым
		''' <summary>
		''' Controls only the drop-down add and edit buttons (AddNewEnabled, EditEnabled), not the
		''' grid commands.
		''' </summary>
		Dim mAllowOperationWithAdditionButtons As Boolean
		Dim mShowClosed As Boolean

		Public Sub New(ByVal Tree As Tree, Optional ByVal ParentCode As String = "", Optional ByVal ShowAsTree As Boolean = True, Optional ByVal ShowExpanded As Boolean = True, Optional ByVal AllowOperationWithAdditionButtons As Boolean = True, Optional ByVal ShowOnlyLeafNodes As Boolean = False, Optional ByVal ShowClosed As Boolean = True)
			MyBase.New()
			mTree = Tree
			' A single-level tree is never shown as a tree, whatever the caller asks.
			mShowAsTree = If(mTree.Multilevel = False, False, ShowAsTree)
			' Leaf-only filtering applies only to multilevel trees, so the parameter is reassigned
			' and every later step sees the corrected value.
			ShowOnlyLeafNodes = ShowOnlyLeafNodes AndAlso mTree.Multilevel
			' The list opens expanded only in tree mode and never when it is filtered to leaves;
			' for example, Multilevel=True, ShowAsTree=True and ShowOnlyLeafNodes=True give False.
			mShowExpanded = mShowAsTree AndAlso ShowExpanded <> False AndAlso Not (ShowOnlyLeafNodes)
			mAllowOperationWithAdditionButtons = AllowOperationWithAdditionButtons
			mShowClosed = ShowClosed

			Me.DataProvider = mTree.CreateDataProvider(ParentCode, mShowAsTree, ShowOnlyLeafNodes, ShowClosed)

			With Me.Columns
				' An empty, null or whitespace CodeCaption on the tree falls back to the generic
				' resource caption.
				.Add("Code", If(String.IsNullOrWhiteSpace(mTree.CodeCaption), My.Resources.Code, mTree.CodeCaption))
				.Add("Caption", My.Resources.Name)
				If mShowAsTree Then
					.Add("Parent", My.Resources.Parent)
				End If
				If mTree.IsClosedAvailable And ShowClosed Then
					.Add("IsClosed", My.Resources.Closed)
				End If
			End With

			' Once the columns exist, leaf-only mode switches tree display off, so
			' TreeViewAllowed, BeforeLoadData and the drop-down treat the list as flat. For
			' example, a multilevel tree with ShowAsTree=True and ShowOnlyLeafNodes=True gives the
			' provider True and adds a Parent column, and then mShowAsTree becomes False.
			mShowAsTree = mShowAsTree AndAlso Not ShowOnlyLeafNodes

			' Extension columns come after the fixed Code, Caption, Parent and IsClosed columns.
			If mTree.HasExtension Then
				AddDynamicColumns()
			End If

		End Sub

		Public Overrides Function Caption() As String
			Return mTree.Caption
		End Function


		Public Overrides ReadOnly Property Name As String
			Get
				Return "Tree_" & mTree.Name
			End Get
		End Property

		Public Overrides ReadOnly Property HelpID As String
			Get
				Return "Tree_" & mTree.Name
			End Get
		End Property


		''' <summary>
		''' Tree view is allowed, and made the default, exactly when the final mShowAsTree is set.
		''' </summary>
		Public Overrides Function TreeViewAllowed(ByRef SetAsDefault As Boolean) As Boolean
			SetAsDefault = mShowAsTree
			Return mShowAsTree
		End Function


		Public Overrides Function ShowExpanded() As Boolean
			Return mShowExpanded
		End Function


		Public Overrides Function KeyFieldName() As String
			Return "Code"
		End Function


		Public Overrides Function ParentFieldName() As String
			Return "Parent"
		End Function


		Public Overrides Function IsLeafFieldName() As String
			Return "Leaf"
		End Function


		''' <summary>
		''' A flat list with no user sort is ordered by Code ascending; in tree mode the provider's
		''' order is kept.
		''' </summary>
		Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
			With dvp
				If Not .IsSorted AndAlso Not mShowAsTree Then
					.ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
				End If
			End With
		End Sub


		''' <summary>
		''' Add, edit, copy, delete and export all follow the base AllowOperation value, while
		''' viewing is always allowed.
		''' </summary>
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

		Public Overrides ReadOnly Property AllowDocumentHistory() As Boolean
			Get
				Return mTree.IsLogAvailable
			End Get
		End Property

		''' <summary>
		''' Top-level extension elements come first, then each tab's elements in turn, and that
		''' order becomes the order of the columns.
		''' </summary>
		Private Sub AddDynamicColumns()
			For Each col As Core.MetaData.UIElement In mTree.ExtensionDefinition.Elements
				AddDynamicColumnsInner(col)
			Next

			For Each t As Core.MetaData.UITab In mTree.ExtensionDefinition.Tabs
				For Each col As Core.MetaData.UIElement In t.Elements
					AddDynamicColumnsInner(col)
				Next
			Next
		End Sub

		''' <summary>
		''' Groups are walked recursively and each field becomes a column bound to its data item
		''' name; elements that are neither groups nor fields add nothing.
		''' </summary>
		Private Sub AddDynamicColumnsInner(ByVal HeaderUIElement As Core.MetaData.UIElement)
			If TypeOf HeaderUIElement Is Core.MetaData.UIGroup Then
				Dim uig As Core.MetaData.UIGroup
				uig = CType(HeaderUIElement, Core.MetaData.UIGroup)

				For Each e As Core.MetaData.UIElement In uig.Elements
					AddDynamicColumnsInner(e)
				Next

			ElseIf TypeOf HeaderUIElement Is Core.MetaData.UIField Then
				Dim dataItem As Core.MetaData.DataItem = CType(HeaderUIElement, Core.MetaData.UIField).DataItem
				' String is the default, so a data item type not matched below still gets a text
				' column.
				Dim valueType As DataColumnType = DataColumnType.String
				If TypeOf dataItem Is Core.MetaData.NumberDataItem Then
					valueType = DataColumnType.Decimal
				ElseIf TypeOf dataItem Is Core.MetaData.DateDataItem Then
					valueType = DataColumnType.Date
				ElseIf TypeOf dataItem Is Core.MetaData.BooleanDataItem Then
					valueType = DataColumnType.Boolean
				ElseIf TypeOf dataItem Is Core.MetaData.StringDataItem OrElse TypeOf dataItem Is Core.MetaData.TreeNodeDataItem Then
					valueType = DataColumnType.String
				End If

				Dim col As DataViewColumn = Columns.AddDynamic(dataItem.Name, dataItem.Caption, dataItem.Name, valueType)
				If TypeOf dataItem Is Core.MetaData.DateDataItem Then
					' Dates are shown with time, using day/month/two-digit-year order.
					col.Format = "dd/MM/yy H:mm:ss"
				ElseIf TypeOf dataItem Is Core.MetaData.NumberDataItem Then
					Dim nd As Core.MetaData.NumberDataItem = CType(dataItem, Core.MetaData.NumberDataItem)
					' The numeric format comes from the item's Length and Precision.
					col.Format = DecimalExtension.GetCurrencyFormat(nd.Length, nd.Precision)
				End If
			End If
		End Sub

		''' <summary>
		''' The command does nothing when there is no current view panel; the same guard is used by
		''' Edit, View, CreateCopy, Delete and DocumentHistory.
		''' </summary>
		Public Overrides Sub Add()
			If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then
				Dim window As New TreeNodeWindow(mTree)
				window.Doc = New TreeNode(mTree)
				' In a multilevel tree the new node goes under the focused row; with no focused
				' row it has no parent.
				If mTree.Multilevel Then
					Dim row As TreeNode = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TreeNode)
					If row IsNot Nothing Then
						window.Doc.Parent = row.Code
						' In prefix-based trees a short parent code also seeds the new Code. For
						' example, with CodeLen 6 and parent "01" the new code starts as "01"; a
						' parent already at full length leaves Code empty.
						If mTree.PrefixBased AndAlso window.Doc.Parent.Trim.Length < mTree.CodeLen Then
							window.Doc.Code = window.Doc.Parent
						End If
					End If
				End If
				window.dvpID = Settings.hostingenvironment.CurrentViewPanel.Id
				window.Show(False)
			End If
		End Sub

		Public Overrides Sub Edit()
			If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then
				Dim row As TreeNode = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TreeNode)
				If row IsNot Nothing Then
                    ' A new TreeNode is built from the row's code instead of passing the grid row
                    ' object to the window.
                    Dim window As New TreeNodeWindow(mTree) With {.Doc = New TreeNode(mTree, row.Code), .dvpID = Settings.HostingEnvironment.CurrentViewPanel.Id}
                    window.Show(False)
				End If
			End If
		End Sub

		Public Overrides Sub View()
			If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then
				Dim row As TreeNode = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TreeNode)
				If row IsNot Nothing Then
                    Dim window As New TreeNodeWindow(mTree) With {.Doc = New TreeNode(mTree, row.Code), .dvpID = Settings.HostingEnvironment.CurrentViewPanel.Id}
                    window.Show(True)
				End If
			End If
		End Sub

		Public Overrides Sub CreateCopy()
			If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then
				Dim row As TreeNode = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TreeNode)
				If row IsNot Nothing Then
					Dim Doc As New TreeNode(mTree, row.Code)
                    ' The window gets a clone of the loaded node, not the node itself.
                    Dim window As New TreeNodeWindow(mTree) With {.Doc = Doc.Clone(), .dvpID = Settings.HostingEnvironment.CurrentViewPanel.Id}
                    window.Show(False)
				End If
			End If
		End Sub

		Public Overrides Sub Delete()
			If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then
				Dim row As TreeNode = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TreeNode)
				If row IsNot Nothing Then
					Dim Doc As New TreeNode(mTree, row.Code)
					' Validation runs before the user is asked to confirm.
					Doc.ValidateDelete()
                    ' No is the default answer in the confirmation box.
                    If MessageBox.Show(String.Format(My.Resources.ConfRecordDel, Doc.Code), Settings.hostingenvironment.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        Doc.Delete()
                        ' The panel is refreshed for the deleted code.
                        Settings.hostingenvironment.currentviewpanel.Update(Doc.Code, True)
                    End If
                End If
			End If
		End Sub

		Public Overrides Sub DocumentHistory()
			If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then
				Dim row As TreeNode = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TreeNode)
				If row IsNot Nothing Then
                    Dim dv As New Reports.TreesLogDataView(mTree, row.Code, row.Caption)
                    dv.Show(False, True)
                End If
			End If
		End Sub

		Public Overrides ReadOnly Property AllowExport As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		''' <summary>
		''' Export builds the node from the row's code and passes on its own export objects.
		''' </summary>
		Public Overrides Function PrepareToExport(row As TreeNode) As Exchange.ExchangeBase()
			Dim doc As New TreeNode(mTree, row.Code)
			Return doc.PrepareToExport()
		End Function


		Protected Overrides ReadOnly Property DropDownSupported() As Boolean
			Get
				Return True
			End Get
		End Property

        ''' <summary>
        ''' The length of a drop-down value is the tree's code length.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Return mTree.CodeLen
        End Function

		Protected Overrides Function ValueMember(ByVal Index As Integer) As String
			Return Data.Item(Index).Code
		End Function

		Protected Overrides Function CommentMember(ByVal Index As Integer) As String
			Return Data.Item(Index).Caption
		End Function

		Protected Overrides ReadOnly Property AddNewSupported() As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Overrides ReadOnly Property AddNewEnabled() As Boolean
			Get
				Return mAllowOperationWithAdditionButtons
			End Get
		End Property

		Protected Overrides ReadOnly Property EditSupported() As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Overrides ReadOnly Property EditEnabled() As Boolean
			Get
				Return mAllowOperationWithAdditionButtons
			End Get
		End Property

		''' <summary>
		''' On OK the new node's code and caption are returned through Value and Comment; on cancel
		''' the result is False and both are left unchanged.
		''' </summary>
		Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, ByVal Owner As Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
			Dim window As New TreeNodeWindow(mTree)
			window.Doc = New TreeNode(mTree)
			window.Owner = Owner
			window.Top = Top
			window.Left = Left
			If window.ShowDialog Then
				Value = window.Doc.Code
				Comment = window.Doc.Caption
				AddNew = True
			Else
				AddNew = False
			End If
		End Function


		''' <summary>
		''' The node is opened from the current Value; the code may change in the window, so Value
		''' is replaced from the saved document.
		''' </summary>
		Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, ByVal Owner As Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
			Dim window As New TreeNodeWindow(mTree)
			window.Doc = New TreeNode(mTree, Value)
			window.Owner = Owner
			window.Top = Top
			window.Left = Left
			If window.ShowDialog Then
				Value = window.Doc.Code
				Comment = window.Doc.Caption
				Edit = True
			Else
				Edit = False
			End If
		End Function

	End Class
End Namespace
