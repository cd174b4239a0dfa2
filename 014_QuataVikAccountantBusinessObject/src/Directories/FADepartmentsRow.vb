' Holds one department record as read by FADepartmentsDataProvider, with both expense accounts
' plus the one chosen into ExpAcc. It matches update keys by comparing the key, cast to String,
' with Code.
Imports QuataVik.Core
Imports QuataVik.Core.MetaData

Namespace Directories
    Public Class FADepartmentsRow
        Inherits ExtendableRow
        Implements IMatchedUpdateKey


        Public Sub New(ByVal schema As ExtendableRowSchema)
            MyBase.New(schema)
        End Sub

        Public Property Code As String = ""
        Public Property Caption As String = ""
        Public Property EmplID As Integer
        Public Property EmplCode As String = ""
        Public Property ExpAccFA As String = ""
        Public Property ExpAccQW As String = ""

        ''' <summary>
        ''' Allocated with 8 bytes so the provider's GetBytes call can copy the row version straight
        ''' into it.
        ''' </summary>
        Public TS As Byte() = New Byte(7) {}

        Public Property ExpAcc As String = ""

        Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return CType(key, String) = Code
        End Function

    End Class
End Namespace
