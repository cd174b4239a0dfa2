' Upgrades a database schema and its data through the 7.0.x versions, one conversion function per
' version step. Each ConvertXToY function runs its schema or data changes on the connection from
' mBOS, then stores the version it reached in mBOS.CoreParams.DBVersion and returns it. Schema
' steps first ask DBCreater whether a marker column exists, so a step that already ran is skipped.
' New columns follow a fixed order: add the column as nullable, fill existing rows with a default,
' then make it NOT NULL. Convert7013To7014_SQL runs ChangeFATables, which in turn calls the
' FACALCLIST and FAREST data helpers.
Imports QuataVik.Accountant.BusinessObjects.Descriptions
Imports QuataVik.Accountant.BusinessObjects.Cache
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace DBManagement
	Partial Public Class DBManager
		Inherits QuataVik.Core.DBManagement.DBManagerBase

#Region " Convert Database to 7.0.x version"

#Region "Convert 7.0.16"

        ''' <summary>
        ''' Extends nine fixed-asset tables. Each table is guarded by one marker column, so a table
        ''' that has the marker gets none of the columns from its block. Each block adds the columns
        ''' as nullable, fills every existing row with a default, and then tightens them with
        ''' MakeColumnNotNull. The columns start out nullable because SQL Server will not add a NOT
        ''' NULL column without a default to a table that already has rows.
        ''' </summary>
        Private Sub ChangeFATables(ByVal xDBCreater As DBCreater)
            Dim tableName As String = "FAINVNUM"
            If Not xDBCreater.ExistsColumnInTable(tableName, "fPURCHASEMODE") Then
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = mBOS.Connection()
                    cmd.CommandTimeout = 3600
                    cmd.CommandText = " ALTER TABLE " & tableName & "    ADD fPURCHASEMODE char(1)  "
                    With cmd
                        .ExecuteNonQuery()
                        ' Every existing inventory number gets purchase mode '1' before the column
                        ' becomes NOT NULL.
                        .CommandText = " UPDATE " & tableName & "    SET fPURCHASEMODE = '1' "
                        .ExecuteNonQuery()
                    End With
                End Using
                ' This must run after the UPDATE, because ALTER COLUMN ... NOT NULL fails while
                ' any row still holds NULL.
                MakeColumnNotNull(tableName, "fPURCHASEMODE", "char(1)")
            End If

            tableName = "FAMOVELIST"
            If Not xDBCreater.ExistsColumnInTable(tableName, "fDEFINCBALACC") Then
                Using cmd As New SqlClient.SqlCommand
                    With cmd
                        .Connection = mBOS.Connection()
                        .CommandTimeout = 3600
                        ' The three account-code columns are nvarchar(12), the same width as the
                        ' @Acc parameter used for CHARTOFACC updates further down, and existing
                        ' rows get an empty string.
                        .CommandText = " ALTER TABLE " & tableName & "    ADD fDEFINCBALACC nvarchar(" & 12 & ")       , fDEFINCDEPACC nvarchar(" & 12 & ")        , fDEFINCEXPACC nvarchar(" & 12 & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tableName & "    SET fDEFINCBALACC = ''      , fDEFINCDEPACC = ''      , fDEFINCEXPACC = '' "
                        .ExecuteNonQuery()
                    End With
                End Using
                MakeColumnNotNull(tableName, "fDEFINCBALACC", "nvarchar(" & 12 & ")")
                MakeColumnNotNull(tableName, "fDEFINCDEPACC", "nvarchar(" & 12 & ")")
                MakeColumnNotNull(tableName, "fDEFINCEXPACC", "nvarchar(" & 12 & ")")
            End If

            tableName = "FADRAFTMOVELIST"
            If Not xDBCreater.ExistsColumnInTable(tableName, "fDEFINCBALACC") Then
                Using cmd As New SqlClient.SqlCommand
                    With cmd
                        .Connection = mBOS.Connection()
                        .CommandTimeout = 3600
                        ' The draft move list gets the same three account columns as FAMOVELIST
                        ' plus a bit flag that defaults to 0.
                        .CommandText = " ALTER TABLE " & tableName & "    ADD fDEFINCBALACC nvarchar(" & 12 & ")      , fDEFINCDEPACC nvarchar(" & 12 & ")       , fDEFINCEXPACC nvarchar(" & 12 & ")      , fDEFINCISDEPRECIATE bit  "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tableName & "    SET fDEFINCBALACC = ''      , fDEFINCDEPACC = ''      , fDEFINCEXPACC = ''      , fDEFINCISDEPRECIATE = 0 "
                        .ExecuteNonQuery()
                    End With
                End Using
                MakeColumnNotNull(tableName, "fDEFINCBALACC", "nvarchar(" & 12 & ")")
                MakeColumnNotNull(tableName, "fDEFINCDEPACC", "nvarchar(" & 12 & ")")
                MakeColumnNotNull(tableName, "fDEFINCEXPACC", "nvarchar(" & 12 & ")")
                MakeColumnNotNull(tableName, "fDEFINCISDEPRECIATE", "bit")
            End If

            tableName = "FAAMTLIST"
            If Not xDBCreater.ExistsColumnInTable(tableName, "fDEFINCEXPACC") Then
                Using cmd As New SqlClient.SqlCommand
                    With cmd
                        .Connection = mBOS.Connection()
                        .CommandTimeout = 3600
                        ' fDEFINCEXPACC is the marker, but fDEFINCDEPSUM is added in the same
                        ' statement, so the two columns are expected to be missing together.
                        .CommandText = " ALTER TABLE " & tableName & "    ADD fDEFINCDEPSUM money      , fDEFINCEXPACC nvarchar(" & 12 & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tableName & "    SET fDEFINCDEPSUM = 0, fDEFINCEXPACC = '' "
                        .ExecuteNonQuery()
                    End With
                End Using
                MakeColumnNotNull(tableName, "fDEFINCDEPSUM", "money")
                MakeColumnNotNull(tableName, "fDEFINCEXPACC", "nvarchar(" & 12 & ")")
            End If

            tableName = "FADRAFTAMTLIST"
            If Not xDBCreater.ExistsColumnInTable(tableName, "fDEFINCEXPACC") Then
                Using cmd As New SqlClient.SqlCommand
                    With cmd
                        .Connection = mBOS.Connection()
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & tableName & "    ADD fDEFINCEXPACC nvarchar(" & 12 & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tableName & "    SET fDEFINCEXPACC = '' "
                        .ExecuteNonQuery()
                    End With
                End Using
                MakeColumnNotNull(tableName, "fDEFINCEXPACC", "nvarchar(" & 12 & ")")
            End If

            tableName = "FACALCLIST"
            If Not xDBCreater.ExistsColumnInTable(tableName, "fDEFINCISDATACHANGED") Then
                Using cmd As New SqlClient.SqlCommand
                    With cmd
                        .Connection = mBOS.Connection()
                        .CommandTimeout = 3600
                        ' fDEFINCISDATACHANGED starts at 0 for every row; UpdateFACALCLISTTable
                        ' then only raises chosen rows to 1.
                        .CommandText = " ALTER TABLE " & tableName & "    ADD fDEFINCISDATACHANGED bit      , fDEFINCBALSUM money      , fDEFINCISDEPRECIATE bit      , fDEFINCUSEFULLIFE smallint "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tableName & "    SET fDEFINCISDATACHANGED = 0       , fDEFINCBALSUM = 0       , fDEFINCISDEPRECIATE = 0      , fDEFINCUSEFULLIFE = 0 "
                        .ExecuteNonQuery()
                    End With
                End Using
                ' This must run before the FAREST block below, because UpdateFARESTTable reads the
                ' fDEFINCISDATACHANGED flags that it sets. It also has to come before the NOT NULL
                ' step, while the freshly defaulted column is in place.
                UpdateFACALCLISTTable()
                MakeColumnNotNull(tableName, "fDEFINCISDATACHANGED", "bit")
                MakeColumnNotNull(tableName, "fDEFINCBALSUM", "money")
                MakeColumnNotNull(tableName, "fDEFINCISDEPRECIATE", "bit")
                MakeColumnNotNull(tableName, "fDEFINCUSEFULLIFE", "smallint")
            End If

            tableName = "FADRAFTCALCLIST"
            If Not xDBCreater.ExistsColumnInTable(tableName, "fDEFINCISDEPRECIATE") Then
                Using cmd As New SqlClient.SqlCommand
                    With cmd
                        .Connection = mBOS.Connection()
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & tableName & "    ADD fDEFINCISDEPRECIATE bit       , fDEFINCUSEFULLIFE smallint  "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tableName & "    SET fDEFINCISDEPRECIATE = 0        , fDEFINCUSEFULLIFE = 0  "
                        .ExecuteNonQuery()
                    End With
                End Using
                MakeColumnNotNull(tableName, "fDEFINCISDEPRECIATE", "bit")
                MakeColumnNotNull(tableName, "fDEFINCUSEFULLIFE", "smallint")
            End If

            tableName = "FAREST"
            If Not xDBCreater.ExistsColumnInTable(tableName, "fDEFINCCALCLASTDATE") Then
                Using cmd As New SqlClient.SqlCommand
                    With cmd
                        .Connection = mBOS.Connection()
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & tableName & "    ADD fDEFINCBALACC nvarchar(" & 12 & ")      , fDEFINCDEPACC nvarchar(" & 12 & ")       , fDEFINCEXPACC nvarchar(" & 12 & ")      , fDEFINCCALCLASTDATE smalldatetime       , fDEFINCISDEPRECIATE bit        , fDEFINCUSEFULLIFE smallint      , fDEFINCBALREM money       , fDEFINCDEPREM money      , fDEFINCFULLDEPREM money   "
                        .ExecuteNonQuery()
                        ' All new money columns start at zero and the account columns start empty.
                        ' The date column is seeded from the existing fFINCALCLASTDATE.
                        .CommandText = " UPDATE " & tableName & "    SET fDEFINCBALACC = ''      , fDEFINCDEPACC = ''      , fDEFINCEXPACC = ''      , fDEFINCCALCLASTDATE = fFINCALCLASTDATE      , fDEFINCISDEPRECIATE = 0       , fDEFINCUSEFULLIFE = 0      , fDEFINCBALREM = 0      , fDEFINCDEPREM = 0      , fDEFINCFULLDEPREM = 0  "
                        .ExecuteNonQuery()
                    End With
                End Using
                ' This overwrites the seeded date only for inventory numbers that have a flagged
                ' FACALCLIST row. Those flags come from UpdateFACALCLISTTable only when the
                ' FACALCLIST block ran in this same pass.
                UpdateFARESTTable()
                MakeColumnNotNull(tableName, "fDEFINCBALACC", "nvarchar(" & 12 & ")")
                MakeColumnNotNull(tableName, "fDEFINCDEPACC", "nvarchar(" & 12 & ")")
                MakeColumnNotNull(tableName, "fDEFINCEXPACC", "nvarchar(" & 12 & ")")
                ' fDEFINCCALCLASTDATE starts as fFINCALCLASTDATE in the UPDATE above, so rows
                ' UpdateFARESTTable doesn't match still have a date here.
                MakeColumnNotNull(tableName, "fDEFINCCALCLASTDATE", "smalldatetime")
                MakeColumnNotNull(tableName, "fDEFINCISDEPRECIATE", "bit")
                MakeColumnNotNull(tableName, "fDEFINCUSEFULLIFE", "smallint")
                MakeColumnNotNull(tableName, "fDEFINCBALREM", "money")
                MakeColumnNotNull(tableName, "fDEFINCDEPREM", "money")
                MakeColumnNotNull(tableName, "fDEFINCFULLDEPREM", "money")
            End If

            tableName = "FADRAFT5DOCS"
            If Not xDBCreater.ExistsColumnInTable(tableName, "fDEFINCNEWBALSUM") Then
                Using cmd As New SqlClient.SqlCommand
                    With cmd
                        .Connection = mBOS.Connection()
                        .CommandTimeout = 3600
                        ' Unlike FACALCLIST and FAREST, these draft document columns get only
                        ' constant defaults and no follow-up data pass.
                        .CommandText = " ALTER TABLE " & tableName & "    ADD fDEFINCNEWBALSUM money      , fDEFINCNEWISDEPRECIATE bit       , fDEFINCNEWUSEFULLIFE smallint       , fDEFINCNEWDEPSUM money "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & tableName & "    Set fDEFINCNEWBALSUM = 0       , fDEFINCNEWISDEPRECIATE = 0       , fDEFINCNEWUSEFULLIFE= 0      , fDEFINCNEWDEPSUM = 0 "
                        .ExecuteNonQuery()
                    End With
                End Using

                MakeColumnNotNull(tableName, "fDEFINCNEWBALSUM", "money")
                MakeColumnNotNull(tableName, "fDEFINCNEWISDEPRECIATE", "bit")
                MakeColumnNotNull(tableName, "fDEFINCNEWUSEFULLIFE", "smallint")
                MakeColumnNotNull(tableName, "fDEFINCNEWDEPSUM", "money")
            End If
        End Sub

        ''' <summary>
        ''' For each inventory number, takes the largest fOPID among its FACALCLIST rows flagged
        ''' with fDEFINCISDATACHANGED = 1 and stores that operation's fDATE. Inventory numbers with
        ''' no flagged row keep the date they have.
        ''' </summary>
        Private Sub UpdateFARESTTable()
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = mBOS.Connection()
                cmd.CommandTimeout = 3600
                ' Example: an inventory number has flagged FACALCLIST rows with fOPID 40 and 57,
                ' so its FAREST row gets fDATE of operation 57. If operation 57 has no
                ' FAOPERATIONS row, the inner join drops it and the FAREST row keeps its date.
                cmd.CommandText =
                "WITH PURPIOMAXOPID AS (  " &
                "SELECT fINVNUMID, MAX(fOPID ) AS MAXOPID " & vbTab &
                "FROM  FACALCLIST  " & vbTab &
                " WHERE fDEFINCISDATACHANGED = 1     " &
                "GROUP BY fINVNUMID" & vbTab & vbTab &
                " ) UPDATE FAREST SET fDEFINCCALCLASTDATE = OP.fDATE FROM FAREST  " &
                "INNER JOIN PURPIOMAXOPID  " & vbTab &
                "  ON  FAREST.fINVNUMID = PURPIOMAXOPID.fINVNUMID " &
                "INNER JOIN FAOPERATIONS AS OP " & vbTab &
                "  ON  OP.fOPID = PURPIOMAXOPID.MAXOPID  "
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' For each fINVNUMID, picks the smallest fOPID among its FACALCLIST rows that have a
        ''' matching FAOPERATIONS row and reads that operation's fISN. It then sets
        ''' fDEFINCISDATACHANGED = 1 on every FACALCLIST row whose operation shares that fISN. The
        ''' last join does not filter by fINVNUMID, so rows of other inventory numbers under the
        ''' same fISN are flagged too. Example: inventory 7 has operations 12 and 30, and operation
        ''' 12 shares its fISN with operation 13. The rows for 12 and 13 are flagged, while 30 keeps
        ''' its value. No flag is ever reset to 0 here.
        ''' </summary>
        Private Sub UpdateFACALCLISTTable()
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = mBOS.Connection()
                cmd.CommandTimeout = 3600
                cmd.CommandText =
                " WITH FirstDocs AS (  " &
                "SELECT CALC.fINVNUMID, MIN( OPER.fOPID )  AS firstOPID  FROM FACALCLIST  AS CALC  " &
                "INNER JOIN FAOPERATIONS As OPER       " & vbTab & vbTab &
                "On (OPER.fOPID = CALC.fOPID)      GROUP BY  CALC.fINVNUMID" & vbTab & vbTab &
                " ) UPDATE FACALCLIST Set fDEFINCISDATACHANGED = 1  FROM FirstDocs  " &
                "INNER JOIN FAOPERATIONS  AS OPISN on FirstDocs.firstOPID =OPISN.fOPID   " &
                "INNER JOIN FAOPERATIONS AS OPID on OPISN.fISN =OPID.fISN" & vbTab & vbTab &
                " INNER JOIN FACALCLIST AS CALC  On CALC.fOPID = OPID.fOPID "
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' The table and column names are joined into the SQL text, so they must be plain
        ''' identifiers. columnType must repeat the column's current type, because ALTER COLUMN
        ''' redefines the type as well as nullability. The statement fails if any row still holds
        ''' NULL.
        ''' </summary>
        Private Sub MakeColumnNotNull(ByVal tableName As String, ByVal columnName As String, ByVal columnType As String)
            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = mBOS.Connection()
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & tableName & "    ALTER COLUMN " & columnName & " " & columnType & " NOT NULL"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

#End Region

#Region "Convert 7.0.15"

        ''' <summary>
        ''' Makes the 7.0.16 data step, which only applies in public-sector mode. It parses
        ''' InitAcc\InitPS\NewAcc7016.xml under the application directory and imports each parsed
        ''' item with ImportMode.PreserveState. An item that throws is passed over, and the
        ''' remaining items are still imported.
        ''' </summary>
        Private Function Convert7015To7016_VB() As Integer
            Dim logNumber As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7016
            If QuataVik.Core.SettingsHelper.IsPublicSector Then
                Dim pathToFile As String = My.Application.Info.DirectoryPath & "\InitAcc\InitPS\NewAcc7016.xml"
                Dim xmlParser As QuataVik.Core.Exchange.ExchangeProcessorBase = New QuataVik.Accountant.BusinessObjects.Exchange.ExchangeProcessor
                Dim nodes As List(Of QuataVik.Core.Exchange.ParseResult) = xmlParser.Parse(pathToFile)
                For Each pr As QuataVik.Core.Exchange.ParseResult In nodes
                    Try
                        pr.Item.Import(mBOS, QuataVik.Core.Exchange.ImportMode.PreserveState)
                    Catch ex As Exception
                    End Try
                Next
            End If

            ' The version is recorded and returned in both sectors, whether or not anything was
            ' imported.
            mBOS.CoreParams.DBVersion = logNumber
            Return logNumber
        End Function

#End Region

#Region "Convert 7.0.14"

        ''' <summary>
        ''' Makes the SQL half of the 7.0.14 step. It widens two text columns, adds a discount
        ''' column to MTRETFROMCUSTLIST, runs ChangeFATables and adds the cash-desk company columns.
        ''' Convert7013To7014_VB records the same DBV_7014 for the data half.
        ''' </summary>
        Private Function Convert7013To7014_SQL(ByVal dbCreater As DBCreater) As Integer
            Dim logNumber As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7014

            Dim tableName As String = "FAINVNUM"
            Dim columnLength As Integer
            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = mBOS.Connection()
                    .CommandTimeout = 3600
                    ' COL_LENGTH reports bytes, and nvarchar stores 2 bytes per character, so 510
                    ' means nvarchar(255). Example: nvarchar(100) reports 200, which is not 510,
                    ' so the column is altered to nvarchar(255) NOT NULL.
                    .CommandText = " SELECT COL_LENGTH('" & tableName & "', 'fCAPTION') "
                    columnLength = CInt(.ExecuteScalar)
                    If columnLength <> 255 * 2 Then
                        Dim newLen As Integer = 255
                        .CommandText = _
                        " ALTER TABLE " & tableName & vbCrLf & _
                        "    ALTER COLUMN fCAPTION nvarchar(" & newLen & ") NOT NULL"
                        .ExecuteNonQuery()
                    End If
                End With
            End Using

            tableName = "BASEDOCSLIST"
            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = mBOS.Connection()
                    .CommandTimeout = 3600
                    .CommandText = " SELECT COL_LENGTH('" & tableName & "', 'fCOMMENT') "
                    columnLength = CInt(.ExecuteScalar)
                    If columnLength <> 255 * 2 Then
                        Dim newLen As Integer = 255
                        .CommandText = _
                        " ALTER TABLE " & tableName & vbCrLf & _
                        "    ALTER COLUMN fCOMMENT nvarchar(" & newLen & ") NOT NULL"
                        .ExecuteNonQuery()
                    End If
                End With
            End Using

            ' Existing return lines get a zero discount, and their fINITPRICE is set to the
            ' current fPRICE. That way old rows read as sold at an undiscounted price before
            ' fDISCOUNT becomes NOT NULL.
            If Not dbCreater.ExistsColumnInTable("MTRETFROMCUSTLIST", "fDISCOUNT") Then
                Using cmd As New SqlClient.SqlCommand
                    With cmd
                        .Connection = mBOS.Connection()
                        .CommandTimeout = 3600
                        '/////////////////////////////////
                        .CommandText = " ALTER TABLE MTRETFROMCUSTLIST ADD fDISCOUNT smallmoney "
                        .ExecuteNonQuery()
                        '/////////////////////////////////
                        .CommandText = " UPDATE MTRETFROMCUSTLIST SET fDISCOUNT = 0, fINITPRICE = fPRICE "
                        .ExecuteNonQuery()
                        '/////////////////////////////////
                        .CommandText = " ALTER TABLE MTRETFROMCUSTLIST ALTER COLUMN fDISCOUNT smallmoney NOT NULL "
                        .ExecuteNonQuery()
                        '/////////////////////////////////
                    End With
                End Using
            End If

            ' The fixed-asset schema changes run inside this step, between the discount column and
            ' the CASHES columns.
            ChangeFATables(dbCreater)

            tableName = "CASHES"
            ' Only fTAXCODE is checked, yet all four CASHES columns are added in this block, so
            ' they are treated as missing together.
            If Not dbCreater.ExistsColumnInTable(tableName, "fTAXCODE") Then
                Using cmd As New SqlClient.SqlCommand
                    ' The three AddNvarchar calls share one command object. Each call resets its
                    ' connection and timeout and overwrites CommandText before the fB2BPUBLISH
                    ' statements reuse it.
                    AddNvarchar(tableName, "fTAXCODE", 15, cmd)
                    AddNvarchar(tableName, "fCOMPANYNAME", 50, cmd)
                    AddNvarchar(tableName, "fCOMPANYADDRESS", 100, cmd)
                    With cmd
                        .Connection = mBOS.Connection()
                        .CommandTimeout = 3600
                        ' fB2BPUBLISH follows the same add, fill with 0, then NOT NULL order
                        ' inline, because AddNvarchar only handles nvarchar columns.
                        .CommandText = " ALTER TABLE " & tableName & "    ADD fB2BPUBLISH bit "
                        '/////////////////////////////////
                        With cmd
                            .ExecuteNonQuery()
                            '/////////////////////////////////
                            .CommandText = " UPDATE " & tableName & " SET fB2BPUBLISH = 0 "
                            .ExecuteNonQuery()
                            '/////////////////////////////////
                            .CommandText = " ALTER TABLE " & tableName & "    ALTER COLUMN fB2BPUBLISH bit NOT NULL "
                            .ExecuteNonQuery()
                        End With
                    End With
                End Using
            End If

            mBOS.CoreParams.DBVersion = logNumber
            Return logNumber
        End Function

        ''' <summary>
        ''' Makes the data half of the 7.0.14 step: it updates received-service document bodies,
        ''' remaps public-sector fixed-asset types and loads new parameter values through
        ''' ImportElement. It records the same DBV_7014 as Convert7013To7014_SQL.
        ''' </summary>
        Private Function Convert7013To7014_VB() As Integer
            Dim logNumber As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7014

            UpdateReceivedServicesBodyForVATInclusionMethod()

            If QuataVik.Core.SettingsHelper.IsPublicSector Then
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = mBOS.Connection()
                    cmd.CommandTimeout = 3600
                    ' Every fixed-asset type whose code starts with '5' gets balance account 1113
                    ' and depreciation account 1123. ChangePublicSectorAccountsCaptions7010
                    ' captions these two accounts as a transport pair.
                    cmd.CommandText = " UPDATE FATYPES SET fBALACC = '1113', fDEPACC = '1123'  WHERE fCODE like '5%' "
                    cmd.ExecuteNonQuery()
                End Using
            End If

            Dim importElem As New ImportElement(mBOS)
            Call importElem.New_Param_Values_7014()

            mBOS.CoreParams.DBVersion = logNumber
            Return logNumber
        End Function

        ''' <summary>
        ''' Tags received-service documents that include VAT in expense. dbo.asf_GetRekvValue reads
        ''' the INCLUDEVATINEXPENSE value out of fBODY, and a VATINCLUSIONMETHOD:1 entry is appended
        ''' for rows where that value is '1'.
        ''' </summary>
        Private Sub UpdateReceivedServicesBodyForVATInclusionMethod()
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = mBOS.Connection()
                cmd.CommandTimeout = 3600
                ' The appended text is wrapped in CR LF on both sides, so the new entry sits on
                ' its own line after the existing body text.
                cmd.CommandText = _
                " UPDATE DOCUMENTS SET fBODY = fBODY + '" & vbCrLf & "VATINCLUSIONMETHOD:1" & vbCrLf & _
                "' WHERE fDOCTYPE = " & CByte(DocumentType.ReceivedServiceDoc) & _
                "    AND dbo.asf_GetRekvValue(fBODY, 'INCLUDEVATINEXPENSE') = '1' "
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Adds one non-null nvarchar column to an existing table with the three-step pattern, and
        ''' every existing row gets an empty string. The caller's command is reused, and on return
        ''' its CommandText still holds the final ALTER.
        ''' </summary>
        Private Sub AddNvarchar(ByVal tableName As String, ByVal columnName As String, ByVal columnLength As Short, ByVal cmd As SqlClient.SqlCommand)
            With cmd
                .Connection = mBOS.Connection()
                .CommandTimeout = 3600
                '/////////////////////////////////
                .CommandText = " ALTER TABLE " & tableName & "    ADD " & columnName & " nvarchar(" & columnLength & ") "
                .ExecuteNonQuery()
                '/////////////////////////////////
                .CommandText = " UPDATE " & tableName & " SET " & columnName & " = '' "
                .ExecuteNonQuery()
                '/////////////////////////////////
                .CommandText = " ALTER TABLE " & tableName & "    ALTER COLUMN " & columnName & " nvarchar(" & columnLength & ") NOT NULL "
                .ExecuteNonQuery()
                '/////////////////////////////////
            End With
        End Sub

        ''' <summary>
        ''' Turns a leaf account into a parent, but only if it exists in the accounts cache and is
        ''' still a leaf. If the account has balances, its turnover moves to newLeafAccount, with a
        ''' caption made of a fixed prefix and the old caption. This happens only if that leaf code
        ''' is not already cached, and an exception from the move is passed over. Without balances,
        ''' only the fLEAF flag is cleared.
        ''' </summary>
        Private Sub MakeAccountParent(ByVal account As String, ByVal newLeafAccount As String, ByVal accountOriginalCaption As String)
            Dim acc As String = account
            Dim leafAcc As String = newLeafAccount
            Dim accountsCacheRow As AccountsCacheRow = mBOS.Cache.Accounts.GetAccountByCode(acc, True)
            If accountsCacheRow IsNot Nothing AndAlso accountsCacheRow.Leaf Then
                Dim isExistRem As Boolean = mBOS.CS.ExistRemByAccount(accountsCacheRow.Acc, "", Nothing, Nothing)
                If isExistRem Then
                    Dim newAccountCache As AccountsCacheRow = mBOS.Cache.Accounts.GetAccountByCode(leafAcc, True)
                    ' An existing newLeafAccount means the move already happened, so running this
                    ' again changes nothing.
                    If newAccountCache Is Nothing Then
                        Try
                            mBOS.CS.MakeAccountParentAndMoveTurnover(accountsCacheRow.Acc, leafAcc, "Չկիրառել - " & accountsCacheRow.Caption)
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    Using cmd As New SqlClient.SqlCommand
                        cmd.Connection = mBOS.Connection()
                        cmd.CommandTimeout = 3600
                        ' The caption must still equal accountOriginalCaption. An account that a
                        ' user has renamed therefore stays a leaf.
                        cmd.CommandText = "UPDATE CHARTOFACC Set fLEAF = 0 WHERE fACC = @Acc And fCAPTION = @Caption "
                        With cmd
                            .Parameters.Add("@Caption", SqlDbType.NVarChar, 255).Value = accountOriginalCaption
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = acc
                            .ExecuteNonQuery()
                        End With
                    End Using
                End If
            End If
        End Sub

        ''' <summary>
        ''' Rewrites the captions of eight public-sector accounts (1111, 1113, 1121, 1123, 1131,
        ''' 1133, 1191, 1193) with one parameterized command. Only the two parameter values change
        ''' between runs, and a code absent from CHARTOFACC simply updates no rows.
        ''' </summary>
        Private Sub ChangePublicSectorAccountsCaptions7010()
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = mBOS.Connection()
                cmd.CommandTimeout = 3600
                cmd.CommandText = "UPDATE CHARTOFACC Set fCAPTION = @Caption WHERE fACC = @Acc "
                With cmd
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = "1111"
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 255).Value = "Շենքեր և շինություններ (կառուցվածքներ)"
                    .ExecuteNonQuery()

                    .Parameters("@Acc").Value = "1113"
                    .Parameters("@Caption").Value = "Տրանսպորտային միջոցներ"
                    .ExecuteNonQuery()

                    .Parameters("@Acc").Value = "1121"
                    .Parameters("@Caption").Value = "Շենքերի և շինությունների (կառուցվածքների) մաշվածություն"
                    .ExecuteNonQuery()

                    .Parameters("@Acc").Value = "1123"
                    .Parameters("@Caption").Value = "Տրանսպորտային միջոցների մաշվածություն"
                    .ExecuteNonQuery()

                    .Parameters("@Acc").Value = "1131"
                    .Parameters("@Caption").Value = "Օգտագործման համար ոչ մատչելի շենքեր և շինություններ (կառուցվածքներ)"
                    .ExecuteNonQuery()

                    .Parameters("@Acc").Value = "1133"
                    .Parameters("@Caption").Value = "Օգտագործման համար ոչ մատչելի տրանսպորտային միջոցներ"
                    .ExecuteNonQuery()

                    .Parameters("@Acc").Value = "1191"
                    .Parameters("@Caption").Value = "Ֆինանսական վարձակալությամբ ստացված շենքեր և շինություններ (կառուցվածքներ)"
                    .ExecuteNonQuery()

                    .Parameters("@Acc").Value = "1193"
                    .Parameters("@Caption").Value = "Ֆինանսական վարձակալությամբ ստացված տրանսպորտային միջոցներ"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Լրացնում է նոր աղյուսակների տվյալների տարբերակիչ տեղեկությունները աշխատակիցների համար՝ տեղափոխման և պաշտոնում նշանակման օրդերների հաշվառման տվյալներ
        ''' </summary>
        Friend Sub FillEmplHRTables()
            ' Seeds the department and position history tables from EMPLOYEES. Each employee gets
            ' one department row keyed by a new GUID, and a position row only when fPOSITION is
            ' non-empty. In SQL a NULL fPOSITION also fails the <> '' test, so those employees get
            ' no position row.
            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    '/////////////////////////////////
                    .CommandText = _
                    " INSERT INTO WEMPLDEPHI " & _
                    "(fEMPLID, fISN, fORDERDATE, fORDERNUM, fDEPARTMENT) " & _
                    "Select          " & _
                    "fEMPLID       " & _
                    ", NEWID()       " & _
                    ", IsNull(fDATEON, @MinDate)      " & _
                    ", fINORDERNUM       " & _
                    ", fDEPARTMENT  " & _
                    "FROM EMPLOYEES "
                    With .Parameters
                        ' When fDATEON or fPOSITIONSTART is NULL, the order date falls back to
                        ' this fixed minimum date. The parameter stays on the command, so the
                        ' second INSERT reuses it.
                        .Add("MinDate", SqlDbType.SmallDateTime).Value = #1/1/2001#
                    End With
                    .ExecuteNonQuery()

                    '/////////////////////////////////
                    .CommandText = _
                    " INSERT INTO WEMPLPOSITIONHI " & _
                    "(fEMPLID, fISN, fORDERDATE, fORDERNUM, fPOSITION) " & _
                    "Select          " & _
                    "fEMPLID       " & _
                    ", NEWID()       " & _
                    ", IsNull(fPOSITIONSTART, @MinDate)      " & _
                    ", fINORDERNUM       " & _
                    ", fPOSITION  " & _
                    "FROM EMPLOYEES " & _
                    " WHERE fPOSITION <> ''"
                    .ExecuteNonQuery()
                    '/////////////////////////////////
                End With
            End Using
        End Sub

#End Region

#Region "Convert 7.0.11"

        ''' <summary>
        ''' Makes the 7.0.11 step: it loads the new parameter values through ImportElement, then
        ''' inserts the social-tax fee holds, and records DBV_7011 only after both have finished.
        ''' </summary>
        Private Function Convert7010To7011_VB() As Integer
            Dim logNumber As DBVersionLogNumbers = DBVersionLogNumbers.DBV_7011

            Dim importElem As New ImportElement(mBOS)
            Call importElem.New_Param_Values_7011()
            InsertSocialTaxFeeSysFeeHolds()

            mBOS.CoreParams.DBVersion = logNumber
            Return logNumber
        End Function

#End Region

#End Region
	End Class
End Namespace
