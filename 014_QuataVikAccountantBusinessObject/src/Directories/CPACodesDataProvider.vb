' Blocks deletion of a CPA code while anything still uses it. ValidateDelete runs three existence
' queries in turn on one command: the materials table, then import-declaration list rows, then
' import-declaration summary list rows. The last two count only rows whose document is not in the
' Deleted state. The first query that finds a match throws an ASException and stops the checks; if
' none match, the method returns and the caller may go on with the delete.
Imports QuataVik.Core
Imports QuataVik.Core.Directories

Namespace Directories

    Public Class CPACodesDataProvider
        Inherits CPAClassifiersDataProvider

        Public Sub New(ByVal bos As BusinessObjectsServerBase, ByVal predicate As Predicate(Of CPAClassifierRow))
            MyBase.New(bos, predicate)
        End Sub

        Public Overrides Sub ValidateDelete(ByVal Code As String)
            Using cmd = New SqlClient.SqlCommand()
                cmd.Connection = Bos.connection
                cmd.CommandTimeout = Bos.ReportQueryTimeout
                ' IF EXISTS makes each query return exactly 1 or 0, so ExecuteScalar always yields
                ' a number for CShort.
                cmd.CommandText = " IF EXISTS(SELECT * " & _
                                  "FROM MATERIALS " & _
                                  " WHERE fCPACODE = @Code) " & _
                                  " SELECT 1 ELSE SELECT 0 "

                With cmd
                    ' The parameter is added once and stays bound while CommandText is swapped for
                    ' the next two queries.
                    .Parameters.Add("@Code", SqlDbType.NVarChar, 10).Value = Code
                    If CShort(.ExecuteScalar) > 0 Then
                        Throw New ASException(Resources.Resources.MaterialOrServiceExistsWithCPA)
                    End If
                    .CommandText = " IF EXISTS(SELECT * " & _
                                    "FROM MTIMPORTDECLARATIONLIST AS LIST " & _
                                    "              INNER JOIN DOCUMENTS AS D " & _
                                    "                      ON (LIST.fISN = D.fISN) " & _
                                    " WHERE LIST.fCPACODE = @Code " & _
                                    "   AND NOT D.fDOCSTATE = " & CByte(DocumentState.Deleted) & ") " & _
                                    " SELECT 1 ELSE SELECT 0 "
                    If CShort(.ExecuteScalar) > 0 Then
                        Throw New ASException(String.Format(Resources.Resources.ExistDocWithCPACode, Resources.Resources.DocMTImportDeclaration))
                    End If
                    .CommandText = " IF EXISTS(SELECT * " & _
                                    "FROM MTIMPORTDECLARATIONSUMMSLIST AS LIST " & _
                                    "              INNER JOIN DOCUMENTS AS D " & _
                                    "                      ON (LIST.fISN = D.fISN) " & _
                                    " WHERE LIST.fCPACODE = @Code " & _
                                    "   AND NOT D.fDOCSTATE = " & CByte(DocumentState.Deleted) & ") " & _
                                    " SELECT 1 ELSE SELECT 0 "
                    If CShort(.ExecuteScalar) > 0 Then
                        Throw New ASException(String.Format(Resources.Resources.ExistDocWithCPACode, Resources.Resources.DocMTImportDeclaration))
                    End If
                End With
            End Using
        End Sub
    End Class
End Namespace
