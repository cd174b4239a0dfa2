' Holds one group as kept in the group cache and matches update keys by comparing the key, cast to
' String, with Code.
Namespace Directories
    Public Class FAGroupsRow
        Implements QuataVik.Core.IMatchedUpdateKey

        Public Property Code As String = ""
        Public Property Caption As String = ""
        Public Property DepPercent As Decimal = 0D
        Public TS(7) As Byte

        Public Function Matched(ByVal key As Object) As Boolean Implements QuataVik.Core.IMatchedUpdateKey.Matched
            Return CType(key, String) = Code
        End Function

        ''' <summary>
        ''' The copy shares the same TS array as the source, because the array reference is assigned
        ''' rather than copied.
        ''' </summary>
        Public Function Clone() As FAGroupsRow
            Return New FAGroupsRow With {
                .Code = Code,
                .Caption = Caption,
                .DepPercent = DepPercent,
                .TS = TS
            }
        End Function
    End Class
End Namespace
