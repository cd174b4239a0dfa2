' Creates the SQL Server tables and indexes for per-document line lists, plus a QWHI table whose
' rows tie a QWPARTIES party to a date, material, department, employee and currency. It is one
' part of the partial DBCreater class, which derives from DBCreaterBase. Each builder method opens
' a short-lived SqlCommand on the inherited Connection, runs one CREATE TABLE and then reuses that
' same command for the CREATE INDEX statements that depend on it. CreateNewListsTables calls a
' fixed sequence of these builders. Foreign keys point at MATERIALS, EMPLOYEES, SERVICES, FAINVNUM
' and other tables, so those must exist before the matching builder runs.
Imports QuataVik.Accountant.BusinessObjects.DBManagement
Imports QuataVik.Core.AccountantCommon.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.BusinessObjects.Localization
Imports System.Data.SqlClient

Namespace DBManagement
    Partial Friend Class DBCreater
        Inherits DBCreaterBase

#Region "Qw"

        ''' <summary>
        ''' Builds QWHI, a history table keyed by party (fPARTYBASE, fPARTYROW). It has five foreign
        ''' keys, so MATERIALS, FADEPARTMENTS, EMPLOYEES, CURR and QWPARTIES must already exist, or
        ''' the CREATE TABLE fails with a SqlException.
        ''' </summary>
        Protected Sub CreateTableQWHI()
            ' Using disposes only the command, even when ExecuteNonQuery throws. The shared
            ' Connection stays open for whichever builder runs next.
            Using command = New SqlCommand()
                With command
                    ' Connection comes from DBCreaterBase and must already be open, because
                    ' SqlCommand.ExecuteNonQuery throws InvalidOperationException on a closed
                    ' connection.
                    .Connection = Connection

                    ' The table has no primary key or clustered index, so it is stored as a heap.
                    ' The closing composite constraint only works if (fPARTYBASE, fPARTYROW) is a
                    ' primary key or unique key on QWPARTIES, since SQL Server accepts foreign
                    ' keys only against such keys. The DEFAULT 0 on fORDERNUM lets inserts leave
                    ' that column out. fOP is the one non-Unicode char column here; every other
                    ' text column is nchar or nvarchar.
                    .CommandText = "CREATE TABLE QWHI " +
                                     "(   fPARTYBASE uniqueidentifier NOT NULL , " +
                                     "fPARTYROW int NOT NULL , " +
                                     "fDATE smalldatetime NOT NULL , " +
                                     "fORDERNUM int NOT NULL DEFAULT 0 , " +
                                     "fMTID int NOT NULL " +
                                     "      CONSTRAINT FK_QWHI_fMTID FOREIGN KEY " +
                                     "      REFERENCES MATERIALS (fMTID) , " +
                                     "fFADEPARTMENT nchar(3) NOT NULL " +
                                     "      CONSTRAINT FK_QWHI_fFADEPARTMENT FOREIGN KEY " +
                                     "      REFERENCES FADEPARTMENTS (fCODE) , " +
                                     "fEMPLID int NOT NULL " +
                                     "      CONSTRAINT FK_QWHI_fEMPLOYEE FOREIGN KEY " +
                                     "      REFERENCES EMPLOYEES (fEMPLID) , " +
                                     "fQTY money NOT NULL , " +
                                     "fCOSTSUMM money NOT NULL , " +
                                     "fSUMM money NOT NULL , " +
                                     "fCUR nchar(3) NOT NULL " +
                                     "      CONSTRAINT FK_QWHI_fCUR FOREIGN KEY " +
                                     "      REFERENCES CURR (fCUR) , " +
                                     "fCURCOSTSUMM money NOT NULL , " +
                                     "fCURSUMM money NOT NULL , " +
                                     "fDBCR bit NOT NULL , " +
                                     "fBASE uniqueidentifier NOT NULL , " +
                                     "fROWID int NOT NULL , " +
                                     "fDOCNUM nvarchar(13) NOT NULL , " +
                                     "fCOMMENT nvarchar(255) NOT NULL , " +
                                     "fTRANS smallint NOT NULL , " +
                                     "fUSERID smallint NOT NULL , " +
                                     "fOP char(3) NOT NULL , " +
                                     "fPARTIDCOROBJECT int NOT NULL , " +
                                     "fOTHERCOROBJECT nchar(3) NOT NULL , " +
                                     "    CONSTRAINT FK_QWHI_PARTY FOREIGN KEY(fPARTYBASE,fPARTYROW) " +
                                     "      REFERENCES QWPARTIES (fPARTYBASE,fPARTYROW) ) "
                    ' The table must exist before either index can be created. If QWHI already
                    ' exists, this call throws and neither index is attempted, because nothing
                    ' here checks for existing objects.
                    .ExecuteNonQuery()
                    ' SQL Server does not index foreign-key columns on its own. This non-unique
                    ' index leads with the party pair used by FK_QWHI_PARTY and then fDATE, so
                    ' lookups by party, or by party and date range, can seek instead of scanning
                    ' the heap. Many rows for the same party and date are allowed.
                    .CommandText = "CREATE              INDEX I_QWHI1 ON QWHI (fPARTYBASE, fPARTYROW, fDATE)"
                    .ExecuteNonQuery()
                    ' A second non-unique index, for lookups by fBASE alone or by fBASE together
                    ' with fTRANS. Rows that share both values are still accepted.
                    .CommandText = "CREATE              INDEX I_QWHI2 ON QWHI (fBASE, fTRANS)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

#End Region

#Region "Lists"

        ''' <summary>
        ''' Runs the list-table builders one after another on the same open connection. The first
        ''' SqlException stops the sequence, and tables already created stay in the database.
        ''' Re-running on the same database fails at the first table that already exists.
        ''' </summary>
        Protected Sub CreateNewListsTables()
            CreateTableMTIncomeList()
            CreateTableMTIncomeRemList()
            CreateTableMTImportDeclarationList()
            CreateTableMTImportDeclarationSummsList()
            CreateTableMTExpenseList()
            CreateTableMTMoveList()
            CreateTableInvoiceList()
            CreateTableMTRetFromCustList()
            CreateTableMTComplectationList()
            CreateTableMTDecomplectationList()
            CreateTableMTStockTakingList()
            CreateTableMTOverheadExpList()
            CreateTableMTExpDraftList()
            CreateTableFAStockTakingListAndFASurplusList()
            CreateTableReceivedServiceList()

            ' None of the list tables created here references another list table, so reordering
            ' these calls does not break any constraint. The order only decides which tables exist
            ' if a call fails partway through.
            CreateTableBaseDocList()
            CreateTableGroupRevaluationList()
            CreateTableReceivedTaxInvoiceList()
            CreateTableMTRevaluationList()
            CreateTableMTVATCorrectionList()
            CreateTableQWExpDraftList()
            CreateTableQWIncomeRemList()
        End Sub

        ''' <summary>
        ''' Builds MTINCOMELIST, with one row per document line. The document is fISN and the line
        ''' is fROWID. Only MATERIALS must already exist.
        ''' </summary>
        Protected Sub CreateTableMTIncomeList()
            Using command = New SqlCommand()
                With command
                    .Connection = Connection
                    ' money keeps four decimal places. fDISCOUNT is smallmoney, which is limited
                    ' to ±214,748.3648, so storing 300000 raises an arithmetic overflow error on
                    ' insert. fROWNUM is smallint, so line numbers above 32,767 are rejected. fACC
                    ' accepts at most 12 characters.
                    .CommandText = "CREATE TABLE MTINCOMELIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fMTID int NOT NULL " +
                                     "      CONSTRAINT FK_MTINCOMELIST_fMTID FOREIGN KEY " +
                                     "      REFERENCES MATERIALS (fMTID) , " +
                                     "fINITIALCOST money NOT NULL , " +
                                     "fDISCOUNT smallmoney NOT NULL , " +
                                     "fCOST money NOT NULL , " +
                                     "fCOSTVAT money NOT NULL , " +
                                     "fVAT bit NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fACC nvarchar(12) NOT NULL , " +
                                     "fCPACODE nvarchar(10) NOT NULL , " +
                                     "fROWID int NOT NULL ) "
                    .ExecuteNonQuery()
                    ' The clustered key is wide and includes fMTID, fCOST and fACC. Because fROWID
                    ' is part of it, any two rows that already differ in (fISN, fROWID) satisfy
                    ' this index automatically.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTINCOMELIST ON MTINCOMELIST (fISN, fMTID, fCOST, fACC, fROWID)"
                    .ExecuteNonQuery()
                    ' This index carries the real per-line rule: within one fISN, each fROWID
                    ' appears once. For example, two rows for the same document, both with fROWID
                    ' 3 but with different fMTID, pass the clustered key but are rejected here.
                    .CommandText = "CREATE UNIQUE           INDEX I_MTINCOMELIST1 ON MTINCOMELIST (fISN, fROWID)"
                    .ExecuteNonQuery()

                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds MTINCOMEREMLIST, with one row per (fISN, fROWID) line that also names a storage
        ''' code. It depends only on MATERIALS existing.
        ''' </summary>
        Protected Friend Sub CreateTableMTIncomeRemList()
            Using command = New SqlCommand()
                With command
                    .Connection = Connection
                    ' fSTORAGE is a fixed three-character nchar with no foreign key, so the
                    ' database does not check its value against any other table. fVATSUMMA is
                    ' stored alongside fSUMMA as its own column.
                    .CommandText = "CREATE TABLE MTINCOMEREMLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fSTORAGE nchar(3) NOT NULL , " +
                                     "fMTID int NOT NULL " +
                                     "      CONSTRAINT FK_MTINCOMEREMLIST_fMTID FOREIGN KEY " +
                                     "      REFERENCES MATERIALS (fMTID) , " +
                                     "fCOST money NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fVATSUMMA money NOT NULL , " +
                                     "fACC nvarchar(12) NOT NULL , " +
                                     "fROWID int NOT NULL ) "
                    .ExecuteNonQuery()
                    ' Clustered and unique on (fISN, fROWID), so rows are physically ordered by
                    ' document and then line, and each line appears once per document.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTINCOMEREMLIST ON MTINCOMEREMLIST (fISN, fROWID) "
                    .ExecuteNonQuery()
                    ' (fISN, fROWID) is already unique, so this index adds no new uniqueness. It
                    ' exists so that lookups by document, line and storage can be answered from
                    ' the index.
                    .CommandText = "CREATE UNIQUE           INDEX I_MTINCOMEREMLIST ON MTINCOMEREMLIST (fISN, fROWID, fSTORAGE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds MTIMPORTDECLARATIONLIST. Each line can point back to a line of another document
        ''' through fBASEISN and fBASEROWID.
        ''' </summary>
        Protected Friend Sub CreateTableMTImportDeclarationList()
            Using command = New SqlCommand()
                With command
                    .Connection = Connection
                    ' fBASEISN and fBASEROWID have no foreign key, so the database does not check
                    ' that the referenced line exists. fCUSTOMSDUTY and fVATSUMMA are stored
                    ' amounts, not computed columns.
                    .CommandText = "CREATE TABLE MTIMPORTDECLARATIONLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fMTID int NOT NULL " +
                                     "      CONSTRAINT FK_MTIMPORTDECLARATIONLIST_fMTID FOREIGN KEY " +
                                     "      REFERENCES MATERIALS (fMTID) , " +
                                     "fCPACODE nvarchar(10) NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fCUSTOMSDUTY money NOT NULL , " +
                                     "fVATSUMMA money NOT NULL , " +
                                     "fACC nvarchar(12) NOT NULL , " +
                                     "fSTORAGE nchar(3) NOT NULL , " +
                                     "fBASEISN uniqueidentifier NOT NULL , " +
                                     "fBASEROWID int NOT NULL, " +
                                     "fROWID int NOT NULL ) "
                    .ExecuteNonQuery()
                    ' Only the clustered (fISN, fROWID) key is created, so each line number
                    ' appears once per declaration.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTIMPORTDECLARATIONLIST ON MTIMPORTDECLARATIONLIST (fISN, fROWID) "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds MTIMPORTDECLARATIONSUMMSLIST, which holds totals for each fCPACODE within a
        ''' document instead of per-line rows.
        ''' </summary>
        Protected Friend Sub CreateTableMTImportDeclarationSummsList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' There is no row number column. The percent columns are smallmoney, so each holds
                ' at most 214,748.3648 with four decimals; a value such as 20 or 12.5 fits.
                command.CommandText = "CREATE TABLE MTIMPORTDECLARATIONSUMMSLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fCPACODE nvarchar(10) NOT NULL , " +
                                     "fTOTALCUSTOMSVALUE money NOT NULL , " +
                                     "fTOTALCUSTOMSDUTYPERCENT smallmoney NOT NULL , " +
                                     "fTOTALVATPERCENT smallmoney NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' Unique on (fISN, fCPACODE), so a document can hold only one totals row per
                    ' code. A second insert with the same pair fails with a duplicate-key error.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTIMPORTDECLARATIONSUMMSLIST ON MTIMPORTDECLARATIONSUMMSLIST (fISN, fCPACODE) "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds QWINCOMEREMLIST, whose lines carry both an employee and a material. Both
        ''' EMPLOYEES and MATERIALS must exist before this runs.
        ''' </summary>
        Protected Friend Sub CreateTableQWIncomeRemList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' fDEPARTMENT is nchar(3) with no foreign key here, unlike fFADEPARTMENT in QWHI,
                ' which references FADEPARTMENTS.
                command.CommandText = "CREATE TABLE QWINCOMEREMLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fDEPARTMENT nchar(3) NOT NULL , " +
                                     "fEMPLID int NOT NULL " +
                                     "      CONSTRAINT FK_QWINCOMEREMLIST_fEMPLID FOREIGN KEY " +
                                     "      REFERENCES EMPLOYEES (fEMPLID) , " +
                                     "fMTID int NOT NULL " +
                                     "      CONSTRAINT FK_QWINCOMEREMLIST_fMTID FOREIGN KEY " +
                                     "      REFERENCES MATERIALS (fMTID) , " +
                                     "fCOST money NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fROWID int NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' Clustered and unique on (fISN, fROWID), so each line number appears once per
                    ' document.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_QWINCOMEREMLIST ON QWINCOMEREMLIST (fISN, fROWID) "
                    .ExecuteNonQuery()
                    ' This index contains the primary key columns, so it cannot reject any row the
                    ' clustered key accepts. It lets queries filtered on document, line,
                    ' department and employee be served from the index.
                    .CommandText = "CREATE UNIQUE           INDEX I_QWINCOMEREMLIST ON QWINCOMEREMLIST (fISN, fROWID, fDEPARTMENT, fEMPLID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds MTEXPENSELIST, with material lines keyed by document and line id. It depends on
        ''' MATERIALS.
        ''' </summary>
        Protected Sub CreateTableMTExpenseList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' fEXPMETHOD holds a single character and fPARTYMETHOD is a bit. Neither has a
                ' check constraint, so any char value is accepted for fEXPMETHOD.
                command.CommandText = "CREATE TABLE MTEXPENSELIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fMTID int NOT NULL " +
                                     "      CONSTRAINT FK_MTEXPENSELIST_fMTID FOREIGN KEY " +
                                     "      REFERENCES MATERIALS (fMTID) , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fEXPMETHOD char(1) NOT NULL , " +
                                     "fROWID int NOT NULL , " +
                                     "fPARTYMETHOD bit NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' Unique clustered (fISN, fROWID), the same line key most list tables in this
                    ' file use.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTEXPENSELIST ON MTEXPENSELIST (fISN, fROWID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds MTMOVELIST, which has the same shape as MTEXPENSELIST plus an account column
        ''' fACCINCEXP. It depends on MATERIALS.
        ''' </summary>
        Protected Sub CreateTableMTMoveList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' fACCINCEXP is limited to 12 characters. A longer value makes SQL Server raise a
                ' truncation error instead of storing it.
                command.CommandText = "CREATE TABLE MTMOVELIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fMTID int NOT NULL " +
                                     "      CONSTRAINT FK_MTMOVELIST_fMTID FOREIGN KEY " +
                                     "      REFERENCES MATERIALS (fMTID) , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fACCINCEXP nvarchar(12) NOT NULL , " +
                                     "fEXPMETHOD char(1) NOT NULL , " +
                                     "fROWID int NOT NULL , " +
                                     "fPARTYMETHOD bit NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' Each (fISN, fROWID) pair may appear once, and rows are stored in that order.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTMOVELIST ON MTMOVELIST (fISN, fROWID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Builds MTINVOICELIST. Item lines are identified by fITEMTYPE and fITEMID rather than by
        ''' a material foreign key.
        ''' </summary>
        Protected Sub CreateTableInvoiceList()
            Using command = New SqlCommand()
                With command
                    .Connection = Connection
                    ' fITEMID has no foreign key, so the database checks neither it nor fITEMTYPE
                    ' against any table. fITEMNAME and fUNITBRIEF are stored on the row itself.
                    ' fDISCOUNT and fENVFEEPERCENT are smallmoney, so values above 214,748.3648
                    ' overflow.
                    .CommandText = "CREATE TABLE MTINVOICELIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fITEMTYPE char(1) NOT NULL , " +
                                     "fITEMID int NOT NULL , " +
                                     "fITEMNAME nvarchar(255) NOT NULL , " +
                                     "fUNITBRIEF nchar(6) NOT NULL , " +
                                     "fSTORAGE nchar(3) NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fINITPRICE money NOT NULL , " +
                                     "fDISCOUNT smallmoney NOT NULL , " +
                                     "fPRICE money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fSUMMA1 money NOT NULL , " +
                                     "fENVFEEPERCENT smallmoney NOT NULL , " +
                                     "fENVFEESUMMA money NOT NULL , " +
                                     "fVAT bit NOT NULL , " +
                                     "fEXPMETHOD char(1) NOT NULL , " +
                                     "fACCEXPENSE nvarchar(12) NOT NULL , " +
                                     "fACCINCOME nvarchar(12) NOT NULL , " +
                                     "fPARTYMETHOD bit NOT NULL , " +
                                     "fROWID int NOT NULL ) "
                    .ExecuteNonQuery()
                    ' The index is named PK_INVOICELIST, not PK_MTINVOICELIST, so any code that
                    ' drops or rebuilds it by name must use this exact name.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_INVOICELIST ON MTINVOICELIST (fISN, fROWID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Builds MTRETFROMCUSTLIST. It has the same item-type pattern as the invoice list, plus
        ''' cost, VAT and party columns.
        ''' </summary>
        Protected Friend Sub CreateTableMTRetFromCustList()
            Using command = New SqlCommand()
                With command
                    .Connection = Connection
                    ' fPARTYBASE and fPARTYROW carry a party reference, but unlike QWHI there is
                    ' no foreign key to QWPARTIES, so the database does not check the pair. Every
                    ' column, including fVAT, is NOT NULL, so inserts must supply all of them.
                    .CommandText = "CREATE TABLE MTRETFROMCUSTLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fITEMTYPE char(1) NOT NULL , " +
                                     "fITEMID int NOT NULL , " +
                                     "fITEMNAME nvarchar(255) NOT NULL , " +
                                     "fUNITBRIEF nchar(6) NOT NULL , " +
                                     "fSTORAGE nchar(3) NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fINITPRICE money NOT NULL , " +
                                     "fDISCOUNT smallmoney NOT NULL , " +
                                     "fPRICE money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fVAT bit NOT NULL, " +
                                     "fCOSTPRICE money NOT NULL , " +
                                     "fCOSTSUMMA money NOT NULL , " +
                                     "fVATSUMMA money NOT NULL , " +
                                     "fACCCOST nvarchar(12) NOT NULL , " +
                                     "fACCEXPENSE nvarchar(12) NOT NULL , " +
                                     "fACCINCOME nvarchar(12) NOT NULL , " +
                                     "fROWID int NOT NULL , " +
                                     "fPARTYBASE uniqueidentifier NOT NULL , " +
                                     "fPARTYROW int NOT NULL) "
                    .ExecuteNonQuery()
                    ' Unique clustered on (fISN, fROWID). A repeated line id within one return
                    ' document is rejected.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTRETFROMCUSTLIST ON MTRETFROMCUSTLIST (fISN, fROWID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds MTCOMPLECTATIONLIST, with item lines identified by type and id. It has no foreign
        ''' keys, so it does not depend on any other table existing.
        ''' </summary>
        Protected Sub CreateTableMTComplectationList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' fITEMID is not constrained. fEXPMETHOD and fPARTYMETHOD have the same types as
                ' in the expense and move lists.
                command.CommandText = "CREATE TABLE MTCOMPLECTATIONLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fITEMTYPE char(1) NOT NULL , " +
                                     "fITEMID int NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fEXPMETHOD char(1) NOT NULL , " +
                                     "fACC nvarchar(12) NOT NULL , " +
                                     "fROWID int NOT NULL , " +
                                     "fPARTYMETHOD bit NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' Each (fISN, fROWID) pair appears once, and rows are clustered by document.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTCOMPLECTATIONLIST ON MTCOMPLECTATIONLIST (fISN, fROWID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds MTDECOMPLECTATIONLIST, with material lines that carry a price part and a sum
        ''' part. It depends on MATERIALS.
        ''' </summary>
        Protected Friend Sub CreateTableMTDecomplectationList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' fPRICEPART and fSUMMAPART are plain stored money values. No constraint relates
                ' them to fQUANTITY.
                command.CommandText = "CREATE TABLE MTDECOMPLECTATIONLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fMTID int NOT NULL " +
                                     "      CONSTRAINT FK_MTDECOMPLECTATIONLIST_fMTID FOREIGN KEY " +
                                     "      REFERENCES MATERIALS (fMTID) , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fPRICEPART money NOT NULL , " +
                                     "fSUMMAPART money NOT NULL , " +
                                     "fACC nvarchar(12) NOT NULL , " +
                                     "fROWID int NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' Unique clustered on (fISN, fROWID), as in the other line tables.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTDECOMPLECTATIONLIST ON MTDECOMPLECTATIONLIST (fISN, fROWID) "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds MTSTOCKTAKINGLIST. It has no fROWID, so rows are identified by material and by
        ''' row number instead. It depends on MATERIALS.
        ''' </summary>
        Protected Sub CreateTableMTStockTakingList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' Accounted and actual quantities and sums are stored side by side.
                ' fVARIANCEQUANTITY is an ordinary column, not a computed one, so the database
                ' does not keep it in step with the other two quantities.
                command.CommandText = "CREATE TABLE MTSTOCKTAKINGLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fMTID int NOT NULL " +
                                     "      CONSTRAINT FK_MTSTOCKTAKINGLIST_fMTID FOREIGN KEY " +
                                     "      REFERENCES MATERIALS (fMTID) , " +
                                     "fACCQUANTITY money NOT NULL , " +
                                     "fACTUALQUANTITY money NOT NULL , " +
                                     "fVARIANCEQUANTITY money NOT NULL , " +
                                     "fACCSUMMA money NOT NULL , " +
                                     "fACTUALSUMMA money NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' The clustered key (fISN, fMTID) allows each material only once per
                    ' stock-taking document. Listing material 42 twice in the same document fails
                    ' even if the two rows have different fROWNUM values.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTSTOCKTAKINGLIST ON MTSTOCKTAKINGLIST (fISN, fMTID)"
                    .ExecuteNonQuery()
                    ' The second unique index also makes fROWNUM unique per document. A row
                    ' therefore has to satisfy both keys.
                    .CommandText = "CREATE UNIQUE           INDEX I_MTSTOCKTAKINGLIST ON MTSTOCKTAKINGLIST (fISN, fROWNUM)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds MTOVERHEADEXPLIST, with material lines carrying a distribution sum and a
        ''' coefficient. It depends on MATERIALS.
        ''' </summary>
        Protected Sub CreateTableMTOverheadExpList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' fINCLUDE is a bit flag on each line. fCOEFF is smallmoney, so it keeps four
                ' decimal places and cannot exceed 214,748.3648.
                command.CommandText = "CREATE TABLE MTOVERHEADEXPLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fINCLUDE bit NOT NULL , " +
                                     "fMTID int NOT NULL " +
                                     "      CONSTRAINT FK_MTOVERHEADEXPLIST_fMTID FOREIGN KEY " +
                                     "      REFERENCES MATERIALS (fMTID) , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fDISTRSUMMA money NOT NULL , " +
                                     "fACC nvarchar(12) NOT NULL , " +
                                     "fROWID int NOT NULL , " +
                                     "fCOEFF smallmoney NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' Unique clustered on (fISN, fROWID).
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTOVERHEADEXPLIST ON MTOVERHEADEXPLIST (fISN, fROWID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds MTEXPDRAFTLIST, with one row per (document line, party) pair. No foreign keys are
        ''' declared, so it does not depend on other tables.
        ''' </summary>
        Protected Sub CreateTableMTExpDraftList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' fROWID is the second column here, and fROWNUM is absent. fPARTYBASE and
                ' fPARTYROW are not checked against QWPARTIES or any other table.
                command.CommandText = "CREATE TABLE MTEXPDRAFTLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWID int NOT NULL , " +
                                     "fPARTYBASE uniqueidentifier NOT NULL , " +
                                     "fPARTYROW int NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fACC nvarchar(12) NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' This clustered index is not unique. Several rows with the same (fISN,
                    ' fROWID, fPARTYBASE, fPARTYROW) are accepted, and SQL Server adds a hidden
                    ' uniquifier to tell them apart.
                    .CommandText = "CREATE CLUSTERED INDEX  I_MTEXPDRAFTLIST ON MTEXPDRAFTLIST (fISN, fROWID, fPARTYBASE, fPARTYROW)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Builds QWEXPDRAFTLIST, which has the same key columns as MTEXPDRAFTLIST but no account
        ''' column.
        ''' </summary>
        Protected Sub CreateTableQWExpDraftList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' No foreign keys are declared, so the party pair is not checked against
                ' QWPARTIES.
                command.CommandText = "CREATE TABLE QWEXPDRAFTLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWID int NOT NULL , " +
                                     "fPARTYBASE uniqueidentifier NOT NULL , " +
                                     "fPARTYROW int NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' This clustered index is unique. A second row for the same line and party
                    ' fails with a duplicate-key error.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX  PK_QWEXPDRAFTLIST ON QWEXPDRAFTLIST (fISN, fROWID, fPARTYBASE, fPARTYROW)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Creates two tables with one command. If the second CREATE TABLE fails, FASTOCKTAKINGLIST
        ''' and its indexes stay in place, because nothing rolls them back here.
        ''' </summary>
        Protected Sub CreateTableFAStockTakingListAndFASurplusList()
            Using command = New SqlCommand()
                With command
                    .Connection = Connection
                    ' fINVNUMID references FAINVNUM, which must exist first. Values and quantities
                    ' are money with four decimals.
                    .CommandText = "CREATE TABLE FASTOCKTAKINGLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fINVNUMID int NOT NULL " +
                                     "      CONSTRAINT FK_FASTOCKTAKINGLIST_fINVNUMID FOREIGN KEY " +
                                     "      REFERENCES FAINVNUM (fINVNUMID) , " +
                                     "fACCQUANTITY money NOT NULL , " +
                                     "fACTUALQUANTITY money NOT NULL , " +
                                     "fACCVALUE money NOT NULL , " +
                                     "fACTUALVALUE money NOT NULL ) "
                    .ExecuteNonQuery()
                    ' Clustered and unique on (fISN, fINVNUMID), so each inventory number appears
                    ' at most once per stock-taking document.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_FASTOCKTAKINGLIST ON FASTOCKTAKINGLIST (fISN, fINVNUMID)"
                    .ExecuteNonQuery()
                    ' Also makes fROWNUM unique per document, so each row must pass both unique
                    ' keys.
                    .CommandText = "CREATE UNIQUE           INDEX I_FASTOCKTAKINGLIST ON FASTOCKTAKINGLIST (fISN, fROWNUM)"
                    .ExecuteNonQuery()


                    ' The same command is reused here. CommandText is simply replaced after the
                    ' previous statements have finished. This table stores code, name, serial
                    ' number and passport as text, with no foreign key.
                    .CommandText = "CREATE TABLE FASURPLUSLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fINVNUMCODE nvarchar(12) NOT NULL , " +
                                     "fINVNUMNAME nvarchar(50) NOT NULL , " +
                                     "fACTUALVALUE money NOT NULL , " +
                                     "fMAKEYEAR smallint NOT NULL , " +
                                     "fSERIALNUM nvarchar(20) NOT NULL , " +
                                     "fPASSPORT nvarchar(25) NOT NULL ) "
                    .ExecuteNonQuery()
                    ' Unique clustered on (fISN, fROWNUM), because this table has no other row
                    ' identifier.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_FASURPLUSLIST ON FASURPLUSLIST (fISN, fROWNUM)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds RECONCILIATIONCALCSLIST, which has no foreign keys and so no dependency on other
        ''' tables.
        ''' </summary>
        Protected Friend Sub CreateTableReconciliationCalcsList()
            Using command = New SqlCommand()
                With command
                    .Connection = Connection
                    ' fDATE is the only nullable column in this table, so a row can omit it. Every
                    ' other column must be supplied.
                    .CommandText = "CREATE TABLE RECONCILIATIONCALCSLIST " +
                                            "(   fTYPE char(1) NOT NULL , " +
                                            "fISN uniqueidentifier NOT NULL , " +
                                            "fBASEDOCISN uniqueidentifier NOT NULL , " +
                                            "fROWNUM smallint NOT NULL , " +
                                            "fDATE smalldatetime , " +
                                            "fBASEDOCDESCR nvarchar(50) NOT NULL , " +
                                            "fTRANSCOMMENT nvarchar(50) NOT NULL  , " +
                                            "fDBSUMM money NOT NULL , " +
                                            "fCRSUMM money NOT NULL ) "
                    .ExecuteNonQuery()
                    ' fTYPE leads the key, so the same fISN and fROWNUM may appear once under each
                    ' fTYPE value. For example, ('A', doc, 1) and ('B', doc, 1) can both exist.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_RECONCILIATIONCALCSLIST ON RECONCILIATIONCALCSLIST (fTYPE, fISN, fROWNUM)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds RECONCILIATIONACCLIST, with account remainder rows for each document. It has no
        ''' foreign keys.
        ''' </summary>
        Protected Friend Sub CreateTableReconciliationAccList()
            Using command = New SqlCommand()
                command.Connection = Connection
                ' fACCOUNT is limited to 12 characters. fDBREM and fCRREM are separate money
                ' columns, with no constraint linking them.
                command.CommandText = "CREATE TABLE RECONCILIATIONACCLIST " +
                                        "(   fTYPE char(1) NOT NULL , " +
                                        "fISN uniqueidentifier NOT NULL , " +
                                        "fROWNUM smallint NOT NULL , " +
                                        "fACCOUNT nvarchar(12) NOT NULL , " +
                                        "fDBREM money NOT NULL , " +
                                        "fCRREM money NOT NULL ) "
                With command
                    .ExecuteNonQuery()
                    ' Unlike the calculations list, fTYPE is not in this key. Two rows with the
                    ' same fISN and fROWNUM collide even when their fTYPE values differ.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_RECONCILIATIONACCLIST ON RECONCILIATIONACCLIST (fISN, fROWNUM)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds RECEIVEDSERVICELIST. fSERVID references SERVICES, which must exist first.
        ''' </summary>
        Protected Sub CreateTableReceivedServiceList()
            Using command = New SqlCommand()
                With command
                    .Connection = Connection
                    ' fSERVNAME is stored on the row in addition to the foreign key. fPRICE and
                    ' fPRICEVAT are both stored, and fVAT is a bit flag.
                    .CommandText = "CREATE TABLE RECEIVEDSERVICELIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fSERVID int NOT NULL " +
                                     "      CONSTRAINT FK_RECEIVEDSERVICELIST_fSERVID FOREIGN KEY " +
                                     "      REFERENCES SERVICES (fSERVID) , " +
                                     "fSERVNAME nvarchar(200) NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fPRICE money NOT NULL , " +
                                     "fPRICEVAT money NOT NULL , " +
                                     "fVAT bit NOT NULL , " +
                                     "fSUMMA money NOT NULL , " +
                                     "fACC nvarchar(12) NOT NULL ) "
                    .ExecuteNonQuery()
                    ' Unique clustered on (fISN, fROWNUM). This table has no fROWID.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_RECEIVEDSERVICELIST ON RECEIVEDSERVICELIST (fISN, fROWNUM)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds BASEDOCSLIST, with rows describing base documents and their amounts. It declares
        ''' no foreign keys.
        ''' </summary>
        Protected Sub CreateTableBaseDocList()
            Using command = New SqlCommand()
                With command
                    .Connection = Connection
                    ' fDOCDATE is nullable while every other column is NOT NULL. fDOCNUM is
                    ' nvarchar(13), the same length as fDOCNUM in QWHI.
                    .CommandText = "CREATE TABLE BASEDOCSLIST " +
                                     "(   fISN uniqueidentifier NOT NULL , " +
                                     "fROWNUM smallint NOT NULL , " +
                                     "fDOCDATE smalldatetime , " +
                                     "fDOCNUM nvarchar(13) NOT NULL , " +
                                     "fDOCNAME nvarchar(50) NOT NULL , " +
                                     "fCOMMENT nvarchar(255) NOT NULL , " +
                                     "fPRICE money NOT NULL , " +
                                     "fQUANTITY money NOT NULL , " +
                                     "fSUMMA money NOT NULL ) "
                    .ExecuteNonQuery()
                    ' Unique clustered on (fISN, fROWNUM), so each row number appears once per
                    ' document.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_BASEDOCSLIST ON BASEDOCSLIST (fISN, fROWNUM)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
#End Region

    End Class
End Namespace
