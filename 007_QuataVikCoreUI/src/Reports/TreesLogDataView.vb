' Shows the change log of one directory item, identified by a Tree and a node code. The
' constructor stores the tree name and the node code as fixed parameters, builds the caption from
' them and defines the columns. ApplyParametersToDataProvider passes both values to
' TreesLogDataProvider. BeforeLoadData rebuilds the caption from the node's current caption
' whenever the panel is active.
Namespace Reports
	''' <summary>
	''' Класс, реализующий отчет по Журналу учета работы пользователей со Справочниками	
	''' </summary>
	Public Class TreesLogDataView
        Inherits DataView(Of Core.Reports.DirectoriesLogRow, BusinessObjectsServerBase)
        Private mTree As Tree
        ''' <summary>
        ''' This is the value returned by Caption. It is rebuilt in BeforeLoadData so that it
        ''' follows the item's current caption.
        ''' </summary>
        Private mCaption As String

        Sub New(ByVal Tree As Tree, ByVal TreeNodeCode As String, ByVal TreeNodeCaption As String)
            DataProvider = New Core.Reports.TreesLogDataProvider(Settings.HostingEnvironment.BOS)
            mTree = Tree

            AddParameter("TreeID", Resources.NameOfDirectories, mTree.Name, "", False, Nothing)
            AddParameter("TreeNodeCode", Resources.ItemList, TreeNodeCode, "", False, Nothing)
            ' GetCaption reads mTree and the TreeNodeCode parameter, so it must run after both
            ' have been set above.
            mCaption = GetCaption(TreeNodeCaption)

            With Columns
                .Add("Date", Resources.DateWord).Format = "dd/MM/yy H:mm:ss"
                .Add("UserName", Resources.UserName)
                .Add("OpName", Resources.Operation)
                .Add("CompName", Resources.CompName)
                .Add("Comment", Resources.Comment)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return mCaption
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "TreesLog"
            End Get
        End Property

        Public ReadOnly Property TreeID() As String
            Get
                Return DirectCast(Parameters("TreeID").Value, String)
            End Get
        End Property

        Public ReadOnly Property TreeNodeCode() As String
            Get
                Return DirectCast(Parameters("TreeNodeCode").Value, String)
            End Get
        End Property

        Protected Overrides Sub ApplyParametersToDataProvider()
            With CType(DataProvider, Core.Reports.TreesLogDataProvider)
                .TreeNodeCode = TreeNodeCode
                .TreeID = TreeID
            End With
        End Sub

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' Sorts by ascending Date only when the user has not already sorted the panel.
                If Not .IsSorted Then
                    .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
                If .IsActive Then
                    Dim nd = New TreeNode(mTree, TreeNodeCode)
                    If nd IsNot Nothing Then
                        mCaption = GetCaption(nd.Caption)
                    End If
                End If
            End With
        End Sub

        Private Function GetCaption(ByVal TreeNodeCaption As String) As String
            ' Example: tree caption Goods, node code " 001 " and item caption Pens give "Goods-001
            ' (Pens)", which is then placed into the DirectoryItemLogCaption template.
            Return String.Format(Resources.DirectoryItemLogCaption, mTree.Caption + "-" + TreeNodeCode.Trim + " (" + TreeNodeCaption.Trim + ")")
        End Function
    End Class
End Namespace
