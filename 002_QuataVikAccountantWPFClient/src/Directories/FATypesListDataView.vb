' Defines the fixed-asset types list for browsing and drop-down selection. The constructor passes
' the parent type and the tree flag to FATypesListDataProvider and picks the matching code column:
' "CodeForTree" in tree mode, which is the default, and "Code" otherwise. Before loading, an
' unsorted panel gets an ascending sort on "Code". In drop-down use each row yields its Code as
' the value and its Caption as the comment.
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DropDownDataProviders

Namespace Directories
    Public Class FATypesListDataView : Inherits DataView(Of FATypesCacheRow, BusinessObjectsServer)

#Region " Constructor "

        Private mAllowOperationWithAdditionButtons As Boolean
        Public Sub New(Optional ByVal ParentFAType As String = "", Optional ByVal ShowAsTree As Boolean = True)

            MyBase.New()

            DataProvider = New FATypesListDataProvider(BOS, ParentFAType, ShowAsTree)
            With Columns
                ' This single-line If/Else adds exactly one code column, always first, so the
                ' column order stays the same in both modes.
                If ShowAsTree Then .Add("CodeForTree", Core.Resources.Code) Else .Add("Code", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
                .Add("Parent", Core.Resources.Parent)
                .Add("BalAcc", BusinessObjects.Resources.Resources.FAFirstCostAcc)
                .Add("DepAcc", BusinessObjects.Resources.Resources.FAAmortAcc)
                .Add("UseLife", BusinessObjects.Resources.Resources.FADeadline)
                .Add("FAGroup", BusinessObjects.Resources.Resources.FAGroup)
            End With

        End Sub

#End Region
#Region " Properties "

        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.FATypes

        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "FATypesList"

            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "FixedAssets_Lists_FATypes"
            End Get
        End Property

#End Region
#Region " Overrides "

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' The sort is set only on an unsorted panel, and its key is always "Code",
                ' whichever code column was added.
                If Not .IsSorted Then
                    .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
                End If

            End With

        End Sub

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True

            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Int16
            Return 3

        End Function

        ''' <summary>
        ''' The value comes from Code rather than CodeForTree, so the selected value is the same in
        ''' tree and flat mode.
        ''' </summary>
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).Code

        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption

        End Function

#End Region

    End Class
End Namespace
