' Upgrades an SQL Server accounting database schema step by step, as partial members of DBManager.
' Each private conversion function takes a DBCreater, which it uses for existence checks and table
' creation, and runs ALTER, UPDATE and index DDL over the connection from mBOS. Each function then
' returns the version number it has reached. Most steps first check a table, column, index or
' COL_LENGTH byte size, so a step that has already been applied is skipped on a rerun. New
' required columns follow one pattern: add the column as nullable, fill every existing row, then
' alter it to NOT NULL, because SQL Server rejects a NOT NULL column without a default on a table
' that already has rows.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.Logging
Imports QuataVik.Core.XMLManagement
Imports QuataVik.Core.SqlExtension
Imports QuataVik.Accountant.BusinessObjects.ExternalModules
Imports QuataVik.Accountant.BusinessObjects.ExternalModules.DBManagerHelper
Imports QuataVik.Accountant.BusinessObjects.Finance
Imports QuataVik.Core.DBManagement.DBManagementEnums
Imports QuataVik.Accountant.BusinessObjects.Payroll
Imports QuataVik.Accountant.BusinessObjects.DBManagement

Namespace DBManagement
 Partial Public Class DBManager
  Inherits DBManagerBase

#Region "Friend Members"
#End Region '#Region "Friend Members"

#Region "Private Members"
#End Region '#Region "Private Members"

