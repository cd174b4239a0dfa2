' Builds a list view of b2b category rows, loaded through a categories data provider created on
' the hosting environment's server object. The constructor's three flags decide which columns
' appear, whether the rows may be shown as a Code/Parent tree and whether that tree opens
' expanded. When the view is flat and the user has not chosen a sort, rows are ordered by Code
' before loading. As a drop-down source, each row's Code is the stored value (up to 50 characters)
' and its Caption is the description.
Imports DevExpress.Data

Namespace b2bClient
    Public Class b2bCategoriesDataViewBase
        Inherits DataView(Of QuataVik.Core.b2bClient.b2bCategoryRowBase, BusinessObjectsServerBase)

        Private mShowAsTree As Boolean
        Private mShowExpanded As Boolean

        Public Sub New(Optional ByVal ShowAsTree As Boolean = True, Optional ByVal ShowExpanded As Boolean = True, Optional ByVal ShowOnlyLeafNodes As Boolean = False)
            mShowAsTree = ShowAsTree
            ' Evaluated before mShowAsTree is reduced below, so expansion needs tree display
            ' requested, expansion requested and leaf-only mode off.
            mShowExpanded = mShowAsTree AndAlso ShowExpanded AndAlso Not ShowOnlyLeafNodes
            DataProvider = New QuataVik.Core.b2bClient.b2bCategoriesDataProviderBase(Settings.HostingEnvironment.BOS())
            With Columns
                .Add("Code", Resources.Code)
                .Add("Caption", Resources.Name)
                ' Depends on the requested tree flag only, so with ShowAsTree=True and
                ' ShowOnlyLeafNodes=True the Parent column is still added even though tree display
                ' is switched off on the next step.
                If mShowAsTree Then .Add("Parent", Resources.Parent)
            End With
            ' Example: (True, True, True) gives mShowAsTree=False and mShowExpanded=False, so
            ' TreeViewAllowed reports no tree and BeforeLoadData may apply the Code sort.
            mShowAsTree = mShowAsTree AndAlso Not ShowOnlyLeafNodes
        End Sub
        Public Overrides Function Caption() As String
            Return Resources.Categories
        End Function
        Public Overrides ReadOnly Property Name As String
            Get
                Return "Categories"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Categories"
            End Get
        End Property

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
        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' A sort the user already chose is kept, and tree mode gets no forced sort.
                If Not .IsSorted AndAlso Not mShowAsTree Then .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
            End With
        End Sub

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property
        Protected Overrides Function ValueMemberLength() As Short
            Return 50
        End Function
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).Code
        End Function
        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption
        End Function
    End Class
End Namespace
