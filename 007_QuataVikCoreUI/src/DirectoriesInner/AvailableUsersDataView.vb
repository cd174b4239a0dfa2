' Shows a supplied list of user rows as a data view that supports drop-down selection, with name
' and comment columns. The constructor wraps the list in an AvailableUsersDataProvider. The
' overrides give the base DataView each row's Name as the value and its Caption as the comment
' text.
Option Strict On

Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner
    Public Class AvailableUsersDataView
        Inherits DataView(Of AvailableUsersDataProvider.DataRow, BusinessObjectsServerBase)

        Public Sub New(BOS As BusinessObjectsServerBase, source As List(Of AvailableUsersDataProvider.DataRow))
            MyBase.New()
            DataProvider = New AvailableUsersDataProvider(BOS, source)
            With Columns
                .Add("Name", Resources.Name)
                .Add("Caption", Resources.Comment)
            End With
        End Sub
        Public Overrides Function Caption() As String
            Return Resources.Users
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "AvailableUsers"
            End Get
        End Property

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The Name values used as the selectable value are reported to the base view with a length
        ''' of 20.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Return 20
        End Function

        ''' <summary>
        ''' Index refers to a row of Data, which is filled from the provider built in the
        ''' constructor.
        ''' </summary>
        Protected Overrides Function ValueMember(Index As Integer) As String
            Return Data(Index).Name
        End Function

        Protected Overrides Function CommentMember(Index As Integer) As String
            Return Data(Index).Caption
        End Function
    End Class
End Namespace
