' Stores search keys from one of three constructors and offers Boolean match functions shaped as
' Predicate(Of T) for MTEngine rows; the caller must use the constructor that sets the fields its
' chosen function compares, since unset fields keep default values.
Namespace Engines

    Public Class MTRowFindPredicate
        Dim mGridRow As Integer
        Dim mISN As Guid
        Dim mMTID As Integer


        Sub New(ByVal GridRow As Integer)
            mGridRow = GridRow
        End Sub


        Protected Friend Sub New(ByVal ISN As Guid, MTID As Integer)
            mISN = ISN
            mMTID = MTID
        End Sub

        Protected Friend Sub New(ByVal ISN As Guid)
            mISN = ISN
        End Sub


        Public Function FindGridRowInList(ByVal xRow As MTEngine.PartyRow) As Boolean
            FindGridRowInList = xRow.GridRow = mGridRow
        End Function

        Protected Friend Function FindGridRowGtZeroQtyInList(ByVal xRow As MTEngine.PartyRow) As Boolean
            ' A row at the grid position is rejected when its ExpQty is zero or negative.
            FindGridRowGtZeroQtyInList = xRow.GridRow = mGridRow AndAlso xRow.ExpQty > 0
        End Function

        Protected Friend Function FindMTDocRowInList(ByVal xRow As MTEngine.MTHIRow) As Boolean
            ' Both values must match, so use the ISN and MTID constructor.
            FindMTDocRowInList = xRow.Base = mISN AndAlso xRow.MTID = mMTID
        End Function

        Protected Friend Function FindMTHIRowInList(ByVal xRow As MTEngine.MTHIRow) As Boolean
            ' Trans is compared with mGridRow, which only the GridRow constructor sets.
            FindMTHIRowInList = xRow.Trans = mGridRow
        End Function

        Protected Friend Function FindPartyBase(ByVal xRow As MTEngine.PartyRow) As Boolean
            FindPartyBase = xRow.Base = mISN
        End Function

    End Class

End Namespace
