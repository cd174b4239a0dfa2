' Builds the SQL Server tables and indexes for wages and fixed assets by sending fixed CREATE
' TABLE and CREATE INDEX text over the class's connection field. Each Create method keeps one
' SqlCommand and first runs the CREATE TABLE text. It then swaps CommandText to build a unique
' clustered index named PK_ plus the table name, and in some tables further secondary indexes.
' Several tables declare foreign keys to EMPLOYEES, DEPARTMENTS, WFEESHOLDS, FATYPES, FAOPERATIONS
' and FAINVNUM, so each referenced table and its unique index must exist before the table that
' points to it. CreateFixedAssetsTables fixes that order for the fixed-asset tables; for the wage
' tables the caller has to keep it.
Imports QuataVik.Core.DBManagement
Imports System.Data.SqlClient


Namespace DBManagement
    Partial Friend Class DBCreater : Inherits DBCreaterBase

#Region " Wages "

        ''' <summary>
        ''' Creates the fee and hold code table keyed by its three-character fCODE, with flags and a
        ''' coefficient per code. The unique index on fCODE is what the foreign keys in WORDERS and
        ''' WENTRIES point to, so this method must run before CreateTableWOrders and
        ''' CreateTableWEntries.
        ''' </summary>
        Protected Sub CreateTableWFeesHolds()
            ' The Using block disposes only the command; the connection stays open for the next
            ' Create method.
            Using newCommand As New SqlCommand()
                With newCommand
                    ' The connection must already be open, because ExecuteNonQuery throws an
                    ' InvalidOperationException on a closed connection.
                    .Connection = connection
                    ' CStr of a literal just writes the number into the text, so the column reads
                    ' nchar(3); changing the number changes the column width. fTS is a timestamp
                    ' (rowversion) column that the server fills and changes on each insert and
                    ' update, so inserts must leave it out.
                    .CommandText = "CREATE TABLE WFEESHOLDS " & _
                        "(" & _
                            "   fCODE nchar(" & CStr(3) & ") NOT NULL , " & _
                            "fCAPTION nvarchar(" & CStr(50) & ") NOT NULL , " & _
                            "fTYPE char(" & CStr(1) & ") NOT NULL , " & _
                            "fTABCODE nchar(" & CStr(2) & ") NOT NULL , " & _
                            "fCOEFF smallmoney NOT NULL , " & _
                            "fVARRS bit NOT NULL , " & _
                            "fINCOMETAX bit NOT NULL , " & _
                            "fCALCDUE bit NOT NULL , " & _
                            "fTRADEUNIONDUES bit NOT NULL , " & _
                            "fINCOMETYPE char(1) NOT NULL , " & _
                            "fREDUCEDINCOME bit NOT NULL , " & _
                            "fMANDATORYPENSION bit NOT NULL , " & _
                            "fEMPLOYERPENSION bit NOT NULL , " & _
                            "fEMPLOYEESOCIAL bit NOT NULL , " & _
                            "fEMPLOYERSOCIAL bit NOT NULL , " & _
                            "fAVERAGEWAGES char(1) NOT NULL , " & _
                            "fACCCODE nvarchar( " & CStr(12) & ") NOT NULL , " & _
                            "fISINACTHOURSCALC bit NOT NULL , " & _
                            "fTS timestamp NOT NULL " & _
                        ") "
                    ' The table must exist before the index text below can run; if this CREATE
                    ' fails, for example because WFEESHOLDS already exists, a SqlException leaves
                    ' the method before any index is made.
                    .ExecuteNonQuery()
                    ' A unique clustered index serves as the key instead of a PRIMARY KEY
                    ' constraint; it still rejects a second row with the same fCODE and orders the
                    ' rows physically by it.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_WFEESHOLDS " & _
                        "ON WFEESHOLDS (fCODE)"
                    ' The two statements run as separate commands with no transaction set on the
                    ' command, so if this one fails the table from the first statement stays in
                    ' the database.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Creates the line table of a document: rows for a document fISN with an employee, a
        ''' department, days, hours and two sums. fEMPLID must match a row in EMPLOYEES, so
        ''' EMPLOYEES, with a unique key on fEMPLID, has to exist first.
        ''' </summary>
        Protected Sub CreateTableWGDocsList()
            Using newCommand As New SqlCommand()
                With newCommand
                    .Connection = connection
                    ' fDAYS is smallmoney while fHOURS is money; both keep four decimal places,
                    ' but smallmoney stops near 214,748.
                    .CommandText = "CREATE TABLE WGDOCSLIST " & _
                        "(" & _
                            "   fISN uniqueidentifier NOT NULL , " & _
                            "fROWNUM smallint NOT NULL , " & _
                            "fDEPARTMENT nchar(" & CStr(3) & ") NOT NULL , " & _
                            "fEMPLID int NOT NULL " & _
                            "      CONSTRAINT FK_WGDOCSLIST_fEMPLID FOREIGN KEY " & _
                            "      REFERENCES EMPLOYEES (fEMPLID) , " & _
                            "fDAYS smallmoney NOT NULL , " & _
                            "fHOURS money NOT NULL , " & _
                            "fSUMM money NOT NULL , " & _
                            "fSUMMR money NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    ' The key is (fISN, fEMPLID), not fROWNUM. A second line for the same employee
                    ' in the same document fails with a duplicate key, while equal fROWNUM values
                    ' are not checked.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_WGDOCSLIST " & _
                        "ON WGDOCSLIST (fISN, fEMPLID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates a month-by-month list per document fISN with a sum, a bonus sum, an include flag
        ''' and a comment with a numeric code. Unlike WGINITAVG, rows are keyed by row number, so
        ''' one document may hold the same fYEARMONTH twice.
        ''' </summary>
        Protected Friend Sub CreateTableWGAverageList()
            Using newCommand As New SqlCommand()
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE WGAVERAGELIST " & _
                        "(" & _
                            "   fISN uniqueidentifier NOT NULL , " & _
                            "fROWNUM smallint NOT NULL , " & _
                            "fYEARMONTH nvarchar(" & CStr(7) & ") NOT NULL , " & _
                            "fSUMM money NOT NULL , " & _
                            "fINCLUDE bit NOT NULL , " & _
                            "fBONUSSUMM money NOT NULL , " & _
                            "fCOMMENT nvarchar(" & CStr(50) & ") NOT NULL , " & _
                            "fCOMMENTCODE smallint NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    ' With (fISN, fROWNUM) as key, rows 1 and 2 of one fISN are accepted, but a
                    ' second row 1 for that fISN is rejected.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_WGAVERAGELIST " & _
                        "ON WGAVERAGELIST (fISN, fROWNUM)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Creates a table holding a start and an end date per document; the unique index on fISN
        ''' alone allows one period per fISN.
        ''' </summary>
        Protected Friend Sub CreateTableWGFactPeriod()
            Using newCommand As New SqlCommand()
                With newCommand
                    .Connection = connection
                    ' smalldatetime stores values to the minute, so seconds given on insert are
                    ' rounded.
                    .CommandText = "CREATE TABLE WGFACTPERIOD " & _
                        "(" & _
                            "   fISN uniqueidentifier NOT NULL , " & _
                            "fSTARTDATE smalldatetime NOT NULL, " & _
                            "fENDDATE smalldatetime NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_WGFACTPERIOD " & _
                        "ON WGFACTPERIOD (fISN)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates a per-document list of monthly sums with bonus and benefit sums. Its key is
        ''' (fISN, fYEARMONTH), so each month can appear once per document, while fROWNUM is in no
        ''' index here and may repeat.
        ''' </summary>
        Protected Friend Sub CreateTableWGInitAVG()
            Using newCommand As New SqlCommand()
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE WGINITAVG " & _
                        "(" & _
                            "   fISN uniqueidentifier NOT NULL , " & _
                            "fROWNUM smallint NOT NULL , " & _
                            "fYEARMONTH nvarchar(" & CStr(7) & ") NOT NULL , " & _
                            "fSUMM money NOT NULL , " & _
                            "fINCLUDE bit NOT NULL , " & _
                            "fBONUSSUMM money NOT NULL , " & _
                            "fBENEFITSUMM money NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_WGINITAVG " & _
                        "ON WGINITAVG (fISN, fYEARMONTH)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates rows that tie a document fISN, an employee and a fee or hold code to an amount
        ''' and a default flag. EMPLOYEES and WFEESHOLDS must already exist with unique keys on the
        ''' referenced columns, so CreateTableWFeesHolds has to run earlier.
        ''' </summary>
        Protected Sub CreateTableWOrders()
            Using newCommand As New SqlCommand()
                With newCommand
                    .Connection = connection
                    ' fISN and fDATE carry no NOT NULL, so their nullability follows the session's
                    ' default setting rather than this text.
                    .CommandText = "CREATE TABLE WORDERS " & _
                        "(" & _
                            "   fISN uniqueidentifier , " & _
                            "fDATE  smalldatetime , " & _
                            "fEMPLID int NOT NULL " & _
                            "      CONSTRAINT FK_WORDERS_fEMPLID FOREIGN KEY " & _
                            "      REFERENCES EMPLOYEES (fEMPLID) , " & _
                            "fFEEHOLD nchar(" & CStr(3) & ") NOT NULL " & _
                            "      CONSTRAINT FK_WORDERS_fFEEHOLD FOREIGN KEY " & _
                            "      REFERENCES WFEESHOLDS (fCODE) , " & _
                            "fSUMMA money NOT NULL , " & _
                            "fDEFAULT bit NOT NULL , " & _
                            "fTS timestamp NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    ' The key spans (fISN, fEMPLID, fFEEHOLD): one document may hold several codes
                    ' for the same employee, but each employee and code pair only once.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_WORDERS " & _
                        "ON WORDERS (fISN, fEMPLID, fFEEHOLD)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Creates a history of department assignments. Each row has its own fISN, an employee, an
        ''' order number and date, and a department that must exist in DEPARTMENTS (fCODE), so
        ''' DEPARTMENTS and EMPLOYEES must be created first.
        ''' </summary>
        Protected Friend Sub CreateTableWEmplDepHI()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE WEMPLDEPHI " & _
                        "(" & _
                            "   fEMPLID int NOT NULL " & _
                            "      CONSTRAINT FK_WEMPLDEPHI_fEMPLID FOREIGN KEY " & _
                            "      REFERENCES EMPLOYEES (fEMPLID) , " & _
                            "fISN uniqueidentifier NOT NULL , " & _
                            "fORDERDATE smalldatetime , " & _
                            "fORDERNUM nvarchar(" & CStr(16) & ") NOT NULL , " & _
                            "fDEPARTMENT nchar(" & CStr(3) & ") NOT NULL " & _
                            "      CONSTRAINT FK_WEMPLDEPHI_fDEPARTMENT FOREIGN KEY " & _
                            "      REFERENCES DEPARTMENTS (fCODE) , " & _
                            "fTS timestamp NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    ' Rows are unique and ordered by fISN alone, so one employee can have any
                    ' number of history rows.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_WEMPLDEPHI " & _
                        "ON WEMPLDEPHI (fISN)"
                    .ExecuteNonQuery()
                    ' The non-unique index on (fEMPLID, fORDERDATE) serves reads of one employee's
                    ' rows in order-date sequence; fORDERDATE has no NOT NULL and may be null.
                    .CommandText = "CREATE INDEX " & _
                        "I_WEMPLDEPHI " & _
                        "ON WEMPLDEPHI (fEMPLID, fORDERDATE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Same layout as WEMPLDEPHI but for positions; fPOSITION has no foreign key, so any
        ''' three-character value is stored.
        ''' </summary>
        Protected Friend Sub CreateTableWEmplPositionHI()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE WEMPLPOSITIONHI " & _
                        "(" & _
                            "   fEMPLID int NOT NULL " & _
                            "      CONSTRAINT FK_WEMPLPOSITIONHI_fEMPLID FOREIGN KEY " & _
                            "      REFERENCES EMPLOYEES (fEMPLID) , " & _
                            "fISN uniqueidentifier NOT NULL , " & _
                            "fORDERDATE smalldatetime , " & _
                            "fORDERNUM nvarchar(" & CStr(16) & ") NOT NULL , " & _
                            "fPOSITION nchar(" & CStr(3) & ") NOT NULL , " & _
                            "fTS timestamp NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_WEMPLPOSITIONHI " & _
                        "ON WEMPLPOSITIONHI (fISN)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE INDEX " & _
                        "I_WEMPLPOSITIONHI " & _
                        "ON WEMPLPOSITIONHI (fEMPLID, fORDERDATE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Creates the posting table for wage entries. Each row stores its own copies of fee or
        ''' hold flags in the fFH columns and of employee settings in the fEMPL columns, next to
        ''' days, hours, sums and accounts. Later edits to WFEESHOLDS therefore do not change the
        ''' stored flags of existing rows. Foreign keys point to EMPLOYEES, DEPARTMENTS and
        ''' WFEESHOLDS, which must exist first.
        ''' </summary>
        Protected Sub CreateTableWEntries()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    ' fROWID is an identity starting at 1 and stepping by 1, so the server numbers
                    ' rows 1, 2, 3 and inserts must not supply it. fVACDATE is the only column
                    ' here without NOT NULL.
                    .CommandText = "CREATE TABLE WENTRIES " & _
                        "(" & _
                            "   fDATE smalldatetime NOT NULL , " & _
                            "fFACTDATE smalldatetime NOT NULL , " & _
                            "fVACDATE smalldatetime , " & _
                            "fEMPLID int NOT NULL " & _
                            "      CONSTRAINT FK_WENTRIES_fEMPLID FOREIGN KEY " & _
                            "      REFERENCES EMPLOYEES (fEMPLID) , " & _
                            "fDEPARTMENT nchar(" & CStr(3) & ") NOT NULL " & _
                            "      CONSTRAINT FK_WENTRIES_fDEPARTMENT FOREIGN KEY " & _
                            "      REFERENCES DEPARTMENTS (fCODE) , " & _
                            "fFEEHOLD nchar(" & CStr(3) & ") NOT NULL " & _
                            "      CONSTRAINT FK_WENTRIES_fFEEHOLD FOREIGN KEY " & _
                            "      REFERENCES WFEESHOLDS (fCODE) , " & _
                            "fFHTYPE char(" & CStr(1) & ") NOT NULL , " & _
                            "fFHVARRS bit NOT NULL , " & _
                            "fFHINCOMETAX bit NOT NULL , " & _
                            "fFHCALCDUE bit NOT NULL , " & _
                            "fFHTRADEUNIONDUES bit NOT NULL , " & _
                            "fFHINCOMETYPE char(1) NOT NULL , " & _
                            "fFHREDUCEDINCOME bit NOT NULL , " & _
                            "fFHAVERAGEWAGES char(1) NOT NULL , " & _
                            "fFHMANDPENS bit NOT NULL , " & _
                            "fFHEMPLPENS bit NOT NULL , " & _
                            "fFHEMPLOYEESOCIAL bit NOT NULL , " & _
                            "fFHEMPLOYERSOCIAL bit NOT NULL , " & _
                            "fEMPLREZIDENT bit NOT NULL , " & _
                            "fEMPLINCOMETAX bit NOT NULL , " & _
                            "fEMPLREDUCEPENSION bit NOT NULL , " & _
                            "fEMPLTRADEUNIONPERC smallmoney NOT NULL , " & _
                            "fEMPLPARTICIPATION char(1) NOT NULL , " & _
                            "fEMPLEMPLOYERPERC smallmoney NOT NULL , " & _
                            "fEMPLEMPLOYERSUMM money NOT NULL , " & _
                            "fEMPLEMPLOYEESOCIAL bit NOT NULL , " & _
                            "fEMPLEMPLOYERSOCIAL bit NOT NULL , " & _
                            "fGENDAYS smallmoney NOT NULL , " & _
                            "fGENHOURS money NOT NULL , " & _
                            "fDAYS smallmoney NOT NULL , " & _
                            "fHOURS money NOT NULL , " & _
                            "fTABCODE nchar(" & CStr(2) & ") NOT NULL , " & _
                            "fCOEFF money NOT NULL , " & _
                            "fSUMM money NOT NULL , " & _
                            "fSUMMR money NOT NULL , " & _
                            "fINCTAXSUMM money NOT NULL , " & _
                            "fSUMMMANDPENS money NOT NULL , " & _
                            "fSUMMSTAMPFEE money NOT NULL , " & _
                            "fPAIDBY char(1) NOT NULL , " & _
                            "fEMPLSTAMPFEE char(1) NOT NULL , " & _
                            "fACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fACCCORR nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fROWID int identity(1, 1) NOT NULL , " & _
                            "fBASE uniqueidentifier NOT NULL , " & _
                            "fOPISN uniqueidentifier NOT NULL , " & _
                            "fPARTID int NOT NULL , " & _
                            "fPARTIDCOR int NOT NULL , " & _
                            "fANALYTIC1 nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fANALYTIC2 nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fSPLITVACENTRIES bit NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    ' The clustered key is the server-made fROWID, so the other columns may repeat
                    ' freely; the three indexes below are not unique and only speed up reads.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_WENTRIES " & _
                        "ON WENTRIES (fROWID)"
                    .ExecuteNonQuery()
                    ' Index names need to be unique only within their table, so I_DATE here does
                    ' not clash with the I_DATE made on FAOPERATIONS; the padding spaces in the
                    ' text are ignored by the server.
                    .CommandText = "CREATE " & _
                        "                 INDEX I_DATE      " & _
                        "ON WENTRIES (fDATE, fEMPLID, fFEEHOLD)"
                    .ExecuteNonQuery()
                    ' Leading with fEMPLID, this index serves reads of one employee by date, where
                    ' I_DATE serves reads by date across employees.
                    .CommandText = "CREATE " & _
                        "                 INDEX I_EMPLID    " & _
                        "ON WENTRIES (fEMPLID, fDATE)"
                    .ExecuteNonQuery()
                    ' I_BASE finds every entry that shares one fBASE value.
                    .CommandText = "CREATE " & _
                        "                 INDEX I_BASE      " & _
                        "ON WENTRIES (fBASE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

