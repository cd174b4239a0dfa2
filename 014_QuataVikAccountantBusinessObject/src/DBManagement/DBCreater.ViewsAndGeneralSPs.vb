Imports System.Data.SqlClient
Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.Data
Imports QuataVik.Accountant.BusinessObjects.Resources

Namespace DBManagement

    Partial Friend Class DBCreater
        Inherits DBCreaterBase

#Region "Create tables"

        ''' <summary>
        ''' One row per document (fISN) and transaction (fTRANS); the unique clustered index below
        ''' enforces that pair.
        ''' </summary>
        Protected Sub CreateTableGroupRevaluationList()
            ' One command object runs both the CREATE TABLE and the CREATE INDEX on the shared
            ' connection field. That connection must be open before the call. The Using block
            ' disposes only the command, not the connection.
            Using cmd As New SqlCommand
                With cmd
                    .Connection = connection
                    ' Column widths are written as integers joined into the SQL text, so the
                    ' result reads nvarchar(12). The two foreign keys need CHARTOFACC and CURR to
                    ' exist already, or CREATE TABLE fails. Nothing is dropped first, so on a
                    ' database that already has GROUPREVALUATIONLIST this ExecuteNonQuery throws a
                    ' SqlException.
                    .CommandText = "CREATE TABLE GROUPREVALUATIONLIST " & _
                                   "(" & _
                                   "   fISN uniqueidentifier NOT NULL" & _
                                   " , fACC nvarchar(" & 12 & ") NOT NULL " & _
                                   "      CONSTRAINT FK_GROUPREVALUATIONLIST_fACC FOREIGN KEY " & _
                                   "      REFERENCES CHARTOFACC (fACC)" & _
                                   " , fPARTID int NOT NULL" & _
                                   " , fANALYTIC1 nvarchar(" & 12 & ") NOT NULL" & _
                                   " , fANALYTIC2 nvarchar(" & 12 & ") NOT NULL" & _
                                   " , fCUR nchar(" & 3 & ") NOT NULL " & _
                                   "      CONSTRAINT FK_GROUPREVALUATIONLIST_fCUR FOREIGN KEY " & _
                                   "      REFERENCES CURR (fCUR)" & _
                                   " , fSUMM money NOT NULL" & _
                                   " , fTRANS smallint NOT NULL" & _
                                   " ) "
                    .ExecuteNonQuery()

                    ' The key is a unique clustered index, not a PRIMARY KEY constraint, despite
                    ' the PK_ name. It is built only after the table creation has succeeded.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_GROUPREVALUATIONLIST " & _
                                   "ON GROUPREVALUATIONLIST (fISN, fTRANS)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Rows of a received tax invoice, keyed by document and row number. fROWNUM is smallint,
        ''' so a document holds at most 32,767 distinct row numbers.
        ''' </summary>
        Protected Sub CreateTableReceivedTaxInvoiceList()
            ' As in the other table creators, the same command is reused for the index, so both
            ' statements run in order on one connection. If the first statement throws, the second
            ' is never attempted.
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' This table has no foreign keys, so it can be created before or after the
                    ' directories. Only fITEMTYPECAPTION, fITEMID, fITEMCODE and
                    ' fITEMNAMEFROMDIRECTORY accept NULL. A row can therefore be stored with just
                    ' its external code and name and no directory item. fDISCOUNT is smallmoney,
                    ' limited to about ±214,748.36, while the other amounts are money.
                    .CommandText = "CREATE TABLE RECEIVEDTAXINVOICELIST " & _
                                      "(" & _
                                      "   fISN uniqueidentifier NOT NULL" & _
                                      " , fROWNUM smallint NOT NULL" & _
                                      " , fITEMTYPE char(1) NOT NULL" & _
                                      " , fITEMTYPECAPTION nvarchar(" & 50 & ")" & _
                                      " , fITEMID int" & _
                                      " , fITEMCODE nvarchar(" & 20 & ")" & _
                                      " , fITEMNAMEFROMDIRECTORY nvarchar(" & 200 & ")" & _
                                      " , fITEMEXTERNALCODE nvarchar(" & 60 & ") NOT NULL" & _
                                      " , fITEMNAME nvarchar(" & 150 & ") NOT NULL" & _
                                      " , fUNITID smallint NOT NULL" & _
                                      " , fUNITBRIEF nchar(" & 6 & ") NOT NULL" & _
                                      " , fVOLUME money NOT NULL" & _
                                      " , fQTY money NOT NULL" & _
                                      " , fPRICE money NOT NULL" & _
                                      " , fDISCOUNT smallmoney NOT NULL" & _
                                      " , fSUMMA money NOT NULL" & _
                                      " , fTAREPRICE money NOT NULL" & _
                                      " , fEXCISERATE money NOT NULL" & _
                                      " , fEXCISE money NOT NULL" & _
                                      " , fVAT money NOT NULL" & _
                                      " , fSUMMAVAT money NOT NULL" & _
                                      " , fTOTALSUM money NOT NULL" & _
                                      " ) "
                    .ExecuteNonQuery()

                    ' A document cannot hold two rows with the same fROWNUM. For example,
                    ' inserting fROWNUM 1 twice under one fISN fails with a duplicate key error
                    ' once this index exists.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_RECEIVEDTAXINVOICELIST " & _
                                   "ON RECEIVEDTAXINVOICELIST (fISN, fROWNUM)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Keyed by fISN and fROWID, not fROWNUM, so fROWNUM may repeat within a document. fSTORAGE
        ''' may be NULL here, unlike in MTVATCORRECTIONLIST.
        ''' </summary>
        Protected Sub CreateTableMTRevaluationList()
            ' Nothing is dropped first. On a database that already has MTREVALUATIONLIST, the
            ' CREATE TABLE throws and the method stops before the index is built.
            Using cmd As New SqlCommand
                With cmd
                    .Connection = connection
                    ' fMTID must match a MATERIALS row, so MATERIALS has to exist before this
                    ' runs. fACC has no foreign key here, unlike in GROUPREVALUATIONLIST, so any
                    ' text up to 12 characters is accepted. fPARTYBASE and fPARTYROW are both
                    ' required, but no constraint ties them to another table.
                    .CommandText = "CREATE TABLE MTREVALUATIONLIST " & _
                                   "(" & _
                                   "   fISN uniqueidentifier NOT NULL" & _
                                   " , fROWNUM smallint NOT NULL" & _
                                   " , fSTORAGE nchar(" & 3 & ")" & _
                                   " , fMTID int NOT NULL " & _
                                   "      CONSTRAINT FK_MTREVALUATIONLIST_fMTID FOREIGN KEY " & _
                                   "      REFERENCES MATERIALS (fMTID)" & _
                                   " , fQUANTITY money NOT NULL" & _
                                   " , fCOST  money NOT NULL" & _
                                   " , fNEWCOST money NOT NULL" & _
                                   " , fACC nvarchar(" & 12 & ") NOT NULL" & _
                                   " , fEXPMETHOD char(1) NOT NULL" & _
                                   " , fROWID int NOT NULL" & _
                                   " , fPARTYBASE uniqueidentifier NOT NULL" & _
                                   " , fPARTYROW int NOT NULL" & _
                                   " ) "
                    .ExecuteNonQuery()

                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTREVALUATIONLIST " & _
                                   "ON MTREVALUATIONLIST (fISN, fROWID)"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Same row key as MTREVALUATIONLIST (fISN, fROWID), but fSTORAGE is required and the
        ''' amounts are VAT sums rather than costs.
        ''' </summary>
        Friend Sub CreateTableMTVATCorrectionList()
            ' Declared Friend rather than Protected, so other types in the same assembly can call
            ' it directly, not only this class and its subclasses.
            Using cmd As New SqlCommand()
                With cmd
                    .Connection = connection
                    ' MATERIALS must already exist for the fMTID foreign key. Each row keeps its
                    ' cost sum beside the old and new VAT sums. As in MTREVALUATIONLIST, fACC has
                    ' no foreign key.
                    .CommandText = "CREATE TABLE MTVATCORRECTIONLIST " & _
                                   "(" & _
                                   "   fISN uniqueidentifier NOT NULL" & _
                                   " , fROWNUM smallint NOT NULL" & _
                                   " , fSTORAGE nchar(" & 3 & ") NOT NULL" & _
                                   " , fMTID int NOT NULL " & _
                                   "      CONSTRAINT FK_MTVATCORRECTIONLIST_fMTID FOREIGN KEY " & _
                                   "      REFERENCES MATERIALS (fMTID)" & _
                                   " , fQUANTITY money NOT NULL" & _
                                   " , fCOSTSUMMA money NOT NULL" & _
                                   " , fVATSUMMA money NOT NULL" & _
                                   " , fNEWVATSUMMA money NOT NULL" & _
                                   " , fACC nvarchar(" & 12 & ") NOT NULL" & _
                                   " , fROWID int NOT NULL" & _
                                   " , fPARTYBASE uniqueidentifier NOT NULL" & _
                                   " , fPARTYROW int NOT NULL" & _
                                   " ) "
                    .ExecuteNonQuery()

                    ' With this index, a reader of either this table or MTREVALUATIONLIST gets at
                    ' most one row per fISN and fROWID pair.
                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_MTVATCORRECTIONLIST " & _
                                   "ON MTVATCORRECTIONLIST(fISN, fROWID) "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
