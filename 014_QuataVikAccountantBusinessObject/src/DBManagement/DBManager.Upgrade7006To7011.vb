' Upgrade steps that carry the accounting database from version 6212 up to 7011, each step
' returning the DBVersionLogNumbers value it reaches. The _SQL functions receive a DBCreater, ask
' it whether a column or table already exists, and run ALTER/UPDATE statements over the shared
' mBOS.Connection. The _VB functions change data, parameters, the registry or imported directories
' through mBOS and ImportElement. Each step writes its target version into
' mBOS.CoreParams.DBVersion only after all its statements have finished without an exception. A
' new column is always added as nullable, filled for existing rows, and then made NOT NULL, and
' the existence check lets a repeated run skip that block.
Option Strict On
Option Explicit On

Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.JournalEntries
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Registration
Imports QuataVik.Core
Imports QuataVik.Core.Cache
Imports QuataVik.Core.Directories
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.GE.Registration
Imports QuataVik.Core.GE.GEServer
Imports QuataVik.Core.GE.GECache.GECacheLists
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports QuataVik.Core.GE.GECache.GECacheRows
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports EX = QuataVik.Accountant.BusinessObjects.Exchange

Namespace DBManagement
Partial Public Class DBManager
    Inherits DBManagerBase

    ''' <summary>
    ''' Schema step to 7007: gives MATERIALS an fEXTERNALCODE column, gives WFEESHOLDS an
    ''' fISINACTHOURSCALC flag, and creates the USERSCRIPTS table when it is missing.
    ''' </summary>
    Private Function Convert7006To7007_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7007
        Const TBLNAME As String = "MATERIALS"
        ' Only the presence of fEXTERNALCODE is tested, so if the column already exists the whole
        ' add/fill/tighten block is skipped.
        If Not xDBCreater.ExistsColumnInTable(TBLNAME, "fEXTERNALCODE") Then
            Using comm As New SqlCommand
                With comm
                    .Connection = mBOS.Connection
                    ' 60 * 60 = 3600 seconds, one hour, so ALTER and UPDATE statements on large
                    ' tables are not cut off by the default command timeout.
                    .CommandTimeout = 60 * 60

                    ' The column is created nullable first because SQL Server cannot add a NOT
                    ' NULL column without a default to a table that already holds rows.
                    .CommandText = " ALTER TABLE " & TBLNAME & _
                                   "    ADD fEXTERNALCODE" & _
                                       " nvarchar(" & 20 & ") "
                    .ExecuteNonQuery()

                    ' Every existing row gets an empty string, so no NULLs remain when the column
                    ' is switched to NOT NULL below.
                    .CommandText = " UPDATE " & TBLNAME & _
                                       " SET fEXTERNALCODE = '' "
                    .ExecuteNonQuery()

                    ' This works only after the UPDATE above. In reverse order the ALTER would
                    ' fail on any non-empty table because of the existing NULLs.
                    .CommandText = " ALTER TABLE " & TBLNAME & _
                                   "    ALTER COLUMN fEXTERNALCODE" & _
                                       " nvarchar(" & 20 & ")" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Const TBLNAME2 As String = "WFEESHOLDS"
        ' Same three-statement pattern for a bit column. Existing rows end up with 0 (false).
        If Not xDBCreater.ExistsColumnInTable(TBLNAME2, "fISINACTHOURSCALC") Then
            Using comm As New SqlCommand
                With comm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 60 * 60

                    .CommandText = " ALTER TABLE " & TBLNAME2 & _
                                   "    ADD fISINACTHOURSCALC" & _
                                       " bit "
                    ' comm.ExecuteNonQuery and .ExecuteNonQuery inside the With block call the
                    ' same object.
                    comm.ExecuteNonQuery()

                    .CommandText = " UPDATE " & TBLNAME2 & _
                                       " SET fISINACTHOURSCALC = 0 "
                    comm.ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME2 & _
                                   "    ALTER COLUMN fISINACTHOURSCALC" & _
                                       " bit" & _
                                       " NOT NULL "
                    comm.ExecuteNonQuery()
                End With
            End Using
        End If

        Const TBLNAME_USERSCRIPTS As String = "USERSCRIPTS"

        ' The table definition comes from DBCreater.CreateTableUserScripts, and the existence
        ' check keeps a re-run from trying to create it a second time.
        If Not xDBCreater.ExistsTable(TBLNAME_USERSCRIPTS) Then
            xDBCreater.CreateTableUserScripts()
        End If

        ' The stored version changes only when nothing above threw. A failed statement leaves
        ' DBVersion at its previous value.
        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)
    End Function

    ''' <summary>
    ''' Data step to 7001: recalculates VAT sums, clears three customs account parameters, fills the
    ''' HR tables, normalises revaluation document bodies, removes zero-quantity draft rows, imports
    ''' a classification directory and applies the 7001 parameter values.
    ''' </summary>
    Private Function Convert6212To7001_VB() As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7001

        UpdateVATSummInSALESAndMTHI()

        ' The three customs synthetic-account parameters are set to empty strings, not left
        ' untouched.
        mBOS.Params.CustomsFeeSyntAccount = ""
        mBOS.Params.CustomsDutySyntAccount = ""
        mBOS.Params.CustomsValueSyntAccount = ""

        FillEmplHRTables()

        Using comm As New SqlClient.SqlCommand()
            comm.Connection = mBOS.Connection
            comm.CommandTimeout = 60 * 60

            ' Appends CRLF to the body of every synt-account and partner revaluation document that
            ' does not already end with one. The right(fBODY,2) filter makes a second run change
            ' nothing, and rows with a NULL fBODY are skipped because the comparison yields
            ' unknown. The DocumentType values go in as numeric literals through CByte.
            comm.CommandText = _
                " UPDATE DOCUMENTS " & _
                " Set fBODY = fBODY + '" & vbCrLf & "'" & _
                " WHERE right(fBODY,2) <> '" & vbCrLf & "'" & _
                "   AND (fDOCTYPE = " & CByte(DocumentType.SyntAccRevaluationDoc) & _
                " Or " & _
                "       fDOCTYPE = " & CByte(DocumentType.PartnerRevaluationDoc) & ")"
            comm.ExecuteNonQuery()
        End Using

        Using comm As New SqlClient.SqlCommand()
            comm.Connection = mBOS.Connection
            comm.CommandTimeout = 60 * 60

            ' Removes every MTEXPDRAFTLIST row whose fQUANTITY is exactly 0.
            comm.CommandText = " DELETE MTEXPDRAFTLIST " & _
                " WHERE fQUANTITY = 0 "
            comm.ExecuteNonQuery()
        End Using

        Dim importElement As ImportElement
        importElement = New ImportElement(mBOS)
        ' The XML path is built from the application folder. Any exception from the import is
        ' caught and ignored, so the step goes on even if the file is missing or cannot be read.
        Try
            importElement.ImportDirectory(My.Application.Info.DirectoryPath & "\InitAcc\CPAClassifications.xml")
        Catch excp As Exception

        End Try

        ' Runs whether or not the import above succeeded.
        importElement.New_Param_Values_7001()
        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)
    End Function

    ''' <summary>
    ''' Step to 7003 changes no data and only records the new version.
    ''' </summary>
    Private Function Convert7002To7003_VB() As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7003
        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)
    End Function

    ''' <summary>
    ''' Data step to 7004: writes an ECR setting into the current user's registry and applies the
    ''' 7004 parameter values.
    ''' </summary>
    Private Function Convert7003To7004_VB() As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7004
        ' CreateSubKey opens the key if it already exists and creates it otherwise, under
        ' SettingsHelper.RegistryKey in HKEY_CURRENT_USER, so only the Windows user running the
        ' upgrade is affected.
        Dim regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey & "\ECR\")
        If Not regKey Is Nothing Then
            ' The value is stored as the string "1", not as a DWORD.
            regKey.SetValue("ECRType", "1")
            regKey.Close()
        End If

        Dim importElement As New ImportElement(mBOS)
        importElement.New_Param_Values_7004()
        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)
    End Function

    ''' <summary>
    ''' Data step to 7006: sets the AllowEditCodeOfDirectories user parameter to 'True' for every
    ''' admin user in the cache, then applies the 7006 parameter values.
    ''' </summary>
    Private Function Convert7004To7006_VB() As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7006
        Using comm As New SqlClient.SqlCommand()
            With comm
                .Connection = mBOS.Connection
                .CommandTimeout = 60 * 60

                ' An upsert in a single batch. An existing row for the user/parameter pair is
                ' updated, otherwise one is inserted, so running it again does not duplicate rows.
                Dim sqlSelect = "IF EXISTS (SELECT * FROM USERPARAMS WHERE fPARAMID = @ParamId AND fUSERID = @UserId) " & _
                                "     UPDATE USERPARAMS " & _
                                "     SET fVALUE = 'True' " & _
                                "     WHERE fPARAMID = @ParamId AND fUSERID = @UserId " & _
                                "ELSE " & _
                                "     INSERT INTO USERPARAMS(fUSERID, fPARAMID, fVALUE) " & _
                                "                    VALUES (@UserId, @ParamId, 'True') "
                .CommandText = sqlSelect
                ' The parameter id is fixed once. @UserId is created without a value and filled in
                ' per user inside the loop, so one command object is reused for every execution.
                .Parameters.Add("@ParamId", SqlDbType.SmallInt).Value = ParamManager.AllowEditCodeOfDirectoriesID
                .Parameters.Add("@UserId", SqlDbType.SmallInt)
                ' Users come from mBOS.Cache.Users, so only users loaded in the cache are
                ' processed.
                For Each userRow As UsersRow In mBOS.Cache.Users.GetList
                    ' Non-admin users are skipped and keep whatever value they had, including
                    ' none.
                    If userRow.Admin Then
                        comm.Parameters("@UserId").Value = userRow.UserID
                        comm.ExecuteNonQuery()
                    End If
                Next

            End With
        End Using

        Dim importElement As New ImportElement(mBOS)
        importElement.New_Param_Values_7006()
        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)
    End Function

    ''' <summary>
    ''' Data step to 7007: parses Formulas0304.xml from the application folder with
    ''' ExchangeProcessor and imports each parsed item into the database, then applies the 7007
    ''' parameter values.
    ''' </summary>
    Private Function Convert7006To7007_VB() As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7007
        Dim filePath = My.Application.Info.DirectoryPath & "\InitAcc\Formulas0304.xml"
        Dim importer = New ExchangeProcessor
        Dim parsedItems As List(Of ParseResult) = importer.Parse(filePath)

        For Each parsedItem As ParseResult In parsedItems
            ' Each item has its own Try, so one failing item is skipped and the remaining items
            ' are still imported. CType(0, ImportMode) passes the ImportMode member with value 0.
            Try
                parsedItem.Item.Import(mBOS, CType(0, ImportMode))
            Catch ex As Exception
            End Try
        Next

        Dim importElement As New ImportElement(mBOS)
        importElement.New_Param_Values_7007()
        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)
    End Function

    ''' <summary>
    ''' Schema step to 7008: adds fPARTYBASE and fPARTYROW to MTRETFROMCUSTLIST and fills them from
    ''' each row's own identity.
    ''' </summary>
    Private Function Convert7007To7008_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7008

        Const TBLNAME As String = "MTRETFROMCUSTLIST"
        ' The check covers only fPARTYBASE, yet the block adds both columns.
        If Not xDBCreater.ExistsColumnInTable(TBLNAME, "fPARTYBASE") Then
            Using comm As New SqlCommand
                With comm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 60 * 60

                    .CommandText = " ALTER TABLE " & TBLNAME & _
                                   "    ADD fPARTYBASE" & _
                                       " uniqueidentifier" & _
                                       ", fPARTYROW" & _
                                       " int "
                    .ExecuteNonQuery()

                    ' Material rows point to themselves. For example, a row whose fITEMTYPE equals
                    ' InvoiceRowType.Materials with fISN = X and fROWID = 3 gets fPARTYBASE = X
                    ' and fPARTYROW = 3. Any other item type gets the fixed GUID literal and -1.
                    ' fITEMTYPE is compared with the enum value written as a quoted string.
                    .CommandText = " UPDATE " & TBLNAME & _
                                   "  SET fPARTYBASE = (CASE WHEN fITEMTYPE = '" & CInt(InvoiceRowType.Materials) & "' THEN fISN" & _
                                   "                         ELSE '00000000-0000-0000-0000-000000000000' END)" & _
                                   "    , fPARTYROW = (CASE WHEN fITEMTYPE = '" & CInt(InvoiceRowType.Materials) & "' THEN fROWID" & _
                                    " ELSE -1 END) "
                    .ExecuteNonQuery()

                    ' SQL Server's ALTER COLUMN takes one column per statement, so the two NOT
                    ' NULL changes are issued separately.
                    .CommandText = " ALTER TABLE " & TBLNAME & _
                                   "    ALTER COLUMN fPARTYBASE" & _
                                       " uniqueidentifier" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME & _
                                   "    ALTER COLUMN fPARTYROW" & _
                                       " int" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()

                End With
            End Using
        End If

        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)

    End Function

    ''' <summary>
    ''' Step to 7008 has no data work and only records the version.
    ''' </summary>
    Private Function Convert7007To7008_VB() As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7008


        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)

    End Function

    ''' <summary>
    ''' Step to 7009 has no data work and only records the version.
    ''' </summary>
    Private Function Convert7008To7009_VB() As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7009

        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)

    End Function

    ''' <summary>
    ''' Schema step to 7010: adds fBARCODE to SERVICES and fSALEDISCOUNTPERCENT to PARTNERS, using
    ''' the nullable-then-fill-then-NOT NULL pattern for each.
    ''' </summary>
    Private Function Convert7009To7010_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7010

        Const TBLNAME As String = "SERVICES"
        If Not xDBCreater.ExistsColumnInTable(TBLNAME, "fBARCODE") Then
            Using comm As New SqlCommand
                With comm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 60 * 60

                    .CommandText = " ALTER TABLE " & TBLNAME & _
                                   "    ADD fBARCODE" & _
                                       " nvarchar(" & 20 & ") "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & TBLNAME & _
                                       " SET fBARCODE = '' "
                    ' Existing services get an empty barcode so the column can become NOT NULL.
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME & _
                                   "    ALTER COLUMN fBARCODE" & _
                                       " nvarchar(" & 20 & ")" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()
                End With

            End Using
        End If

        Const TBLNAME2 As String = "PARTNERS"
        If Not xDBCreater.ExistsColumnInTable(TBLNAME2, "fSALEDISCOUNTPERCENT") Then

            Using comm As New SqlCommand
                With comm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 60 * 60

                    .CommandText = " ALTER TABLE " & TBLNAME2 & _
                                   "  ADD fSALEDISCOUNTPERCENT" & _
                                       " smallmoney"

                    comm.ExecuteNonQuery()

                    .CommandText = " UPDATE " & TBLNAME2 & _
                                       " SET fSALEDISCOUNTPERCENT = 0 "
                    ' Existing partners start with a 0 sale discount percent.
                    comm.ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME2 & _
                                   "  ALTER COLUMN fSALEDISCOUNTPERCENT" & _
                                       " smallmoney" & _
                                       " NOT NULL"
                    comm.ExecuteNonQuery()

                End With
            End Using
        End If

        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)

    End Function

    ''' <summary>
    ''' Data step to 7010: rewrites the culture code 'US-EN' to 'EN-US' in STRINGRESOURCES, then
    ''' applies the 7010 parameter values.
    ''' </summary>
    Private Function Convert7009To7010_VB() As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7010

        Using comm As New SqlClient.SqlCommand()
            comm.Connection = mBOS.Connection
            comm.CommandTimeout = 60 * 60

            comm.CommandText = _
            " UPDATE STRINGRESOURCES " & _
            " SET fCULTURE = 'EN-US' " & _
            " WHERE fCULTURE = 'US-EN' "
            ' Rows already holding 'EN-US' are not matched, so repeating the step changes nothing.
            comm.ExecuteNonQuery()
        End Using

        Dim importElement As New ImportElement(mBOS)
        importElement.New_Param_Values_7010()

        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)
    End Function

    ''' <summary>
    ''' Schema step to 7011: adds cost/discount columns to MTINCOMELIST, a discount to
    ''' RECEIVEDTAXINVOICELIST, buyer and B2B fields to PARTNERS, and social flags to EMPLOYEES,
    ''' WFEESHOLDS and WENTRIES, each block guarded by one column check.
    ''' </summary>
    Private Function Convert7010To7011_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim res As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7011

        Const TBLNAME As String = "MTINCOMELIST"
        ' Only fDISCOUNT is tested, although the block also adds fINITIALCOST.
        If Not xDBCreater.ExistsColumnInTable(TBLNAME, "fDISCOUNT") Then
            Using comm As New SqlCommand
                With comm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 60 * 60

                    .CommandText = " ALTER TABLE " & TBLNAME & _
                                   "    ADD fINITIALCOST" & _
                                       " money" & _
                                       ", fDISCOUNT" & _
                                       " smallmoney "
                    .ExecuteNonQuery()

                    ' fINITIALCOST is copied from each row's current fCOST. For example, a row
                    ' with fCOST 150.00 gets fINITIALCOST 150.00 and fDISCOUNT 0.
                    .CommandText = " UPDATE " & TBLNAME & _
                                       " SET fINITIALCOST = fCOST" & _
                                       ", fDISCOUNT = 0 "
                    .ExecuteNonQuery()

                    ' Both new columns are tightened one at a time after the fill, for the same
                    ' one-column-per-ALTER reason as above.
                    .CommandText = " ALTER TABLE " & TBLNAME & _
                                   "    ALTER COLUMN fINITIALCOST" & _
                                       " money" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME & _
                                   "    ALTER COLUMN fDISCOUNT" & _
                                       " smallmoney" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Const TBLNAME2 As String = "RECEIVEDTAXINVOICELIST"
        If Not xDBCreater.ExistsColumnInTable(TBLNAME2, "fDISCOUNT") Then

            Using comm As New SqlCommand
                With comm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 60 * 60

                    .CommandText = " ALTER TABLE " & TBLNAME2 & _
                                   " ADD fDISCOUNT" & _
                                       " smallmoney "
                    comm.ExecuteNonQuery()

                    ' Existing received tax invoice rows start with a discount of 0.
                    .CommandText = " UPDATE " & TBLNAME2 & _
                                       " SET fDISCOUNT = 0 "
                    comm.ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME2 & _
                                   "    ALTER COLUMN fDISCOUNT" & _
                                       " smallmoney" & _
                                       " NOT NULL "
                    comm.ExecuteNonQuery()
                End With
            End Using
        End If

        Const TBLNAME3 As String = "PARTNERS"
        ' The check on fBUYERADDITIONALDATA decides for all eight PARTNERS columns added in this
        ' block.
        If Not xDBCreater.ExistsColumnInTable(TBLNAME3, "fBUYERADDITIONALDATA") Then
            Using comm As New SqlCommand

                With comm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 60 * 60

                    .CommandText = " ALTER TABLE " & TBLNAME3 & _
                                   "    ADD fBUYERADDITIONALDATA" & _
                                       " nvarchar(" & 255 & ") " & _
                                       "     , fBUYERSHIPPINGMETHOD" & _
                                       " nvarchar(" & 255 & ") " & _
                                       "     , fBYWHOMFIO" & _
                                       " nvarchar(" & 255 & ") " & _
                                       "     , fAUTHORIZATIONNUMBER" & _
                                       " nvarchar(" & 255 & ") " & _
                                       "     , fAUTHORIZATIONDATE" & _
                                       " smalldatetime " & _
                                       "     , fB2BSTATE" & _
                                       " tinyint " & _
                                       "     , fB2BUSERCOUNT" & _
                                       " int " & _
                                       "     , fB2BPRODUCTCOUNT" & _
                                       " int "
                    .ExecuteNonQuery()

                    ' fAUTHORIZATIONDATE is neither filled here nor altered below, so it stays
                    ' nullable and is NULL for existing partners. The other seven columns get ''
                    ' or 0. CInt(0) concatenates as the text 0.
                    .CommandText = " UPDATE " & TBLNAME3 & _
                                       "    SET fBUYERADDITIONALDATA = ''" & _
                                       "      , fBUYERSHIPPINGMETHOD = ''" & _
                                       "      , fBYWHOMFIO = ''" & _
                                       "      , fAUTHORIZATIONNUMBER = ''" & _
                                       "      , fB2BSTATE = " & CInt(0) & _
                                       "     , fB2BUSERCOUNT = 0" & _
                                       "      , fB2BPRODUCTCOUNT = 0 "
                    .ExecuteNonQuery()

                    ' Each of the seven filled columns needs its own ALTER statement to become NOT
                    ' NULL.
                    .CommandText = " ALTER TABLE " & TBLNAME3 & _
                                   "    ALTER COLUMN fBUYERADDITIONALDATA" & _
                                       " nvarchar(" & 255 & ")" & _
                                       " NOT NULL"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME3 & _
                                   "    ALTER COLUMN fBUYERSHIPPINGMETHOD" & _
                                       " nvarchar(" & 255 & ")" & _
                                       " NOT NULL"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME3 & _
                                   "    ALTER COLUMN fBYWHOMFIO" & _
                                       " nvarchar(" & 255 & ")" & _
                                       " NOT NULL"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME3 & _
                                   "    ALTER COLUMN fAUTHORIZATIONNUMBER" & _
                                       " nvarchar(" & 255 & ")" & _
                                       " NOT NULL"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME3 & _
                                   "    ALTER COLUMN fB2BSTATE" & _
                                       " tinyint" & _
                                       " NOT NULL"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME3 & _
                                   "    ALTER COLUMN fB2BUSERCOUNT" & _
                                       " int" & _
                                       " NOT NULL"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME3 & _
                                   "    ALTER COLUMN fB2BPRODUCTCOUNT" & _
                                       " int" & _
                                       " NOT NULL"
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Const TBLNAME4 As String = "EMPLOYEES"
        ' Adds two bit flags to EMPLOYEES. Existing employees get 0 for both before the columns
        ' become NOT NULL.
        If Not xDBCreater.ExistsColumnInTable(TBLNAME4, "fEMPLOYEESOCIAL") Then
            Using comm As New SqlCommand
                With comm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 60 * 60

                    .CommandText = " ALTER TABLE " & TBLNAME4 & _
                                   "    ADD fEMPLOYEESOCIAL" & _
                                       " bit " & _
                                       "     , fEMPLOYERSOCIAL" & _
                                       " bit "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & TBLNAME4 & _
                                   "    SET fEMPLOYEESOCIAL = 0" & _
                                       "      , fEMPLOYERSOCIAL = 0 "
                    .ExecuteNonQuery()


                    .CommandText = " ALTER TABLE " & TBLNAME4 & _
                                   "    ALTER COLUMN fEMPLOYEESOCIAL" & _
                                       " bit" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME4 & _
                                   "    ALTER COLUMN fEMPLOYERSOCIAL" & _
                                       " bit" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Const TBLNAME5 As String = "WFEESHOLDS"
        ' The same two flags are added to WFEESHOLDS under their own check, so this block runs or
        ' is skipped independently of the EMPLOYEES one.
        If Not xDBCreater.ExistsColumnInTable(TBLNAME5, "fEMPLOYEESOCIAL") Then
            Using comm As New SqlCommand
                With comm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 60 * 60

                    .CommandText = " ALTER TABLE " & TBLNAME5 & _
                                   "    ADD fEMPLOYEESOCIAL" & _
                                       " bit " & _
                                       "     , fEMPLOYERSOCIAL" & _
                                       " bit "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & TBLNAME5 & _
                                   "    SET fEMPLOYEESOCIAL = 0" & _
                                       "      , fEMPLOYERSOCIAL = 0 "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME5 & _
                                   "    ALTER COLUMN fEMPLOYEESOCIAL" & _
                                       " bit" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME5 & _
                                   "    ALTER COLUMN fEMPLOYERSOCIAL" & _
                                       " bit" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Const TBLNAME6 As String = "WENTRIES"
        ' WENTRIES gets four bit flags, all set to 0 for existing rows. The check looks only at
        ' fFHEMPLOYEESOCIAL.
        If Not xDBCreater.ExistsColumnInTable(TBLNAME6, "fFHEMPLOYEESOCIAL") Then
            Using comm As New SqlCommand
                With comm
                    .Connection = mBOS.Connection
                    .CommandTimeout = 60 * 60

                    .CommandText = " ALTER TABLE " & TBLNAME6 & _
                                   "    ADD fFHEMPLOYEESOCIAL" & _
                                       " bit " & _
                                       "     , fFHEMPLOYERSOCIAL" & _
                                       " bit " & _
                                       "     , fEMPLEMPLOYEESOCIAL" & _
                                       " bit " & _
                                       "     , fEMPLEMPLOYERSOCIAL" & _
                                       " bit "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & TBLNAME6 & _
                                   "    SET fFHEMPLOYEESOCIAL = 0" & _
                                       "      , fFHEMPLOYERSOCIAL = 0" & _
                                       "      , fEMPLEMPLOYEESOCIAL = 0" & _
                                       "      , fEMPLEMPLOYERSOCIAL = 0 "
                    .ExecuteNonQuery()

                    ' Four separate ALTER statements follow, one per flag, each valid only because
                    ' the UPDATE above removed every NULL.
                    .CommandText = " ALTER TABLE " & TBLNAME6 & _
                                   "    ALTER COLUMN fFHEMPLOYEESOCIAL" & _
                                       " bit" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME6 & _
                                   "    ALTER COLUMN fFHEMPLOYERSOCIAL" & _
                                       " bit" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()
                    .CommandText = " ALTER TABLE " & TBLNAME6 & _
                                   "    ALTER COLUMN fEMPLEMPLOYEESOCIAL" & _
                                       " bit" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TBLNAME6 & _
                                   "    ALTER COLUMN fEMPLEMPLOYERSOCIAL" & _
                                       " bit" & _
                                       " NOT NULL "
                    .ExecuteNonQuery()

                End With
            End Using
        End If
        ' Reached only when all six blocks above finished or were skipped, and records version
        ' 7011.
        mBOS.CoreParams.DBVersion = CInt(res)
        Return CInt(res)

    End Function

End Class
End Namespace