#End Region

#Region " FixedAssets "

        ''' <summary>
        ''' Creates the fixed-asset tables in an order that their foreign keys require. FATYPES
        ''' comes before FAINVNUM, which references FATYPES (fCODE). FAOPERATIONS and FAINVNUM come
        ''' before FAMOVELIST, FAAMTLIST and FACALCLIST, which reference their fOPID and fINVNUMID.
        ''' Moving a call ahead of the table it references makes that CREATE TABLE fail, and any
        ''' exception stops the sequence with the tables made so far left in place.
        ''' </summary>
        Protected Sub CreateFixedAssetsTables()
            CreateTableFADepartments()
            CreateTableFAGROUPS()
            CreateTableFATypes()
            CreateTableFAINITVALUES()
            CreateTableFAOperations()
            CreateTableFAInvNum()
            CreateTableFAMoveList()
            CreateTableFAAMTList()
            CreateTableFACalcList()
            CreateTableFAREST()
            CreateTableFADraftMoveList()
            CreateTableFADraftAMTList()
            CreateTableFADraftCalcList()
            CreateTableFADraft5Docs()
        End Sub
        ''' <summary>
        ''' Creates the fixed-asset department list keyed by a three-character code, with an
        ''' employee and two expense accounts; fEMPLID has no foreign key here, unlike the wage
        ''' tables.
        ''' </summary>
        Protected Sub CreateTableFADepartments()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE FADEPARTMENTS " & _
                        "(" & _
                            "   fCODE nchar(" & CStr(3) & ") NOT NULL , " & _
                            "fCAPTION nvarchar(" & CStr(50) & ") NOT NULL , " & _
                            "fEMPLID int NOT NULL , " & _
                            "fEXPACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fEXPACCQW nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fTS timestamp NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_FADEPARTMENTS " & _
                        "ON FADEPARTMENTS (fCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Creates asset types keyed by fCODE with balance and depreciation accounts, a useful
        ''' life, a two-character group, fPATH and fPARENT. The DEFAULT clauses let an insert omit
        ''' fUSLIFE and fFAGROUP. fFAGROUP has no foreign key to FAGROUPS, although both columns are
        ''' nchar(2).
        ''' </summary>
        Protected Sub CreateTableFATypes()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE FATYPES " & _
                        "(" & _
                            "   fCODE nchar(" & CStr(3) & ") NOT NULL , " & _
                            "fCAPTION nvarchar(" & CStr(50) & ") NOT NULL , " & _
                            "fBALACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fDEPACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fUSLIFE smallint NOT NULL DEFAULT 0 , " & _
                            "fFAGROUP nchar(" & CStr(2) & ") NOT NULL DEFAULT '' , " & _
                            "fPATH nvarchar(" & CStr(32) & ") NOT NULL , " & _
                            "fPARENT nchar(" & CStr(3) & ") NOT NULL , " & _
                            "fTS timestamp NOT NULL " & _
                      ") "
                    .ExecuteNonQuery()
                    ' This unique index on fCODE is what the foreign key on FAINVNUM.fTYPE points
                    ' to, so it must exist before CreateTableFAInvNum runs.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_FATYPES " & _
                        "ON FATYPES (fCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates groups keyed by a two-character code with a percent. fDEPPERCENT is smallmoney
        ''' with four decimals, so 12.5 is stored as 12.5000, and it becomes 0 when an insert omits
        ''' it.
        ''' </summary>
        Protected Friend Sub CreateTableFAGROUPS()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE FAGROUPS " & _
                        "(" & _
                            "   fCODE nchar(" & CStr(2) & ") NOT NULL , " & _
                            "fCAPTION nvarchar(" & CStr(50) & ") NOT NULL , " & _
                            "fDEPPERCENT smallmoney NOT NULL DEFAULT 0 , " & _
                            "fTS timestamp NOT NULL " & _
                      ") "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_FAGROUPS " & _
                        "ON FAGROUPS (fCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates one sum per two-character code per year; the key (fCODE, fYEAR) rejects a second
        ''' row for the same code and year.
        ''' </summary>
        Protected Friend Sub CreateTableFAINITVALUES()
            Using newCommand As New SqlCommand()
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE FAINITVALUES " & _
                        "(" & _
                            "   fCODE nchar(" & CStr(2) & ") NOT NULL , " & _
                            "fYEAR smallint NOT NULL , " & _
                            "fSUMM money NOT NULL , " & _
                            "fTS timestamp NOT NULL " & _
                      ") "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_FAINITVALUES " & _
                        "ON FAINITVALUES (fCODE, fYEAR)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the header of each fixed-asset operation: its fISN, date, order number,
        ''' operation code fOP with an index, and the departments and employees on the out and in
        ''' sides. fOPID is a bigint identity and is the value that FAMOVELIST, FAAMTLIST and
        ''' FACALCLIST point to.
        ''' </summary>
        Protected Sub CreateTableFAOperations()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE FAOPERATIONS " & _
                        "(" & _
                            "   fISN uniqueidentifier NOT NULL , " & _
                            "fDATE smalldatetime NOT NULL , " & _
                            "fORDERNUM int NOT NULL DEFAULT 0 , " & _
                            "fOP char(" & CStr(3) & ") NOT NULL , " & _
                            "fOPINDEX tinyint NOT NULL DEFAULT 0 , " & _
                            "fDEPARTOUT nchar(" & CStr(3) & ") NOT NULL , " & _
                            "fDEPARTIN nchar(" & CStr(3) & ") NOT NULL , " & _
                            "fEMPLIDRESPOUT int NOT NULL , " & _
                            "fEMPLIDRESPIN int NOT NULL , " & _
                            "fOPID bigint IDENTITY(1, 1) NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    ' The clustered key (fISN, fOP) lets one fISN carry several operation codes,
                    ' each only once.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_FAOPERATIONS " & _
                        "ON FAOPERATIONS (fISN, fOP)"
                    .ExecuteNonQuery()
                    ' This unique index on fOPID must exist before the list tables are made,
                    ' because a foreign key can reference only columns under a primary key, a
                    ' unique constraint or a unique index.
                    .CommandText = "CREATE UNIQUE " & _
                        "          INDEX I_OPID          " & _
                        "ON FAOPERATIONS (fOPID)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE " & _
                        "                 INDEX I_DATE          " & _
                        "ON FAOPERATIONS (fDATE)"
                    .ExecuteNonQuery()
                    ' I_ORDERNUM on (fDATE, fORDERNUM) serves order-number reads within a date,
                    ' while I_DATE covers reads by date alone.
                    .CommandText = "CREATE " & _
                        "                 INDEX I_ORDERNUM      " & _
                        "ON FAOPERATIONS (fDATE, fORDERNUM)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Creates the register of single assets. fINVNUMID is an identity starting at 100000 and
        ''' stepping by 1, so the first asset gets 100000 and the next 100001, and the list tables
        ''' reference it. fTYPE must name an existing FATYPES code; fGROUP is not checked against
        ''' FAGROUPS.
        ''' </summary>
        Protected Sub CreateTableFAInvNum()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    ' fMAKEYEAR and fEXPDATE have no NOT NULL; fMAKEYEAR becomes 0 when an insert
                    ' omits it.
                    .CommandText = "CREATE TABLE FAINVNUM " & _
                        "(" & _
                            "   fINVNUMID int IDENTITY(100000, 1) NOT NULL , " & _
                            "fINVNUMCODE nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fCARD nvarchar(" & CStr(8) & ") NOT NULL , " & _
                            "fCAPTION nvarchar(" & CStr(255) & ") NOT NULL , " & _
                            "fFULLCAPTION nvarchar(" & CStr(255) & ") NOT NULL , " & _
                            "fTYPE nchar(" & CStr(3) & ") NOT NULL " & _
                            "      CONSTRAINT FK_FAINVNUM_fTYPE FOREIGN KEY " & _
                            "      REFERENCES FATYPES (fCODE) , " & _
                            "fGROUP nchar(" & CStr(2) & ") NOT NULL , " & _
                            "fDATEIN smalldatetime NOT NULL , " & _
                            "fMAKER nvarchar(" & CStr(50) & ") NOT NULL , " & _
                            "fVATTYPE char(1) NOT NULL , " & _
                            "fPURCHASEMODE char(1) NOT NULL , " & _
                            "fMAKEYEAR smallint DEFAULT 0 , " & _
                            "fSERIALNUM nvarchar(" & CStr(20) & ") NOT NULL , " & _
                            "fPASSPORT nvarchar(" & CStr(25) & ") NOT NULL , " & _
                            "fBRAND nvarchar(" & CStr(20) & ") NOT NULL , " & _
                            "fEXPDATE smalldatetime , " & _
                            "fPARTACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fBASE uniqueidentifier NOT NULL " & _
                      ") "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_FAINVNUM  ON FAINVNUM (fINVNUMID)"
                    .ExecuteNonQuery()
                    ' The unique index on fINVNUMCODE makes the twelve-character code a second
                    ' unique identifier, so inserting a code already present fails even though the
                    ' new fINVNUMID differs.
                    .CommandText = "CREATE UNIQUE " & _
                        "          INDEX I_INVNUMCODE " & _
                        "ON FAINVNUM (fINVNUMCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Creates the per-asset lines of an operation with balance, depreciation and expense
        ''' accounts plus their fDEFINC counterparts. FAOPERATIONS and FAINVNUM must exist first,
        ''' with their unique fOPID and fINVNUMID indexes.
        ''' </summary>
        Protected Sub CreateTableFAMoveList()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE FAMOVELIST " & _
                        "(" & _
                            "   fOPID bigint NOT NULL " & _
                            "      CONSTRAINT FK_FAMOVELIST_fOPID FOREIGN KEY " & _
                            "      REFERENCES FAOPERATIONS (fOPID) , " & _
                            "fINVNUMID int NOT NULL " & _
                            "      CONSTRAINT FK_FAMOVELIST_fINVNUMID FOREIGN KEY " & _
                            "      REFERENCES FAINVNUM (fINVNUMID) , " & _
                            "fROWNUM int NOT NULL , " & _
                            "fBALACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fDEPACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fEXPACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fDEFINCBALACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fDEFINCDEPACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fDEFINCEXPACC nvarchar(" & CStr(12) & ") NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    ' The key (fOPID, fINVNUMID) lets each asset appear once per operation.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_FAMOVELIST   ON FAMOVELIST (fOPID, fINVNUMID)"
                    .ExecuteNonQuery()
                    ' A second unique index keeps row numbers distinct within one operation, so a
                    ' line can be found either by asset or by fROWNUM.
                    .CommandText = "CREATE UNIQUE " & _
                        "          INDEX I_OPID          " & _
                        "ON FAMOVELIST (fOPID, fROWNUM)"
                    .ExecuteNonQuery()
                    ' The non-unique fINVNUMID index serves reads of all operations that touch one
                    ' asset.
                    .CommandText = "CREATE " & _
                        "                 INDEX I_INVNUMID      " & _
                        "ON FAMOVELIST (fINVNUMID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates per-asset lines with three money sums, fFINDEPSUM, fTAXDEPSUM and fDEFINCDEPSUM,
        ''' along with the department, employee, expense accounts and the fISOPAMT flag. The foreign
        ''' keys and the three indexes follow the same pattern as FAMOVELIST, with the same order of
        ''' creation needed.
        ''' </summary>
        Protected Sub CreateTableFAAMTList()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE FAAMTLIST " & _
                        "(" & _
                            "   fOPID bigint NOT NULL " & _
                            "      CONSTRAINT FK_FAAMTLIST_fOPID FOREIGN KEY " & _
                            "      REFERENCES FAOPERATIONS (fOPID) , " & _
                            "fINVNUMID int NOT NULL " & _
                            "      CONSTRAINT FK_FAAMTLIST_fINVNUMID FOREIGN KEY " & _
                            "      REFERENCES FAINVNUM (fINVNUMID) , " & _
                            "fROWNUM int NOT NULL , " & _
                            "fISOPAMT bit NOT NULL , " & _
                            "fDEPART nchar(" & CStr(3) & ") NOT NULL , " & _
                            "fEMPLIDRESP int NOT NULL , " & _
                            "fEXPACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fDEFINCEXPACC nvarchar(" & CStr(12) & ") NOT NULL , " & _
                            "fFINDEPSUM money NOT NULL , " & _
                            "fTAXDEPSUM money NOT NULL , " & _
                            "fDEFINCDEPSUM money NOT NULL " & _
                        ") "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_FAAMTLIST    ON FAAMTLIST (fOPID, fINVNUMID)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE " & _
                        "          INDEX I_OPID          " & _
                        "ON FAAMTLIST (fOPID, fROWNUM)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE " & _
                        "                 INDEX I_INVNUMID      " & _
                        "ON FAAMTLIST (fINVNUMID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates per-asset calculation lines in three column groups, FIN, TAX and DEFINC. Each
        ''' group has a data-changed flag, a balance sum, an ISDEPRECIATE flag and a useful life,
        ''' and only FIN and TAX also have a LIQSUM column.
        ''' </summary>
        Protected Sub CreateTableFACalcList()
            Using newCommand As New SqlCommand
                With newCommand
                    .Connection = connection
                    .CommandText = "CREATE TABLE FACALCLIST " & _
                        "(" & _
                            "   fOPID bigint NOT NULL " & _
                            "      CONSTRAINT FK_FACALCLIST_fOPID FOREIGN KEY " & _
                            "      REFERENCES FAOPERATIONS (fOPID) , " & _
                            "fINVNUMID int NOT NULL " & _
                            "      CONSTRAINT FK_FACALCLIST_fINVNUMID FOREIGN KEY " & _
                            "      REFERENCES FAINVNUM (fINVNUMID) , " & _
                            "fROWNUM int NOT NULL , " & _
                            "fFINISDATACHANGED bit NOT NULL , " & _
                            "fFINBALSUM money NOT NULL , " & _
                            "fFINISDEPRECIATE bit NOT NULL , " & _
                            "fFINLIQSUM money NOT NULL , " & _
                            "fFINUSEFULLIFE smallint NOT NULL , " & _
                            "fTAXISDATACHANGED bit NOT NULL , " & _
                            "fTAXBALSUM money NOT NULL , " & _
                            "fTAXISDEPRECIATE bit NOT NULL , " & _
                            "fTAXLIQSUM money NOT NULL , " & _
                            "fTAXUSEFULLIFE smallint NOT NULL , " & _
                            "fDEFINCISDATACHANGED bit NOT NULL , " & _
                            "fDEFINCBALSUM money NOT NULL , " & _
                            "fDEFINCISDEPRECIATE bit NOT NULL , " & _
                            "fDEFINCUSEFULLIFE smallint NOT NULL " & _
                      ") "
                    .ExecuteNonQuery()
                    ' The same three indexes as FAMOVELIST: unique per operation and asset, unique
                    ' per operation and row number, and a non-unique lookup by asset.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX " & _
                        "PK_FACALCLIST   ON FACALCLIST (fOPID, fINVNUMID)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE " & _
                        "          INDEX I_OPID          " & _
                        "ON FACALCLIST (fOPID, fROWNUM)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE " & _
                        "                 INDEX I_INVNUMID      " & _
                        "ON FACALCLIST (fINVNUMID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

#End Region

    End Class
End Namespace
