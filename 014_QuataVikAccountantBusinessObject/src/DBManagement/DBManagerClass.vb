' Upgrades an existing SQL Server accounting database in version steps: each private function runs
' DDL and data fixes that move the schema from one numbered version to the next, then returns the
' version number it has reached. Every command goes through mBOS.Connection, which must already be
' open, and the DBCreater argument supplies existence checks and helpers that create tables.
' Convert6114To6201_SQL adds analytic columns to many tables and widens some text columns.
' Convert6202To6203_SQL forces those analytic columns to NOT NULL and rebuilds their indexes.
' Convert6204To6205_SQL adds a DOCUMENTS index, fills WAYBILLINVOICEIDS from document spec strings
' and removes orphaned invoice list rows.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.DBManagement

Namespace DBManagement
    Partial Public Class DBManager
        Inherits DBManagerBase


        ''' <summary>
        ''' Brings the schema to version 6201 by adding two analytic dimension columns to accounts,
        ''' balances, entries and related tables. Each table block is skipped when its marker column
        ''' already exists, so a repeated run leaves finished tables alone. Returns 6201.
        ''' </summary>
        Private Function Convert6114To6201_SQL(ByVal xDBCreater As DBCreater) As Integer
            Dim tmpSQLStr As String

            ' The tables are created only when absent, so this call does not fail on a database
            ' that already has them.
            If Not xDBCreater.ExistsTable("ANALYTICGROUPS1") Then
                xDBCreater.CreateTableAnalyticGroups1()
            End If
            If Not xDBCreater.ExistsTable("ANALYTICGROUPS2") Then
                xDBCreater.CreateTableAnalyticGroups2()
            End If
            'CHARTOFACC
            tmpSQLStr = "CHARTOFACC"
            ' fDESCR is the only column checked, yet fANALYTIC1 and fANALYTIC2 are added in the
            ' same statement, so its presence stands for all three.
            If Not xDBCreater.ExistsColumnInTable(tmpSQLStr, "fDESCR") Then
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        ' The flags are added as nullable first because SQL Server cannot add a
                        ' NOT NULL column without a default to a table that already has rows. The
                        ' UPDATE that follows fills them, and only then are they made NOT NULL.
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ADD fDESCR varbinary(max) NULL      " & _
                                       ", fANALYTIC1 bit      " & _
                                       ", fANALYTIC2 bit "
                        .ExecuteNonQuery()
                        ' Every existing account gets 0 in both flags, so no NULL is left when the
                        ' columns are switched to NOT NULL.
                        .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC1 = 0" & _
                                       ", fANALYTIC2 = 0 "
                        .ExecuteNonQuery()
                        ' ALTER COLUMN changes one column per statement, so each flag is tightened
                        ' in its own command.
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1 bit NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2 bit NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'ACCREST
            tmpSQLStr = "ACCREST"
            ' Only fANALYTIC1 is tested. fANALYTIC2 is added in the same ALTER, so both are
            ' assumed present or absent together.
            If Not xDBCreater.ExistsColumnInTable(tmpSQLStr, "fANALYTIC1") Then
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        ' The analytic code columns are nvarchar(12) here and in every table
                        ' below. Existing rows receive an empty string, so the later NOT NULL
                        ' change succeeds.
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ADD fANALYTIC1 nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC2 nvarchar(" & 12 & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC1 = ''" & _
                                       ", fANALYTIC2 = '' "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1 nvarchar(" & 12 & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2 nvarchar(" & 12 & ") NOT NULL "
                        .ExecuteNonQuery()
                        ' The clustered key is dropped and rebuilt with both analytic columns, so
                        ' a balance row is unique per account, partner, first and second analytic,
                        ' and currency. Without the rebuild, two balances that differ only in
                        ' analytic would break the old key.
                        .CommandText = " DROP INDEX PK_ACCREST ON " + tmpSQLStr
                        .ExecuteNonQuery()
                        .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_ACCREST ON " + tmpSQLStr + _
                                       "                             (fACC, fPARTID, fANALYTIC1, fANALYTIC2, fCUR)"
                        .ExecuteNonQuery()
                        ' The second unique index holds the same five columns with the currency
                        ' moved to second place, which serves lookups that start from account and
                        ' currency.
                        .CommandText = " DROP INDEX I_ACCREST1 ON " + tmpSQLStr
                        .ExecuteNonQuery()
                        .CommandText = "CREATE UNIQUE INDEX I_ACCREST1 ON " + tmpSQLStr + " (fACC, fCUR, fPARTID, fANALYTIC1, fANALYTIC2)"
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'ENTRIES
            tmpSQLStr = "ENTRIES"
            ' ENTRIES receives four columns: each analytic value and its COR counterpart. All four
            ' are filled with empty strings and then made NOT NULL one by one.
            If Not xDBCreater.ExistsColumnInTable(tmpSQLStr, "fANALYTIC1") Then
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ADD fANALYTIC1 nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC1COR nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC2 nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC2COR nvarchar(" & 12 & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC1 = ''" & _
                                       ", fANALYTIC1COR = ''" & _
                                       "                                , fANALYTIC2 = ''" & _
                                       ", fANALYTIC2COR = '' "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1 nvarchar(" & 12 & ") " & " NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1COR nvarchar(" & 12 & ") " & " NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2 nvarchar(" & 12 & ") " & " NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2COR nvarchar(" & 12 & ") " & " NOT NULL "
                        .ExecuteNonQuery()
                        ' These two indexes let entries be searched by one analytic value within a
                        ' date range. Convert6202To6203_SQL drops and recreates them under the
                        ' same names.
                        .CommandText = "CREATE INDEX I_ENTRIES4 ON " + tmpSQLStr + " (fANALYTIC1, fDATE)"
                        .ExecuteNonQuery()
                        .CommandText = "CREATE INDEX I_ENTRIES5 ON " + tmpSQLStr + " (fANALYTIC2, fDATE)"
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'DRAFTENTRIES
            tmpSQLStr = "DRAFTENTRIES"
            ' Draft entries hold the analytic pair as separate DB and CR columns instead of the
            ' value/COR pair, and fANALYTIC1DB serves as the marker.
            If Not xDBCreater.ExistsColumnInTable(tmpSQLStr, "fANALYTIC1DB") Then
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ADD fANALYTIC1DB nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC1CR nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC2DB nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC2CR nvarchar(" & 12 & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC1DB = ''" & _
                                       ", fANALYTIC1CR = ''" & _
                                       "                                , fANALYTIC2DB = ''" & _
                                       ", fANALYTIC2CR = '' "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1DB nvarchar(" & 12 & ") " & " NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1CR nvarchar(" & 12 & ") " & " NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2DB nvarchar(" & 12 & ") " & " NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2CR nvarchar(" & 12 & ") " & " NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'GROUPREVALUATIONLIST
            tmpSQLStr = "GROUPREVALUATIONLIST"
            ' The same three steps are used here and for MTHI, WENTRIES and SALES: add both
            ' columns as nullable, set them to an empty string, then make each NOT NULL.
            If Not xDBCreater.ExistsColumnInTable(tmpSQLStr, "fANALYTIC1") Then
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ADD fANALYTIC1 nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC2 nvarchar(" & 12 & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC1 = ''" & _
                                       ", fANALYTIC2 = '' "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1 nvarchar(" & 12 & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2 nvarchar(" & 12 & ") NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'MTHI
            tmpSQLStr = "MTHI"
            ' Same add, fill and tighten sequence as above, guarded by fANALYTIC1.
            If Not xDBCreater.ExistsColumnInTable(tmpSQLStr, "fANALYTIC1") Then
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ADD fANALYTIC1 nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC2 nvarchar(" & 12 & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC1 = ''" & _
                                       ", fANALYTIC2 = '' "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1 nvarchar(" & 12 & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2 nvarchar(" & 12 & ") NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'WENTRIES
            tmpSQLStr = "WENTRIES"
            ' Same pattern for WENTRIES. Without the UPDATE, the NOT NULL alters would fail on any
            ' existing row.
            If Not xDBCreater.ExistsColumnInTable(tmpSQLStr, "fANALYTIC1") Then
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ADD fANALYTIC1 nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC2 nvarchar(" & 12 & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC1 = ''" & _
                                       ", fANALYTIC2 = '' "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1 nvarchar(" & 12 & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2 nvarchar(" & 12 & ") NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'SALES
            tmpSQLStr = "SALES"
            ' Same pattern for SALES, the last of the tables given analytic columns.
            If Not xDBCreater.ExistsColumnInTable(tmpSQLStr, "fANALYTIC1") Then
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ADD fANALYTIC1 nvarchar(" & 12 & ")     " & _
                                       " , fANALYTIC2 nvarchar(" & 12 & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC1 = ''" & _
                                       ", fANALYTIC2 = '' "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1 nvarchar(" & 12 & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2 nvarchar(" & 12 & ") NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'TEMPLATES
            xDBCreater.ChangeTemplates_fTYPE()
            ' This step runs on every call and has no existence guard. It compares stored widths
            ' instead, so a database that is already converted gets no ALTER.
            tmpSQLStr = "PARTNERSMT"
            Using cmd As New SqlCommand
                With cmd
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    ' COL_LENGTH returns the column size in bytes, and nvarchar uses two bytes per
                    ' character, so 120 means nvarchar(60) and 300 means nvarchar(150). The column
                    ' must exist: for a missing column COL_LENGTH returns NULL, and CInt of DBNull
                    ' throws.
                    .CommandText = " SELECT COL_LENGTH('" & tmpSQLStr & "', 'fPARTITEMCODE') "
                    ' The ALTER runs only when the width differs, for example when the column
                    ' holds 80 bytes (nvarchar(40)). The statement also sets it to NOT NULL, which
                    ' fails if any row still holds NULL.
                    If CInt(.ExecuteScalar()) <> 120 Then
                        .CommandText = " ALTER TABLE  " & tmpSQLStr & _
                                      "   ALTER COLUMN fPARTITEMCODE nvarchar(" & 60 & ") NOT NULL "
                        .ExecuteNonQuery()
                    End If
                    .CommandText = " SELECT COL_LENGTH('" & tmpSQLStr & "', 'fPARTITEMCAPTION') "
                    If CInt(.ExecuteScalar()) <> 300 Then
                        .CommandText = " ALTER TABLE  " & tmpSQLStr & _
                                      "   ALTER COLUMN fPARTITEMCAPTION nvarchar(" & 150 & ") NOT NULL "
                        .ExecuteNonQuery()
                    End If
                End With
            End Using
            ' Same width check for the invoice item code (120 bytes, nvarchar(60)) and item name
            ' (300 bytes, nvarchar(150)).
            tmpSQLStr = "RECEIVEDTAXINVOICELIST"
            Using cmd As New SqlCommand
                With cmd
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " SELECT COL_LENGTH('" & tmpSQLStr & "', 'fITEMEXTERNALCODE') "
                    If CInt(.ExecuteScalar()) <> 120 Then
                        .CommandText = " ALTER TABLE  " & tmpSQLStr & _
                                      "   ALTER COLUMN fITEMEXTERNALCODE nvarchar(" & 60 & ") NOT NULL "
                        .ExecuteNonQuery()
                    End If
                    .CommandText = " SELECT COL_LENGTH('" & tmpSQLStr & "', 'fITEMNAME') "
                    If CInt(.ExecuteScalar()) <> 300 Then
                        .CommandText = " ALTER TABLE  " & tmpSQLStr & _
                                      "   ALTER COLUMN fITEMNAME nvarchar(" & 150 & ") NOT NULL "
                        .ExecuteNonQuery()
                    End If
                End With
            End Using
            ' The caller receives the version this function has brought the database to.
            Return 6201
        End Function

        ''' <summary>
        ''' Brings the schema to version 6203. Nothing here is guarded by an existence check: the
        ''' ENTRIES analytic columns and the fCPACODE columns must already exist, and every
        ''' statement runs on each call. The same command object is reused with new text for each
        ''' statement.
        ''' </summary>
        Private Function Convert6202To6203_SQL(ByVal xDBCreater As DBCreater) As Integer

            Dim tmpSQLStr As String

            Using cmd As New SqlCommand
                With cmd
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    'ENTRIES
                    tmpSQLStr = "ENTRIES"
                    ' NULLs are replaced before the alters below, because ALTER COLUMN ... NOT
                    ' NULL fails while any NULL remains. Each column is handled separately so that
                    ' only its own NULL rows are touched.
                    .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC1 = ''" & _
                                   " WHERE fANALYTIC1 IS NULL "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC1COR = ''" & _
                                   " WHERE fANALYTIC1COR IS NULL "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC2 = ''" & _
                                  " WHERE fANALYTIC2 IS NULL "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & tmpSQLStr & " SET fANALYTIC2COR = ''" & _
                                  " WHERE fANALYTIC2COR IS NULL "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1 nvarchar(" & 12 & ") " & " NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC1COR nvarchar(" & 12 & ") " & " NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2 nvarchar(" & 12 & ") " & " NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fANALYTIC2COR nvarchar(" & 12 & ") " & " NOT NULL "
                    .ExecuteNonQuery()
                    ' sysindexes is searched by index name only, not by table, so the DROP runs
                    ' whenever any table owns an index with this name. The guard lets the
                    ' following CREATE succeed whether or not Convert6114To6201_SQL built the
                    ' index earlier.
                    .CommandText = " IF EXISTS (SELECT name FROM sysindexes WHERE name = 'I_ENTRIES4') " & _
                                   " DROP INDEX I_ENTRIES4 ON ENTRIES "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE INDEX I_ENTRIES4 ON " + tmpSQLStr + " (fANALYTIC1, fDATE)"
                    .ExecuteNonQuery()
                    .CommandText = " IF EXISTS (SELECT name FROM sysindexes WHERE name = 'I_ENTRIES5') " & _
                                   " DROP INDEX I_ENTRIES5 ON ENTRIES "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE INDEX I_ENTRIES5 ON " + tmpSQLStr + " (fANALYTIC2, fDATE)"
                    .ExecuteNonQuery()
                    'MATERIALS
                    tmpSQLStr = "MATERIALS"
                    ' fCPACODE becomes nvarchar(10) NOT NULL before trimming. Trimming after the
                    ' change to a variable-length type matters, because a fixed-length column
                    ' would pad the value again. For example, 'AB' stored as 'AB' plus eight
                    ' blanks becomes 'AB'.
                    .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fCPACODE nvarchar(" & 10 & ") " & " NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & tmpSQLStr & " SET fCPACODE = rtrim(fCPACODE) "
                    .ExecuteNonQuery()
                    'SERVICES
                    tmpSQLStr = "SERVICES"
                    ' Same width change and trim for SERVICES, in the same order as for MATERIALS.
                    .CommandText = " ALTER TABLE " & tmpSQLStr & "    ALTER COLUMN fCPACODE nvarchar(" & 10 & ") " & " NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & tmpSQLStr & " SET fCPACODE = rtrim(fCPACODE) "
                    .ExecuteNonQuery()
                End With
            End Using

            ' Returns 6203 once all ENTRIES, MATERIALS and SERVICES changes have run.
            Return 6203
        End Function
        ''' <summary>
        ''' Brings the schema to version 6205. It adds an index on DOCUMENTS.fBASEISN if that index
        ''' is missing, creates and fills WAYBILLINVOICEIDS on first run only, and then deletes
        ''' MTINVOICELIST rows that have no document. Returns 6205.
        ''' </summary>
        Private Function Convert6204To6205_SQL(ByVal xDBCreater As DBCreater) As Integer

            Using cmd As New SqlCommand
                With cmd
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    ' The lookup is limited to DOCUMENTS through OBJECT_ID, unlike the sysindexes
                    ' check above. It returns 1 or 0 as a single scalar, which CShort converts.
                    .CommandText = _
                        "if exists(SELECT name FROM sys.indexes " & _
                            "WHERE name = 'I_fBASEISN' " & _
                            "          and object_id = OBJECT_ID(N'DOCUMENTS')) " & _
                        "    select 1 " & _
                        "else " & _
                        "    select 0 "
                    If CShort(.ExecuteScalar()) = 0 Then
                        .CommandText = "CREATE " & _
                                       "                 INDEX I_fBASEISN " & _
                                       "            ON DOCUMENTS (fBASEISN)"
                        .ExecuteNonQuery()
                    End If
                End With
            End Using
            ' The table is filled only in the call that creates it, so a later run does not insert
            ' the same documents twice.
            If Not xDBCreater.ExistsTable("WAYBILLINVOICEIDS") Then
                xDBCreater.CreateWayBillInvoiceIds()
                ' For the six material document types, the waybill id is taken from fSPEC
                ' characters 18 to 27 and the invoice id from characters 41 to 50 (SUBSTRING is
                ' 1-based). A row is copied when either part is not blank. The values are stored
                ' untrimmed, so padding is kept. Deleted documents are skipped by comparing
                ' fDOCSTATE with the numeric code of DocumentState.Deleted.
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        'insert into WAYBILLINVOICEIDS
                        .CommandText = _
                        "insert into " & _
                        "      WAYBILLINVOICEIDS (fISN, fDOCTYPE, fWAYBILLID, fINVOICEID) " & _
                        "                  select fISN, fDOCTYPE " & _
                        "                                , SUBSTRING(fSPEC, " & 18 & ", " & 10 & ") " & _
                        "                               , SUBSTRING(fSPEC, " & 41 & ", " & 10 & ") " & _
                        "                 from DOCUMENTS " & _
                        "                  where not fDOCSTATE = " & CByte(DocumentState.Deleted) & _
                        "                    and (not LTRIM(RTRIM(SUBSTRING(fSPEC, " & 18 & ", " & 10 & "))) = '' " & _
                        "                            or not LTRIM(RTRIM(SUBSTRING(fSPEC, " & 41 & ", " & 10 & "))) = '' ) " & _
                              QuataVik.Core.StringExtension.CreateListCondition("+ " & _
                                                            CByte(DocumentType.MTInvoiceDoc) & " " & _
                                                            CByte(DocumentType.MTMoveDoc) & " " & _
                                                            CByte(DocumentType.MTReturnFromCustomerDoc) & " " & _
                                                            CByte(DocumentType.MTInvoiceRetailDoc) & " " & _
                                                            CByte(DocumentType.MTReturnToSupplierDoc) & " " & _
                                                            CByte(DocumentType.MTInvoiceUnitGEDoc), _
                                                            "fDOCTYPE", " ", True)
                        ' The text built by CreateListCondition from the type codes and fDOCTYPE
                        ' is appended directly after the WHERE clause, so it must supply its own
                        ' leading connective.
                        .ExecuteNonQuery()

                        ' Income documents supply only a waybill id, from the same positions 18 to
                        ' 27. fINVOICEID is set to an empty string, and only rows with a non-blank
                        ' waybill are copied.
                        .CommandText = "insert into " & _
                        "      WAYBILLINVOICEIDS (fISN, fDOCTYPE, fWAYBILLID, fINVOICEID) " & _
                        "                  select fISN, fDOCTYPE " & _
                        "                                , SUBSTRING(fSPEC, " & 18 & ", " & 10 & ") " & _
                        "                               , '' " & _
                        "                  from DOCUMENTS " & _
                        "                  where not fDOCSTATE = " & CByte(DocumentState.Deleted) & _
                        "                    and not LTRIM(RTRIM(SUBSTRING(fSPEC, " & 18 & ", " & 10 & "))) = '' " & _
                              QuataVik.Core.StringExtension.CreateListCondition("+  " & _
                                                            CByte(DocumentType.MTIncomeDoc), _
                                                            "fDOCTYPE", " ", True)
                        .ExecuteNonQuery()
                        ' Received service documents supply only an invoice id, read from
                        ' positions 14 to 23, a different offset from the material documents.
                        ' fWAYBILLID is left empty.
                        .CommandText = "insert into " & _
                        "      WAYBILLINVOICEIDS (fISN, fDOCTYPE, fWAYBILLID, fINVOICEID) " & _
                        "                  select fISN, fDOCTYPE " & _
                        "                                , '' " & _
                        "                                , SUBSTRING(fSPEC, " & 14 & ", " & 10 & ") " & _
                        "                 from DOCUMENTS " & _
                        "                  where not fDOCSTATE = " & CByte(DocumentState.Deleted) & _
                        "                    and not LTRIM(RTRIM(SUBSTRING(fSPEC, " & 14 & ", " & 10 & "))) = '' " & _
                              QuataVik.Core.StringExtension.CreateListCondition("+ " & _
                                                            CByte(DocumentType.ReceivedServiceDoc), _
                                                            "fDOCTYPE", " ", True)
                        .ExecuteNonQuery()

                    End With
                End Using
            End If
            ' Runs on every call. A LEFT JOIN with D.fISN IS NULL selects the MTINVOICELIST rows
            ' whose fISN matches no DOCUMENTS row, and DELETE L removes only those list rows.
            Using cmd As New SqlCommand
                With cmd
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " DELETE L " & _
                                   " FROM MTINVOICELIST AS L   " & _
                                   " LEFT JOIN DOCUMENTS AS D " & _
                                   "           ON (L.fISN = D.fISN) " & _
                                   " WHERE D.fISN IS NULL "
                    .ExecuteNonQuery()
                End With
            End Using
            ' Returns 6205 after the index, the link table and the orphan cleanup steps have
            ' completed.
            Return 6205
        End Function

    End Class
End Namespace
