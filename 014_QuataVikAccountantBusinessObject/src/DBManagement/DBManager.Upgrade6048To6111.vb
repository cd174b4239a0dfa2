' Schema and data upgrade steps that move the accountant database from version 6048 up to 6111,
' all working over the shared connection mBOS.Connection. The _SQL functions take a DBCreater,
' which they use to test for tables and columns and to create missing tables. They also issue
' ALTER TABLE and UPDATE statements through SqlCommand and return the version reached as a literal
' number. The _VB functions rewrite existing data, then store the new version in
' mBOS.CoreParams.DBVersion and return that same value. Most schema steps first test for a table,
' a column or a column's byte length, so a repeated run skips work already done. Several steps
' finish by calling an ImportElement New_Param_Values_61xx method once their schema changes are in
' place.
Option Strict On

Imports QuataVik.Core
Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.GlobalEnumerationsGE
Imports QuataVik.Core.GlobalEnumerationsGE.DBTableNames
Imports QuataVik.Core.GlobalEnumerationsGE.DBVersionNumbers
Imports QuataVik.Core.GE
Imports QuataVik.Accountant.BusinessObjects.My.Resources
Imports QuataVik.Core.GE.ErrorClassGE

Imports System.Data.SqlClient


Namespace DBManagement
Partial Public Class DBManager
    Inherits DBManagerBase

