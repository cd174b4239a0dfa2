' Provides the CPA classification list as a data view. The view gets its rows from a data provider
' built on the hosting environment's business objects server. It shows code, name and service-flag
' columns, sorted by the service flag and then by code. When used as a drop-down, the row's Code
' is the value and its Caption is the accompanying text.
Imports QuataVik.Core.b2bClient
Imports OS = QuataVik.Core.BusinessObjectsServerBase

Namespace b2bClient

    Public Class b2bCPACodesDataViewBase
        Inherits DataView(Of b2bCPACodesRowBase, OS)

        Public Sub New()
            MyBase.New()
            DataProvider = New b2bCPACodesDataProviderBase(Settings.HostingEnvironment.BOS)
            With Columns
                .Add("Code", My.Resources.Resources.Code)
                .Add("Caption", My.Resources.Resources.Name)
                .Add("IsService", My.Resources.Resources.IsService)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return My.Resources.Resources.CPAClassifications
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "b2bCPAClassifications"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Sales_Lists_CPAClassifications"
            End Get
        End Property

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' Default sorting is applied only when the panel has no sort yet, so a sort order
                ' the user chose is kept across reloads.
                If Not .IsSorted Then
                    .ColumnSortOrder("IsService") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' The grid-control overload sets the same two-level sort unconditionally, so any grid sort
        ''' is replaced by service flag then code before each load.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal grid As DevExpress.Xpf.Grid.GridControl)
            Me(grid, "IsService") = DevExpress.Data.ColumnSortOrder.Ascending
            Me(grid, "Code") = DevExpress.Data.ColumnSortOrder.Ascending
        End Sub

        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return 8
        End Function

        ''' <summary>
        ''' Index is a position in the loaded Data list, so this is valid only after data has been
        ''' loaded and for indexes within its count.
        ''' </summary>
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).Code
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption
        End Function

    End Class

End Namespace
