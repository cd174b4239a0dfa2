Imports QuataVik.Core.Directories

''' <summary>
''' Pick-list of the users of the database: the value is the user name, the comment its
''' description.
''' </summary>
Public Class UserTreeDataView
    Inherits DataView(Of UsersRow, BusinessObjectsServerBase)

    Public Sub New()
        ' User rows are read through a provider built on the hosting environment's BOS when the
        ' view is created.
        DataProvider = New UsersDataProviderBase(Settings.HostingEnvironment.BOS)
        With Columns
            ' The column keys name the same row members that ValueMember and CommentMember read.
            .Add("Name", Resources.UserName)
            .Add("Caption", Resources.Comment)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Resources.Users
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            ' A fixed key, separate from Caption, which returns a resource text.
            Return "UserTree"
        End Get
    End Property

    Protected Overrides ReadOnly Property DropDownSupported() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ValueMemberLength() As Short
        ' The width of the value is the longest allowed user name, since the value is the row's
        ' Name.
        Return CommonConstants.LenMaxUsrName
    End Function

    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data(Index).Name
    End Function

    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data(Index).Caption
    End Function
End Class
