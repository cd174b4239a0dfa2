' Builds part of a SQL Server schema: accounting draft entries and balances, analytic groups,
' formulas, services with price lists, bank transaction tables, and salary reference and employee
' tables. Each method makes one SqlCommand on the class's shared connection, runs a CREATE TABLE,
' then reuses the same command for one or more CREATE INDEX statements, and disposes it when the
' Using block ends. Several tables declare foreign keys, so the referenced tables (CHARTOFACC,
' CURR, QNTUNIT, SERVICES, DEPARTMENTS) must exist before the dependent method runs;
' CreateSalaryTables fixes that order for the salary group. No method checks whether a table
' already exists, so a repeated call fails at CREATE TABLE with a SqlException and its index
' statements never run. Row identity comes from unique clustered indexes named PK_..., not from
' PRIMARY KEY constraints.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Filters
Imports QuataVik.Core.CommonConstants

Namespace DBManagement
Partial Friend Class DBCreater
    Inherits QuataVik.Core.DBManagement.DBCreaterBase

#Region "Operation functions"
    ''' <summary>
    ''' Creates the draft entry table, where each row pairs a debit side (columns ending in DB) with
    ''' a credit side (ending in CR). The account and currency columns on both sides are foreign
    ''' keys, so CHARTOFACC and CURR must already exist or the CREATE TABLE fails.
    ''' </summary>
    Protected Sub CreateTableDraftEntries()
        Using drftentrsCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With drftentrsCommand
                ' ExecuteNonQuery needs this connection open before the first statement runs, and
                ' the method does not open it.
                .Connection = connection
                ' The lengths are integers joined with &, which VB turns into text, so "nvarchar("
                ' & 12 & ")" becomes nvarchar(12) in the SQL. Every column is NOT NULL, so a draft
                ' entry with no partner or analytic must still store a non-null value there.
                .CommandText = "CREATE TABLE DRAFTENTRIES (" & _
                     "   fACCDB nvarchar(" & 12 & ") NOT NULL " & _
                     "      CONSTRAINT FK_DRAFTENTRIES_fACCDB FOREIGN KEY " & _
                     "      REFERENCES CHARTOFACC (fACC) ," & _
                     " fACCCR nvarchar(" & 12 & ") NOT NULL " & _
                     "      CONSTRAINT FK_DRAFTENTRIES_fACCCR FOREIGN KEY " & _
                     "      REFERENCES CHARTOFACC (fACC) ," & _
                     " fPARTDBID int NOT NULL ," & _
                     " fPARTCRID int NOT NULL ," & _
                     " fANALYTIC1DB nvarchar(" & 12 & ") NOT NULL ," & _
                     " fANALYTIC1CR nvarchar(" & 12 & ") NOT NULL ," & _
                     " fANALYTIC2DB nvarchar(" & 12 & ") NOT NULL ," & _
                     " fANALYTIC2CR nvarchar(" & 12 & ") NOT NULL ," & _
                     " fCURRCODEDB nchar(" & 3 & ") NOT NULL " & _
                     "      CONSTRAINT FK_DRAFTENTRIES_fCURRCODEDB FOREIGN KEY " & _
                     "      REFERENCES CURR (fCUR) ," & _
                     " fCURRCODECR nchar(" & 3 & ") NOT NULL " & _
                     "      CONSTRAINT FK_DRAFTENTRIES_fCURRCODECR FOREIGN KEY " & _
                     "      REFERENCES CURR (fCUR) ," & _
                     " fSUMM money NOT NULL ," & _
                     " fCURSUMM money NOT NULL ," & _
                     " fBASE uniqueidentifier NOT NULL ," & _
                     " fCOMMENT nvarchar(" & 255 & ") NOT NULL ," & _
                     " fOP char(1) NOT NULL ," & _
                     " fTRANS smallint NOT NULL " & _
                     ") "
                ' The table must exist before its index can be built, so the two statements must
                ' run in this order. If this first one throws, the exception leaves the method and
                ' no index is created.
                .ExecuteNonQuery()
                ' The unique key is the pair (fBASE, fTRANS). One base GUID can carry many draft
                ' rows numbered by fTRANS: rows (G, 1) and (G, 2) are accepted, but a second (G,
                ' 1) is rejected.
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_DRAFTENTRIES ON " & _
                    "DRAFTENTRIES (fBASE, fTRANS)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates the balance table: one row per account, partner, two analytics and currency, with
    ''' opening amounts (fINITREM, fINITCURREM) and current amounts (fREM, fCURREM) in both base and
    ''' currency terms. It depends on CHARTOFACC and CURR through its foreign keys.
    ''' </summary>
    Protected Sub CreateTableAccRest()
        Using srctmc As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With srctmc
                .Connection = connection
                ' Because the analytic columns are NOT NULL, a balance with no analytic must use a
                ' non-null placeholder, and equal placeholders then count as equal under the
                ' unique index.
                .CommandText = "CREATE TABLE ACCREST (" & _
                     "   fACC nvarchar(" & 12 & ") NOT NULL " & _
                     "      CONSTRAINT FK_ACCREST_fACC FOREIGN KEY " & _
                     "      REFERENCES CHARTOFACC (fACC) ," & _
                     " fPARTID int NOT NULL ," & _
                     " fANALYTIC1 nvarchar(" & 12 & ") NOT NULL ," & _
                     " fANALYTIC2 nvarchar(" & 12 & ") NOT NULL ," & _
                     " fCUR nchar(" & 3 & ") NOT NULL " & _
                     "      CONSTRAINT FK_ACCREST_fCUR FOREIGN KEY " & _
                     "      REFERENCES CURR (fCUR) ," & _
                     " fINITREM money NOT NULL ," & _
                     " fINITCURREM money NOT NULL ," & _
                     " fREM money NOT NULL ," & _
                     " fCURREM money NOT NULL " & _
                     ") "
                .ExecuteNonQuery()
                ' The clustered key makes each combination of account, partner, both analytics and
                ' currency unique, so a second balance row for the same combination is rejected.
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_ACCREST ON ACCREST (" & _
                    "fACC, fPARTID, fANALYTIC1, fANALYTIC2, fCUR)"
                .ExecuteNonQuery()
                ' This second unique index covers the same five columns with fCUR second. Lookups
                ' by account and currency can then seek on a leading prefix without scanning every
                ' partner and analytic of the account.
                .CommandText = "CREATE UNIQUE           INDEX I_ACCREST1 ON ACCREST (" & _
                    "fACC, fCUR, fPARTID, fANALYTIC1, fANALYTIC2)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates the first analytic group table. Each group has a code, a caption, an accumulative
    ''' flag, a parent code and a path string, which together store a tree. fTS is a SQL Server
    ''' timestamp (rowversion), which the server sets on every insert and update, so inserts must
    ''' not supply it.
    ''' </summary>
    Protected Friend Sub CreateTableAnalyticGroups1()
        Using asgtmc As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With asgtmc
                .Connection = connection
                ' fPARENT is nchar(12), a fixed-length type, while fCODE is nvarchar(12). Any
                ' comparison between the two has to allow for nchar's trailing-space padding.
                .CommandText = "CREATE TABLE ANALYTICGROUPS1 (" & _
                     "   fCODE nvarchar(" & 12 & ") NOT NULL ," & _
                     " fCAPTION nvarchar(" & 255 & ") NOT NULL ," & _
                     " fACCUMULATIVE bit NOT NULL ," & _
                     " fPATH nvarchar(" & 104 & ") NOT NULL ," & _
                     " fPARENT nchar(" & 12 & ") NOT NULL ," & _
                     " fTS timestamp NOT NULL " & _
                     ") "
                .ExecuteNonQuery()
                ' The key is fCODE alone, so a code is unique across the whole table, not only
                ' among the children of one parent.
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_ANALYTICGROUPS1 ON " & _
                    "ANALYTICGROUPS1 (fCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds the second analytic group table with the same columns and key as
    ''' CreateTableAnalyticGroups1, only under the ANALYTICGROUPS2 names. A change to either schema
    ''' has to be made in both methods if the tables are to stay alike.
    ''' </summary>
    Protected Friend Sub CreateTableAnalyticGroups2()
        Using asgtmc As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With asgtmc
                .Connection = connection
                .CommandText = "CREATE TABLE ANALYTICGROUPS2 (" & _
                     "   fCODE nvarchar(" & 12 & ") NOT NULL ," & _
                     " fCAPTION nvarchar(" & 255 & ") NOT NULL ," & _
                     " fACCUMULATIVE bit NOT NULL ," & _
                     " fPATH nvarchar(" & 104 & ") NOT NULL ," & _
                     " fPARENT nchar(" & 12 & ") NOT NULL ," & _
                     " fTS timestamp NOT NULL " & _
                     ") "
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_ANALYTICGROUPS2 ON ANALYTICGROUPS2 (fCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region

#Region "Formuls functions"

    ''' <summary>
    ''' Creates the formula table: a code of up to 20 characters, a caption, and an expression text
    ''' of unlimited length (nvarchar(max)). The clustered index makes each code unique.
    ''' </summary>
    Protected Sub CreateTableFormulas()
        Using tmcr As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With tmcr
                .Connection = connection
                .CommandText = "CREATE TABLE FORMULAS (" & _
                    "   fCODE nvarchar(" & 20 & ") NOT NULL ," & _
                    " fCAPTION nvarchar(" & 50 & ") NOT NULL ," & _
                    " fEXPRESSION nvarchar(max) NOT NULL ," & _
                    " fTS timestamp NOT NULL " & _
                    ") "
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_FORMULAS " & _
                    "ON FORMULAS (fCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region    'Formuls functions

#Region "Services Functions"

    ''' <summary>
    ''' Creates the services catalogue. fUNIT is a foreign key to QNTUNIT, so that table must exist
    ''' first, and SERVPRICELIST later refers to fSERVID here, so this method must run before
    ''' CreateTableServPriceList.
    ''' </summary>
    Protected Sub CreateTableServices()
        Using servicescreatetablecomm As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With servicescreatetablecomm
                .Connection = connection
                ' IDENTITY(100000, 1) makes the server number rows itself: the first insert gets
                ' fSERVID 100000, the next 100001, and so on, so inserts leave fSERVID out. fBODY
                ' is the only nullable text column.
                .CommandText = "CREATE TABLE SERVICES (" & _
                    "   fSERVID int IDENTITY(100000, 1) NOT NULL ," & _
                    " fSERVCODE nvarchar(" & 20 & ") NOT NULL ," & _
                    " fCAPTION nvarchar(" & 200 & ") NOT NULL ," & _
                    " fFULLCAPTION nvarchar(" & 255 & ") NOT NULL ," & _
                    " fUNIT nchar(" & 3 & ") NOT NULL " & _
                    "      CONSTRAINT FK_SERVICES_fUNIT FOREIGN KEY " & _
                    "      REFERENCES QNTUNIT (fCODE) ," & _
                    " fCPACODE nvarchar(" & 10 & ") NOT NULL ," & _
                    " fACC nvarchar(" & 12 & ") NOT NULL ," & _
                    " fBARCODE nvarchar(" & 20 & ") NOT NULL ," & _
                    " fVAT bit NOT NULL ," & _
                    " fEXPORTEDB2B bit NOT NULL ," & _
                    " fBODY nvarchar(" & 3000 & ") NULL ," & _
                    " fTS timestamp NOT NULL " & _
                    ") "
                .ExecuteNonQuery()
                ' The internal id fSERVID is the clustered key. The unique index on the next line
                ' also keeps the user-facing fSERVCODE unique, so two services cannot share a code
                ' even though their ids differ.
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_SERVICES ON SERVICES (fSERVID)"
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE           INDEX I_SERVICES1 ON SERVICES (fSERVCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates the dated service price list. Its foreign keys to SERVICES and CURR mean both tables
    ''' must exist, and a price row can only name a service id that is already stored.
    ''' </summary>
    Protected Sub CreateTableServPriceList()
        Using tmpCreateTableSrvPriceListComm As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With tmpCreateTableSrvPriceListComm
                .Connection = connection
                ' fDATE is smalldatetime, which keeps only minute precision, so two prices set
                ' within the same minute get the same date value.
                .CommandText = "CREATE TABLE SERVPRICELIST (" & _
                    "   fDATE smalldatetime NOT NULL ," & _
                    " fSERVID int NOT NULL " & _
                    "      CONSTRAINT FK_SERVPRICELIST_fSERVID FOREIGN KEY " & _
                    "      REFERENCES SERVICES (fSERVID) ," & _
                    " fTYPE char(1) NOT NULL ," & _
                    " fCUR nchar(" & 3 & ") NOT NULL " & _
                    "      CONSTRAINT FK_SERVPRICELIST_fCUR FOREIGN KEY " & _
                    "      REFERENCES CURR (fCUR) ," & _
                    " fPRICE money NOT NULL ," & _
                    " fTS timestamp NOT NULL " & _
                    ") "
                .ExecuteNonQuery()
                ' At most one price may exist per date, service, price type and currency. For
                ' example, service 100000 may hold type prices in two currencies on one date, but
                ' not two prices for the same type and currency on that date.
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_SERVPRICELIST ON SERVPRICELIST (fDATE, fSERVID, fTYPE, fCUR)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates a table of bank transaction rows, with an account, a debit or credit flag (fDBCR),
    ''' amounts, correspondent details and two nullable GUID links, fDOCID and fMATCHED. The method
    ''' is Private, so only code inside this class can run it.
    ''' </summary>
    Private Sub CreateTableIBTransactions()
        Using ttcr As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With ttcr
                .Connection = connection
                ' fID starts at 1 and the server assigns it on insert. fDOCID and fMATCHED are the
                ' only nullable columns, so a row can be stored before it is linked to anything.
                .CommandText = "CREATE TABLE IBTRANSACTIONS (" & _
                    "   fID  int IDENTITY(1, 1) NOT NULL ," & _
                    " fDATE smalldatetime NOT NULL ," & _
                    " fACCOUNT nvarchar(" & 22 & ") NOT NULL ," & _
                    " fDBCR bit NOT NULL ," & _
                    " fSUMM money NOT NULL ," & _
                    " fCURSUMM money NOT NULL," & _
                    " fCOMMENT nvarchar(" & 140 & ") NOT NULL ," & _
                    " fCORRACCOUNT nvarchar(" & 22 & ") NOT NULL ," & _
                    " fCORRNAME nvarchar(" & 140 & ") NOT NULL ," & _
                    " fDOCNUM nvarchar(" & 6 & ") NOT NULL ," & _
                    " fBANKDOCID nvarchar(" & 20 & ") NOT NULL ," & _
                    " fDOCID uniqueidentifier    NULL ," & _
                    " fMATCHED uniqueidentifier  NULL ," & _
                    " fTS timestamp NOT NULL " & _
                    ") "
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_IBTRANSACTIONS ON IBTRANSACTIONS (fID)"
                .ExecuteNonQuery()
                ' This index and the next one are not unique, so the same date and account, or the
                ' same fDOCID, may appear on many rows. They serve lookups by date range per
                ' account and by linked document.
                .CommandText = "CREATE                  INDEX I_IBTRANSACTIONS1 ON IBTRANSACTIONS (fDATE, fACCOUNT)"
                .ExecuteNonQuery()
                ' fDOCID is nullable, and this plain index accepts any number of rows holding
                ' NULL.
                .CommandText = "CREATE                  INDEX I_IBTRANSACTIONS2 ON IBTRANSACTIONS (fDOCID)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates a second bank transaction table with a direction flag, amount and currency,
    ''' correspondent tax code and bank, and document and transaction identifiers. It is Friend, so
    ''' code elsewhere in the assembly can call it directly.
    ''' </summary>
    Friend Sub CreateTableBankTransactions()
        Using ttcr As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With ttcr
                .Connection = connection
                ' The length of fCORRBANK comes from LenBank() at the moment the SQL is built, and
                ' fCUR has no foreign key here, unlike the currency columns of the draft and
                ' balance tables.
                .CommandText = "CREATE TABLE BANKTRANSACTIONS (" & _
                    "   fID  int IDENTITY(1, 1) NOT NULL ," & _
                    " fDATE smalldatetime NOT NULL ," & _
                    " fACCOUNT nvarchar(" & 22 & ") NOT NULL ," & _
                    " fDIRECTION bit NOT NULL ," & _
                    " fAMOUNT money NOT NULL ," & _
                    " fCUR nchar(" & 3 & ") NOT NULL ," & _
                    " fCOMMENT nvarchar(" & 140 & ") NOT NULL ," & _
                    " fADDITIONALINFO nvarchar(" & 140 & ") NOT NULL ," & _
                    " fCORRACCOUNT nvarchar(" & 22 & ") NOT NULL ," & _
                    " fCORRNAME nvarchar(" & 140 & ") NOT NULL ," & _
                    " fCORRTAXCODE nvarchar(" & 20 & ") NOT NULL ," & _
                    " fCORRBANK nchar(" & LenBank() & ") NOT NULL ," & _
                    " fDOCNUM nvarchar(" & 20 & ") NOT NULL ," & _
                    " fDOCDATE smalldatetime NOT NULL ," & _
                    " fOPCODE nvarchar(" & 5 & ") NOT NULL ," & _
                    " fTRANSACTIONID nvarchar(" & 20 & ") NOT NULL ," & _
                    " fMATCHED uniqueidentifier  NULL ," & _
                    " fTS timestamp NOT NULL " & _
                    ") "
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_BANKTRANSACTIONS ON BANKTRANSACTIONS (fID)"
                .ExecuteNonQuery()
                ' The two non-unique indexes hold the same columns in opposite order. The one led
                ' by fDATE serves date-range queries across accounts, and the one led by fACCOUNT
                ' serves queries for a single account across dates.
                .CommandText = "CREATE INDEX I_BANKTRANSACTIONS1 ON BANKTRANSACTIONS (fDATE, fACCOUNT)"
                .ExecuteNonQuery()
                .CommandText = "CREATE INDEX I_BANKTRANSACTIONS2 ON BANKTRANSACTIONS (fACCOUNT,fDATE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub
#End Region

#Region "Salary"

    ''' <summary>
    ''' Creates the whole salary schema in one sequence. Any step that throws stops the sequence,
    ''' and the tables already created stay, because no transaction wraps the calls. Running it
    ''' again then fails on the first table that already exists.
    ''' </summary>
    Protected Sub CreateSalaryTables()
        ' Departments must be created before CreateTableEmployees, because EMPLOYEES.fDEPARTMENT
        ' has a foreign key to DEPARTMENTS.fCODE.
        CreateTableDepartments()
        CreateTablePositions()
        CreateTableProfessions()

        ' The calls after the reference tables run one by one in this order. Any foreign key
        ' between these tables needs the referenced table to have been created by an earlier call.
        CreateTableEmployees()
        CreateTableIncomeTax()
        CreateTableWTabels()
        CreateTableWFeesHolds()
        CreateTableWOrders()
        CreateTableWEmplDepHI()
        CreateTableWEmplPositionHI()
        CreateTableWEntries()
        CreateTableLocations()
        CreateTableCountries()
        CreateTableWGDocsList()
        CreateTableWGAverageList()
        CreateTableWGFactPeriod()
        CreateTableWGInitAVG()

    End Sub

#Region "SalaryParameters"

    ''' <summary>
    ''' Creates the department lookup with a three-character fixed code. The unique clustered index
    ''' on fCODE is what EMPLOYEES' foreign key needs as its referenced key.
    ''' </summary>
    Protected Sub CreateTableDepartments()
        Using tmr As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With tmr
                .Connection = connection
                .CommandText = "CREATE TABLE DEPARTMENTS (" & _
                    "   fCODE nchar(" & 3 & ") NOT NULL ," & _
                    " fCAPTION nvarchar(" & 50 & ") NOT NULL ," & _
                    " fTS timestamp NOT NULL " & _
                    ") "
                .ExecuteNonQuery()
                ' Without this unique index the FK_EMPLOYEES_fDEPARTMENT constraint could not be
                ' created, since a SQL Server foreign key must reference a primary key or unique
                ' index.
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_DEPARTMENTS " & _
                    "ON DEPARTMENTS (fCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates the position lookup with a three-character code. EMPLOYEES.fPOSITION has the same
    ''' nchar(3) type, but no foreign key ties them together.
    ''' </summary>
    Protected Sub CreateTablePositions()
        Using tmr As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With tmr
                .Connection = connection
                .CommandText = "CREATE TABLE POSITIONS (" & _
                    "   fCODE nchar(" & 3 & ") NOT NULL ," & _
                    " fCAPTION nvarchar(" & 50 & ") NOT NULL ," & _
                    " fTS timestamp NOT NULL " & _
                    ") "
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_POSITIONS " & _
                    "ON POSITIONS (fCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates the profession lookup. Its code is nchar(4), one character wider than the department
    ''' and position codes, matching EMPLOYEES.fPROFESSION.
    ''' </summary>
    Protected Sub CreateTableProfessions()
        Using tmr As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With tmr
                .Connection = connection
                .CommandText = "CREATE TABLE PROFESSIONS (" & _
                    "   fCODE nchar(" & 4 & ") NOT NULL ," & _
                    " fCAPTION nvarchar(" & 50 & ") NOT NULL ," & _
                    " fTS timestamp NOT NULL " & _
                    ") "
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_PROFESSIONS " & _
                    "ON PROFESSIONS (fCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates the country lookup keyed by a three-character code. It has the same nchar(3) width
    ''' as EMPLOYEES.fCOUNTRY2, though no foreign key links them.
    ''' </summary>
    Protected Sub CreateTableCountries()
        Using tmr As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With tmr
                .Connection = connection
                .CommandText = "CREATE TABLE COUNTRIES (" & _
                    "   fCODE nchar(" & 3 & ") NOT NULL ," & _
                    " fCAPTION nvarchar(" & 50 & ") NOT NULL ," & _
                    " fTS timestamp NOT NULL " & _
                    ") "
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_COUNTRIES " & _
                    "ON COUNTRIES (fCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Creates the employee master table: identity, employment dates, department, position,
    ''' personal and identity documents, tax and contribution settings, two addresses, education,
    ''' family members, free text and an optional image. Only fDEPARTMENT has a foreign key, so
    ''' DEPARTMENTS must exist first.
    ''' </summary>
    Protected Sub CreateTableEmployees()
        Using tmce As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With tmce
                .Connection = connection
                ' fEMPLID starts at 100000 and the server assigns it. Date columns such as
                ' fBIRTHDAY and fDATEON are declared without NOT NULL, so their nullability
                ' follows the session's default setting, whereas every column marked NOT NULL
                ' needs a value on insert. fEMPLISN is a required GUID.
                .CommandText = "CREATE TABLE EMPLOYEES (" & _
                     "   fEMPLID int IDENTITY(100000, 1) NOT NULL ," & _
                     " fEMPLCODE nvarchar(" & 12 & ") NOT NULL ," & _
                     " fCAPTION nvarchar(" & 50 & ") NOT NULL ," & _
                     " fBIRTHDAY smalldatetime ," & _
                     " fWGCONTRACT char(" & 1 & ") NOT NULL ," & _
                     " fDATEON smalldatetime ," & _
                     " fINORDERNUM nvarchar(" & 16 & ") NOT NULL ," & _
                     " fDATEOFF smalldatetime ," & _
                     " fOFFORDERNUM nvarchar(" & 16 & ") NOT NULL ," & _
                     " fDEPARTMENT nchar(" & 3 & ") NOT NULL " & _
                     "      CONSTRAINT FK_EMPLOYEES_fDEPARTMENT FOREIGN KEY " & _
                     "      REFERENCES DEPARTMENTS (fCODE) ," & _
                     " fPOSITION nchar(" & 3 & ") NOT NULL ," & _
                     " fPOSITIONSTART smalldatetime ," & _
                     " fPROFESSION nchar(" & 4 & ") NOT NULL ," & _
                     " fSEX char(1) NOT NULL ," & _
                     " fSOCCARDNUM nvarchar(" & 11 & ") NOT NULL ," & _
                     " fPHONE nvarchar(" & 50 & ") NOT NULL ," & _
                     " fMOBILEPHONE nvarchar(" & 50 & ") NOT NULL ," & _
                     " fEMAIL nvarchar(" & 129 & ") NOT NULL ," & _
                     " fIDDOCTYPE char(1) NOT NULL ," & _
                     " fPASSPORT nvarchar(" & 25 & ") NOT NULL ," & _
                     " fGIVEDATE smalldatetime ," & _
                     " fGIVEBY nchar(" & 3 & ") NOT NULL ," & _
                     " fNATIONALITY nvarchar(" & 50 & ") NOT NULL ," & _
                     " fOTHERDOCNUM nvarchar(" & 25 & ") NOT NULL ," & _
                     " fDEPOSITACC nvarchar(" & 22 & ") NOT NULL ," & _
                     " fRESIDENT bit NOT NULL ," & _
                     " fINCOMETAX bit NOT NULL ," & _
                     " fREDUCEPENSION bit NOT NULL ," & _
                     " fSTAMPFEE char(1) NOT NULL ," & _
                     " fSALARYACC nvarchar(" & 12 & ") NOT NULL ," & _
                     " fPARTID int NOT NULL ," & _
                     " fTRADEUNIONPERC smallmoney NOT NULL ," & _
                     " fPARTICIPATION char(1) NOT NULL ," & _
                     " fEMPLOYERPERC smallmoney NOT NULL ," & _
                     " fEMPLOYERSUMM money NOT NULL ," & _
                     " fEMPLOYEESOCIAL bit NOT NULL ," & _
                     " fEMPLOYERSOCIAL bit NOT NULL ," & _
                     " fREGPLACE bit NOT NULL ," & _
                     " fREGION1 nvarchar(" & 7 & ") NOT NULL ," & _
                     " fCOMMUNE1 nvarchar(" & 7 & ") NOT NULL ," & _
                     " fCITY1 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fSTREET1 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fHOUSE1 nvarchar(" & 6 & ") NOT NULL ," & _
                     " fAPT1 nchar(" & 3 & ") NOT NULL ," & _
                     " fREGSAMESTAY bit NOT NULL ," & _
                     " fSTAYPLACE bit NOT NULL ," & _
                     " fCOUNTRY2 nchar(" & 3 & ") NOT NULL ," & _
                     " fREGION2 nvarchar(" & 7 & ") NOT NULL ," & _
                     " fCOMMUNE2 nvarchar(" & 7 & ") NOT NULL ," & _
                     " fCITY2 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fLOCALITY nvarchar(" & 7 & ") NOT NULL ," & _
                     " fSTREET2 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fHOUSE2 nvarchar(" & 6 & ") NOT NULL ," & _
                     " fAPT2 nchar(" & 3 & ") NOT NULL ," & _
                     " fADDRESSLINE1 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fADDRESSLINE2 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fADDRESSLINE3 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fPOSTALNUMBER nvarchar(" & 15 & ") NOT NULL ," & _
                     " fEMPLOYEELANGUAGES nvarchar(" & 200 & ") NOT NULL ," & _
                     " fEDUCATION nvarchar(" & 200 & ") NOT NULL ," & _
                     " fINSTITUTE nvarchar(" & 200 & ") NOT NULL ," & _
                     " fEDUBEGINDATE smalldatetime ," & _
                     " fEDUENDDATE smalldatetime ," & _
                     " fEDUCERTIFICATENUMBER nvarchar(" & 200 & ") NOT NULL ," & _
                     " fMILITARYSERVICE nvarchar(" & 200 & ") NOT NULL ," & _
                     " fMILITARYSERVICEBEGINDATE smalldatetime ," & _
                     " fMILITARYSERVICEENDDATE smalldatetime ," & _
                     " fFAMILYMEMBER1 char(1) NOT NULL ," & _
                     " fFAMILYMEMBERFULLNAME1 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fFAMILYMEMBER2 char(1) NOT NULL ," & _
                     " fFAMILYMEMBERFULLNAME2 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fFAMILYMEMBER3 char(1) NOT NULL ," & _
                     " fFAMILYMEMBERFULLNAME3 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fFAMILYMEMBER4 char(1) NOT NULL ," & _
                     " fFAMILYMEMBERFULLNAME4 nvarchar(" & 50 & ") NOT NULL ," & _
                     " fMARITALSTATUS nvarchar(" & 200 & ") NOT NULL ," & _
                     " fBODY nvarchar(" & 3000 & ") NULL ," & _
                     " fEMPLISN uniqueidentifier NOT NULL ," & _
                     " fTS timestamp NOT NULL ," & _
                     " fIMAGE varbinary(max) NULL " & _
                     ") "
                .ExecuteNonQuery()
                ' The server-assigned fEMPLID is the clustered key, and the unique index on the
                ' next line keeps the user-facing fEMPLCODE unique as well.
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_EMPLOYEES ON EMPLOYEES (fEMPLID)"
                .ExecuteNonQuery()
                ' A second employee with an existing fEMPLCODE is rejected even though it gets a
                ' new fEMPLID.
                .CommandText = "CREATE UNIQUE           INDEX I_EMPLCODE   ON EMPLOYEES (fEMPLCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates the income tax scale. Each row holds an amount threshold (fSUMMA) and a percent,
    ''' tied to a scale date.
    ''' </summary>
    Protected Sub CreateTableIncomeTax()
        Using tmce As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With tmce
                .Connection = connection
                .CommandText = "CREATE TABLE INCOMETAX (" & _
                        "   fID smallint NOT NULL ," & _
                        " fSUMMA money NOT NULL ," & _
                        " fPERCENT smallmoney NOT NULL ," & _
                        " fSCALEDATE SmallDateTime NOT NULL ," & _
                        " fTS timestamp NOT NULL " & _
                        ") "
                .ExecuteNonQuery()
                ' The key (fID, fSCALEDATE) lets the same step numbers repeat for each scale date.
                ' For example, fID 1 can exist for two different dates, but not twice for the same
                ' date.
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_INCOMETAX ON INCOMETAX (fID, fSCALEDATE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates the location lookup with a seven-character code and a one-character type. It has no
    ''' fTS column, so its rows carry no server-set rowversion for change checks.
    ''' </summary>
    Protected Sub CreateTableLocations()
        Using tmce As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With tmce
                .Connection = connection
                ' The code width of 7 matches the fREGION, fCOMMUNE and fLOCALITY columns of
                ' EMPLOYEES, though no foreign key enforces that link.
                .CommandText = "CREATE TABLE LOCATIONS (" & _
                        "   fCODE nvarchar(" & 7 & ") NOT NULL ," & _
                        " fCAPTION nvarchar(" & 50 & ") NOT NULL ," & _
                        " fTYPE char(1) NOT NULL " & _
                        ") "
                .ExecuteNonQuery()
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_LOCATIONS ON LOCATIONS (fCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Creates the work calendar table: a code, a year, an hours figure, one smallint per month, an
    ''' auto-check flag and a version number.
    ''' </summary>
    Protected Sub CreateTableWTabels()
        Using tmcwtb As SqlClient.SqlCommand = New SqlClient.SqlCommand
            With tmcwtb
                .Connection = connection
                ' The twelve fMONTHnn columns store each month as a separate column rather than as
                ' separate rows.
                .CommandText = "CREATE TABLE WTABELS (" & _
                        "   fCODE nchar(" & 2 & ") NOT NULL ," & _
                        " fCAPTION nvarchar(" & 50 & ") NOT NULL ," & _
                        " fYEAR smallint NOT NULL ," & _
                        " fHOURS smallmoney NOT NULL ," & _
                        " fMONTH01 smallint NOT NULL ," & _
                        " fMONTH02 smallint NOT NULL ," & _
                        " fMONTH03 smallint NOT NULL ," & _
                        " fMONTH04 smallint NOT NULL ," & _
                        " fMONTH05 smallint NOT NULL ," & _
                        " fMONTH06 smallint NOT NULL ," & _
                        " fMONTH07 smallint NOT NULL ," & _
                        " fMONTH08 smallint NOT NULL ," & _
                        " fMONTH09 smallint NOT NULL ," & _
                        " fMONTH10 smallint NOT NULL ," & _
                        " fMONTH11 smallint NOT NULL ," & _
                        " fMONTH12 smallint NOT NULL ," & _
                        " fAUTOCHECK bit NOT NULL ," & _
                        " fVERSION smallint NOT NULL ," & _
                        " fTS timestamp NOT NULL " & _
                        ") "
                .ExecuteNonQuery()
                ' The key is fCODE alone, not (fCODE, fYEAR), so each code can hold only one row
                ' whatever its fYEAR. Storing another year under the same code means updating that
                ' row.
                .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_WTABELS ON WTABELS (fCODE)"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region
End Class
End Namespace
