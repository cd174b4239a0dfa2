' Shows a list of RS service users supplied by the caller as a grid and a drop-down, with no
' service call or identity of its own. Each row's UserName is the drop-down value and its Name the
' comment, and ValueMemberLength reports 32 for that value.
Namespace GE
Public Class RSServiceUsersDataView
    Inherits DataView(Of QuataVik.Core.GE.eWayBills.ServiceUser, QuataVik.Core.BusinessObjectsServerBase)

    Public Sub New(users As List(Of QuataVik.Core.GE.eWayBills.ServiceUser))
        MyBase.New()
        ' The provider is built from the given list, so the view shows the rows the caller put in
        ' it.
        DataProvider = QuataVik.Core.GE.Common.GECommon.BOSExtension.GetRSServiceUsersDataProvider(users)
        With Columns
            .Add("UserName", QuataVik.Core.Resources.UserName)
            .Add("Name", QuataVik.Core.Resources.Name)
            .Add("IP", QuataVik.Core.GE.Resources.IPAddress)
        End With
    End Sub
    Public Overrides Function Caption() As String
        Return QuataVik.Core.GE.Resources.RSUsers
    End Function
    Public Overrides ReadOnly Property Name As String
        Get
            Return "RSServiceUsers"
        End Get
    End Property
    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides Function ValueMemberLength() As Short
        Return 32
    End Function
    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data.Item(Index).UserName
    End Function
    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data.Item(Index).Name
    End Function

End Class
End Namespace
