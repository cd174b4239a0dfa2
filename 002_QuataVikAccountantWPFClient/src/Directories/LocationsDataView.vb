' Lists the locations of one kind, chosen by the sType passed to BOS.Data.GetLocalityDataProvider,
' in a Code/Caption grid sorted by Code by default. The same view can serve as a drop-down, whose
' value and comment are read by row index from Data.
Namespace Directories
    Public Class LocationsDataView
        Inherits Core.UI.DataView(Of Accountant.BusinessObjects.Directories.LocationRow, Accountant.BusinessObjects.BusinessObjectsServer)

        Public Sub New(ByVal sType As String)
            DataProvider = Main.BOS.Data.GetLocalityDataProvider(sType)
            With Columns
                .Add("Code", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Core.Resources.Locations
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Locations"
            End Get
        End Property

        Protected Overrides Sub BeforeLoadData(ByVal dvp As Core.UI.DataViewPanel)
            With dvp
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

        ''' <summary>
        ''' Drop-down values are given a width of 7, taken from the Code field.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Return 7
        End Function

        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).Code
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption
        End Function
    End Class
End Namespace
