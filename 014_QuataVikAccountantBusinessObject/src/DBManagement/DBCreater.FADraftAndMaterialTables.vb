' Builds part of the SQL Server schema by creating tables and their indexes through the shared
' Me.connection field. Each Create method runs a CREATE TABLE statement and then that table's
' CREATE INDEX statements, in that order, on one disposable SqlCommand. CreateMaterialsTables
' calls a fixed sequence of these creators plus the base class's CreateTableCPACodes. The sequence
' is ordered so that every referenced table and its unique index exist before a foreign key to it
' is declared. No statement checks for existing objects, so each creator can succeed only once
' against a database that lacks its table.
Imports System.Data.SqlClient
Imports QuataVik.Core.DBEngine.ConnectionEngineModule
Imports QuataVik.Core.DBEngine
Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.DBEngine.MultilingualDBManagement

Namespace DBManagement

    Partial Friend Class DBCreater
        Inherits QuataVik.Core.DBManagement.DBCreaterBase

        ''' <summary>
        ''' Creates FAREST, which holds at most one row per fINVNUMID because of its unique
        ''' clustered index; FAINVNUM must already exist with a unique key on fINVNUMID, or the
        ''' inline foreign key fails and the table is not created.
        ''' </summary>
        Protected Sub CreateTableFAREST()
            ' The variable named connection is a SqlCommand, not a connection. Using disposes only
            ' this command at End Using; the connection in Me.connection stays open for the next
            ' creator.
            Using connection As SqlCommand = New SqlCommand
                With connection
                    ' ExecuteNonQuery needs Me.connection to be assigned and open before any
                    ' creator is called; otherwise SqlClient throws before any DDL runs.
                    .Connection = Me.connection
                    ' The length literals are Integers that VB converts to text during
                    ' concatenation, so "nvarchar(" & 12 & ")" becomes nvarchar(12). Every column
                    ' is NOT NULL, so inserts must supply each value or the row is rejected.
                    .CommandText = "CREATE TABLE FAREST ( " & _
                    "  fINVNUMID int NOT NULL " & _
                    "      CONSTRAINT FK_FAREST_fINVNUMID FOREIGN KEY " & _
                    "      REFERENCES FAINVNUM (fINVNUMID) , " & _
                    "fMOVELASTDATE smalldatetime NOT NULL , " & _
                    "fSTATE char(1) NOT NULL , " & _
                    "fDEPART nchar(" & 3 & ") NOT NULL , " & _
                    "fEMPLIDRESP int NOT NULL , " & _
                    "fBALACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fDEPACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fEXPACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fDEFINCBALACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fDEFINCDEPACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fDEFINCEXPACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fFINCALCLASTDATE smalldatetime NOT NULL , " & _
                    "fFINISDEPRECIATE bit NOT NULL , " & _
                    "fFINLIQREM money NOT NULL , " & _
                    "fFINUSEFULLIFE smallint NOT NULL , " & _
                    "fFINBALREM money NOT NULL , " & _
                    "fFINDEPREM money NOT NULL , " & _
                    "fTAXCALCLASTDATE smalldatetime NOT NULL , " & _
                    "fTAXISDEPRECIATE bit NOT NULL , " & _
                    "fTAXLIQREM money NOT NULL , " & _
                    "fTAXUSEFULLIFE smallint NOT NULL , " & _
                    "fTAXBALREM money NOT NULL , " & _
                    "fTAXDEPREM money NOT NULL , " & _
                    "fDEFINCCALCLASTDATE smalldatetime NOT NULL , " & _
                    "fDEFINCISDEPRECIATE bit NOT NULL , " & _
                    "fDEFINCUSEFULLIFE smallint NOT NULL , " & _
                    "fDEFINCBALREM money NOT NULL , " & _
                    "fDEFINCDEPREM money NOT NULL , " & _
                    "fAMTLASTDATE smalldatetime NOT NULL , " & _
                    "fFINFULLDEPREM money NOT NULL , " & _
                    "fTAXFULLDEPREM money NOT NULL , " & _
                    "fDEFINCFULLDEPREM money NOT NULL " & _
                    ") "
                    ' Each ExecuteNonQuery runs and commits on its own here. If the index
                    ' statement below throws, the table stays in place without its index, and
                    ' calling this method again fails on CREATE TABLE because FAREST already
                    ' exists.
                    .ExecuteNonQuery()
                    ' The table has no PRIMARY KEY constraint. This unique clustered index takes
                    ' that role: it rejects a second row with the same fINVNUMID and stores rows
                    ' in fINVNUMID order.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_FAREST " & _
                    "    ON FAREST (fINVNUMID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates FADRAFTMOVELIST, keyed by the pair (fOPID, fINVNUMID), with row numbers that are
        ''' unique within each fOPID; FAOPERATIONS and FAINVNUM must exist first for its two foreign
        ''' keys.
        ''' </summary>
        Protected Sub CreateTableFADraftMoveList()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    ' fOPID is bigint to match the referenced FAOPERATIONS column type; a foreign
                    ' key needs matching column types on both sides.
                    .CommandText = "CREATE TABLE FADRAFTMOVELIST ( " & _
                    "  fOPID bigint NOT NULL " & _
                    "      CONSTRAINT FK_FADRAFTMOVELIST_fOPID FOREIGN KEY " & _
                    "      REFERENCES FAOPERATIONS (fOPID) , " & _
                    "fINVNUMID int NOT NULL " & _
                    "      CONSTRAINT FK_FADRAFTMOVELIST_fINVNUMID FOREIGN KEY " & _
                    "      REFERENCES FAINVNUM (fINVNUMID) , " & _
                    "fROWNUM int NOT NULL , " & _
                    "fBALACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fDEPACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fEXPACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fDEFINCBALACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fDEFINCDEPACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fDEFINCEXPACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fFINISDEPRECIATE bit NOT NULL , " & _
                    "fTAXISDEPRECIATE bit NOT NULL , " & _
                    "fDEFINCISDEPRECIATE bit NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' The composite unique key allows each fINVNUMID at most once per fOPID. For
                    ' example, fOPID 7 may hold fINVNUMID 10 and 11, but a second row for 7 and 10
                    ' is rejected.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_FADRAFTMOVELIST " & _
                    "ON FADRAFTMOVELIST (fOPID, fINVNUMID)"
                    .ExecuteNonQuery()
                    ' The second uniqueness rule makes fROWNUM unique within an fOPID: rows (7, 1)
                    ' and (7, 2) are allowed, but a second (7, 1) is not. SQL Server scopes index
                    ' names to their table, so the name I_OPID can be reused on the other tables.
                    .CommandText = "CREATE UNIQUE           INDEX I_OPID " & _
                    "            ON FADRAFTMOVELIST (fOPID, fROWNUM)"
                    .ExecuteNonQuery()
                    ' Non-unique index led by fINVNUMID, so lookups of every row for one fINVNUMID
                    ' across operations do not scan the clustered key, whose first column is
                    ' fOPID.
                    .CommandText = "CREATE                  INDEX I_INVNUMID " & _
                    "        ON FADRAFTMOVELIST (fINVNUMID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates FADRAFTAMTLIST with the same key, row-number and foreign-key rules as
        ''' FADRAFTMOVELIST, but only the two account columns fEXPACC and fDEFINCEXPACC.
        ''' </summary>
        Protected Sub CreateTableFADraftAMTList()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE FADRAFTAMTLIST ( " & _
                    "  fOPID bigint NOT NULL " & _
                    "      CONSTRAINT FK_FADRAFTAMTLIST_fOPID FOREIGN KEY " & _
                    "      REFERENCES FAOPERATIONS (fOPID) , " & _
                    "fINVNUMID int NOT NULL " & _
                    "      CONSTRAINT FK_FADRAFTAMTLIST_fINVNUMID FOREIGN KEY " & _
                    "      REFERENCES FAINVNUM (fINVNUMID) , " & _
                    "fROWNUM int NOT NULL , " & _
                    "fEXPACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fDEFINCEXPACC nvarchar(" & 12 & ") NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' Same (fOPID, fINVNUMID) uniqueness as the other FADRAFT tables. The unique
                    ' fROWNUM rule and the fINVNUMID lookup index follow.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_FADRAFTAMTLIST " & _
                    "ON FADRAFTAMTLIST (fOPID, fINVNUMID)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE           INDEX I_OPID " & _
                    "           ON FADRAFTAMTLIST (fOPID, fROWNUM)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE                  INDEX I_INVNUMID " & _
                    "       ON FADRAFTAMTLIST (fINVNUMID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates FADRAFTCALCLIST, keyed and indexed like FADRAFTMOVELIST. It carries flag,
        ''' smallint and money columns for each of the FIN, TAX and DEFINC column groups; the DEFINC
        ''' group has no LIQSUM column.
        ''' </summary>
        Protected Sub CreateTableFADraftCalcList()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE FADRAFTCALCLIST ( " & _
                    "  fOPID bigint NOT NULL " & _
                    "      CONSTRAINT FK_FADRAFTCALCLIST_fOPID FOREIGN KEY " & _
                    "      REFERENCES FAOPERATIONS (fOPID) , " & _
                    "fINVNUMID int NOT NULL " & _
                    "      CONSTRAINT FK_FADRAFTCALCLIST_fINVNUMID FOREIGN KEY " & _
                    "      REFERENCES FAINVNUM (fINVNUMID) , " & _
                    "fROWNUM int NOT NULL , " & _
                    "fFINISDEPRECIATE bit NOT NULL , " & _
                    "fFINUSEFULLIFE smallint NOT NULL , " & _
                    "fFINLIQSUM money NOT NULL , " & _
                    "fTAXISDEPRECIATE bit NOT NULL , " & _
                    "fTAXUSEFULLIFE smallint NOT NULL , " & _
                    "fTAXLIQSUM money NOT NULL , " & _
                    "fDEFINCISDEPRECIATE bit NOT NULL , " & _
                    "fDEFINCUSEFULLIFE smallint NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' Unique clustered pair index: one row per fINVNUMID within each fOPID, stored
                    ' in fOPID order.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_FADRAFTCALCLIST " & _
                    "ON FADRAFTCALCLIST (fOPID, fINVNUMID)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE           INDEX I_OPID " & _
                    "            ON FADRAFTCALCLIST (fOPID, fROWNUM)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE                  INDEX I_INVNUMID " & _
                    "        ON FADRAFTCALCLIST (fINVNUMID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates FADRAFT5DOCS. Unlike the other FADRAFT tables it has no fROWNUM column, so
        ''' uniqueness rests only on (fOPID, fINVNUMID) and no I_OPID index is built.
        ''' </summary>
        Protected Sub CreateTableFADraft5Docs()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE FADRAFT5DOCS ( " & _
                    "  fOPID bigint NOT NULL " & _
                    "      CONSTRAINT FK_FADRAFT5DOCS_fOPID FOREIGN KEY " & _
                    "      REFERENCES FAOPERATIONS (fOPID) , " & _
                    "fINVNUMID int NOT NULL " & _
                    "      CONSTRAINT FK_FADRAFT5DOCS_fINVNUMID FOREIGN KEY " & _
                    "      REFERENCES FAINVNUM (fINVNUMID) , " & _
                    "fFINNEWBALSUM money NOT NULL , " & _
                    "fFINNEWISDEPRECIATE bit NOT NULL , " & _
                    "fFINNEWUSEFULLIFE smallint NOT NULL , " & _
                    "fFINNEWLIQSUM money NOT NULL , " & _
                    "fFINNEWDEPSUM money NOT NULL , " & _
                    "fTAXNEWBALSUM money NOT NULL , " & _
                    "fTAXNEWISDEPRECIATE bit NOT NULL , " & _
                    "fTAXNEWUSEFULLIFE smallint NOT NULL , " & _
                    "fTAXNEWLIQSUM money NOT NULL , " & _
                    "fTAXNEWDEPSUM money NOT NULL , " & _
                    "fDEFINCNEWBALSUM money NOT NULL , " & _
                    "fDEFINCNEWISDEPRECIATE bit NOT NULL , " & _
                    "fDEFINCNEWUSEFULLIFE smallint NOT NULL , " & _
                    "fDEFINCNEWDEPSUM money NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_FADRAFT5DOCS " & _
                    "ON FADRAFT5DOCS (fOPID, fINVNUMID)"
                    .ExecuteNonQuery()
                    ' Only a lookup index on fINVNUMID follows the clustered key; there is no
                    ' second uniqueness rule for this table.
                    .CommandText = "CREATE                  INDEX I_INVNUMID " & _
                    "     ON FADRAFT5DOCS (fINVNUMID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the material-related tables in dependency order. MATERIALS comes before every
        ''' table that references fMTID, STORAGE and PARTIES come before MTHI, and QNTUNIT, CURR,
        ''' PARTNERS and CHARTOFACC must already exist because this sequence does not create them. A
        ''' failure stops the sequence at that call, leaving the earlier tables in place.
        ''' </summary>
        Protected Sub CreateMaterialsTables()
            ' Runs first because MTCOMPLECTS, MTPRICELIST, PARTIES, MTHI and QWPARTIES all declare
            ' foreign keys to MATERIALS.fMTID.
            CreateTableMaterials()
            CreateTableMaterGrp()
            ' Called through MyBase, so the base class's version runs even if this class defines a
            ' method of the same name.
            MyBase.CreateTableCPACodes()
            ' Needs MATERIALS and its unique index PK_MATERIALS for the fMTDESTID foreign key.
            CreateTableMTComplects()
            CreateTableMTPriceList()
            ' Must run before CreateTableMTHI, whose fSTORAGE foreign key references
            ' STORAGE.fCODE.
            CreateTableStorage()
            ' Requires an existing PARTNERS table with a unique key on fPARTID.
            CreateTablePARTNERSMT()
            ' Must precede CreateTableMTHI, whose table-level foreign key references the PARTIES
            ' pair (fPARTYBASE, fPARTYROW).
            CreateTablePARTIES()
            CreateTableMTHI()
            CreateTableSALES()
            CreateTableQWPARTIES()
            CreateTableQWHI()
        End Sub

        ''' <summary>
        ''' Creates QNTUNIT keyed by fCODE. This method is not part of the CreateMaterialsTables
        ''' sequence, yet it must run before CreateTableMaterials, whose fUNIT foreign key
        ''' references QNTUNIT.fCODE.
        ''' </summary>
        Protected Sub CreateTableQntUnit()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    ' A timestamp (rowversion) column is set by the server on every insert and
                    ' update, so inserts must leave fTS out of their column list.
                    .CommandText = "CREATE TABLE QNTUNIT ( " & _
                    "  fCODE nchar(" & 3 & ") NOT NULL , " & _
                    "fCAPTION nvarchar(" & 50 & ") NOT NULL , " & _
                    "fBRIEF nchar(" & 6 & ") NOT NULL , " & _
                    "fFRACTION bit NOT NULL , " & _
                    "fUNITID smallint NOT NULL , " & _
                    "fTS timestamp NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' Because there is no PRIMARY KEY constraint, this unique index is what lets
                    ' MATERIALS declare a foreign key to fCODE, and it must exist before that
                    ' table is created.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_QNTUNIT " & _
                    "ON QNTUNIT (fCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates MATERIALS with an identity key and a unique material code. It requires QNTUNIT
        ''' (with PK_QNTUNIT) to exist for the fUNIT foreign key.
        ''' </summary>
        Protected Sub CreateTableMaterials()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    ' IDENTITY(100000, 1) makes the server assign fMTID: the first insert gets
                    ' 100000, the next 100001, and so on. Inserts must not supply it. fDESCR has a
                    ' default, so inserts may omit it; fBODY and fIMAGE are the only nullable
                    ' columns.
                    .CommandText = "CREATE TABLE MATERIALS ( " & _
                    "  fMTID int IDENTITY(100000, 1) NOT NULL , " & _
                    "fMTCODE nvarchar(" & 20 & ") NOT NULL , " & _
                    "fCAPTION nvarchar(" & 200 & ") NOT NULL , " & _
                    "fFULLCAPTION nvarchar(" & 255 & ") NOT NULL , " & _
                    "fUNIT nchar(" & 3 & ") NOT NULL " & _
                    "      CONSTRAINT FK_MATERIALS_fUNIT FOREIGN KEY " & _
                    "      REFERENCES QNTUNIT (fCODE) , " & _
                    "fGROUP nchar(" & 5 & ") NOT NULL , " & _
                    "fCPACODE nvarchar(" & 10 & ") NOT NULL , " & _
                    "fACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fEXPMETHOD char(1) NOT NULL , " & _
                    "fDESCR nvarchar(" & 255 & ") NOT NULL DEFAULT '' , " & _
                    "fBARCODE nvarchar(" & 20 & ") NOT NULL , " & _
                    "fEXTERNALCODE nvarchar(" & 20 & ") NOT NULL , " & _
                    "fVAT bit NOT NULL , " & _
                    "fMINQTY money NOT NULL , " & _
                    "fMAXQTY money NOT NULL , " & _
                    "fCOEFF smallmoney NOT NULL , " & _
                    "fECOFEERATE smallmoney NOT NULL , " & _
                    "fEXPORTEDB2B bit NOT NULL , " & _
                    "fBODY nvarchar(" & 3000 & ") NULL , " & _
                    "fINCOMEACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fRETAILINCOMEACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fEXPENSEACC nvarchar(" & 12 & ") NOT NULL , " & _
                    "fTS timestamp NOT NULL , " & _
                    "fIMAGE varbinary(max) NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' Clustered on the identity column, so new rows are appended in fMTID order.
                    ' This unique index is what the foreign keys of later tables reference.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MATERIALS " & _
                    "ON MATERIALS (fMTID)"
                    .ExecuteNonQuery()
                    ' Rejects two materials with the same fMTCODE, independently of the
                    ' server-assigned fMTID.
                    .CommandText = "CREATE UNIQUE           INDEX I_MATERIALS1 " & _
                    "ON MATERIALS (fMTCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Declared Protected Friend, so code anywhere in this assembly can call it as well as
        ''' derived classes. It requires PARTNERS with a unique fPARTID. fITEMID has no foreign key,
        ''' so its values are not checked against any table.
        ''' </summary>
        Friend Protected Sub CreateTablePARTNERSMT()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE PARTNERSMT ( " & _
                    "  fPARTID int NOT NULL " & _
                    "      CONSTRAINT FK_PARTNERSMT_fPARTID FOREIGN KEY " & _
                    "      REFERENCES PARTNERS (fPARTID) , " & _
                    "fTYPE char(1) NOT NULL , " & _
                    "fPARTITEMCODE nvarchar(" & 60 & ") NOT NULL , " & _
                    "fPARTITEMCAPTION nvarchar(" & 150 & ") NOT NULL , " & _
                    "fPARTITEMUNIT nchar(" & 3 & ")  NOT NULL , " & _
                    "fPARTITEMUNITID smallint NOT NULL , " & _
                    "fPARTITEMUNITNAME nvarchar(" & 50 & ")  NOT NULL , " & _
                    "fCOEFF smallmoney NOT NULL , " & _
                    "fITEMID int NOT NULL , " & _
                    "fTS timestamp NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' One row per partner, partner item code and partner unit. The same
                    ' fPARTITEMCODE may repeat for a partner only under a different fPARTITEMUNIT.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_PARTNERSMT " & _
                    "ON PARTNERSMT (fPARTID, fPARTITEMCODE, fPARTITEMUNIT)"
                    .ExecuteNonQuery()
                    ' Non-unique index for finding every partner mapping by fITEMID, which is not
                    ' part of the clustered key.
                    .CommandText = "CREATE                  INDEX I_PARTNERSMT1 " & _
                    "ON PARTNERSMT (fITEMID)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE                  INDEX I_PARTNERSMT2 " & _
                    "ON PARTNERSMT (fPARTID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates MATERGRP keyed by fCODE. fPARENT has the same nchar(5) type as fCODE but no
        ''' foreign key, so parent codes are not checked by the database.
        ''' </summary>
        Protected Sub CreateTableMaterGrp()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE MATERGRP ( " & _
                    "  fCODE nchar(" & 5 & ") NOT NULL , " & _
                    "fCAPTION nvarchar(" & 50 & ") NOT NULL , " & _
                    "fPATH nvarchar(" & 48 & ") NOT NULL , " & _
                    "fPARENT nchar(" & 5 & ") NOT NULL , " & _
                    "fTS timestamp NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' Unique on fCODE, so each group code can occur only once.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MATERGRP " & _
                    "ON MATERGRP (fCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates MTCOMPLECTS. Only fMTDESTID is checked against MATERIALS; fMTSOURCEID has no
        ''' foreign key.
        ''' </summary>
        Protected Sub CreateTableMTComplects()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE MTCOMPLECTS ( " & _
                    "  fMTDESTID int NOT NULL " & _
                    "      CONSTRAINT FK_MTCOMPLECTS_fMTDESTID FOREIGN KEY " & _
                    "      REFERENCES MATERIALS (fMTID) , " & _
                    "fMTSOURCEID int NOT NULL , " & _
                    "fQTY money NOT NULL , " & _
                    "fCOMPLECTQTY money NOT NULL , " & _
                    "fSUMMPART money NOT NULL , " & _
                    "fTYPE char(1) NOT NULL , " & _
                    "fTS timestamp NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' For one fMTDESTID and fTYPE, each fMTSOURCEID can appear once: (100000, 'A',
                    ' 100001) and (100000, 'B', 100001) may coexist, but a repeat of either is
                    ' rejected.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTCOMPLECTS " & _
                    "ON MTCOMPLECTS (fMTDESTID, fTYPE, fMTSOURCEID)"
                    .ExecuteNonQuery()
                    ' Puts fTYPE and fMTSOURCEID first, so searches by source do not scan the
                    ' clustered key, which leads with fMTDESTID.
                    .CommandText = "CREATE                  INDEX I_MTCOMPLECTS " & _
                    "  ON MTCOMPLECTS (fTYPE, fMTSOURCEID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates MTPRICELIST, which needs MATERIALS and CURR to exist for its two foreign keys.
        ''' </summary>
        Protected Sub CreateTableMTPriceList()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE MTPRICELIST ( " & _
                    "  fDATE smalldatetime NOT NULL , " & _
                    "fMTID int NOT NULL " & _
                    "      CONSTRAINT FK_MTPRICELIST_fMTID FOREIGN KEY " & _
                    "      REFERENCES MATERIALS (fMTID) , " & _
                    "fTYPE char(1) NOT NULL , " & _
                    "fCUR nchar(" & 3 & ") NOT NULL " & _
                    "      CONSTRAINT FK_MTPRICELIST_fCUR FOREIGN KEY " & _
                    "      REFERENCES CURR (fCUR) , " & _
                    "fPRICE money NOT NULL , " & _
                    "fTS timestamp NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' One price per date, material, type and currency. Because fDATE leads the
                    ' key, rows are stored in date order. smalldatetime keeps only whole minutes,
                    ' so two dates within the same minute collide on this key.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTPRICELIST " & _
                    "ON MTPRICELIST (fDATE, fMTID, fTYPE, fCUR)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates STORAGE keyed by fCODE. Nothing in the schema limits how many rows have fDEFAULT
        ''' set.
        ''' </summary>
        Protected Sub CreateTableStorage()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE STORAGE ( " & _
                    "  fCODE nchar(" & 3 & ") NOT NULL , " & _
                    "fCAPTION nvarchar(" & 50 & ") NOT NULL , " & _
                    "fRESPONS nvarchar(" & 50 & ") NOT NULL , " & _
                    "fADDRESS nvarchar(" & 255 & ") NOT NULL , " & _
                    "fDEFAULT bit NOT NULL , " & _
                    "fTS timestamp NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' The unique index on fCODE is what MTHI's fSTORAGE foreign key references, so
                    ' it must exist before CreateTableMTHI runs.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_STORAGE " & _
                    "ON STORAGE (fCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates PARTIES, keyed by (fPARTYBASE, fPARTYROW). Only fMTID is checked against another
        ''' table; fPARTID and the fGLOBALPARTY columns have no foreign key.
        ''' </summary>
        Protected Sub CreateTablePARTIES()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE PARTIES ( " & _
                    "  fDATE smalldatetime NOT NULL , " & _
                    "fPARTYBASE uniqueidentifier NOT NULL , " & _
                    "fPARTYROW int NOT NULL , " & _
                    "fMTID int NOT NULL " & _
                    "      CONSTRAINT FK_PARTIES_fMTID FOREIGN KEY " & _
                    "      REFERENCES MATERIALS (fMTID) , " & _
                    "fPARTID int NOT NULL , " & _
                    "fCOST money NOT NULL , " & _
                    "fCOSTVAT money NOT NULL , " & _
                    "fVAT bit NOT NULL , " & _
                    "fGLOBALPARTYBASE uniqueidentifier NOT NULL , " & _
                    "fGLOBALPARTYROW int NOT NULL , " & _
                    "fTRANS smallint NOT NULL , " & _
                    "fEXPIREDDATE smalldatetime NOT NULL , " & _
                    "fEXPDATEDOCISN uniqueidentifier NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' A GUID-plus-row key: many rows can share one fPARTYBASE if their fPARTYROW
                    ' values differ. This index must exist before MTHI is created.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_PARTIES " & _
                    "ON PARTIES (fPARTYBASE, fPARTYROW)"
                    .ExecuteNonQuery()
                    ' Both secondary indexes lead with fMTID. One orders a material's rows by
                    ' fDATE, the other by fEXPIREDDATE.
                    .CommandText = "CREATE                  INDEX I_PARTIES1 " & _
                    "ON PARTIES (fMTID, fDATE)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE                  INDEX I_EXPIREDDATE " & _
                    "ON PARTIES (fMTID, fEXPIREDDATE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates MTHI, which references MATERIALS, STORAGE, CHARTOFACC, CURR and PARTIES, so all
        ''' five must exist with unique keys on the referenced columns first.
        ''' </summary>
        Protected Sub CreateTableMTHI()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    ' The foreign key to PARTIES spans two columns, so it is written as a
                    ' table-level constraint at the end of the column list. Every MTHI row must
                    ' match an existing (fPARTYBASE, fPARTYROW) pair. fORDERNUM defaults to 0 when
                    ' an insert omits it.
                    .CommandText = "CREATE TABLE MTHI ( " & _
                    "  fPARTYBASE uniqueidentifier NOT NULL , " & _
                    "fPARTYROW int NOT NULL , " & _
                    "fDATE smalldatetime NOT NULL , " & _
                    "fORDERNUM int NOT NULL DEFAULT 0 , " & _
                    "fMTID int NOT NULL " & _
                    "      CONSTRAINT FK_MTHI_fMTID FOREIGN KEY " & _
                    "      REFERENCES MATERIALS (fMTID) , " & _
                    "fSTORAGE nchar(" & 3 & ") NOT NULL " & _
                    "      CONSTRAINT FK_MTHI_fSTORAGE FOREIGN KEY " & _
                    "      REFERENCES STORAGE (fCODE) , " & _
                    "fACC nvarchar(" & 12 & ") NOT NULL " & _
                    "      CONSTRAINT FK_MTHI_fACC FOREIGN KEY " & _
                    "      REFERENCES CHARTOFACC (fACC) , " & _
                    "fANALYTIC1 nvarchar(" & 12 & ") NOT NULL , " & _
                    "fANALYTIC2 nvarchar(" & 12 & ") NOT NULL , " & _
                    "fQTY money NOT NULL , " & _
                    "fCOSTSUMM money NOT NULL , " & _
                    "fCOSTVATSUMM money NOT NULL , " & _
                    "fSUMM money NOT NULL , " & _
                    "fVATSUMM money NOT NULL , " & _
                    "fCUR nchar(" & 3 & ") NOT NULL " & _
                    "      CONSTRAINT FK_MTHI_fCUR FOREIGN KEY " & _
                    "      REFERENCES CURR (fCUR) , " & _
                    "fCURCOSTSUMM money NOT NULL , " & _
                    "fCURSUMM money NOT NULL , " & _
                    "fDBCR bit NOT NULL , " & _
                    "fBASE uniqueidentifier NOT NULL , " & _
                    "fTRANS smallint NOT NULL , " & _
                    "fROWID int NOT NULL , " & _
                    "fDOCNUM nvarchar(" & 13 & ") NOT NULL , " & _
                    "fCOMMENT nvarchar(" & 255 & ") NOT NULL , " & _
                    "fUSERID smallint NOT NULL , " & _
                    "fOP char(1) NOT NULL , " & _
                    "fPARTIDCOROBJECT int NOT NULL , " & _
                    "fOTHERCOROBJECT nvarchar(" & 12 & ") NOT NULL , " & _
                    "    CONSTRAINT FK_MTHI_PARTY FOREIGN KEY(fPARTYBASE,fPARTYROW) " & _
                    "      REFERENCES PARTIES (fPARTYBASE,fPARTYROW) " & _
                    ") "
                    .ExecuteNonQuery()
                    ' MTHI has no clustered or unique index, so it is stored as a heap and
                    ' identical rows are accepted. All three indexes only speed up lookups: by
                    ' party and date, by storage, material and date, and by fBASE and fTRANS.
                    .CommandText = "CREATE              INDEX I_MTHI1 " & _
                    "ON MTHI (fPARTYBASE, fPARTYROW, fDATE)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE              INDEX I_MTHI2 " & _
                    "ON MTHI (fSTORAGE, fMTID, fDATE)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE              INDEX I_MTHI3 " & _
                    "ON MTHI (fBASE, fTRANS)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates SALES. Only fCUR has a foreign key; fITEMID, fSTORAGE and the party columns are
        ''' not checked against other tables, unlike the matching columns in MTHI.
        ''' </summary>
        Protected Sub CreateTableSALES()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE SALES ( " & _
                    "  fPARTYBASE uniqueidentifier NOT NULL , " & _
                    "fPARTYROW int NOT NULL , " & _
                    "fDATE smalldatetime NOT NULL , " & _
                    "fITEMTYPE char(1) NOT NULL , " & _
                    "fITEMID int NOT NULL , " & _
                    "fSTORAGE nchar(" & 3 & ") NOT NULL , " & _
                    "fANALYTIC1 nvarchar(" & 12 & ") NOT NULL , " & _
                    "fANALYTIC2 nvarchar(" & 12 & ") NOT NULL , " & _
                    "fQTY money NOT NULL , " & _
                    "fCOSTSUMM money NOT NULL , " & _
                    "fCOSTVATSUMM money NOT NULL , " & _
                    "fSUMM money NOT NULL , " & _
                    "fVATSUMM money NOT NULL , " & _
                    "fCUR nchar(" & 3 & ") NOT NULL " & _
                    "      CONSTRAINT FK_SALES_fCUR FOREIGN KEY " & _
                    "      REFERENCES CURR (fCUR) , " & _
                    "fCURSUMM money NOT NULL , " & _
                    "fDBCR bit NOT NULL , " & _
                    "fBASE uniqueidentifier NOT NULL , " & _
                    "fTRANS smallint NOT NULL , " & _
                    "fROWID int NOT NULL , " & _
                    "fOP char(1) NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' Like MTHI, SALES has no unique or clustered index, so duplicate rows are
                    ' allowed. These indexes serve lookups by item and date, and by fBASE and
                    ' fTRANS.
                    .CommandText = "CREATE              INDEX I_SALES1 " & _
                    "ON SALES (fITEMID, fDATE)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE              INDEX I_SALES2 " & _
                    "ON SALES (fBASE, fTRANS)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates QWPARTIES with the same columns as PARTIES except fEXPIREDDATE and
        ''' fEXPDATEDOCISN. It needs MATERIALS to exist for the fMTID foreign key.
        ''' </summary>
        Protected Sub CreateTableQWPARTIES()
            Using connection As SqlCommand = New SqlCommand
                With connection
                    .Connection = Me.connection
                    .CommandText = "CREATE TABLE QWPARTIES ( " & _
                    "  fDATE smalldatetime NOT NULL , " & _
                    "fPARTYBASE uniqueidentifier NOT NULL , " & _
                    "fPARTYROW int NOT NULL , " & _
                    "fMTID int NOT NULL " & _
                    "      CONSTRAINT FK_QWPARTIES_fMTID FOREIGN KEY " & _
                    "      REFERENCES MATERIALS (fMTID) , " & _
                    "fPARTID int NOT NULL , " & _
                    "fCOST money NOT NULL , " & _
                    "fCOSTVAT money NOT NULL , " & _
                    "fVAT bit NOT NULL , " & _
                    "fGLOBALPARTYBASE uniqueidentifier NOT NULL , " & _
                    "fGLOBALPARTYROW int NOT NULL , " & _
                    "fTRANS smallint NOT NULL " & _
                    ") "
                    .ExecuteNonQuery()
                    ' Uniqueness on (fPARTYBASE, fPARTYROW) follows the same pair rule as PARTIES,
                    ' and a secondary index orders each material's rows by fDATE.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_QWPARTIES " & _
                    "ON QWPARTIES (fPARTYBASE, fPARTYROW)"
                    .ExecuteNonQuery()
                    .CommandText = "CREATE                  INDEX I_QWPARTIES1 " & _
                    "ON QWPARTIES (fMTID, fDATE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

    End Class

End Namespace