#End Region

#Region "Create views"
        ''' <summary>
        ''' Builds the document-type lookup as a table-valued function, then the ASAEntries view
        ''' over it. Both are dropped and recreated, so running this again replaces them.
        ''' </summary>
        Protected Sub CreateASAEntriesView()
            ' The function is dropped through a base-class helper, not through this command. So
            ' the drop runs before the command has even been given its connection.
            Using cmd As New SqlCommand
                ' Drops the function before recreating it. The view that depends on it is not
                ' schema-bound, so the drop does not fail because of it.
                MyBase.DeleteFunc("asf_ASADocTypes")
                With cmd
                    ' The function body returns a fixed table built from one INSERT per document
                    ' type. fOPCODE holds a letter (O, M, F or S) that groups the types.
                    ' fDOCTYPECODE is the DocumentType value, which VB concatenation writes as its
                    ' number. fDOCTYPE is a short caption from the resources. Each code must fit
                    ' tinyint (0 to 255) and each caption must fit 30 characters. The table has no
                    ' key, so a code listed twice would yield two rows and double every matching
                    ' ASAEntries row.
                    .Connection = connection
                    ' The labels are written into the function body as literals when it is
                    ' created. Changing a resource text takes effect only after this method runs
                    ' again.
                    .CommandText = "CREATE FUNCTION asf_ASADocTypes() " & _
                                   "        RETURNS @retTable TABLE (" & _
                                   "fOPCODE char(1) NOT NULL " & _
                                   "                               , fDOCTYPECODE tinyint NOT NULL  " & _
                                   vbTab & vbTab & vbTab & vbTab & "               , fDOCTYPE  nvarchar(" & 30 & ") NOT NULL" & _
                                   " ) AS " & _
                                   "    BEGIN " & _
                                   "      INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'O', " & DocumentType.MemOrderDoc & ", N'" & Resources.MemorialOrder & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'O', " & DocumentType.PayOrdDoc & ", N'" & Core.Resources.DocPayOrdShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'O', " & DocumentType.CashInDoc & ", N'" & Core.Resources.DocCashInShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'O', " & DocumentType.CashOutDoc & ", N'" & Core.Resources.DocCashOutShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'O', " & DocumentType.CurrencyConversionDoc & ", N'" & Resources.Conversion & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'O', " & DocumentType.SyntAccRevaluationDoc & ", N'" & Resources.AccRevaluationShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'O', " & DocumentType.PartnerRevaluationDoc & ", N'" & Resources.PartnerRevaluationShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'O', " & DocumentType.ReceivedServiceDoc & ", N'" & Core.Resources.BoughtServicesShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'O', " & DocumentType.SyntAccPartGroupRevaluationDoc & ", N'" & Resources.AccGroupRevaluationShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTIncomeDoc & ", N'" & Core.Resources.DocMTIncomeShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTOverheadExpDoc & ", N'" & Core.Resources.DocMTOverheadExpShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTImportDeclarationDoc & ", N'" & Resources.DocMTImportDeclaration & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTInvoiceDoc & ", N'" & Core.Resources.DocInvoiceShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTExpenseDoc & ", N'" & Core.Resources.DocMTExpenseShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTMoveDoc & ", N'" & Resources.DocMTMoveShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTInvoiceRetailDoc & ", N'" & Core.Resources.DocInvoiceRetailShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTComplectationDoc & ", N'" & Resources.DocMTComplectationShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTDeComplectationDoc & ", N'" & Resources.DocMTDeComplectationShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTReturnToSupplierDoc & ", N'" & Resources.DocMTReturnToSupplier & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTReturnFromCustomerDoc & ", N'" & Resources.DocMTReturnFromCustomer & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.QWIncomeDoc & ", N'" & Resources.DocQWIncomeShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.QWExploitDoc & ", N'" & Resources.DocQWExploitShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.QWMoveDoc & ", N'" & Resources.ShortQWMOve & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.QWOffDoc & ", N'" & Resources.ShortQWOff & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTRevaluationDoc & ", N'" & Resources.DocMTRevalShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'M', " & DocumentType.MTVATCorrectionDoc & ", N'" & Resources.MTVATCorrectionDoc & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FAPUR_PurchaseDoc & ", N'" & Resources.FAPUROp & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FAPPP_PurchasePuttingDoc & ", N'" & Resources.FAPPPOpShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FAPIO_PuttingIntoOperationDoc & ", N'" & Resources.FAPIOOpShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FAAMT_AmortisationDoc & ", N'" & Resources.FAAMTOp & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FAMOV_MovementDoc & ", N'" & Resources.FAMOVOpShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FATMP_TemporaryDemountingDoc & ", N'" & Resources.FATMPOpShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FARIO_ReturnInOperationDoc & ", N'" & Resources.FARIOOp & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FARVL_RevaluationDoc & ", N'" & Resources.FARVLOp & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FAREC_ReconstructionDoc & ", N'" & Resources.FARECOp & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FAPRT_PartialLiquidationDoc & ", N'" & Resources.FAPRTOp & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FASTR_StartDateDoc & ", N'" & Resources.FASTROpShort & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'F', " & DocumentType.FAOFF_WriteOffDoc & ", N'" & Resources.FAOFFOp & "'); " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'S', " & DocumentType.WG_PaymentDoc & ", N'" & Resources.WgOperPayments & "')  " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'S', " & DocumentType.WG_PaymentsFromAccDoc & ", N'" & Resources.WgOperPaymentsFromAcc & "')  " & _
                                   "     INSERT INTO @retTable (fOPCODE,fDOCTYPECODE,fDOCTYPE) " & _
                                   "         VALUES(N'S', " & DocumentType.WG_SyntEntriesDoc & ", N'" & Resources.Salary & "')  " & _
                                   "      RETURN " & _
                                   " END "
                    ' If this CREATE FUNCTION throws, the DeleteVIEW and CREATE VIEW below are
                    ' never reached. The previous ASAEntries definition then stays in the database
                    ' while the function it reads has already been dropped.
                    .ExecuteNonQuery()

                    ' The view references asf_ASADocTypes, so the function has to exist first.
                    ' That is why it is recreated above before this CREATE VIEW.
                    MyBase.DeleteVIEW("ASAEntries")
                    ' Each debit row (fDBCR = 1) is paired with the credit row (fDBCR = 0) of the
                    ' same fBASE and fTRANS. A transaction that lacks either side drops out. If
                    ' several debit or credit rows share one fBASE and fTRANS, the rows multiply.
                    .CommandText = " CREATE VIEW ASAEntries " & _
                                   " AS " & _
                                   " SELECT ENTRDb.fDATE, ENTRDb.fACC, ENTRDb.fACCCOR, ENTRDb.fCUR, ENTRDb.fCURCOR " & _
                                   "      , ( CASE when (ENTRDb.fCUR <> 'AMD') then  ENTRDb.fCURSUMM Else ENTRCr.fCURSUMM end ) " & _
                                   " AS fCURSUMM, ENTRCr.fSUMM AS fSUMM " & _
                                   "      , ENTRDb.fBASE, ENTRDb.fDOCNUM, ENTRDb.fCOMMENT, ENTRDb.fTRANS, T.fDOCTYPE, T.fOPCODE " & _
                                   " FROM ENTRIES As ENTRDb " & _
                                   " INNER JOIN ENTRIES As ENTRCr " & _
                                   "     On (ENTRDb.fBASE = ENTRCr.fBASE And ENTRDb.fTRANS = ENTRCr.fTRANS " & _
                                   "           And ENTRCr.fDBCR = 0 And ENTRDb.fDBCR = 1) " & _
                                   "   INNER JOIN DOCUMENTS As D With (NOLOCK) " & _
                                   "           On (D.fISN = ENTRDb.fBASE) " & _
                                   "   INNER JOIN dbo.asf_ASADocTypes() As T " & _
                                   "           On (D.fDOCTYPE = T.fDOCTYPECODE) "
                    ' In the view, fCURSUMM comes from the debit row unless the debit currency is
                    ' 'AMD', in which case the credit row's value is used. A USD debit therefore
                    ' shows its own USD amount. An AMD debit against a USD credit shows the
                    ' credit's USD amount. fSUMM always comes from the credit row. Documents whose
                    ' fDOCTYPE is absent from asf_ASADocTypes are dropped by the inner join.
                    ' DOCUMENTS is read WITH (NOLOCK), so rows from uncommitted document changes
                    ' can appear.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Calls the base-class creators and this class's asf_GetRekvValue in a fixed sequence.
        ''' </summary>
        Protected Sub CreateGeneralSPs()
            ' The creators run strictly one after another. An exception in any of them stops all
            ' the later ones, so the database can end up with only some of the general procedures
            ' recreated.
            MyBase.CreateSPAppLock()
            ' The only creator here without the MyBase prefix. It drops asf_GetRekvValue before
            ' creating it, so calling CreateGeneralSPs again replaces the function rather than
            ' failing on it.
            CreateFunc_GetRekvValue()
            MyBase.CreateSPUserParams()
            MyBase.CreateSPDictionatyTS()
            MyBase.CreateSPDatabaseSystemInfo()
            MyBase.CreateSPUserAccessItem()
            MyBase.CreateSPsTreesLog()
            MyBase.CreateSPsStringResources()
            MyBase.CreateSPsTREEDEF()
            MyBase.CreateSPsTrees()
            MyBase.CreateSPsDATAVIEWDEF()
            MyBase.CreateSPsUserReports()
            MyBase.CreateSPsAWPs()
            MyBase.CreateSPsUserScripts()
        End Sub

        ''' <summary>
        ''' Creates a scalar function that pulls one named value out of a multi-line text, where
        ''' each value sits on a line of the form NAME:value ending in CR LF. The search text is a
        ''' line feed, the name and a colon. A name therefore matches only at the start of a line
        ''' after the first: 'XNAME:' is not taken for 'NAME:', and a name on the very first line of
        ''' BODY, with no line feed before it, is not found.
        ''' </summary>
        Protected Sub CreateFunc_GetRekvValue()
            Using cmd As New SqlClient.SqlCommand()
                ' Dropping first lets this run on a database where asf_GetRekvValue already
                ' exists.
                MyBase.DeleteFunc("asf_GetRekvValue")
                With cmd
                    .Connection = connection
                    ' Worked example: BODY = 'X:1' + CR LF + 'NAME:abc' + CR LF, with REKVNAME
                    ' 'NAME'. The search text LF + 'NAME:' is 6 characters long and is found at
                    ' position 5. The next CR LF from there is at 14. Start becomes 5 + 6 = 11, so
                    ' SUBSTRING(BODY, 11, 3) returns 'abc'. Without a trailing CR LF, the end is
                    ' set one past the last character (DATALENGTH / 2 + 1, at two bytes per
                    ' character), so the value runs to the end of BODY. An absent name returns an
                    ' empty string; a NULL BODY returns NULL.
                    .CommandText = _
                        "CREATE FUNCTION asf_GetRekvValue" & _
                        "(   @BODY nvarchar(max)" & _
                        " , @REKVNAME nvarchar(32)  ) " & _
                        " RETURNS nvarchar(" & 255 & ") " & _
                        " BEGIN " & _
                        " DECLARE @VALUE nvarchar(" & 255 & ") " & _
                        " DECLARE @STARTINDEX bigint " & _
                        " DECLARE @ENDINDEX bigint  " & _
                        "  SET @REKVNAME =  CHAR(10) + @REKVNAME + ':'  " & _
                        "  SET @STARTINDEX = CHARINDEX (@REKVNAME,@BODY)   " & _
                        "   IF @STARTINDEX = 0    " & _
                        "    SET @VALUE =''   " & _
                        "   ELSE    " & _
                        "    BEGIN     " & _
                        "     SET @ENDINDEX=CHARINDEX (CHAR(13)+CHAR(10),@BODY,@STARTINDEX)     " & _
                        "     IF @ENDINDEX = 0 SET @ENDINDEX = DATALENGTH(@BODY) / 2 + 1     " & _
                        "     SET @STARTINDEX = @STARTINDEX + Len(@REKVNAME)     " & _
                        "     SET @VALUE = SUBSTRING(@BODY, @STARTINDEX , @ENDINDEX-@STARTINDEX)    " & _
                        "    END  " & _
                        "  RETURN @VALUE  " & _
                        "END "
                    ' The result is assigned to an nvarchar(255) variable, so a value longer than
                    ' 255 characters comes back cut to that length.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

