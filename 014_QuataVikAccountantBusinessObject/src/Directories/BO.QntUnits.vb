' Row type for the QntUnits directory. It is matched by Code, and Clone copies its fields into a
' new row.
Imports QuataVik.Core

Namespace Directories
#Region " Единицы измерения "

    Public Class QntUnitsRow
        Implements IMatchedUpdateKey
        Public Property Code As String = ""
        Public Property Caption As String = ""
        Public Property Brief As String = ""
        Public Property Fraction As Boolean
        Public Property UnitID As Short = 0
        Public TS As Byte() = New Byte(7) {}

        Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Dim aKey As String = CStr(key)
            Return aKey = Me.Code
        End Function

        Public Overloads Function Clone() As QntUnitsRow
            Dim aRow As New QntUnitsRow()

            aRow.Code = Me.Code
            aRow.Caption = Me.Caption
            aRow.Brief = Me.Brief
            aRow.Fraction = Me.Fraction
            aRow.UnitID = Me.UnitID
            ' The TS array reference is copied, not its bytes, so the clone and the original share
            ' one buffer; writing into either TS changes both.
            aRow.TS = Me.TS

            Return aRow
        End Function

    End Class

#End Region

End Namespace
'Namespace QuataVik.Accountant.BusinessObjects.Directories
