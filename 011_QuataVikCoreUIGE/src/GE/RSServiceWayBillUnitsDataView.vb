' Lists RS service waybill measurement units, loaded by a provider built with an RS identity
' callback. Users see only the Name column, but in drop-down use each row's hidden Id is still the
' value and its Name the comment.
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjectsServerBase
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.Common.GECommon

Namespace GE

Public Class RSServiceWayBillUnitsDataView
    Inherits DataView(Of eWayBills.WayBillUnit, BusinessObjectsServerBase)

    Public Sub New(IdentityProvider As RSIdentityProvider)
        DataProvider = BOSExtension.GetRSServiceWayBillUnitsDataProvider(AddressOf IdentityProvider.GetRSIdentity)

        With Columns
            ' The code column is registered but hidden, so ValueMember can still return Id while
            ' users see only names.
            .Add("Id", Core.Resources.Code).Visible = False
            .Add("Name", Core.Resources.Name)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.MeasureUnits
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "RSServiceWayBillUnits"
        End Get
    End Property

    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ValueMemberLength() As Short
        ' This view reports 7 here, where the waybill types view reports 1.
        Return 7
    End Function

    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data(Index).Id
    End Function

    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data(Index).Name
    End Function

End Class

End Namespace