#End Region

#Region "Create accountant objects"
        ''' <summary>
        ''' Creates the accounting procedures. Some come from this class and some from the base
        ''' class.
        ''' </summary>
        Protected Sub CreateAccountantSPs()
            ' Runs the creators strictly in sequence. If one throws, none of the later ones run,
            ' so the database can be left with only some of the accounting procedures recreated.
            CreateSPsChartOfAcc()
            CreateSPsAccCorrs()
            MyBase.CreateSPsCurr()
            MyBase.CreateSPsCurrExchg()
            CreateSPsAccountsInBank()
            CreateSPsCashes()
            CreateSPsPatterns()
            CreateSPsStdComment()
            CreateSPsPartners()
            CreateSPsPartType()
            CreateSPsPartnerAccountsInBank()
            CreateSPsPartnerBusinessAddresses()
            CreateSPsAnalyticGroups1()
            CreateSPsAnalyticGroups2()
            CreateSPsDocuments()
            CreateSPsDocsOrderNumbers()
            CreateSPsTaxInvoiceNumbers()
            CreateSPsWayBillInvoiceIds()
            CreateSPsEntries()
            CreateSPsDraftEntries()
            CreateSPsAccRest()
            CreateSPsReconciliationCalcsList()
            CreateSPsReconciliationAccList()
            MyBase.CreateSPsBankAm()
            CreateSPsFormulas()
            CreateSPsServices()
            CreateSPsServPriceList()
        End Sub

        ''' <summary>
        ''' Recreates the add, edit and delete procedures for CHARTOFACC. Each one is dropped first
        ''' so this can run against an existing database.
        ''' </summary>
        Protected Sub CreateSPsChartOfAcc()
            ' One command object carries all three CREATE PROCEDURE statements in turn. All three
            ' procedures share one convention: the fTS value that asp_addAcc and asp_editAcc
            ' return is the value callers must pass back in to edit or delete that row.
            Using cmd As New SqlClient.SqlCommand()
                MyBase.DeleteSP("asp_addAcc", Nothing)
                With cmd
                    .Connection = connection
                    ' asp_addAcc reports its result through @Status. It is 2 when fACC already
                    ' exists; then nothing is inserted and @TS is not assigned. It is 1 after a
                    ' successful insert. fTS is not in the INSERT column list; the value the table
                    ' gives it is captured with OUTPUT inserted.fTS into @T and returned in @TS.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addAcc  " & _
                        " @Acc nvarchar(" & 12 & ")" & _
                        " , @Caption nvarchar(" & 255 & ")" & _
                        " , @Path nvarchar(" & 104 & ")" & _
                        " , @Parent nvarchar(" & 12 & ")" & _
                        " , @Leaf bit" & _
                        " , @Type char(1)" & _
                        " , @Ident bit" & _
                        " , @Analytic1 bit" & _
                        " , @Analytic2 bit" & _
                        " , @OffBalance bit" & _
                        " , @Currencies nvarchar(" & 90 & ")" & _
                        " , @BODY nvarchar(" & 3000 & ")" & _
                        " , @TS varbinary(" & 8 & ") OUTPUT" & _
                        " , @Status int OUTPUT  " & _
                        " AS  " & _
                        "   IF EXISTS( SELECT * FROM CHARTOFACC WHERE fACC = @Acc)  " & _
                        "     SET @Status = 2  " & _
                        "   ELSE  " & _
                        "     BEGIN  " & _
                        "       DECLARE @T table(fTS varbinary(" & 8 & "))  " & _
                        "       INSERT INTO CHARTOFACC(fACC, fCAPTION, fPATH, fPARENT  " & _
                        "                            , fLEAF, fTYPE, fIDENT, fANALYTIC1, fANALYTIC2  " & _
                        "                            , fOFFBALANCE, fCURRENCIES, fBODY)  " & _
                        "                       OUTPUT inserted.fTS INTO @T  " & _
                        "                       VALUES(@Acc, @Caption, @Path, @Parent  " & _
                        "                            , @Leaf, @Type, @Ident, @Analytic1, @Analytic2  " & _
                        "                            , @OffBalance, @Currencies, @BODY)  " & _
                        "       SET @TS = (SELECT fTS FROM @T)  " & _
                        "       SET @Status = 1  " & _
                        "     END "
                    .ExecuteNonQuery()

                    ' Each procedure is dropped just before its own CREATE. If a later statement
                    ' fails, the procedures before it have already been replaced and the ones
                    ' after it are left as they were.
                    MyBase.DeleteSP("asp_editAcc", Nothing)
                    ' asp_editAcc is an optimistic update: the row changes only if fACC matches
                    ' and fTS still equals @TSI. @RowCount is read straight after the UPDATE,
                    ' before the next SET resets @@ROWCOUNT. A value of 1 means success, and @TSO
                    ' holds the new fTS. A value of 0 means the account is missing or was changed
                    ' since it was read; @TSO is then NULL because @T stayed empty. fACC is never
                    ' updated by this procedure.
                    .CommandText = _
                        "CREATE PROCEDURE asp_editAcc  " & _
                        " @Acc nvarchar(" & 12 & ")" & _
                        " , @Caption nvarchar(" & 255 & ")" & _
                        " , @Path nvarchar(" & 104 & ")" & _
                        " , @Parent nvarchar(" & 12 & ")" & _
                        " , @Leaf bit" & _
                        " , @Type char(1)" & _
                        " , @Ident bit" & _
                        " , @Analytic1 bit" & _
                        " , @Analytic2 bit" & _
                        " , @OffBalance bit" & _
                        " , @Currencies nvarchar(" & 90 & ")" & _
                        " , @BODY nvarchar(" & 3000 & ")" & _
                        " , @TSI varbinary(" & 8 & ")" & _
                        " , @TSO varbinary(" & 8 & ") OUTPUT" & _
                        " , @RowCount int OUTPUT  " & _
                        " AS  " & _
                        "   DECLARE @T table(fTS varbinary(" & 8 & "))  " & _
                        "   UPDATE CHARTOFACC  " & _
                        "     SET fCAPTION = @Caption, fPATH = @Path  " & _
                        "       , fPARENT = @Parent, fLEAF = @Leaf  " & _
                        "       , fTYPE = @Type, fIDENT = @Ident, fANALYTIC1 = @Analytic1, fANALYTIC2 = @Analytic2  " & _
                        "       , fOFFBALANCE = @OffBalance, fCURRENCIES = @Currencies, fBODY = @BODY  " & _
                        "   OUTPUT inserted.fTS INTO @T  " & _
                        "   WHERE fACC = @Acc AND fTS = @TSI  " & _
                        "   SET @RowCount = @@ROWCOUNT  " & _
                        "   SET @TSO = (SELECT fTS FROM @T) "
                    .ExecuteNonQuery()

                    ' Dropped just before its own CREATE, like the two procedures above.
                    MyBase.DeleteSP("asp_deleteAcc", Nothing)
                    ' asp_deleteAcc applies the same fTS check. @RowCount 0 means nothing was
                    ' deleted, either because the account does not exist or because its fTS no
                    ' longer equals @TS. A caller holding an outdated fTS must read the row again
                    ' before deleting.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteAcc  " & _
                        " @Acc nvarchar(" & 12 & ")" & _
                        " , @TS varbinary(" & 8 & ")" & _
                        " , @RowCount int OUTPUT  " & _
                        " AS  " & _
                        "   DELETE FROM CHARTOFACC  " & _
                        "   WHERE fACC = @Acc AND fTS = @TS  " & _
                        "   SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

#End Region

    End Class

End Namespace