#Region "Private Functions"

  ''' <summary>
  ''' Brings a 6212 schema to 7001 and returns 7001 for the caller to record. Unlike
  ''' Convert7004To7006_SQL, it does not write the version into CoreParams itself.
  ''' </summary>
  Private Function Convert6212To7001_SQL(ByVal xDBCreater As DBCreater) As Integer
    If Not xDBCreater.ExistsTable("DATAVIEWSETTINGS") Then : xDBCreater.CreateTableDataViewSettings() : End If

    Dim lTableName As String = ""
    ' lTableName is reused as the loop variable and reassigned further down. Each listed table
    ' gets a nullable fBODY only when that table does not have one yet.
    For Each lTableName In New List(Of String) From {"MATERIALS", "SERVICES", "CHARTOFACC", "EMPLOYEES"}
      If Not xDBCreater.ExistsColumnInTable(lTableName, "fBODY") Then
        Using lSqlCom As New System.Data.SqlClient.SqlCommand
          With lSqlCom
            .Connection = Me.mBOS.Connection()
            ' 60 * 60 = 3600 seconds, so each statement may run for up to one hour on large
            ' tables.
            .CommandTimeout = 60 * 60
            .CommandText = " ALTER TABLE " & lTableName & "    ADD fBODY nvarchar(" & 3000 & ") NULL "
            .ExecuteNonQuery()
          End With
        End Using
      End If
    Next lTableName

    lTableName = "EMPLOYEES"
    ' fNATIONALITY stands in for the whole group of columns added below. If it exists, none of the
    ' group is added again.
    If Not xDBCreater.ExistsColumnInTable(lTableName, "fNATIONALITY") Then
      Using lSqlCom As New System.Data.SqlClient.SqlCommand
        With lSqlCom
          .Connection = Me.mBOS.Connection()
          .CommandTimeout = 60 * 60
          ' Adds all the employee profile columns in one statement. Every column is nullable at
          ' first. The date columns and fIMAGE stay nullable; the text and char(1) columns are
          ' tightened to NOT NULL further down.
          .CommandText = " ALTER TABLE " & lTableName & "    ADD fNATIONALITY nvarchar(" & 50 & ")      , fEDUCATION nvarchar(" & 200 & ")     , fEMPLOYEELANGUAGES nvarchar(" & 200 & ")     , fINSTITUTE nvarchar(" & 200 & ")      , fEDUBEGINDATE smalldatetime NULL      , fEDUENDDATE smalldatetime NULL      , fEDUCERTIFICATENUMBER nvarchar(" & 200 & ")      , fMILITARYSERVICE nvarchar(" & 200 & ")      , fMILITARYSERVICEBEGINDATE smalldatetime NULL      , fMILITARYSERVICEENDDATE smalldatetime NULL      , fFAMILYMEMBER1 char(1)      , fFAMILYMEMBERFULLNAME1 nvarchar(" & 50 & ")      , fFAMILYMEMBER2 char(1)      , fFAMILYMEMBERFULLNAME2 nvarchar(" & 50 & ")      , fFAMILYMEMBER3 char(1)      , fFAMILYMEMBERFULLNAME3 nvarchar(" & 50 & ")      , fFAMILYMEMBER4 char(1)      , fFAMILYMEMBERFULLNAME4 nvarchar(" & 50 & ")      , fMARITALSTATUS nvarchar(" & 200 & ")      , fIMAGE varbinary(max) NULL "
          .ExecuteNonQuery()
          ' Fills only the columns that are made NOT NULL afterwards, because ALTER COLUMN ... NOT
          ' NULL fails while any row still holds NULL. An empty string stored in a char(1) column
          ' is padded to one space.
          .CommandText = " UPDATE " & lTableName & " SET fNATIONALITY = '', fEMPLOYEELANGUAGES = '', fEDUCATION = '', fINSTITUTE = ''    , fEDUCERTIFICATENUMBER = '', fMILITARYSERVICE = ''    , fFAMILYMEMBER1 = '', fFAMILYMEMBERFULLNAME1 = ''    , fFAMILYMEMBER2 = '', fFAMILYMEMBERFULLNAME2 = ''    , fFAMILYMEMBER3 = '', fFAMILYMEMBERFULLNAME3 = ''    , fFAMILYMEMBER4 = '', fFAMILYMEMBERFULLNAME4 = ''    , fMARITALSTATUS = '' "
          .ExecuteNonQuery()
          ' Each column is tightened in its own ALTER, with the same length it was added with.
          ' Changing a length here without changing it in the ADD above would resize the column.
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fNATIONALITY nvarchar(" & 50 & ") NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fEMPLOYEELANGUAGES nvarchar(" & 200 & ") NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fEDUCATION nvarchar(" & 200 & ") NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fINSTITUTE nvarchar(" & 200 & ") NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fEDUCERTIFICATENUMBER nvarchar(" & 200 & ") NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fMILITARYSERVICE nvarchar(" & 200 & ") NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fFAMILYMEMBER1 char(1) NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fFAMILYMEMBERFULLNAME1 nvarchar(" & 50 & ") NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fFAMILYMEMBER2 char(1) NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fFAMILYMEMBERFULLNAME2 nvarchar(" & 50 & ") NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fFAMILYMEMBER3 char(1) NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fFAMILYMEMBERFULLNAME3 nvarchar(" & 50 & ") NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fFAMILYMEMBER4 char(1) NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fFAMILYMEMBERFULLNAME4 nvarchar(" & 50 & ") NOT NULL "
          .ExecuteNonQuery()
          .CommandText = " ALTER TABLE " & lTableName & "     ALTER COLUMN fMARITALSTATUS nvarchar(" & 200 & ") NOT NULL "
          .ExecuteNonQuery()
        End With
      End Using
    End If

    lTableName = "WORDERS"
    ' fDATE stands in for the whole WORDERS change, which also adds fISN and rebuilds the index.
    If Not xDBCreater.ExistsColumnInTable(lTableName, "fDATE") Then
      Using lSqlCom As New SqlClient.SqlCommand
        With lSqlCom
          .Connection = Me.mBOS.Connection
          .CommandTimeout = 60 * 60
          .CommandText = " ALTER TABLE " & lTableName & "    ADD fDATE smalldatetime "
          .ExecuteNonQuery()

          .CommandText = " UPDATE " & lTableName & " SET fDATE = @Date"
          ' Every existing row gets the fixed date 2001-01-01 before the column becomes NOT NULL.
          .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = New Date(2001, 1, 1)
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fDATE smalldatetime NOT NULL "
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & "    ADD fISN uniqueidentifier "
          .ExecuteNonQuery()

          ' A single GUID is generated once, so every existing WORDERS row receives the same fISN
          ' value.
          Dim lNewGuid As Guid = Guid.NewGuid()
          .CommandText = " UPDATE " & lTableName & " SET fISN = @NewGuid"
          .Parameters.Add("@NewGuid", SqlDbType.UniqueIdentifier).Value = lNewGuid
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fISN uniqueidentifier NOT NULL "
          .ExecuteNonQuery()

          ' The old index is dropped and rebuilt as a clustered index led by fISN. The new index
          ' is not UNIQUE, so rows sharing one fISN are accepted.
          .CommandText = " DROP INDEX PK_WORDERS ON WORDERS "
          .ExecuteNonQuery()

          .CommandText = "CREATE CLUSTERED INDEX      PK_WORDERS ON WORDERS (fISN, fEMPLID, fFEEHOLD)"

          .ExecuteNonQuery()
        End With
      End Using
    End If

    lTableName = "WTABELS"
    If Not xDBCreater.ExistsColumnInTable(lTableName, "fVERSION") Then
      Using lSqlCom As New System.Data.SqlClient.SqlCommand
        With lSqlCom
          .Connection = Me.mBOS.Connection
          .CommandText = " ALTER TABLE " & lTableName & "    ADD fVERSION smallint      , fAUTOCHECK bit "
          .ExecuteNonQuery()

          ' Every row first starts at version 1 with fAUTOCHECK off. The next update then switches
          ' fAUTOCHECK on selectively.
          .CommandText = " UPDATE " & lTableName & " SET fVERSION = 1, fAUTOCHECK = 0 "
          .ExecuteNonQuery()

          ' fAUTOCHECK becomes 1 only when none of the twelve fMONTHxx columns equals 1. Example:
          ' a row with fMONTH03 = 1 keeps 0. A row with a NULL month also keeps 0, because NULL <>
          ' 1 is not true in SQL.
          .CommandText = " UPDATE " & lTableName & " SET fAUTOCHECK = 1 " &
                         " WHERE fMONTH01 <> 1 AND fMONTH02 <> 1 AND fMONTH03 <> 1 AND" &
                         "        fMONTH04 <> 1 AND fMONTH05 <> 1 AND fMONTH06 <> 1 AND" &
                         "        fMONTH07 <> 1 AND fMONTH08 <> 1 AND fMONTH09 <> 1 AND" &
                         "        fMONTH10 <> 1 AND fMONTH11 <> 1 AND fMONTH12 <> 1 "
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fVERSION smallint NOT NULL "
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fAUTOCHECK bit NOT NULL "
          .ExecuteNonQuery()
        End With
      End Using
    End If

    ' Both history tables are created only when WEMPLDEPHI is missing. WEMPLPOSITIONHI is not
    ' checked on its own.
    If Not xDBCreater.ExistsTable("WEMPLDEPHI") Then
      xDBCreater.CreateTableWEmplDepHI()
      xDBCreater.CreateTableWEmplPositionHI()
    End If

    lTableName = "MTINCOMEREMLIST"
    ' Two passes: i = 0 works on MTINCOMEREMLIST, and i = 1 switches the name to MTRETFROMCUSTLIST
    ' before the same column check runs.
    For i As Integer = 0 To 1
      If i = 1 Then
        lTableName = "MTRETFROMCUSTLIST"
      End If
      If Not xDBCreater.ExistsColumnInTable(lTableName, "fVATSUMMA") Then
        Using lSqlCom As New System.Data.SqlClient.SqlCommand
          With lSqlCom
            .Connection = Me.mBOS.Connection()
            .CommandTimeout = 60 * 60
            .CommandText = " ALTER TABLE " & lTableName & "    ADD fVATSUMMA money "
            .ExecuteNonQuery()

            .CommandText = " UPDATE " & lTableName & " SET fVATSUMMA = 0 "
            .ExecuteNonQuery()

            .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fVATSUMMA money NOT NULL "
            .ExecuteNonQuery()
          End With
        End Using
      End If
    Next i

    lTableName = "MTHI"
    ' Same two-pass pattern, for MTHI and then SALES. The fCOSTVATSUMM check guards the adding of
    ' both VAT money columns.
    For i As Integer = 0 To 1
      If i = 1 Then
        lTableName = "SALES"
      End If
      If Not xDBCreater.ExistsColumnInTable(lTableName, "fCOSTVATSUMM") Then
        Using lSqlCom As New System.Data.SqlClient.SqlCommand
          With lSqlCom
            .Connection = Me.mBOS.Connection()
            .CommandTimeout = 60 * 60
            .CommandText = " ALTER TABLE " & lTableName & "    ADD fCOSTVATSUMM money, fVATSUMM money "
            .ExecuteNonQuery()

            .CommandText = " UPDATE " & lTableName & " SET fCOSTVATSUMM = 0, fVATSUMM = 0 "
            .ExecuteNonQuery()

            .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fCOSTVATSUMM money NOT NULL "
            .ExecuteNonQuery()

            .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fVATSUMM money NOT NULL "
            .ExecuteNonQuery()
          End With
        End Using
      End If
    Next i

    ' These updates have no schema check, so they run every time this function runs.
    Using lSqlCom As New System.Data.SqlClient.SqlCommand
      With lSqlCom
        .Connection = Me.mBOS.Connection()
        .CommandTimeout = 60 * 60
        .CommandText = " UPDATE WENTRIES" &
                       "    SET fPAIDBY = '1'" &
                       "    WHERE fFEEHOLD = '971' "
        .ExecuteNonQuery()

        ' Appends a new line, PAYMENTTYPE:1 and another new line to fBODY. The rows affected are
        ' those whose fDOCTYPE matches the condition built from the two payment document types.
        .CommandText = " UPDATE DOCUMENTS" &
                       " SET fBODY = fBODY + '" & vbNewLine & "PAYMENTTYPE" & ":" & "1" & vbNewLine & "'" &
                       " WHERE " & StringExtension.CreateListCondition("+ " & DocumentType.WG_PaymentDoc & " " & DocumentType.WG_PaymentsFromAccDoc, "fDOCTYPE", " ", False)
        .ExecuteNonQuery()
      End With
    End Using

    If Not xDBCreater.ExistsTable("MTIMPORTDECLARATIONLIST") Then
      xDBCreater.CreateTableMTImportDeclarationList()
    End If

    If Not xDBCreater.ExistsTable("MTIMPORTDECLARATIONSUMMSLIST") Then
      xDBCreater.CreateTableMTImportDeclarationSummsList()
    End If

    If Not xDBCreater.ExistsTable("CPACODES") Then
      xDBCreater.CreateTableCPACodes()
      xDBCreater.CreateSPsCPACodes()
    End If

    lTableName = "ACCOUNTSINBANK"
    ' The presence of PK_ACCOUNTCURR marks that this step is done. The new unique key is on the
    ' pair (fACCOUNT, fCURR), so creating it fails if existing rows repeat a pair.
    If Not xDBCreater.ExistsIndexInTable(lTableName, "PK_ACCOUNTCURR") Then
      Using lSqlCom As New System.Data.SqlClient.SqlCommand
        With lSqlCom
          .Connection = Me.mBOS.Connection()
          .CommandTimeout = 60 * 60
          .CommandText = " DROP INDEX PK_ACCOUNT ON " & lTableName
          .ExecuteNonQuery()

          .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_ACCOUNTCURR " &
                         " ON " & lTableName & " (fACCOUNT, fCURR) "
          .ExecuteNonQuery()
        End With
      End Using
    End If

    Using lSqlCom As New System.Data.SqlClient.SqlCommand
      With lSqlCom
        .Connection = Me.mBOS.Connection()
        .CommandTimeout = 60 * 60

        lTableName = "ACCCORRS"
        ' COL_LENGTH returns the size in bytes, and nvarchar uses two bytes per character. 8000
        ' bytes therefore means nvarchar(4000) is already in place.
        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fDESCR') "

        If CInt(.ExecuteScalar) <> 8000 Then
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fDESCR nvarchar(" & 4000 & ") NOT NULL "
          .ExecuteNonQuery()
        End If

        lTableName = "CPACODES"
        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fCODE') "
        ' 20 bytes equals nvarchar(10). PK_CPACODES is dropped first because SQL Server refuses to
        ' alter a column that an index uses; it is recreated right after.
        If CInt(.ExecuteScalar) <> 20 Then
          .CommandText = " DROP INDEX PK_CPACODES ON " & lTableName
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fCODE nvarchar(" & 10 & ") NOT NULL "
          .ExecuteNonQuery()

          .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_CPACODES ON CPACODES (fCODE)"
          .ExecuteNonQuery()
        End If

        lTableName = "SERVICES"
        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fCPACODE') "
        If CInt(.ExecuteScalar) <> 20 Then
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fCPACODE nvarchar(" & 10 & ") NOT NULL "
          .ExecuteNonQuery()
        End If

        lTableName = "MATERIALS"
        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fCPACODE') "
        If CInt(.ExecuteScalar) <> 20 Then
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fCPACODE nvarchar(" & 10 & ") NOT NULL "
          .ExecuteNonQuery()
        End If

        ' lTableName still holds MATERIALS here. 510 bytes equals nvarchar(255).
        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fDESCR') "
        If CInt(.ExecuteScalar) <> 510 Then
          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fDESCR nvarchar(" & 255 & ") NOT NULL "
          .ExecuteNonQuery()
        End If

      End With
    End Using

    lTableName = "MTINCOMELIST"
    ' Adds fCPACODE with the same nvarchar(10) size that CPACODES.fCODE and the fCPACODE columns
    ' of SERVICES and MATERIALS are set to above.
    If Not xDBCreater.ExistsColumnInTable(lTableName, "fCPACODE") Then
      Using lSqlCom As New System.Data.SqlClient.SqlCommand
        With lSqlCom
          .Connection = Me.mBOS.Connection()
          .CommandTimeout = 60 * 60
          .CommandText = " ALTER TABLE " & lTableName & "    ADD fCPACODE nvarchar(" & 10 & ") "
          .ExecuteNonQuery()

          .CommandText = " UPDATE " & lTableName & " SET fCPACODE = '' "
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fCPACODE nvarchar(" & 10 & ") NOT NULL "
          .ExecuteNonQuery()
        End With
      End Using
    End If

    lTableName = "DOCUMENTS"
    If Not xDBCreater.ExistsColumnInTable(lTableName, "fEXTBODY") Then
      Using lSqlCom As New System.Data.SqlClient.SqlCommand
        With lSqlCom
          .Connection = Me.mBOS.Connection()
          .CommandTimeout = 60 * 60
          ' fEXTBODY stays nullable, so no backfill step is needed.
          .CommandText = " ALTER TABLE " & lTableName & "    ADD fEXTBODY nvarchar(" & 3000 & ") NULL "
          .ExecuteNonQuery()
        End With
      End Using
    End If

    ' The HR-system parameter is assigned False only when it is not stored yet, so an existing
    ' setting is left as it is.
    If Not xDBCreater.ExistsParameter(ParamManager.WgUseHRSystemID) Then
      Me.mBOS.Params.WgUseHRSystem = False
    End If

    Return 7001
  End Function

  ''' <summary>
  ''' Brings a 7003 schema to 7004 and returns 7004. It reuses one command for all of its size
  ''' checks.
  ''' </summary>
  Private Function Convert7003To7004_SQL(ByVal xDBCreater As DBCreater) As Integer
    If Not xDBCreater.ExistsTable("MTVATCORRECTIONLIST") Then
      xDBCreater.CreateTableMTVATCorrectionList()
    End If

    Using lSqlCom As New System.Data.SqlClient.SqlCommand
      With lSqlCom
        .Connection = Me.mBOS.Connection()
        .CommandTimeout = 60 * 60

        Dim lTableName As String = "FAINVNUM"
        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fSERIALNUM') "
        ' 40 bytes equals nvarchar(20). The same check is repeated for fBRAND and for
        ' FASURPLUSLIST.fSERIALNUM.
        If CInt(.ExecuteScalar) <> 40 Then
          .CommandText = " ALTER TABLE " & lTableName & vbNewLine &
                         "   ALTER COLUMN fSERIALNUM nvarchar(" & 20 & ") NOT NULL "
          .ExecuteNonQuery()
        End If

        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fBRAND') "
        If CInt(.ExecuteScalar) <> 40 Then
          .CommandText = " ALTER TABLE " & lTableName & vbNewLine &
                         "   ALTER COLUMN fBRAND nvarchar(" & 20 & ") NOT NULL "
          .ExecuteNonQuery()
        End If

        lTableName = "FASURPLUSLIST"
        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fSERIALNUM') "
        If CInt(.ExecuteScalar) <> 40 Then
          .CommandText = " ALTER TABLE " & lTableName & vbNewLine &
                         "   ALTER COLUMN fSERIALNUM nvarchar(" & 20 & ") NOT NULL "
          .ExecuteNonQuery()
        End If

        lTableName = "CASHES"
        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fCODE') "
        ' 16 bytes equals nvarchar(8). PK_CASHES has to be dropped before the column can be
        ' altered, and it is rebuilt afterwards.
        If CInt(.ExecuteScalar) <> 16 Then
          .CommandText = " DROP INDEX PK_CASHES ON " & lTableName
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & vbNewLine &
                         "   ALTER COLUMN fCODE nvarchar(" & 8 & ") NOT NULL "
          .ExecuteNonQuery()

          .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_CASHES ON CASHES (fCODE)"
          .ExecuteNonQuery()
        End If

        lTableName = "BANKAM"
        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fCAPTION') "
        If CInt(.ExecuteScalar) <> 510 Then
          .CommandText = " ALTER TABLE " & lTableName &
                         "    ALTER COLUMN fCAPTION nvarchar(" & 255 & ") NOT NULL "
          .ExecuteNonQuery()
        End If

        ' Runs only for the public-sector setting. It sets fixed balance and depreciation accounts
        ' on every FATYPES row whose code begins with 6, and it runs again on every call, with no
        ' schema check.
        If SettingsHelper.IsPublicSector Then
          lTableName = "FATYPES"
          .CommandText = " UPDATE " & lTableName & " SET fBALACC = '1117', fDEPACC = '1127' " &
                        " WHERE fCODE like '6%' "
          .ExecuteNonQuery
        End If
      End With
    End Using
    Return 7004
  End Function

  ''' <summary>
  ''' Brings a 7004 schema to 7006. Unlike the two earlier functions, it also stores the new version
  ''' in CoreParams before returning it.
  ''' </summary>
  Private Function Convert7004To7006_SQL(ByVal xDBCreater As DBCreater) As Integer
    Dim lDBVersion As DBVersionLogNumbers : lDBVersion = DBVersionLogNumbers.DBV_7006

    Dim lTableName As String = "DOCUMENTS"
    If Not xDBCreater.ExistsColumnInTable(lTableName, "fETLSTATE") Then
      Using lSqlCom As New System.Data.SqlClient.SqlCommand
        With lSqlCom
          .Connection = Me.mBOS.Connection
          .CommandTimeout = 60 * 60
          .CommandText = " ALTER TABLE " & lTableName & "    ADD fETLSTATE char(1) "
          .ExecuteNonQuery()

          ' Existing documents start in the ForExport state. The value must fit char(1).
          .CommandText = " UPDATE " & lTableName & " SET fETLSTATE = '" & ETLStates.ForExport & "'"
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fETLSTATE char(1) NOT NULL "
          .ExecuteNonQuery()
        End With
      End Using
    End If

    lTableName = "MATERIALS"
    If Not xDBCreater.ExistsColumnInTable(lTableName, "fINCOMEACC") Then
      Using lSqlCom As New SqlCommand
        With lSqlCom
          .Connection = Me.mBOS.Connection
          ' 24 * 60 * 60 = 86400 seconds, so these MATERIALS statements may run for up to one day.
          .CommandTimeout = 24 * 60 * 60

          ' The three account columns take their length from gLenSintAcc. The ADD and the later
          ' ALTER statements must use the same value, or the column is resized.
          .CommandText = " ALTER TABLE " & lTableName & vbNewLine &
                         "    ADD fINCOMEACC nvarchar(" & gLenSintAcc & ") " & vbNewLine &
                         "      , fRETAILINCOMEACC nvarchar(" & gLenSintAcc & ") " & vbNewLine &
                         "      , fEXPENSEACC nvarchar(" & gLenSintAcc & ") "
          .ExecuteNonQuery()

          .CommandText = " UPDATE " & lTableName & " SET fINCOMEACC = '', fRETAILINCOMEACC = '', fEXPENSEACC = ''"
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & vbNewLine &
                         "    ALTER COLUMN fINCOMEACC nvarchar(" & gLenSintAcc & ") Not NULL "
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & vbNewLine &
                         "    ALTER COLUMN fRETAILINCOMEACC nvarchar(" & gLenSintAcc & ") Not NULL "
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & vbNewLine &
                         "    ALTER COLUMN fEXPENSEACC nvarchar(" & gLenSintAcc & ") Not NULL "
          .ExecuteNonQuery()
        End With
      End Using
    End If

    lTableName = "INCOMETAX"
    If Not xDBCreater.ExistsColumnInTable(lTableName, "fSCALEDATE") Then
      Using lSqlCom As New SqlClient.SqlCommand
        With lSqlCom
          .Connection = Me.mBOS.Connection
          .CommandTimeout = 60 * 60
          .CommandText = " ALTER TABLE " & lTableName & "    ADD fSCALEDATE smalldatetime "
          .ExecuteNonQuery()

          .CommandText = " UPDATE " & lTableName & " SET fSCALEDATE = @ScaleDate"
          ' Every existing tax row is given the fixed date 2015-01-01. This has to happen before
          ' the NOT NULL ALTER and before the index that includes fSCALEDATE is created.
          .Parameters.Add("@ScaleDate", SqlDbType.SmallDateTime).Value = New DateTime(2015, 1, 1)
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fSCALEDATE smalldatetime NOT NULL "
          .ExecuteNonQuery()

          .CommandText = " DROP INDEX PK_INCOMETAX ON " & lTableName
          .ExecuteNonQuery()

          ' The key becomes (fID, fSCALEDATE), so one fID can hold several rows that differ only
          ' by date. Because every existing row shares one date, the rebuild succeeds only if fID
          ' was already unique.
          .CommandText = " CREATE UNIQUE CLUSTERED INDEX PK_INCOMETAX ON " & lTableName &
                         " (fID, fSCALEDATE)"
          .ExecuteNonQuery()
        End With
      End Using
    End If

    lTableName = "WENTRIES"
    If Not xDBCreater.ExistsColumnInTable(lTableName, "fSPLITVACENTRIES") Then
      Using lSqlCom As New System.Data.SqlClient.SqlCommand
        With lSqlCom
          .Connection = Me.mBOS.Connection
          .CommandTimeout = 60 * 60
          .CommandText = " ALTER TABLE " & lTableName & "    ADD fSPLITVACENTRIES bit "
          .ExecuteNonQuery()

          .CommandText = " UPDATE " & lTableName & " SET fSPLITVACENTRIES = 0 "
          .ExecuteNonQuery()

          .CommandText = " ALTER TABLE " & lTableName & "    ALTER COLUMN fSPLITVACENTRIES bit NOT NULL "
          .ExecuteNonQuery()
        End With
      End Using
    End If

    lTableName = "MTINCOMELIST"
    Using lSqlCom As New System.Data.SqlClient.SqlCommand
      With lSqlCom
        .Connection = Me.mBOS.Connection()
        .CommandTimeout = 60 * 60

        ' This drop and rebuild runs on every call, without an existence check, so PK_MTINCOMELIST
        ' must exist when the function starts. The rebuilt unique key adds fCOST, fACC and fROWID
        ' after fISN and fMTID.
        .CommandText = " DROP INDEX PK_MTINCOMELIST ON " & lTableName
        .ExecuteNonQuery()

        .CommandText = " CREATE UNIQUE CLUSTERED INDEX PK_MTINCOMELIST ON " & lTableName &
                       " (fISN, fMTID, fCOST, fACC, fROWID)"
        .ExecuteNonQuery()
      End With
    End Using

    lTableName = "FORMULAS"
    Using lSqlCom As New System.Data.SqlClient.SqlCommand
      With lSqlCom
        .Connection = Me.mBOS.Connection()
        .CommandTimeout = 60 * 60

        .CommandText = " SELECT COL_LENGTH('" & lTableName & "', 'fCODE') "
        ' 40 bytes means fCODE is already nvarchar(20), so the empty Then branch leaves the column
        ' unchanged. Any other size is altered to nvarchar(20).
        If .ExecuteScalar = 40 Then
        Else
          .CommandText = " ALTER TABLE " & lTableName & vbNewLine &
                         "    ALTER COLUMN fCODE nvarchar(" & 20 & ") NOT NULL "
          .ExecuteNonQuery()
        End If
      End With
    End Using

    ' Records 7006 in CoreParams and returns the same value, so the caller and the stored
    ' parameter agree.
    Me.mBOS.CoreParams.DBVersion = CInt(lDBVersion)
    Return CInt(lDBVersion)
  End Function

#End Region

End Class
End Namespace