#Region "DataBase version conversions"
    ''' <summary>
    ''' Brings the schema to 6101 by creating missing tables, adding grouping columns and widening
    ''' code columns to nchar(5). Only the number 6101 is returned; the stored version is set by
    ''' Convert6048To6101_VB, not here.
    ''' </summary>
    Private Function Convert6048To6101_SQL(ByVal xDBCreater As DBCreater) As Integer
        If Not xDBCreater.ExistsTable("LAYOUTVALUES") Then
            xDBCreater.CreateTableLayoutValues()
        End If

        Dim InitAccDir As String = My.Application.Info.DirectoryPath & "\InitAcc\"
        Dim xImportEl As New ImportElement(mBOS)


        ' The FAGROUPS stored procedures are created only in the same branch as the table, so they
        ' are never rebuilt on a database that already has FAGROUPS.
        If Not xDBCreater.ExistsTable("FAGROUPS") Then
            xDBCreater.CreateTableFAGROUPS()

            xDBCreater.CreateSPsFAGroups()
        End If

        If Not xDBCreater.ExistsTable("FAINITVALUES") Then
            xDBCreater.CreateTableFAINITVALUES()
            xDBCreater.CreateSPsFAINITVALUES()
        End If

        Dim xDBTableName As String
        Dim xColumnName As String

        ' Each added column follows three steps: add it as nullable, fill every existing row, then
        ' make it NOT NULL. Adding a NOT NULL column with no default to a table that already has
        ' rows fails in SQL Server, so the order matters. The ExistsColumnInTable guard keeps a
        ' second run from adding the column twice.
        xDBTableName = "FATYPES"
        xColumnName = "fFAGROUP"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " nchar(2)"
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = '' "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nchar(2) NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xDBTableName = "FAINVNUM"
        xColumnName = "fGROUP"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " nchar(2)"
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = '' "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nchar(2) NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        ' The SWIFT code column is nvarchar(11), and existing banks get an empty string rather
        ' than NULL.
        xDBTableName = "BANKAM"
        xColumnName = "fSWIFTCODE"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " nvarchar(11)"
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = '' "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nvarchar(11) NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xDBTableName = "PARTTYPE"
        ' One command object serves all of the following PARTTYPE, PARTNERS, MATERGRP and
        ' MATERIALS steps; only CommandText is replaced between statements.
        Using xComm As New SqlCommand
            With xComm
                .Connection = mBOS.Connection
                .CommandTimeout = 3600
                ' COL_LENGTH returns the length in bytes, and nchar stores 2 bytes per character,
                ' so nchar(5) reports 10. Any other width, such as 6 for nchar(3), sends the
                ' column through the widening branch; once it is nchar(5) a rerun skips the
                ' branch.
                .CommandText = " SELECT COL_LENGTH('" & xDBTableName & "', 'fCODE') "
                If CInt(.ExecuteScalar) <> 10 Then
                    ' The clustered index on fCODE has to be dropped before the column type can
                    ' change, then rebuilt under the same name. Without the drop, the ALTER COLUMN
                    ' fails because an index depends on the column.
                    .CommandText = " DROP INDEX PK_PARTTYPE ON " & xDBTableName
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN fCODE nchar(5) NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_PARTTYPE ON PARTTYPE (fCODE)"
                    .ExecuteNonQuery()
                End If
                ' Only fPATH is checked, but fPARENT is added in the same statement, so the two
                ' columns always appear together.
                xColumnName = "fPATH"
                If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " nvarchar(48) " & _
                                         "     , fPARENT nchar(5) "
                    .ExecuteNonQuery()
                    ' Each existing row becomes a root entry: its path is its own code and its
                    ' parent is empty. For example, a row with fCODE 'A1' gets fPATH 'A1' and
                    ' fPARENT ''.
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = fCODE   " & _
                                  " , fPARENT = '' "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nvarchar(48) NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN fPARENT nchar(5) NOT NULL "
                    .ExecuteNonQuery()
                End If

                ' PARTNERS.fTYPE gets the same nchar(5) width as PARTTYPE.fCODE. No index is
                ' dropped here, unlike the PARTTYPE and MATERGRP branches.
                xDBTableName = "PARTNERS"
                .CommandText = " SELECT COL_LENGTH('" & xDBTableName & "', 'fTYPE') "
                If CInt(.ExecuteScalar) <> 10 Then
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN fTYPE nchar(5) NOT NULL "
                    .ExecuteNonQuery()
                End If

                ' Repeats the PARTTYPE treatment for MATERGRP: widen fCODE around a rebuild of
                ' PK_MATERGRP, then add fPATH and fPARENT seeded from fCODE.
                xDBTableName = "MATERGRP"
                .CommandText = " SELECT COL_LENGTH('" & xDBTableName & "', 'fCODE') "
                If CInt(.ExecuteScalar) <> 10 Then
                    .CommandText = " DROP INDEX PK_MATERGRP ON " & xDBTableName
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN fCODE nchar(5) NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MATERGRP ON MATERGRP (fCODE)"
                    .ExecuteNonQuery()
                End If
                xColumnName = "fPATH"
                If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " nvarchar(48) " & _
                                         "     , fPARENT nchar(5) "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = fCODE   " & _
                                  " , fPARENT = '' "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nvarchar(48) NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN fPARENT nchar(5) NOT NULL "
                    .ExecuteNonQuery()
                End If

                ' MATERIALS.fGROUP is brought to nchar(5), the same byte test (10) as the MATERGRP
                ' code it sits beside.
                xDBTableName = "MATERIALS"
                .CommandText = " SELECT COL_LENGTH('" & xDBTableName & "', 'fGROUP') "
                If CInt(.ExecuteScalar) <> 10 Then
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN fGROUP nchar(5) NOT NULL "
                    .ExecuteNonQuery()
                End If
            End With
        End Using

        Return 6101
    End Function

    ''' <summary>
    ''' Data step for 6101. It runs the 6101 parameter import, and only if that call returns without
    ''' an exception does it record DBV_6101 as the current database version.
    ''' </summary>
    Private Function Convert6048To6101_VB() As Integer
        Dim xDBVer As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6101

        Dim xImportEl As New ImportElement(mBOS)

        xImportEl.New_Param_Values_6101()

        ' The enum is stored as its integer value. Because this line comes after the import, a
        ' failing import leaves the old version in place.
        mBOS.CoreParams.DBVersion = CInt(xDBVer)
        Return CInt(xDBVer)
    End Function

    ''' <summary>
    ''' Reclassifies existing fixed-asset documents. A DOCUMENTS row currently typed as stock-taking
    ''' whose FAOPERATIONS row (same fISN) has operation 'PIO' gets the putting-into-operation type,
    ''' and its date is copied from the operation.
    ''' </summary>
    Private Function Convert6102To6103_VB() As Integer
        Dim xDBVer As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6103

        Using xComm As New SqlCommand
            With xComm
                .Connection = mBOS.Connection
                .CommandTimeout = 3600
                ' Under Option Strict, CStr of an enum value gives its numeric value, so the
                ' document types are written into the SQL as integers.
                .CommandText = "UPDATE DOC SET DOC.fDOCTYPE = " & CStr(DocumentType.FAPIO_PuttingIntoOperationDoc) & _
                                "              , DOC.fDATE = OPER.fDATE" & _
                                " FROM FAOPERATIONS AS OPER" & _
                                " INNER JOIN DOCUMENTS AS DOC" & _
                                "         ON OPER.fISN = DOC.fISN" & _
                                " WHERE DOC.fDOCTYPE = " & CStr(DocumentType.FAStockTakingDoc) & _
                                "   AND OPER.fOP = 'PIO' "
                .ExecuteNonQuery()
            End With
        End Using


        mBOS.CoreParams.DBVersion = CInt(xDBVer)
        Return CInt(xDBVer)
    End Function

    ''' <summary>
    ''' Data step for 6110. It fills PARTIES.fEXPIREDDATE for parties whose quantity balance in MTHI
    ''' is exactly zero, using the latest matching fDBCR = 0 movement date. It needs the
    ''' fEXPIREDDATE column that Convert6109To6110_SQL adds, so the schema step must run first.
    ''' </summary>
    Private Function Convert6109To6110_VB() As Integer
        Dim xDBVer As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6110
        Using xComm As New SqlCommand
            With xComm
                .Connection = mBOS.Connection
                .CommandTimeout = 3600
                ' CTE LastExpDate takes, for each party key (fPARTYBASE, fPARTYROW), the maximum
                ' fDATE among MTHI rows with fDBCR = 0 whose fOP passes the condition that
                ' CreateListCondition builds from the space-separated code list.
                .CommandText = " With LastExpDate (PARTYBASE,PARTYROW,LASTEXPDATE) AS " & _
                               " ( SELECT fPARTYBASE, fPARTYROW, max(fDATE) " & _
                               "   from MTHI  WHERE fDBCR = 0 AND " & _
                                    "+ E M P O K T R".CreateListCondition("fOP", " ", False)

                ' The text continues the CTE right after the fOP condition. AvailParties keeps
                ' party keys whose signed quantity sums to zero: rows with fDBCR 0 count as minus,
                ' all others as plus. For example, rows of 10 (fDBCR 1), 4 (fDBCR 0) and 6 (fDBCR
                ' 0) give 10 - 4 - 6 = 0, so the party qualifies. The inner joins leave untouched
                ' any zero-balance party that has no row in LastExpDate.
                .CommandText = .CommandText & _
                               "   group by fPARTYBASE, fPARTYROW " & _
                               " ), " & _
                               "  AvailParties AS " & _
                               "  (	SELECT fPARTYBASE, fPARTYROW " & _
                               "    FROM MTHI " & _
                               "    group by fPARTYBASE, fPARTYROW " & _
                               "    having ISNULL(SUM(fQTY * " & _
                               "               (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) = 0 " & _
                               "   ) " & _
                               " UPDATE PARTIES set fEXPIREDDATE = D.LASTEXPDATE " & _
                               " FROM PARTIES inner join AvailParties AS AV " & _
                               "      ON (AV.fPARTYBASE = PARTIES.fPARTYBASE AND AV.fPARTYROW = PARTIES.fPARTYROW) " & _
                               "      inner join LastExpDate AS D " & _
                               "      ON (AV.fPARTYBASE = D.PARTYBASE AND AV.fPARTYROW = D.PARTYROW) "

                .ExecuteNonQuery()
            End With
        End Using

        mBOS.CoreParams.DBVersion = CInt(xDBVer)
        Return CInt(xDBVer)
    End Function

    ''' <summary>
    ''' Data step for 6111. Any party whose signed quantity balance in MTHI is above zero gets its
    ''' fEXPIREDDATE reset to CommonConstants.maxOPDate. For example, 10 in with fDBCR 1 and 4 with
    ''' fDBCR 0 gives 6 &gt; 0, so that party is reset, while parties at zero or below keep their
    ''' current value.
    ''' </summary>
    Private Function Convert6110To6111_VB() As Integer
        Dim xDBVer As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6111
        Using xComm As New SqlCommand
            With xComm
                .Connection = mBOS.Connection
                .CommandTimeout = 3600
                .CommandText = _
                               "  With AvailParties AS " & _
                               "  (	SELECT fPARTYBASE, fPARTYROW " & _
                               "    FROM MTHI " & _
                               "    group by fPARTYBASE, fPARTYROW " & _
                               "    having ISNULL(SUM(fQTY * " & _
                               "               (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) > 0 " & _
                               "   ) " & _
                               " UPDATE PARTIES set fEXPIREDDATE = @ExpDate " & _
                               " FROM PARTIES AS P inner join AvailParties AS AV " & _
                               "      ON (AV.fPARTYBASE = P.fPARTYBASE AND AV.fPARTYROW = P.fPARTYROW) "

                ' The date goes in as a typed smalldatetime parameter rather than as text, so no
                ' date-format conversion happens in the SQL string.
                .Parameters.Add("@ExpDate", SqlDbType.SmallDateTime).Value = CommonConstants.maxOPDate
                .ExecuteNonQuery()
            End With
        End Using

        mBOS.CoreParams.DBVersion = CInt(xDBVer)
        Return CInt(xDBVer)
    End Function

    ''' <summary>
    ''' Adds flag, coefficient and link columns to several tables for 6104 and creates PARTNERSMT
    ''' when it is missing. Every step is guarded by an existence check, so a rerun only adds what
    ''' is still absent.
    ''' </summary>
    Private Function Convert6103To6104_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xDBTableName As String
        Dim xColumnName As String

        xDBTableName = "PARTNERS"
        ' New bit flags are seeded with 0 for every existing row before NOT NULL is applied.
        xColumnName = "fFOREIGN"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "        ADD " & xColumnName & " bit "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = 0 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " bit" & _
                                          " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xDBTableName = "MATERIALS"
        ' The coefficient columns are seeded with 1 rather than 0, so existing rows start with a
        ' coefficient of 1.
        xColumnName = "fCOEFF"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " smallmoney "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = 1 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " smallmoney" & _
                                          " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xDBTableName = "MTOVERHEADEXPLIST"
        xColumnName = "fCOEFF"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " smallmoney "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = 1 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " smallmoney" & _
                                          " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xDBTableName = "EMPLOYEES"
        xColumnName = "fREDUCEPENSION"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "   ADD " & xColumnName & " bit "
                    .ExecuteNonQuery()
                    ' The UPDATE text is built in two pieces, which join into SET fREDUCEPENSION =
                    ' 0.
                    .CommandText = " UPDATE " & xDBTableName & _
                                  "  SET " & xColumnName & " = "
                    .CommandText = .CommandText & _
                                   " 0 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " bit" & _
                                          " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        ' xDBTableName is still EMPLOYEES from the step above, so this adds fPARTID to EMPLOYEES.
        ' Existing rows get -1.
        xColumnName = "fPARTID"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "   ADD " & xColumnName & " int  "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = -1 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & " " & xColumnName & " int " & _
                                          " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xDBTableName = "WENTRIES"
        xColumnName = "fEMPLREDUCEPENSION"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "   ADD " & xColumnName & " bit "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & _
                                  "  SET " & xColumnName & " = 0 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " bit" & _
                                          " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        ' xDBTableName is still WENTRIES here; fPARTID and then fPARTIDCOR are added to that
        ' table, both seeded with -1.
        xColumnName = "fPARTID"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "   ADD " & xColumnName & " int  "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = -1 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & " " & xColumnName & " int " & _
                                          " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xColumnName = "fPARTIDCOR"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "   ADD " & xColumnName & " int  "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = -1 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " int" & _
                                          " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xDBTableName = "PARTNERSMT"
        If Not xDBCreater.ExistsTable(xDBTableName) Then
            xDBCreater.CreateTablePARTNERSMT()
        End If

        Return 6104
    End Function


    ''' <summary>
    ''' Param Values
    ''' </summary>
    Private Function Convert6104To6105_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xDBTableName As String

        ' Creates the MTRETFROMCUSTLIST table only if it is missing, then runs the 6105 parameter
        ' import on every call.
        xDBTableName = "MTRETFROMCUSTLIST"
        If Not xDBCreater.ExistsTable(xDBTableName) Then
            xDBCreater.CreateTableMTRetFromCustList()
        End If

        Dim xImportEl As New ImportElement(mBOS)
        xImportEl.New_Param_Values_6105()

        Return 6105
    End Function

    ''' <summary>
    ''' Sets fFHMANDPENS to 0 on WENTRIES rows of fFHTYPE '2' dated on or before a fixed cutoff. The
    ''' step has no guard, but a second run writes the same zeros, so the outcome does not change.
    ''' No CommandTimeout is set, so SqlCommand's default timeout applies.
    ''' </summary>
    Private Function Convert6105To6106_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xDBTableName As String

        xDBTableName = "WENTRIES"
        Using xComm As New SqlCommand
            xComm.Connection = mBOS.Connection
            xComm.CommandText = " UPDATE " & xDBTableName & " SET " & _
                                            "fFHMANDPENS = 0 " & _
                          " WHERE fFHTYPE = @Type" & _
                            " AND fDATE <= @Date "
            With xComm
                ' The type code is bound as a 1-character Char parameter and the cutoff as
                ' smalldatetime, matching how the WHERE clause compares them.
                .Parameters.Add("@Type", SqlDbType.Char, 1).Value = "2"
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DateSerial(2015, 7, 31)
                .ExecuteNonQuery()
            End With
        End Using

        Return 6106
    End Function



    ''' <summary>
    ''' Adds path and parent columns to FATYPES, a discount to MTINVOICELIST, contract fields and a
    ''' row GUID to PARTNERS, and a row GUID to EMPLOYEES. It also creates ATTACHMENTS, sets phone
    ''' columns to nvarchar(50), and finally imports the 6107 parameters.
    ''' </summary>
    Private Function Convert6106To6107_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xDBTableName As String
        Dim xColumnName As String

        xDBTableName = ""
        xDBTableName = "FATYPES"
        xColumnName = "fPATH"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " nvarchar(32)"
                    .ExecuteNonQuery()
                    ' As with PARTTYPE, each FATYPES row starts as its own root: fPATH copies
                    ' fCODE. Here fPATH is nvarchar(32) and fPARENT is nchar(3), with fPARENT set
                    ' to ''.
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                    xColumnName & " = fCODE "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nvarchar(32) NOT NULL"
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xColumnName = "fPARENT"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " nchar(3)"
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = '' "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nchar(3) NOT NULL"
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xDBTableName = "MTINVOICELIST"
        xColumnName = "fDISCOUNT"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " smallmoney "
                    .ExecuteNonQuery()
                    ' All rows are first set to 0 so that rows skipped by the next UPDATE still
                    ' hold a value before NOT NULL is applied.
                    .CommandText = " UPDATE " & xDBTableName & _
                                  "    SET " & xColumnName & " = 0 "
                    .ExecuteNonQuery()
                    ' The discount is a percentage of the initial price, rounded to 2 places. For
                    ' example, fINITPRICE 200 and fPRICE 150 give (50 * 100) / 200 = 25.00. The
                    ' fINITPRICE <> 0 filter avoids dividing by zero, and those rows keep 0.
                    .CommandText = " UPDATE " & xDBTableName & _
                                  "    SET " & xColumnName & " = ROUND((fINITPRICE - fPRICE) * 100 / fINITPRICE, 2) " & _
                                  "  WHERE fINITPRICE <> 0 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " smallmoney NOT NULL"
                    .ExecuteNonQuery()
                End With
            End Using
        End If


        xDBTableName = "PARTNERS"
        xColumnName = "fCONTRACT"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD " & xColumnName & " nvarchar(50) "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & _
                                  "    SET " & xColumnName & " = '' "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nvarchar(50) NOT NULL"
                    .ExecuteNonQuery()

                    ' fCONTRACTDATE is added only in the branch that adds fCONTRACT, and it stays
                    ' nullable with no fill.
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ADD fCONTRACTDATE smalldatetime "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xDBTableName = "ATTACHMENTS"
        If Not xDBCreater.ExistsTable(xDBTableName) Then
            xDBCreater.CreateTableAttachments()
        End If


        xDBTableName = "EMPLOYEES"
        xColumnName = "fEMPLISN"
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xComm As New SqlCommand
                With xComm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "   ADD " & xColumnName & " uniqueidentifier "
                    .ExecuteNonQuery()
                    ' NEWID() is evaluated per row inside an UPDATE, so each existing employee
                    ' gets its own uniqueidentifier.
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = NEWID() "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " uniqueidentifier" & _
                                          " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If


        xDBTableName = "PARTNERS"
        Using xComm As New SqlCommand
            With xComm
                .Connection = mBOS.Connection
                .CommandTimeout = 3600
                xColumnName = "fPARTISN"
                If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "   ADD " & xColumnName & " uniqueidentifier "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                   xColumnName & " = NEWID() "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " uniqueidentifier" & _
                                          " NOT NULL "
                    .ExecuteNonQuery()
                End If
                ' fPHONE is set to nvarchar(50) NOT NULL whenever its byte length differs from
                ' 100, which is 50 characters at 2 bytes each.
                xColumnName = "fPHONE"
                .CommandText = " SELECT COL_LENGTH('" & xDBTableName & "', 'fPHONE') "
                If CInt(.ExecuteScalar) <> 100 Then
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nvarchar(50) NOT NULL "
                    .ExecuteNonQuery()
                End If
            End With
        End Using

        xDBTableName = "EMPLOYEES"
        ' This block reuses the same byte-length test for the EMPLOYEES phone columns; it does not
        ' set a CommandTimeout, so the default applies.
        Using xComm As New SqlCommand
            With xComm
                .Connection = mBOS.Connection
                xColumnName = "fPHONE"
                .CommandText = " SELECT COL_LENGTH('" & xDBTableName & "', 'fPHONE') "
                If CInt(.ExecuteScalar) <> 100 Then
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nvarchar(50) NOT NULL "
                    .ExecuteNonQuery()
                End If
                xColumnName = "fMOBILEPHONE"
                .CommandText = " SELECT COL_LENGTH('" & xDBTableName & "', 'fMOBILEPHONE') "
                If CInt(.ExecuteScalar) <> 100 Then
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                                          "    ALTER COLUMN " & xColumnName & " nvarchar(50) NOT NULL "
                    .ExecuteNonQuery()
                End If
            End With
        End Using


        ' The 6107 parameter import runs after all the schema changes above, and it runs on every
        ' call.
        Dim xImportEl As New ImportElement(mBOS)
        xImportEl.New_Param_Values_6107()

        Return 6107
    End Function

    Private Function Convert6107To6108_SQL(ByVal xDBCreater As DBCreater) As Integer
        ' The whole 6108 step is delegated to the base class; the DBCreater argument is not used.
        MyBase.ChangeDBNameColumnLength()


        Return 6108
    End Function


    Private Function Convert6108To6109_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xDBTableName As String


        ' Creates MTINCOMEREMLIST when it is missing, then runs the 6109 parameter import on every
        ' call.
        xDBTableName = "MTINCOMEREMLIST"
        If Not xDBCreater.ExistsTable(xDBTableName) Then
            xDBCreater.CreateTableMTIncomeRemList()
        End If

        Dim xImportEl As New ImportElement(mBOS)
        xImportEl.New_Param_Values_6109()

        Return 6109

    End Function

    ''' <summary>
    ''' Schema half of the 6110 upgrade. It creates QWINCOMEREMLIST, then adds fEXPIREDDATE and
    ''' fEXPDATEDOCISN to PARTIES along with an index. Convert6109To6110_VB later overwrites
    ''' fEXPIREDDATE for zero-balance parties.
    ''' </summary>
    Private Function Convert6109To6110_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xDBTableName As String


        xDBTableName = "QWINCOMEREMLIST"
        If Not xDBCreater.ExistsTable(xDBTableName) Then
            xDBCreater.CreateTableQWIncomeRemList()
        End If

        xDBTableName = "PARTIES"
        Dim xColumnName As String = "fEXPIREDDATE"
        ' Only fEXPIREDDATE is checked, so both new PARTIES columns and the index are created
        ' together, at most once.
        If Not xDBCreater.ExistsColumnInTable(xDBTableName, xColumnName) Then
            Using xcomm As New SqlCommand
                With xcomm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xDBTableName & _
                        "    ADD " & xColumnName & " smalldatetime "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xDBTableName & _
                        "    ADD fEXPDATEDOCISN uniqueidentifier "
                    .ExecuteNonQuery()

                    ' This GUID is generated once in .NET and bound as a parameter, so every
                    ' existing party gets the same fEXPDATEDOCISN value, unlike the per-row
                    ' NEWID() used for other tables.
                    Dim fNewGuid As Guid = System.Guid.NewGuid()
                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                                          "fEXPDATEDOCISN = @NewGuid"

                    .Parameters.Add("@NewGuid", SqlDbType.UniqueIdentifier).Value = fNewGuid

                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xDBTableName & " SET " & _
                        xColumnName & " = @ExpDate"
                    ' Parameters accumulate on the reused command, so @NewGuid is still bound
                    ' while this statement uses only @ExpDate. Every party starts with maxOPDate
                    ' as its expiry.
                    .Parameters.Add("@ExpDate", SqlDbType.SmallDateTime).Value = CommonConstants.maxOPDate
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xDBTableName & _
                        "    ALTER COLUMN " & xColumnName & " smalldatetime NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xDBTableName & _
                        "    ALTER COLUMN fEXPDATEDOCISN uniqueidentifier NOT NULL "
                    .ExecuteNonQuery()


                    ' The index on (fMTID, fEXPIREDDATE) is created only when the columns are
                    ' first added, so a rerun does not try to create it twice.
                    .CommandText = "CREATE  INDEX I_EXPIREDDATE ON PARTIES " & _
                                   "(fMTID, fEXPIREDDATE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        ' The 6110 parameter import runs on every call, even when PARTIES already had the new
        ' columns.
        Dim xImportEl As New ImportElement(mBOS)
        xImportEl.New_Param_Values_6110()

        Return 6110

    End Function
#End Region

End Class

End Namespace
