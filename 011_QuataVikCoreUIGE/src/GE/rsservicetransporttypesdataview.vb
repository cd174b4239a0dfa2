' Lists the transport types from the RS service as a two-column grid and makes them usable as a
' drop-down. The provider gets a delegate to fetch the RS identity when it loads. The drop-down
' returns each row's Id as its value and its Name as the comment text.
Namespace GE
Public Class RSServiceTransportTypesDataView
    Inherits DataView(Of QuataVik.Core.GE.eWayBills.TransportType, QuataVik.Core.BusinessObjectsServerBase)

    Public Sub New(IdentityProvider As RSIdentityProvider)
        MyBase.New()
        DataProvider = QuataVik.Core.GE.Common.GECommon.BOSExtension.GetRSServiceTransportTypesDataProvider(AddressOf IdentityProvider.GetRSIdentity)
        With Columns
            .Add("Id", QuataVik.Core.Resources.Code)
            .Add("Name", QuataVik.Core.Resources.Name)
        End With
    End Sub
    Public Overrides Function Caption() As String
        Return QuataVik.Core.GE.Resources.TransportTypes
    End Function
    Public Overrides ReadOnly Property Name As String
        Get
            Return "RSServiceTransportTypes"
        End Get
    End Property
    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Reports a value length of 1 to the base view, against 32 for the RS user list.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 1
    End Function
    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data.Item(Index).Id
    End Function
    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data.Item(Index).Name
    End Function

End Class
End Namespace
