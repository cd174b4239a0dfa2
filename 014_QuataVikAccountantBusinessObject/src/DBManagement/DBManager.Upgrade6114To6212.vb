' Holds the schema and data upgrade steps that take an accounting SQL Server database from version
' 6114 up to 6212. Each step returns the version number it reaches. The _SQL steps change tables,
' columns and indexes. The _VB steps rewrite data or parameters, store the new version in
' mBOS.CoreParams.DBVersion, and return it. Most commands run on mBOS.Connection() with a one-hour
' timeout. Most schema changes first check the current state through COL_LENGTH,
' ExistsColumnInTable or ExistsTable, so changes that are already in place are skipped.
Imports QuataVik.Accountant.BusinessObjects.Auxiliary
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.DBUpdate
Imports System.Data.Common
Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.BusinessObjects.Common

Namespace DBManagement
Partial Public Class DBManager
    Inherits DBManagerBase


    ''' <summary>
    ''' Widens several name and address columns, adds fee and amount columns, adds a PARTNERS body
    ''' column and creates missing tables. It returns 6206 as a plain number and does not touch
    ''' CoreParams.DBVersion.
    ''' </summary>
    Private Function Convert6205To6206_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xText As String = ""

        Using xCmd As New SqlClient.SqlCommand
            With xCmd
                .Connection = mBOS.Connection()
                .CommandTimeout = 3600

                xText = "SERVICES"
                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fCAPTION') "
                ' COL_LENGTH reports bytes, and nvarchar uses two bytes per character, so
                ' nvarchar(200) reads as 400. The table and column must exist, because a NULL
                ' result cannot be converted by CInt.
                If CInt(.ExecuteScalar()) <> 400 Then
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fCAPTION nvarchar(" & 200 & ") NOT NULL "
                    .ExecuteNonQuery()
                End If

                ' xText keeps the value MATERIALS through the fECOFEERATE block below, so that
                ' column is added to MATERIALS.
                xText = "MATERIALS"
                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fCAPTION') "
                If CInt(.ExecuteScalar()) <> 400 Then
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fCAPTION nvarchar(" & 200 & ") NOT NULL "
                    .ExecuteNonQuery()
                End If

                If Not xDBCreater.ExistsColumnInTable(xText, "fECOFEERATE") Then
                    ' A NOT NULL column cannot be added to a table that already has rows unless it
                    ' has a default. The column is therefore added as nullable, set to 0 on every
                    ' row, and then made NOT NULL. Making it NOT NULL would fail while any NULLs
                    ' remain.
                    .CommandText = " ALTER TABLE " & xText & "   ADD fECOFEERATE smallmoney "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xText & " SET fECOFEERATE = 0 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xText & "   ALTER COLUMN fECOFEERATE smallmoney NOT NULL "
                    .ExecuteNonQuery()
                End If

                xText = "RECEIVEDSERVICELIST"
                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fSERVNAME') "
                If CInt(.ExecuteScalar()) <> 400 Then
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fSERVNAME nvarchar(" & 200 & ") NOT NULL "
                    .ExecuteNonQuery()
                End If

                xText = "RECEIVEDTAXINVOICELIST"
                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fITEMNAMEFROMDIRECTORY') "
                If CInt(.ExecuteScalar()) <> 400 Then
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fITEMNAMEFROMDIRECTORY nvarchar(" & 200 & ") NOT NULL "
                    .ExecuteNonQuery()
                End If
            End With
        End Using

        xText = "MTCOMPLECTS"
        ' A fresh command is built only when the column is missing. The same add, fill with 0,
        ' then NOT NULL pattern applies.
        If Not xDBCreater.ExistsColumnInTable(xText, "fSUMMPART") Then
            Using xCmd As New SqlClient.SqlCommand
                With xCmd
                    .Connection = mBOS.Connection()
                    .CommandTimeout = 3600

                    .CommandText = " ALTER TABLE " & xText & "    ADD fSUMMPART money "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xText & " SET fSUMMPART = 0 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fSUMMPART money NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xText = "MTINVOICELIST"
        ' Only fENVFEEPERCENT is checked, although fENVFEESUMMA is added by the same statement.
        ' Both columns are expected to be either present or absent together.
        If Not xDBCreater.ExistsColumnInTable(xText, "fENVFEEPERCENT") Then
            Using xCmd As New SqlClient.SqlCommand
                With xCmd
                    .Connection = mBOS.Connection()
                    .CommandTimeout = 3600

                    .CommandText = " ALTER TABLE " & xText & "    ADD fENVFEEPERCENT smallmoney, fENVFEESUMMA money "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE " & xText & " SET fENVFEEPERCENT = 0, fENVFEESUMMA = 0 "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fENVFEEPERCENT smallmoney NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fENVFEESUMMA money NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Using xCmd As New SqlClient.SqlCommand
            With xCmd
                .Connection = mBOS.Connection()
                .CommandTimeout = 3600

                xText = "PARTBUSINESSADDRESS"
                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fCAPTION') "
                ' 1020 \ 2 is integer division giving 510 bytes, which is nvarchar(255) at two
                ' bytes per character.
                If CInt(.ExecuteScalar()) <> 1020 \ 2 Then
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fCAPTION nvarchar(" & 255 & ") NOT NULL "
                    .ExecuteNonQuery()
                End If

                ' xText stays PARTNERS for fADDRESS, fBUSINESSADDRESS and the fBODY column below.
                xText = "PARTNERS"
                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fADDRESS') "
                If CInt(.ExecuteScalar()) <> 1020 \ 2 Then
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fADDRESS nvarchar(" & 255 & ") NOT NULL "
                    .ExecuteNonQuery()
                End If

                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fBUSINESSADDRESS') "
                If CInt(.ExecuteScalar()) <> 1020 \ 2 Then
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fBUSINESSADDRESS nvarchar(" & 255 & ") NOT NULL "
                    .ExecuteNonQuery()
                End If


                If Not xDBCreater.ExistsColumnInTable(xText, "fBODY") Then
                    ' fBODY is left nullable, so existing rows need no fill step.
                    .CommandText = " ALTER TABLE " & xText & "    ADD fBODY nvarchar(" & 3000 & ") NULL "
                    .ExecuteNonQuery()
                End If
            End With
        End Using

        ' DOCUMENTEXTENSIONS decides whether all six tables below are created. If it already
        ' exists, the other five are assumed to exist too.
        If Not xDBCreater.ExistsTable("MTDECOMPLECTATIONLIST") Then xDBCreater.CreateTableMTDecomplectationList()

        If Not xDBCreater.ExistsTable("DOCUMENTEXTENSIONS") Then
            xDBCreater.CreateTableDocumentExtensions()
            xDBCreater.CreateTableStringResources()
            xDBCreater.CreateTableDataViewDef()
            xDBCreater.CreateTableTreeDef()
            xDBCreater.CreateTableTrees()
            xDBCreater.CreateTableTreesLog()
        End If

        Return 6206
    End Function

    ''' <summary>
    ''' Moves PARAMS rows from fixed old ids to the ids defined by ParamManager. It fills empty
    ''' received-service names and sets the return-from-customer income account, then records
    ''' version 6206.
    ''' </summary>
    Private Function Convert6205To6206_VB() As Integer
        Dim xVersion As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6206

        Using xCmd As New SqlClient.SqlCommand
            With xCmd
                .Connection = mBOS.Connection()
                .CommandTimeout = 3600
                ' One parameterized UPDATE is reused, and only the two values change between runs.
                ' An old id with no matching row simply updates nothing.
                .CommandText = " UPDATE PARAMS " & _
                               " SET fPARID = @NewValue " & _
                               " WHERE fPARID = @OldValue "
                .Parameters.Add("@NewValue", SqlDbType.SmallInt)
                .Parameters.Add("@OldValue", SqlDbType.SmallInt)

                .Parameters.Item("@NewValue").Value = ParamManager.NextAnalyticGroup2ID
                .Parameters.Item("@oldValue").Value = 501
                .ExecuteNonQuery()

                .Parameters.Item("@NewValue").Value = ParamManager.EntriesWithBandID
                .Parameters.Item("@oldValue").Value = 503
                .ExecuteNonQuery()

                ' The three numbering parameters are renumbered only for databases that are not in
                ' PS mode.
                If Not mIsPSDatabase Then
                    .Parameters.Item("@NewValue").Value = ParamManager.MTReturnFromCustNumberID
                    .Parameters.Item("@oldValue").Value = 422
                    .ExecuteNonQuery()

                    .Parameters.Item("@NewValue").Value = ParamManager.MTReturnToSupNumberID
                    .Parameters.Item("@oldValue").Value = 423
                    .ExecuteNonQuery()

                    .Parameters.Item("@NewValue").Value = ParamManager.InvoiceForPayNumberID
                    .Parameters.Item("@oldValue").Value = 424
                    .ExecuteNonQuery()
                End If

                ' The statements that follow are literal text and take no parameters.
                .Parameters.Clear()

                .CommandText = "DELETE FROM PARAMS WHERE fPARID = 38 "
                .ExecuteNonQuery()

                ' Copies the catalog caption from SERVICES into received-service rows whose name
                ' is empty. Rows that already have a name keep it. Rows whose fSERVID has no
                ' matching service stay empty.
                .CommandText = " UPDATE L " & _
                               " SET L.fSERVNAME = S.fCAPTION " & _
                               " FROM RECEIVEDSERVICELIST AS L " & _
                               " INNER JOIN SERVICES AS S " & _
                               "         ON L.fSERVID = S.fSERVID " & _
                               " WHERE L.fSERVNAME = '' "
                .ExecuteNonQuery()
            End With
        End Using

        ' GetAccountByCode is called with True, and the parameter is set to "6121" only when that
        ' account is found in the cache; otherwise it is set to an empty string.
        Dim xAcc As AccountsCacheRow = mBOS.Cache.Accounts().GetAccountByCode("6121", True)
        mBOS.Params.ReturnFromCustomerIncAcc = If(xAcc Is Nothing, "", "6121")

        Dim xElement As New ImportElement(mBOS)
        xElement.New_Param_Values_6206()

        ' The version is stored last, so it is recorded only if every earlier statement completed
        ' without an exception.
        mBOS.CoreParams.DBVersion = xVersion
        Return xVersion
    End Function

    ''' <summary>
    ''' Splits a combined account entry in document bodies into two entries, then sets the numbering
    ''' parameters and records version 6201.
    ''' </summary>
    Private Function Convert6114To6201_VB() As Integer
        Dim xVersion As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6201

        Using xCmd As New SqlClient.SqlCommand
            With xCmd
                .Connection = mBOS.Connection()
                .CommandTimeout = 3600

                ' In an UPDATE, every SET expression reads the row's values from before the
                ' update. So dbo.asf_GetRekvValue still finds the value under INCEXPSYNTACC while
                ' replace renames that key to INCOMESYNTACC. The value is then appended again
                ' under the new key EXPENSESYNTACC, followed by a line break. The DocumentType
                ' values are concatenated into the SQL as their numbers.
                .CommandText = " UPDATE DOCUMENTS " & _
                               " SET fBODY = replace(fBODY, 'INCEXPSYNTACC', 'INCOMESYNTACC') + '" & vbCrLf & " " & _
                                            "EXPENSESYNTACC:' + dbo.asf_GetRekvValue(fBODY, 'INCEXPSYNTACC') + '" & vbCrLf & "' " & _
                               "WHERE fDOCTYPE = " & DocumentType.PayOrdDoc & " or " & _
                               "       fDOCTYPE = " & DocumentType.CashOutDoc
                .ExecuteNonQuery()

                ' Uses the same rename-and-append method for received-service documents: INCEXPACC
                ' becomes INCACC, and its old value is added as EXPACC.
                .CommandText = " UPDATE DOCUMENTS " & _
                               " SET fBODY = replace(fBODY, 'INCEXPACC', 'INCACC')" & _
                                            " + '" & vbCrLf & " EXPACC:' + dbo.asf_GetRekvValue(fBODY, 'INCEXPACC') + '" & vbCrLf & "' " & _
                               "WHERE fDOCTYPE = " & DocumentType.ReceivedServiceDoc & " "
                .ExecuteNonQuery()
            End With
        End Using

        Dim xCurrElement As New ImportElement(mBOS)
        ' PS-mode databases get both return numbering parameters set directly to "001". Other
        ' databases get their values through ImportElement.
        If mIsPSDatabase Then
            mBOS.Params.MTReturnFromCustNumber = "001"
            mBOS.Params.MTReturnToSupNumber = "001"
        Else
            xCurrElement.New_Param_Values_6201()
        End If

        mBOS.CoreParams.DBVersion = xVersion
        Return xVersion
    End Function

    ''' <summary>
    ''' Only records version 6202; this step has no schema or data change.
    ''' </summary>
    Private Function Convert6201To6202_VB() As Integer
        Dim xVersion As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6202

        mBOS.CoreParams.DBVersion = xVersion
        Return xVersion
    End Function

    Private Function Convert6203To6204_VB() As Integer
        Dim xVersion As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6204

        ' Parameter defaults for 6204 come from ImportElement before the version is stored.
        Dim xElement As New ImportElement(mBOS)
        xElement.New_Param_Values_6204()

        mBOS.CoreParams.DBVersion = xVersion
        Return xVersion
    End Function

    ''' <summary>
    ''' Only records version 6207.
    ''' </summary>
    Private Function Convert6206To6207_VB() As Integer
        Dim xVersion As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6207

        mBOS.CoreParams.DBVersion = xVersion
        Return xVersion
    End Function

    ''' <summary>
    ''' Only records version 6209.
    ''' </summary>
    Private Function Convert6208To6209_VB() As Integer
        Dim xVersion As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6209

        mBOS.CoreParams.DBVersion = xVersion
        Return xVersion
    End Function

    Private Function Convert6209To6210_SQL(ByVal xDBCreater As DBCreater) As Integer
        ' All the work of this schema step is done by the base class routine with the given
        ' DBCreater.
        MyBase.DeleteGetBackupLogicalNames(xDBCreater)
        Return 6210
    End Function

    Private Function Convert6209To6210_VB() As Integer
        Dim xVersion As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6210

        Using xCmd As New SqlClient.SqlCommand
            With xCmd
                .Connection = mBOS.Connection()
                .CommandTimeout = 3600
                ' Makes the cost amount negative on SALES rows with operation 'V'. Only positive
                ' amounts are changed, so 150 becomes -150, while -150 and 0 stay as they are.
                ' Running the step again therefore changes nothing.
                .CommandText = " UPDATE SALES " & _
                               " SET fCOSTSUMM = -fCOSTSUMM " & _
                               " WHERE fOP = 'V' AND fCOSTSUMM > 0 "
                .ExecuteNonQuery()
            End With
        End Using

        mBOS.CoreParams.DBVersion = xVersion
        Return xVersion
    End Function

    ''' <summary>
    ''' Only records version 6212.
    ''' </summary>
    Private Function Convert6211To6212_VB() As Integer
        Dim xVersion As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6212

        mBOS.CoreParams.DBVersion = xVersion
        Return xVersion
    End Function

    ''' <summary>
    ''' Widens STORAGE.fADDRESS and deletes WAYBILLINVOICEIDS rows whose document no longer exists.
    ''' It returns 6208.
    ''' </summary>
    Private Function Convert6207To6208_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xText As String = ""

        Using xCmd As New SqlClient.SqlCommand
            With xCmd
                .Connection = mBOS.Connection()
                .CommandTimeout = 3600

                xText = "STORAGE"
                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fADDRESS') "
                ' 510 bytes is nvarchar(255), so the ALTER runs only when the width differs.
                If CInt(.ExecuteScalar()) <> 1020 \ 2 Then
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fADDRESS nvarchar(" & 255 & ") NOT NULL "
                    .ExecuteNonQuery()
                End If

                xText = "WAYBILLINVOICEIDS"
                ' The left join leaves D.fISN NULL exactly when no DOCUMENTS row has the same
                ' fISN, so only those orphaned rows are deleted.
                .CommandText = " DELETE L " & _
                               " FROM " & xText & " AS L " & _
                               " LEFT OUTER JOIN DOCUMENTS AS D " & _
                               "              ON L.fISN = D.fISN " & _
                               " WHERE D.fISN IS NULL "
                .ExecuteNonQuery()
            End With
        End Using

        Return 6208
    End Function

    ''' <summary>
    ''' Records this database's PS mode in the DATABASES table on the master connection. It then
    ''' resizes the partner and position code columns, adds stamp-fee columns, creates missing
    ''' tables and loads 6209 parameter values.
    ''' </summary>
    Private Function Convert6208To6209_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xText As String = "DATABASES"
        ' The Using block disposes the master connection after the fPSMODE update. The commands
        ' created from it set no CommandTimeout, so the provider default applies.
        Using xMaster As SqlClient.SqlConnection = mBOS.ConnectionManager.CreateSQLMasterDBConnection()
            Dim xDBCreaterMaster As New DBCreater(xMaster)

            ' If the column already exists, only rows still NULL for this database name are
            ' filled, and flags already set are kept. Otherwise the column is added and this
            ' database's row is set unconditionally.
            If xDBCreaterMaster.ExistsColumnInTable(xText, "fPSMODE") Then
                Using xCmd As SqlClient.SqlCommand = xMaster.CreateCommand()
                    With xCmd
                        ' The PS flag is written as a literal 1 or 0. The database name is passed
                        ' as an NVarChar(20) parameter.
                        .CommandText = " UPDATE " & xText & " SET fPSMODE = " & If(mIsPSDatabase, "1", "0") & _
                                       "  WHERE fDBNAME = @DBName AND fPSMODE IS NULL "
                        .Parameters.Add("@DBName", SqlDbType.NVarChar, 20).Value = mBOS.DatabaseName
                        .ExecuteNonQuery()
                    End With
                End Using
            Else
                Using xCmd As SqlClient.SqlCommand = xMaster.CreateCommand()
                    With xCmd
                        .CommandText = " ALTER TABLE " & xText & " ADD fPSMODE bit "
                        .ExecuteNonQuery()

                        .CommandText = " UPDATE " & xText & " SET fPSMODE = " & If(mIsPSDatabase, "1", "0") & _
                                       "  WHERE fDBNAME = @DBName "
                        .Parameters.Add("@DBName", SqlDbType.NVarChar, 20).Value = mBOS.DatabaseName
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
        End Using

        Using xCmd As New SqlClient.SqlCommand
            With xCmd
                .Connection = mBOS.Connection()
                .CommandTimeout = 3600

                xText = "PARTNERS"
                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fPARTCODE') "
                ' 24 bytes is nvarchar(12).
                If CInt(.ExecuteScalar()) <> 24 Then
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fPARTCODE nvarchar(" & 12 & ") NOT NULL "
                    .ExecuteNonQuery()
                End If

                xText = "POSITIONS"
                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fCODE') "
                ' 6 bytes is nchar(3). PK_POSITIONS is dropped before the ALTER because an indexed
                ' column cannot have its type changed. The index is then rebuilt on fCODE, and
                ' that rebuild fails if the shorter codes produce duplicates.
                If CInt(.ExecuteScalar()) <> 6 Then
                    .CommandText = " DROP INDEX PK_POSITIONS ON " & xText
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fCODE nchar(" & 3 & ") NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_POSITIONS ON POSITIONS (fCODE)"
                    .ExecuteNonQuery()
                End If

                xText = "EMPLOYEES"
                .CommandText = " SELECT COL_LENGTH('" & xText & "', 'fPOSITION') "
                If CInt(.ExecuteScalar()) <> 6 Then
                    ' EMPLOYEES.fPOSITION is resized to the same nchar(3) as POSITIONS.fCODE.
                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fPOSITION nchar(" & 3 & ") NOT NULL "
                    .ExecuteNonQuery()
                End If
            End With
        End Using

        xText = "EMPLOYEES"
        If Not xDBCreater.ExistsColumnInTable(xText, "fSTAMPFEE") Then
            Using xCmd As New SqlClient.SqlCommand
                With xCmd
                    .Connection = mBOS.Connection()
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xText & "   ADD fSTAMPFEE char(1) "
                    .ExecuteNonQuery()

                    ' The two lines build a single statement that sets every existing row to '0'
                    ' before the column becomes NOT NULL.
                    .CommandText = " UPDATE " & xText & "  SET fSTAMPFEE = "
                    .CommandText &= "'0' "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fSTAMPFEE char(1) NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        xText = "WENTRIES"
        ' Both fEMPLSTAMPFEE and fSUMMSTAMPFEE are added when only fEMPLSTAMPFEE is missing, so
        ' the two are expected to appear together.
        If Not xDBCreater.ExistsColumnInTable(xText, "fEMPLSTAMPFEE") Then
            Using xCmd As New SqlClient.SqlCommand
                With xCmd
                    .Connection = mBOS.Connection()
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & xText & "    ADD fEMPLSTAMPFEE char(1) "
                    .ExecuteNonQuery()

                    ' An empty string stored in char(1) is padded to one space, so existing rows
                    ' hold ' ' rather than a code.
                    .CommandText = " UPDATE " & xText & " SET fEMPLSTAMPFEE = '' "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fEMPLSTAMPFEE char(1) NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xText & "    ADD fSUMMSTAMPFEE money "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xText & " SET fSUMMSTAMPFEE = 0"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xText & "    ALTER COLUMN fSUMMSTAMPFEE money NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        ' The presence of COMPILEDSCRIPTS decides whether all three tables are created.
        If Not xDBCreater.ExistsTable("COMPILEDSCRIPTS") Then
            xDBCreater.CreateTableUserReports()
            xDBCreater.CreateTableAWP()
            xDBCreater.CreateTableCompiledScripts()
        End If

        ' The presence of RECONCILIATIONCALCSLIST decides whether both reconciliation tables are
        ' created.
        If Not xDBCreater.ExistsTable("RECONCILIATIONCALCSLIST") Then
            xDBCreater.CreateTableReconciliationCalcsList()
            xDBCreater.CreateTableReconciliationAccList()
        End If

        ' Unlike the other _SQL steps, this one also loads parameter values through ImportElement.
        Dim xElement As New ImportElement(mBOS)
        xElement.New_Param_Values_6209()

        Return 6209
    End Function


    ''' <summary>
    ''' Rebuilds the primary indexes of two income lists as unique clustered indexes on (fISN,
    ''' fROWID). It does this on every run, without checking whether the index is already correct.
    ''' </summary>
    Private Function Convert6211To6212_SQL(ByVal xDBCreater As DBCreater) As Integer
        Using xCmd As New SqlClient.SqlCommand
            With xCmd
                .Connection = mBOS.Connection()
                .CommandTimeout = 3600

                ' sysindexes is searched by name only, and the DROP is skipped when no index has
                ' that name. CREATE then fails if any (fISN, fROWID) pair occurs twice.
                .CommandText = " IF EXISTS (SELECT name FROM sysindexes WHERE name = 'PK_MTINCOMEREMLIST') " & _
                               " DROP INDEX PK_MTINCOMEREMLIST ON MTINCOMEREMLIST "
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTINCOMEREMLIST ON MTINCOMEREMLIST (fISN, fROWID) "
                .ExecuteNonQuery()

                .CommandText = " IF EXISTS (SELECT name FROM sysindexes WHERE name = 'PK_QWINCOMEREMLIST') " & _
                               " DROP INDEX PK_QWINCOMEREMLIST ON QWINCOMEREMLIST "
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_QWINCOMEREMLIST ON QWINCOMEREMLIST (fISN, fROWID) "
                .ExecuteNonQuery()
            End With
        End Using

        Return 6212
    End Function

End Class

End Namespace
