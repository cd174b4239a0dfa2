Imports QuataVik.Core.DBManagement
Imports System.Data.SqlClient
Namespace DBManagement

    Partial Friend Class DBCreater
        Inherits DBCreaterBase
        ''' <summary>
        ''' None of these methods opens the connection. It must already be open when a Create method
        ''' runs, or ExecuteNonQuery throws.
        ''' </summary>
        Friend Sub New(ByVal conn As SqlConnection)
            ' Hands conn to the base constructor. Every Create method in this class builds its
            ' commands from the connection field rather than from conn, so all statements run on
            ' the connection the base keeps.
            MyBase.New(conn)
        End Sub

        ''' <summary>
        ''' Tables come first, because the stored procedures and views created afterwards refer to
        ''' them. These commands set no Transaction, so a failure partway leaves earlier objects in
        ''' place. A second run then stops at the first CREATE TABLE for a table that already
        ''' exists.
        ''' </summary>
        Public Sub Create()
            ' If CreateTables throws, the exception leaves Create at once, so no stored procedures
            ' or views are attempted after a failed table.
            CreateTables()
            CreateStoredProcedures()
            CreateViews()
        End Sub

        ''' <summary>
        ''' Public, so the tables can be built without procedures or views. Within each group the
        ''' order of calls still matters for foreign keys.
        ''' </summary>
        Public Sub CreateTables()
            ' Each group method sends its own commands on the shared connection. The first
            ' exception stops the groups that follow, and the groups already finished stay in the
            ' database.
            CreateGeneralTables()
            CreateAccountantTables()
            CreateSalaryTables()
            CreateFixedAssetsTables()
            CreateMaterialsTables()
            CreateNewListsTables()
        End Sub

        ''' <summary>
        ''' Runs after CreateTables when called through Create, because the procedures refer to the
        ''' tables.
        ''' </summary>
        Public Overrides Sub CreateStoredProcedures()
            ' The procedure groups run in the same order as the table groups in CreateTables, one
            ' group method for each table group.
            CreateGeneralSPs()
            CreateAccountantSPs()
            CreateSalarySPs()
            CreateFixedAssetsSPs()
            CreateMaterialsSPs()
            CreateNewListsTablesSPs()
        End Sub

        ''' <summary>
        ''' The view is created last, after the tables it reads.
        ''' </summary>
        Public Overrides Sub CreateViews()
            ' This override creates only the view that CreateASAEntriesView builds, after both
            ' tables and procedures when reached through Create.
            CreateASAEntriesView()
        End Sub

        ''' <summary>
        ''' These tables come from the base class and are created before the accounting tables.
        ''' </summary>
        Protected Sub CreateGeneralTables()
            ' Every call here goes through MyBase, so the base implementation runs even if this
            ' class declared a method with the same name.
            MyBase.CreateTablePARAMS()
            MyBase.CreateTableDICTIONARYTS()
            MyBase.CreateTableUserParams()
            MyBase.CreateTableUserAccess()
            MyBase.CreateTableDialogValues()
            MyBase.CreateTableLayoutValues()
            MyBase.CreateTableTemplates()
            MyBase.CreateTableAttachments()
            MyBase.CreateTableCompiledScripts()
            MyBase.CreateTableDocumentExtensions()
            MyBase.CreateTableStringResources()
            MyBase.CreateTableDataViewDef()
            MyBase.CreateTableDataViewSettings()
            MyBase.CreateTableTreeDef()
            MyBase.CreateTableTrees()
            MyBase.CreateTableTreesLog()
            MyBase.CreateTableUserReports()
            MyBase.CreateTableAWP()
            MyBase.CreateTableUserScripts()
        End Sub

        ''' <summary>
        ''' The order here is required. CHARTOFACC must exist before ACCCORRS and ENTRIES, because
        ''' both declare foreign keys to CHARTOFACC (fACC). CURR must exist before ACCOUNTSINBANK,
        ''' CASHES and ENTRIES, which reference CURR (fCUR). PARTNERS must exist before
        ''' PARTACCOUNTSINBANK and PARTBUSINESSADDRESS. If a table is moved ahead of the one it
        ''' references, its CREATE TABLE fails.
        ''' </summary>
        Protected Sub CreateAccountantTables()
            ' These two calls must stay first and in this order. ACCCORRS declares two foreign
            ' keys to CHARTOFACC.fACC, and the unique index that makes fACC a valid target is
            ' created inside CreateTableChartOfAcc.
            CreateTableChartOfAcc()
            CreateTableAccCorrs()
            ' CURR must stay ahead of ACCOUNTSINBANK, CASHES and ENTRIES, which reference CURR
            ' (fCUR).
            MyBase.CreateTableCurr()
            MyBase.CreateTableCurrExchg()
            CreateTableAccountsInBank()
            CreateTableCashes()
            CreateTablePatterns()
            CreateTableStdComm()
            ' PARTNERS is created ahead of the two partner child tables that hold foreign keys to
            ' it.
            CreateTablePartners()
            CreateTablePartType()
            CreateTablePartnerAccountsInBank()
            CreateTablePartnerBusinessAddresses()
            ' DOCUMENTS declares no foreign keys, so its place in the list does not depend on
            ' PARTNERS even though it stores fPARTID and fCRPARTID.
            CreateTableDocuments()
            MyBase.CreateTableDocumentsLog()
            CreateTableDocsOrderNumbers()
            CreateTableTaxInvoiceNumbers()
            CreateWayBillInvoiceIds()
            ' ENTRIES declares foreign keys to both CHARTOFACC and CURR, so it has to come after
            ' both of them in this list.
            CreateTableEntries()
            CreateTableDraftEntries()
            CreateTableAccRest()
            CreateTableAnalyticGroups1()
            CreateTableAnalyticGroups2()
            MyBase.CreateTableBankAm()
            CreateTableFormulas()
            CreateTableQntUnit()
            CreateTableServices()
            CreateTableServPriceList()
            CreateTableReconciliationCalcsList()
            CreateTableReconciliationAccList()
            CreateTableIBTransactions()
            CreateTableBankTransactions()
            MyBase.CreateTableDirsLog()
        End Sub

        ''' <summary>
        ''' Creates the chart of accounts table and its indexes. fPARENT has the same nvarchar(12)
        ''' type as fACC but no foreign key, so any parent code is accepted, including one that is
        ''' not in the table.
        ''' </summary>
        Protected Sub CreateTableChartOfAcc()
            ' One command is reused for every statement. Each ExecuteNonQuery runs a single
            ' CREATE, so the table must exist before its indexes are built.
            Using cmd As New SqlCommand()
                With cmd
                    ' The Using block disposes only the command, not the connection, so the
                    ' connection stays open for the methods that run after this one. The same
                    ' pattern holds in every CreateTable method here.
                    .Connection = connection
                    ' CStr turns each length into text, so the first column reads "fACC
                    ' nvarchar(12) NOT NULL". The other lengths are spliced in the same way.
                    ' fDESCR and fBODY are the only columns that allow NULL.
                    .CommandText = "CREATE TABLE CHARTOFACC (" + _
                        "   fACC nvarchar(" + CStr(12) + ") NOT NULL" + _
                        " , fCAPTION nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fPATH nvarchar(" + CStr(104) + ") NOT NULL" + _
                        " , fPARENT nvarchar(" + CStr(12) + ") NOT NULL" + _
                        " , fLEAF bit NOT NULL" + _
                        " , fTYPE char(1) NOT NULL" + _
                        " , fIDENT bit NOT NULL" + _
                        " , fANALYTIC1 bit NOT NULL" + _
                        " , fANALYTIC2 bit NOT NULL" + _
                        " , fOFFBALANCE bit NOT NULL" + _
                        " , fCURRENCIES nvarchar(" + CStr(90) + ") NOT NULL" + _
                        " , fDESCR varbinary(max) NULL" + _
                        " , fBODY nvarchar(" + CStr(3000) + ") NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    ' fTS is a timestamp (rowversion) column. SQL Server fills it on insert and
                    ' changes it on every update, and a table may hold only one such column.
                    .ExecuteNonQuery()
                    ' SQL Server lets a foreign key reference only a column backed by a primary
                    ' key or a unique index. ACCCORRS and ENTRIES rely on this index, so it has to
                    ' be built in this method, before either of those tables is created.
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_CHARTOFACC" + _
                        " ON CHARTOFACC (fACC)"
                    .ExecuteNonQuery()
                    ' No two accounts may share an fPATH. Unlike fACC, fPATH has no foreign keys
                    ' pointing at it.
                    .CommandText = _
                        "CREATE UNIQUE           INDEX U_PATH       " + _
                        " ON CHARTOFACC (fPATH)"
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_PARENT     " + _
                        " ON CHARTOFACC (fPARENT)"
                    ' I_PARENT is not unique, because many accounts can name the same fPARENT.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the table of account pairs. Both columns must hold an existing CHARTOFACC.fACC,
        ''' so an insert with an unknown code on either side fails the foreign key check.
        ''' </summary>
        Protected Sub CreateTableAccCorrs()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' The constraints carry fixed names. Constraint names must be unique within
                    ' the schema, so another table cannot reuse FK_ACCCORRS_fACC or
                    ' FK_ACCCORRS_fACCCORR.
                    .CommandText = "CREATE TABLE ACCCORRS (" + _
                        "   fACC nvarchar(" + CStr(12) + ") NOT NULL" + _
                        "       CONSTRAINT FK_ACCCORRS_fACC FOREIGN KEY" + _
                        "       REFERENCES CHARTOFACC (fACC)" + _
                        " , fACCCORR nvarchar(" + CStr(12) + ") NOT NULL" + _
                        "       CONSTRAINT FK_ACCCORRS_fACCCORR FOREIGN KEY" + _
                        "       REFERENCES CHARTOFACC (fACC)" + _
                        " , fDESCR nvarchar(" + CStr(4000) + ") NOT NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_ACCCORRS" + _
                        " ON ACCCORRS (fACC, fACCCORR)"
                    ' The pair is unique, but order matters. (A, B) and (B, A) are different keys,
                    ' so both directions may be stored, and nothing stops a pair such as (A, A).
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the company bank accounts table. Each account's currency must exist in CURR.
        ''' </summary>
        Protected Sub CreateTableAccountsInBank()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' The two DEFAULT '' clauses carry no constraint name, so SQL Server generates
                    ' one for each. fCURR is nchar(3), the type its foreign key to CURR.fCUR uses.
                    .CommandText = "CREATE TABLE ACCOUNTSINBANK (" + _
                        "   fACCOUNT nvarchar(" + CStr(22) + ")  NOT NULL" + _
                        " , fCAPTION nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fACC nvarchar(" + CStr(12) + ") NOT NULL DEFAULT ''" + _
                        " , fDEFAULT bit NOT NULL" + _
                        " , fNEXTNUM nvarchar(" + CStr(13) + ") NOT NULL DEFAULT ''" + _
                        " , fCURR nchar(" + CStr(3) + ") NOT NULL" + _
                        "       CONSTRAINT FK_ACCOUNTSINBANK_fCURR FOREIGN KEY" + _
                        "       REFERENCES CURR (fCUR)" + _
                        " , fBANKINGMODE char(1) NOT NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    ' The key is the account number together with the currency, so the same
                    ' fACCOUNT may appear once for each currency. fACC defaults to '' and has no
                    ' foreign key, so an empty account code is accepted.
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_ACCOUNTCURR            " + _
                        " ON ACCOUNTSINBANK (fACCOUNT, fCURR)"
                    .ExecuteNonQuery()
                    ' This index is not unique, so more than one row can have fDEFAULT = 1.
                    ' Nothing in the schema limits that.
                    .CommandText = _
                        "CREATE                  INDEX I_DEFACCOUNT" + _
                        " ON ACCOUNTSINBANK (fDEFAULT)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the cash desks table. Besides the code and account, each row carries register
        ''' connection settings and company details, and every column except fTS must be supplied on
        ''' insert, since none has a default.
        ''' </summary>
        Protected Sub CreateTableCashes()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' Unlike ACCOUNTSINBANK, fACC here has no default and fCURR is the only column
                    ' checked against another table. fECRPORT is char(5), so a four-character
                    ' value is stored with one trailing space.
                    .CommandText = "CREATE TABLE CASHES (" + _
                        "   fCODE nvarchar(" + CStr(8) + ")  NOT NULL" + _
                        " , fCAPTION nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fACC nvarchar(" + CStr(12) + ") NOT NULL" + _
                        " , fDEFAULT bit NOT NULL" + _
                        " , fNEXTNUMIN nvarchar(" + CStr(13) + ") NOT NULL" + _
                        " , fNEXTNUMOUT nvarchar(" + CStr(13) + ") NOT NULL" + _
                        " , fCURR nchar(" + CStr(3) + ") NOT NULL" + _
                        "        CONSTRAINT FK_CASHES_fCURR FOREIGN KEY" + _
                        "       REFERENCES CURR (fCUR)" + _
                        " , fECRCRN nvarchar(" + CStr(13) + ") NOT NULL" + _
                        " , fECRIP nvarchar(" + CStr(15) + ") NOT NULL" + _
                        " , fECRPORT char(" + CStr(5) + ") NOT NULL" + _
                        " , fECRPASSWORD nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fECRDEPWITHVAT nvarchar(" + CStr(20) + ") NOT NULL" + _
                        " , fECRDEPWITHOUTVAT nvarchar(" + CStr(20) + ") NOT NULL" + _
                        " , fECRPRINTMODE char(1) NOT NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " , fTAXCODE nvarchar(" + CStr(15) + ") NOT NULL" + _
                        " , fCOMPANYNAME nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fCOMPANYADDRESS nvarchar(" + CStr(100) + ") NOT NULL" + _
                        " , fB2BPUBLISH bit NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_CASHES   " + _
                        " ON CASHES (fCODE)"
                    ' fCODE alone is the key, so, unlike ACCOUNTSINBANK, one cash code holds only
                    ' one currency.
                    .ExecuteNonQuery()
                    ' An index name only has to be unique within its table, so reusing the table
                    ' name CASHES here is accepted.
                    .CommandText = _
                        "CREATE                  INDEX CASHES      " + _
                        " ON CASHES (fDEFAULT)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the table of text patterns, keyed by an eight-character code.
        ''' </summary>
        Protected Sub CreateTablePatterns()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' fBODY is nvarchar(max), so a body has no fixed length limit. A column of
                    ' that type cannot be an index key column, which is why only fCODE is indexed.
                    .CommandText = "CREATE TABLE PATTERNS (" + _
                        "   fCODE nvarchar(" + CStr(8) + ") NOT NULL" + _
                        " , fCAPTION nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fBODY nvarchar(max) NOT NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_PATTERNS" + _
                        " ON PATTERNS (fCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the lookup table of standard comments, keyed by a three-character code.
        ''' </summary>
        Protected Sub CreateTableStdComm()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' fCODE is nchar(3), which is fixed width, so a two-character code such as
                    ' 'A1' is stored as 'A1 '. The trailing space is ignored when codes are
                    ' compared with =.
                    .CommandText = "CREATE TABLE STDCOMM (" + _
                        "   fCODE nchar(" + CStr(3) + ") NOT NULL" + _
                        " , fCAPTION nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_STDCOMM" + _
                        " ON STDCOMM (fCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the partners table with a generated integer id, a unique code and many
        ''' descriptive columns.
        ''' </summary>
        Protected Sub CreateTablePartners()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' The IDENTITY seed makes the first partner 100000, then 100001. That gives
                    ' 900000 six-digit ids before 1000000 is reached, well within the int limit of
                    ' 2147483647.
                    .CommandText = "CREATE TABLE PARTNERS (" + _
                        "   fPARTID int IDENTITY(100000, 1) NOT NULL" + _
                        " , fPARTCODE nvarchar(" + CStr(12) + ") NOT NULL" + _
                        " , fCAPTION nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fFULLCAPTION nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fTYPE nchar(" + CStr(5) + ") NOT NULL" + _
                        " , fSETTLACC nvarchar(" + CStr(22) + ") NOT NULL" + _
                        " , fTAXCODE nvarchar(" + CStr(20) + ") NOT NULL" + _
                        " , fVATPAYER bit NOT NULL" + _
                        ", fADDRESS nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fBUSINESSADDRESS nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fMANAGERPOST nvarchar(" + CStr(32) + ") NOT NULL" + _
                        " , fMANAGERFIO nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fCHIEFACCPOST nvarchar(" + CStr(32) + ") " + _
                            " NOT NULL" + _
                        " , fCHIEFACCFIO nvarchar(" + CStr(50) + ") " + _
                            " NOT NULL" + _
                        " , fPARTSTATEREGISTER nvarchar(" + CStr(32) + ") NOT NULL" + _
                        " , fPASSPORT nvarchar(" + CStr(32) + ") NOT NULL" + _
                        " , fMAINAIM nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fPHONE nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fEMAIL nvarchar(" + CStr(129) + ") NOT NULL" + _
                        " , fFOREIGN bit NOT NULL" + _
                        " , fCONTRACT nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fCONTRACTDATE smalldatetime" + _
                        " , fSALEDISCOUNTPERCENT smallmoney NOT NULL" + _
                        " , fPARTISN uniqueidentifier NOT NULL" + _
                        " , fACTORID int NOT NULL" + _
                        " , fBUYERADDITIONALDATA nvarchar(" + CStr(255) + _
                            ") NOT NULL" + _
                        " , fBUYERSHIPPINGMETHOD nvarchar(" + CStr(255) + _
                            ") NOT NULL" + _
                        " , fBYWHOMFIO nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fAUTHORIZATIONNUMBER nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fAUTHORIZATIONDATE smalldatetime NULL" + _
                        " , fB2BSTATE tinyint NOT NULL" + _
                        " , fB2BUSERCOUNT int NOT NULL" + _
                        " , fB2BPRODUCTCOUNT int NOT NULL" + _
                        " , fBODY nvarchar(" + CStr(3000) + ") NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    ' fCONTRACTDATE has neither NULL nor NOT NULL, so its nullability follows the
                    ' session's ANSI null default. fSALEDISCOUNTPERCENT is smallmoney, limited to
                    ' about ±214748.3647 with four decimals. fPARTISN has no default, so every
                    ' insert must supply a uniqueidentifier.
                    .ExecuteNonQuery()
                    ' PARTACCOUNTSINBANK and PARTBUSINESSADDRESS reference fPARTID, so this unique
                    ' index must exist before either of them is created.
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_PARTNERS" + _
                        " ON PARTNERS (fPARTID)"
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE UNIQUE           INDEX I_PARTCODE " + _
                        " ON PARTNERS (fPARTCODE)"
                    ' fPARTCODE must be unique across all partners, while fPARTID is the value the
                    ' child tables link to. A duplicate code is rejected even though the ids
                    ' differ.
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_SETLLACC " + _
                        " ON PARTNERS (fSETTLACC)"
                    ' I_SETLLACC is not unique, so several partners may share one fSETTLACC value.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the partner type table. Its fCODE is nchar(5), the same type as PARTNERS.fTYPE,
        ''' but no foreign key ties the two together.
        ''' </summary>
        Protected Sub CreateTablePartType()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' Unlike CHARTOFACC, fPATH and fPARENT get no indexes here, so neither one is
                    ' constrained to be unique.
                    .CommandText = "CREATE TABLE PARTTYPE (" + _
                        "   fCODE nchar(" + CStr(5) + ") NOT NULL" + _
                        " , fCAPTION nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fPATH nvarchar(" + CStr(48) + ") NOT NULL" + _
                        " , fPARENT nchar(" + CStr(5) + ") NOT NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_PARTTYPE" + _
                        " ON PARTTYPE (fCODE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the table of partner bank accounts. Every row must point at an existing
        ''' PARTNERS.fPARTID.
        ''' </summary>
        Protected Sub CreateTablePartnerAccountsInBank()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' fPARTID is int, matching PARTNERS.fPARTID, and the foreign key rejects an id
                    ' that has not yet been generated there.
                    .CommandText = "CREATE TABLE PARTACCOUNTSINBANK (" + _
                        "   fPARTID int NOT NULL" + _
                        "       CONSTRAINT FK_PARTACCOUNTSINBANK_fPARTID FOREIGN KEY" + _
                        "       REFERENCES PARTNERS (fPARTID)" + _
                        " , fCAPTION nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fACCOUNT nvarchar(" + CStr(22) + ") NOT NULL DEFAULT ''" + _
                        " , fDEFAULT bit NOT NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    ' Because fACCOUNT defaults to '', each partner can have at most one row with
                    ' no account number. A second such row breaks this unique index.
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_PARTACCOUNT  " + _
                        " ON PARTACCOUNTSINBANK (fPARTID, fACCOUNT)"
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE INDEX I_PARTACCOUNT" + _
                        " ON PARTACCOUNTSINBANK (fACCOUNT)"
                    ' This index is not unique, so the same account number may be held by
                    ' different partners. Only the pair with fPARTID is unique.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Protected Friend, so code elsewhere in the assembly can call it as well as derived
        ''' classes. It creates the table of partner business addresses.
        ''' </summary>
        Protected Friend Sub CreateTablePartnerBusinessAddresses()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' fROWID is IDENTITY(1, 1), so the first address gets 1, then 2, and it does
                    ' not repeat when rows are deleted. Every row must name an existing partner.
                    .CommandText = "CREATE TABLE PARTBUSINESSADDRESS (" + _
                        "   fROWID int identity(1, 1) NOT NULL" + _
                        " , fPARTID int NOT NULL" + _
                        "       CONSTRAINT FK_PARTBUSINESSADDRESS_fPARTID FOREIGN KEY" + _
                        "       REFERENCES PARTNERS (fPARTID)" + _
                        " , fCAPTION nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fDEFAULT bit NOT NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_PARTBUSINESSADDRESS" + _
                        " ON PARTBUSINESSADDRESS (fROWID)"
                    ' The clustered key is the generated fROWID, not the partner, so one partner
                    ' may hold any number of addresses.
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_PARTBUSINESSADDRESS" + _
                        " ON PARTBUSINESSADDRESS (fPARTID)"
                    ' Lookups by partner use this index. Nothing limits how many of a partner's
                    ' rows have fDEFAULT = 1.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the documents table, keyed by a uniqueidentifier, with columns for type, state,
        ''' date, numbers, amount, partner ids and bodies.
        ''' </summary>
        Protected Sub CreateTableDocuments()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' fISN has no default, so callers supply the id. fBASEISN and fINVDATE state
                    ' no nullability and follow the session's ANSI null default. fCHANGEDATE is
                    ' filled by getdate() on insert only, and an update leaves it unchanged unless
                    ' the update sets it.
                    .CommandText = "CREATE TABLE DOCUMENTS (" + _
                        "   fISN uniqueidentifier NOT NULL" + _
                        " , fDOCTYPE tinyint NOT NULL" + _
                        " , fDOCSTATE tinyint NOT NULL" + _
                        " , fDATE smalldatetime NOT NULL" + _
                        " , fORDERNUM int NOT NULL DEFAULT 0" + _
                        " , fDOCNUM nvarchar(" + CStr(13) + ") NOT NULL" + _
                        " , fCUR nchar(" + CStr(3) + ") NOT NULL" + _
                        " , fSUMM money NOT NULL" + _
                        " , fCOMMENT nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fBODY nvarchar(max) NOT NULL" + _
                        " , fPARTNAME nvarchar(" + CStr(50) + ") NOT NULL" + _
                        " , fBASEISN uniqueidentifier" + _
                        " , fUSERID smallint NOT NULL" + _
                        " , fPARTID int NOT NULL" + _
                        " , fCRPARTID int NOT NULL" + _
                        " , fMTID int NOT NULL" + _
                        " , fEXPTYPE char(" + CStr(1) + ") NOT NULL" + _
                        " , fINVN nvarchar(" + CStr(20) + ") NOT NULL" + _
                        " , fINVDATE smalldatetime" + _
                        " , fENTRYSTATE tinyint NOT NULL" + _
                        " , fEMPLIDRESPIN int NOT NULL" + _
                        " , fEMPLIDRESPOUT int NOT NULL" + _
                        " , fVATTYPE char(1) NOT NULL" + _
                        " , fSPEC nvarchar(" + CStr(100) + ") NOT NULL" + _
                        " , fEXTBODY nvarchar(" + CStr(3000) + ") NULL" + _
                        " , fCHANGEDATE datetime NOT NULL DEFAULT getdate()" + _
                        ", fETLSTATE char(1) NOT NULL" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_DOCUMENTS          " + _
                        " ON DOCUMENTS (fISN)"
                    ' The clustered key is fISN, a uniqueidentifier. Rows are therefore ordered by
                    ' that id, not by date.
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_DATE                " + _
                        " ON DOCUMENTS (fDATE)"
                    ' This index serves searches by date alone. I_ORDERNUM below also starts with
                    ' fDATE and adds the order number.
                    .ExecuteNonQuery()
                    ' This index is not unique, so several documents may share a date and order
                    ' number.
                    .CommandText = _
                        "CREATE                  INDEX I_ORDERNUM            " + _
                        " ON DOCUMENTS (fDATE, fORDERNUM)"
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_DOCNUM              " + _
                        " ON DOCUMENTS (fDOCNUM)"
                    ' fDOCNUM is indexed but not unique, so two documents may carry the same
                    ' number.
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_PARTID              " + _
                        " ON DOCUMENTS (fPARTID)"
                    .ExecuteNonQuery()
                    ' This index serves lookups of the documents that carry a given fBASEISN.
                    .CommandText = _
                        "CREATE                  INDEX I_fBASEISN            " + _
                        " ON DOCUMENTS (fBASEISN)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates a table that maps a date to an order number. It has no fTS or identity column.
        ''' </summary>
        Protected Sub CreateTableDocsOrderNumbers()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    .CommandText = "CREATE TABLE DOCSORDERNUMBERS (" + _
                        "   fDATE smalldatetime NOT NULL" + _
                        " , fORDERNUM int NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_DOCSORDERNUMBERS" + _
                        " ON DOCSORDERNUMBERS (fDATE)"
                    ' The unique key is fDATE alone, so the table holds one fORDERNUM for each
                    ' date. A second insert for the same date fails, and the value must be updated
                    ' in place.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the table of tax invoice numbers, one row for each serial and number, with an
        ''' optional link to a document through fISN.
        ''' </summary>
        Protected Sub CreateTableTaxInvoiceNumbers()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' fID is IDENTITY(1, 1). fRECEIPTDATE, fSERIAL, fNUMBER and fISN state no
                    ' nullability and so follow the session's ANSI null default. fTYPE, fSPECIAL
                    ' and fANNULED must always be supplied.
                    .CommandText = "CREATE TABLE TAXINVOICENUMBERS (" + _
                        "   fID int IDENTITY(1, 1) NOT NULL" + _
                        " , fRECEIPTDATE smalldatetime" + _
                        " , fSERIAL nchar(" + CStr(1) + ")" + _
                        " , fNUMBER nvarchar(" + CStr(10) + ")" + _
                        " , fTYPE char(" + CStr(1) + ") NOT NULL" + _
                        " , fSPECIAL bit NOT NULL" + _
                        " , fANNULED bit NOT NULL" + _
                        " , fISN uniqueidentifier" + _
                        " , fTS timestamp NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_TAXINVOICENUMBERS" + _
                        " ON TAXINVOICENUMBERS (fID)"
                    ' The generated fID is the clustered key, so rows are stored in insertion
                    ' order of their ids.
                    .ExecuteNonQuery()
                    ' The unique index allows NULL in fSERIAL and fNUMBER but treats NULLs as
                    ' equal. Only one row may have both columns NULL, and a second such row is
                    ' rejected as a duplicate.
                    .CommandText = _
                        "CREATE UNIQUE           INDEX I_SN                " + _
                        " ON TAXINVOICENUMBERS (fSERIAL, fNUMBER)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Protected Friend, so callers within the assembly can create this table directly. It
        ''' holds a waybill id and an invoice id for each document fISN, and has no fTS column.
        ''' </summary>
        Protected Friend Sub CreateWayBillInvoiceIds()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    .CommandText = "CREATE TABLE WAYBILLINVOICEIDS (" + _
                        "   fISN uniqueidentifier NOT NULL" + _
                        " , fWAYBILLID nvarchar(" + CStr(10) + ") NOT NULL" + _
                        " , fINVOICEID nvarchar(" + CStr(10) + ") NOT NULL" + _
                        " , fDOCTYPE tinyint NOT NULL" + _
                        " ) "
                    .ExecuteNonQuery()
                    ' Each document fISN has at most one row. The waybill and invoice ids are
                    ' indexed together with fDOCTYPE but are not unique.
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_WAYBILLINVOICEIDS" + _
                        " ON WAYBILLINVOICEIDS (fISN)"
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_WAYBILLID  " + _
                        " ON WAYBILLINVOICEIDS (fWAYBILLID, fDOCTYPE)"
                    ' The waybill and invoice lookups each pair their id with fDOCTYPE, so a
                    ' search by id and type can use the index. A search by fDOCTYPE alone cannot
                    ' seek on it.
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_INVOICEID  " + _
                        " ON WAYBILLINVOICEIDS (fINVOICEID, fDOCTYPE)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub


        ''' <summary>
        ''' Creates the accounting entries table. Each row links a debit account and a corresponding
        ''' account, with their currencies, to a base document and a transaction number.
        ''' </summary>
        Protected Sub CreateTableEntries()
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' ENTRIES has no fTS column, unlike most tables here, so no row version is
                    ' kept for it.
                    .CommandText = "CREATE TABLE ENTRIES (" + _
                        "   fDATE smalldateTime NOT NULL" + _
                        " , fACC nvarchar(" + CStr(12) + ") NOT NULL" + _
                        "       CONSTRAINT FK_ENTRIES_fACC FOREIGN KEY" + _
                        "       REFERENCES CHARTOFACC (fACC)" + _
                        " , fACCCOR nvarchar(" + CStr(12) + ") NOT NULL" + _
                        "       CONSTRAINT FK_ENTRIES_fACCCOR FOREIGN KEY" + _
                        "       REFERENCES CHARTOFACC (fACC)" + _
                        " , fPARTID int NOT NULL" + _
                        " , fPARTIDCOR int NOT NULL" + _
                        " , fANALYTIC1 nvarchar(" + CStr(12) + ") NOT NULL" + _
                        " , fANALYTIC1COR nvarchar(" + CStr(12) + ") NOT NULL" + _
                        " , fANALYTIC2 nvarchar(" + CStr(12) + ") NOT NULL" + _
                        " , fANALYTIC2COR nvarchar(" + CStr(12) + ") NOT NULL" + _
                        " , fCUR nchar(" + CStr(3) + ") NOT NULL" + _
                        "       CONSTRAINT FK_ENTRIES_fCUR FOREIGN KEY" + _
                        "       REFERENCES CURR (fCUR)" + _
                        " , fCURCOR nchar(" + CStr(3) + ") NOT NULL" + _
                        "       CONSTRAINT FK_ENTRIES_fCURCOR FOREIGN KEY" + _
                        "       REFERENCES CURR (fCUR)" + _
                        " , fDBCR bit NOT NULL" + _
                        " , fSUMM money NOT NULL" + _
                        " , fCURSUMM money NOT NULL" + _
                        " , fBASE uniqueidentifier NOT NULL" + _
                        " , fDOCNUM nvarchar(" + CStr(13) + ") not null" + _
                        " , fCOMMENT nvarchar(" + CStr(255) + ") NOT NULL" + _
                        " , fTRANS smallint NOT NULL" + _
                        " , fUSERID smallint NOT NULL" + _
                        " , fOP char(1) NOT NULL" + _
                        " , fSYSTEMGENERATE bit NOT NULL" + _
                        " ) "
                    ' fACC and fACCCOR must exist in CHARTOFACC, and fCUR and fCURCOR in CURR.
                    ' fPARTID and fPARTIDCOR have no foreign key, so any int is accepted there.
                    .ExecuteNonQuery()
                    ' Each base and transaction number can hold at most two rows, one for each
                    ' fDBCR value. For example, fBASE G with fTRANS 1 allows one row with fDBCR 0
                    ' and one with fDBCR 1, and a third row is rejected. fTRANS is smallint, so
                    ' numbers stop at 32767.
                    .CommandText = _
                        "CREATE UNIQUE CLUSTERED INDEX PK_ENTRIES" + _
                        " ON ENTRIES (fBASE, fTRANS, fDBCR)"
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_ENTRIES1" + _
                        " ON ENTRIES (fDATE, fACC, fPARTID)"
                    ' I_ENTRIES1 leads with fDATE, so a filter on fACC alone cannot seek on it.
                    ' I_ENTRIES2 covers that case, with fACC first and fDATE second.
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_ENTRIES2" + _
                        " ON ENTRIES (fACC, fDATE)"
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_ENTRIES3" + _
                        " ON ENTRIES (fPARTID, fDATE)"
                    ' Partner lookups by date use this index, since fPARTID leads only here.
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_ENTRIES4" + _
                        " ON ENTRIES (fANALYTIC1, fDATE)"
                    .ExecuteNonQuery()
                    .CommandText = _
                        "CREATE                  INDEX I_ENTRIES5" + _
                        " ON ENTRIES (fANALYTIC2, fDATE)"
                    ' The two analytic columns each get their own index led by the code and then
                    ' the date. The corresponding columns fANALYTIC1COR and fANALYTIC2COR are not
                    ' indexed.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub


    End Class
End Namespace
