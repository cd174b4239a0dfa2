' Lists RS service waybill types as a code and name view. Its rows come from a data provider built
' with an RS identity callback. In drop-down use, each row's Id supplies the value and its Name
' supplies the comment text.
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjectsServerBase
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.Common.GECommon

Namespace GE

Public Class RSServiceWayBillTypesDataView
    Inherits DataView(Of eWayBills.WayBillType, BusinessObjectsServerBase)

    Public Sub New(IdentityProvider As RSIdentityProvider)
        ' The identity is handed over as a delegate to GetRSIdentity, not as a value read at
        ' construction time.
        DataProvider = BOSExtension.GetRSServiceWayBillTypesDataProvider(AddressOf IdentityProvider.GetRSIdentity)

        With Columns
            .Add("Id", Core.Resources.Code)
            .Add("Name", Core.Resources.Name)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return QuataVik.Core.GE.Resources.ShippingTypes
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "RSServiceWayBillTypes"
        End Get
    End Property

    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ValueMemberLength() As Short
        Return 1
    End Function

    ''' <summary>
    ''' Index is a row position in the loaded Data list; CommentMember reads the same row for its
    ''' text.
    ''' </summary>
    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data(Index).Id
    End Function

    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data(Index).Name
    End Function

End Class

End Namespace
