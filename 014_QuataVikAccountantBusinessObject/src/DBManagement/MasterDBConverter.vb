' Runs the base class's Create and copies user accounts from BKMaster60 into USERS, keeping
' AccMaster60 in single-user mode throughout.
Option Explicit On

Imports System.Data.SqlClient
Imports QuataVik.Core.DBManagement

Namespace DBManagement
Friend Class MasterDBConverter
    Inherits MasterDBCreater
    Friend Sub New(ByVal conn As SqlConnection)
        MyBase.New(conn)
    End Sub
    Public Sub ConvertBookKeeper()

        ' Called before the Try, so if this fails, the Finally block's multi-user reset never
        ' runs.
        MyBase.Set_SINGLE_USER("AccMaster60")
        Try
            MyBase.Create()

            Using _cmd As New SqlCommand
                With _cmd
                    .Connection = connection
                    ' Unqualified USERS resolves in the connection's current database, and columns
                    ' map by position.
                    .CommandText = "INSERT INTO   USERS(fUSERID, fNAME, fCAPTION, fLOGIN, fADMIN, fPASSWORD) " & _
                                   " SELECT fUSERID, fNAME, fCAPTION, fLOGIN, fADMIN, fPASSWORD " & _
                                   " FROM BKMaster60..USERS"
                    ' If this insert throws, the Set_MULTI_USER call below still runs.
                    .ExecuteNonQuery()
                End With
            End Using

        Finally
            MyBase.Set_MULTI_USER("AccMaster60")
        End Try

    End Sub

End Class
End Namespace
