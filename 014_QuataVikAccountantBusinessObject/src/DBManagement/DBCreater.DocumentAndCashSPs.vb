' Installs the SQL Server stored procedures that the accounting objects use for documents,
' per-date order numbers, bank accounts, cash desks and account correspondences. Each Create… sub
' reuses one SqlCommand on the class's connection. For every procedure it calls DeleteSP with the
' procedure name, sets CommandText to a CREATE PROCEDURE script and executes it. Most edit and
' delete procedures match the row on its key plus the caller's last-read fTS value. They report
' the affected count in @RowCount, so a result of 0 means the row was changed or removed since it
' was read. Add and edit procedures that check uniqueness return @Status, where 2 means a
' duplicate key and 1 means the write ran.
Imports QuataVik.Core
Imports QuataVik.Core.DBManagement

Namespace DBManagement

    Partial Friend Class DBCreater
        Inherits DBCreaterBase

        ''' <summary>
        ''' Creates the document procedures: insert, concurrency-checked update, hard delete, a soft
        ''' delete that sets a fixed state, and a read of a few header fields.
        ''' </summary>
        Protected Sub CreateSPsDocuments()
            ' A single command object is reused for all five scripts; only CommandText changes
            ' between executions, and the Using block disposes it even if a script fails.
            Using c As New SqlClient.SqlCommand
                With c
                    ' Every CREATE PROCEDURE here is preceded by a DeleteSP call for the same
                    ' name. CREATE PROCEDURE fails if the name already exists, so keep this
                    ' pairing when adding a procedure.
                    MyBase.DeleteSP("asp_addDocument", Nothing)
                    ' The connection is assigned once; every later ExecuteNonQuery in this block
                    ' runs on it.
                    .Connection = connection
                    ' The new row's fTS cannot be returned directly from INSERT…VALUES, so OUTPUT
                    ' INSERTED.fTS captures it in the table variable @T and copies it into @TS.
                    ' The insert writes exactly one row, so the scalar subquery gets exactly one
                    ' value. The caller keeps that value for its next edit or delete of the
                    ' document.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addDocument " & _
                            "  @ISN uniqueidentifier , @DocType tinyint , @DocState tinyint , @Date smalldatetime , @DocNum nvarchar(13) , @PartName nvarchar(50) , @Curr nchar(3) , @Summ money " & _
                            ", @Comment nvarchar(255) , @BaseISN uniqueidentifier , @OrderNum int , @BODY nvarchar(max), @UserId smallint " & _
                            ", @PartID int , @CrPartID int , @MTID int , @ExpType char(1) , @InvN nvarchar(20) , @InvDate smalldatetime , @EntryState tinyint " & _
                            ", @EmplIDRespIn int , @EmplIDRespOut int , @VATType char(1) , @Spec nvarchar(100) , @EXTBODY nvarchar(3000) , @ETLState char(1) " & _
                            ", @TS varbinary(8) OUTPUT   " & _
                        "AS " & _
                        "    DECLARE @T table(fTS varbinary(8)) " & _
                        "    INSERT INTO DOCUMENTS(fISN, fDOCTYPE, fDOCSTATE, fDATE, fDOCNUM " & _
                        "                        , fPARTNAME, fCUR, fSUMM, fCOMMENT " & _
                        "                        , fBASEISN, fORDERNUM, fBODY, fUSERID " & _
                        "                        , fPARTID, fCRPARTID, fMTID " & _
                        "                        , fEXPTYPE, fINVN, fINVDATE " & _
                        "                        , fENTRYSTATE, fVATTYPE, fSPEC, fEXTBODY " & _
                        "                        , fEMPLIDRESPIN, fEMPLIDRESPOUT, fETLSTATE) " & _
                        "                   OUTPUT INSERTED.fTS INTO @T " & _
                        "                   VALUES(@ISN, @DocType, @DocState, @Date, @DocNum " & _
                        "                        , @PartName, @Curr, @Summ, @Comment " & _
                        "                        , @BaseISN, @OrderNum, @BODY, @UserId " & _
                        "                        , @PartID, @CrPartID, @MTID " & _
                        "                        , @ExpType, @InvN, @InvDate " & _
                        "                        , @EntryState, @VATType, @Spec, @EXTBODY " & _
                        "                        , @EmplIDRespIn, @EmplIDRespOut, @ETLState) " & _
                        "    SET @TS = (SELECT fTS FROM @T) "
                    ' SQL Server requires CREATE PROCEDURE to be the only statement in its batch,
                    ' which is why each procedure gets its own CommandText and ExecuteNonQuery.
                    .ExecuteNonQuery()

                    ' asp_editDocument updates every column except the key fISN, stamps
                    ' fCHANGEDATE with the server time, and returns both the affected row count
                    ' and the row's new fTS.
                    MyBase.DeleteSP("asp_editDocument", Nothing)
                    ' The WHERE clause requires fTS = @TSI, the value the caller last read. If
                    ' another session changed or deleted the row, no row matches, @RowCount is 0
                    ' and @TSO is NULL because @T stays empty. On success @RowCount is 1 and @TSO
                    ' holds the updated row's fTS taken from OUTPUT INSERTED.
                    .CommandText = _
                        "CREATE PROCEDURE asp_editDocument " & _
                            "  @ISN uniqueidentifier , @DocType tinyint , @DocState tinyint , @Date smalldatetime , @DocNum nvarchar(13) , @PartName nvarchar(50) , @Curr nchar(3) , @Summ money " & _
                            ", @Comment nvarchar(255) , @BaseISN uniqueidentifier , @OrderNum int , @UserId smallint , @BODY nvarchar(max) " & _
                            ", @PartID int , @CrPartID int , @MTID int , @ExpType char(1) , @InvN nvarchar(20) , @InvDate smalldatetime , @EntryState tinyint " & _
                            ", @EmplIDRespIn int , @EmplIDRespOut int , @VATType char(1) , @Spec nvarchar(100) , @EXTBODY nvarchar(3000) , @ETLState char(1) " & _
                            ", @TSI varbinary(8) , @TSO varbinary(8) OUTPUT , @RowCount int OUTPUT   " & _
                        "AS " & _
                        "    DECLARE @T table(fTS varbinary(8)) " & _
                        "    UPDATE DOCUMENTS " & _
                        "      SET fDOCTYPE = @DocType, fDOCSTATE = @DocState " & _
                        "        , fDATE = @Date, fDOCNUM = @DocNum, fPARTNAME = @PartName, fCUR = @Curr " & _
                        "        , fSUMM = @Summ, fCOMMENT = @Comment, fORDERNUM = @OrderNum " & _
                        "        , fBASEISN = @BaseISN, fUSERID = @UserId, fBODY = @BODY " & _
                        "        , fPARTID = @PartID, fCRPARTID = @CrPartID, fMTID = @MTID " & _
                        "        , fEXPTYPE = @ExpType, fINVN = @InvN, fINVDATE = @InvDate " & _
                        "        , fENTRYSTATE = @EntryState " & _
                        "        , fEMPLIDRESPIN  = @EmplIDRespIn " & _
                        "        , fEMPLIDRESPOUT = @EmplIDRespOut " & _
                        "        , fVATTYPE = @VATType " & _
                        "        , fSPEC = @Spec " & _
                        "        , fEXTBODY = @EXTBODY " & _
                        "        , fCHANGEDATE = getdate() " & _
                        "        , fETLSTATE = @ETLState " & _
                        "    OUTPUT INSERTED.fTS INTO @T " & _
                        "    WHERE fISN = @ISN AND fTS = @TSI " & _
                        "    SET @RowCount = @@ROWCOUNT " & _
                        "    SET @TSO = (SELECT fTS FROM @T)"
                    .ExecuteNonQuery()

                    ' asp_deleteDoc physically removes the row, guarded by the same key plus fTS
                    ' match. @RowCount 0 means the document was missing or had been changed since
                    ' it was read.
                    MyBase.DeleteSP("asp_deleteDoc", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteDoc " & _
                            "  @ISN uniqueidentifier , @TS varbinary(8) , @RowCount int OUTPUT   " & _
                        "AS " & _
                        "    DELETE FROM DOCUMENTS " & _
                        "    WHERE fISN = @ISN AND fTS = @TS " & _
                        "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_UpdateDocStateToDeleted", Nothing)
                    ' Marks a document deleted without removing it by writing the fixed fDOCSTATE
                    ' 99, together with the given entry state and user. It uses the same fTS guard
                    ' and @RowCount result as the hard delete. It does not return a new fTS, so
                    ' the caller's stored value is no longer usable for a further edit.
                    .CommandText = _
                        "CREATE PROCEDURE asp_UpdateDocStateToDeleted " & _
                            "  @ISN uniqueidentifier , @EntryState tinyint , @UserID smallint , @TS varbinary(8) , @RowCount int OUTPUT   " & _
                        "AS " & _
                        "    UPDATE DOCUMENTS " & _
                        "      SET fDOCSTATE = 99" & _
                        "        , fENTRYSTATE = @EntryState " & _
                        "        , fUSERID = @UserID " & _
                        "    WHERE fISN = @ISN AND fTS = @TS " & _
                        "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_getDocumentProp", Nothing)
                    ' A SELECT that assigns variables returns no result set and fills the OUTPUT
                    ' parameters from the matching row. If no row has this fISN, no assignment
                    ' happens and the outputs keep whatever values the caller passed in.
                    .CommandText =
                        "CREATE PROCEDURE asp_getDocumentProp " & _
                            "  @ISN uniqueidentifier , @DocType tinyint OUTPUT, @DocState tinyint OUTPUT " & _
                            ", @Date smalldatetime OUTPUT , @DocNum nvarchar(13) OUTPUT , @EntryState tinyint OUTPUT   " & _
                        "AS " & vbNewLine & _
                        " SELECT @DocType = fDOCTYPE, @Date = fDATE " & _
                        "      , @DocNum = fDOCNUM, @DocState = fDOCSTATE, @EntryState = fENTRYSTATE  " & _
                        "FROM DOCUMENTS WHERE fISN = @ISN;"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the two procedures that keep one running order-number counter per date in
        ''' DOCSORDERNUMBERS.
        ''' </summary>
        Protected Sub CreateSPsDocsOrderNumbers()
            Using c As New SqlClient.SqlCommand
                With c
                    'asp_getDocMaxOrderNum
                    MyBase.DeleteSP("asp_getDocMaxOrderNum", Nothing)
                    .Connection = connection
                    ' Allocates the next order number for a date. The first call for a date
                    ' inserts a counter row with 0 and returns 0. Each later call adds 10 to the
                    ' stored value, saves it and returns it. For example, three calls for the same
                    ' day return 0, 10 and 20.
                    .CommandText =
                        "CREATE PROCEDURE asp_getDocMaxOrderNum " &
                            "  @Date smalldatetime , @MaxOrderNum int OUTPUT   " &
                        "AS " &
                        "    IF EXISTS (SELECT fORDERNUM FROM DOCSORDERNUMBERS WHERE fDATE = @Date) " &
                        "      BEGIN " &
                        "         SET @MaxOrderNum = (SELECT fORDERNUM FROM DOCSORDERNUMBERS WHERE fDATE = @Date ) + 10 " &
                        "         UPDATE DOCSORDERNUMBERS SET fORDERNUM = @MaxOrderNum  WHERE fDATE = @Date " &
                        "      END " &
                        "    ELSE " &
                        "      BEGIN " &
                        "         INSERT INTO DOCSORDERNUMBERS(fDATE, fORDERNUM) " &
                        "                                 VALUES(@Date, 0) " &
                        "         SET @MaxOrderNum = 0 " &
                        "      END "
                    .ExecuteNonQuery()

                    ' Raises a date's counter to a manually entered order number when that number
                    ' is higher, so later calls to asp_getDocMaxOrderNum continue above it. For
                    ' example, with a stored value of 20 and @OrderNum 35, the stored value
                    ' becomes 35 and the next allocation returns 45. With @OrderNum 15 nothing
                    ' changes.
                    MyBase.DeleteSP("asp_updateDocMaxOrderNumIfNeeded", Nothing)
                    ' If no counter row exists for the date, @MaxOrderNum stays NULL, the
                    ' comparison is not true and nothing is inserted or updated. The row must
                    ' first be created by asp_getDocMaxOrderNum.
                    .CommandText =
                        "CREATE PROCEDURE asp_updateDocMaxOrderNumIfNeeded " &
                            "  @Date smalldatetime , @OrderNum int   " &
                        "AS " &
                        "    DECLARE @MaxOrderNum int " &
                        "    SELECT @MaxOrderNum = fORDERNUM FROM DOCSORDERNUMBERS WHERE fDATE = @Date " &
                        "    IF @OrderNum > @MaxOrderNum " &
                        "      BEGIN " &
                        "        UPDATE DOCSORDERNUMBERS SET fORDERNUM = @OrderNum WHERE fDATE = @Date " &
                        "      END "
                    .ExecuteNonQuery()

                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the bank account procedures; a bank account row is identified by the pair
        ''' fACCOUNT and fCURR.
        ''' </summary>
        Protected Sub CreateSPsAccountsInBank()

            Using c As New SqlClient.SqlCommand
                With c
                    MyBase.DeleteSP("asp_addAccInBank", Nothing)
                    .Connection = connection
                    ' The duplicate test compares the stored account with its dashes removed
                    ' against @AccountForKey, which the caller supplies already stripped, within
                    ' the same currency. For example, a stored "12-34" and a key "1234" in the
                    ' same currency give @Status 2. The number is stored exactly as given in
                    ' @Account; @AccountForKey is used only for this test.
                    .CommandText =
                        "CREATE PROCEDURE asp_addAccInBank " &
                            "  @Account nvarchar(22) , @AccountForKey nvarchar(22) , @Caption nvarchar(50) , @Acc nvarchar(12) " &
                            ", @Default bit , @NextNum nvarchar(13) , @Curr nchar(3) , @BankingMode char(1) " &
                            ", @Status int OUTPUT   " &
                        "AS " &
                        "    IF EXISTS( SELECT * FROM ACCOUNTSINBANK WHERE " &
                        "            REPLACE(fACCOUNT,'-','') = @AccountForKey AND fCURR = @Curr) " &
                        "      SET @Status = 2 " &
                        "    ELSE " &
                        "      BEGIN " &
                        "        INSERT INTO ACCOUNTSINBANK(fACCOUNT, fCAPTION, fACC, fDEFAULT " &
                        "                                 , fNEXTNUM, fCURR, fBANKINGMODE) " &
                        "                            VALUES(@Account, @Caption, @Acc, @Default " &
                        "                                 , @NextNum, @Curr, @BankingMode) " &
                        "        SET @Status = 1 " &
                        "      END "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_editAccInBank", Nothing)
                    ' The duplicate check runs only when the currency changes, and it compares
                    ' fACCOUNT without removing dashes. The account number itself is never
                    ' changed, because it is only part of the WHERE key. @Status is 1 whenever the
                    ' update branch runs, even if the fTS guard matched nothing, so callers must
                    ' also check @RowCount. On the duplicate path @RowCount is never assigned.
                    .CommandText =
                        "CREATE PROCEDURE asp_editAccInBank " &
                            "  @Account nvarchar(22) , @Caption nvarchar(50) , @Acc nvarchar(12) , @Default bit " &
                            ", @NextNum nvarchar(13) , @Curr nchar(3) , @OldCurr nchar(3) , @BankingMode char(1) " &
                            ", @TS varbinary(8) , @Status int OUTPUT , @RowCount int OUTPUT   " &
                        "AS " &
                        "    IF EXISTS( SELECT * FROM ACCOUNTSINBANK " &
                        "               WHERE fACCOUNT = @Account AND fCURR = @Curr " &
                        "                 AND @Curr <> @OldCurr) " &
                        "      SET @Status = 2 " &
                        "    ELSE " &
                        "      BEGIN " &
                        "        UPDATE ACCOUNTSINBANK " &
                        "          SET fCAPTION = @Caption " &
                        "            , fACC = @Acc " &
                        "            , fDEFAULT = @Default " &
                        "            , fNEXTNUM = @NextNum " &
                        "            , fCURR = @Curr " &
                        "            , fBANKINGMODE = @BankingMode " &
                        "        WHERE fACCOUNT = @Account AND fCURR = @OldCurr AND fTS = @TS " &
                        "          SET @RowCount = @@ROWCOUNT " &
                        "          SET @Status = 1 " &
                        "      END "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_deleteAccInBank", Nothing)
                    ' Deletes a bank account only if account, currency and fTS all still match;
                    ' @RowCount tells the caller whether that happened.
                    .CommandText =
                        "CREATE PROCEDURE asp_deleteAccInBank " &
                            "  @Account nvarchar(22) , @Curr nchar(3) , @TS varbinary(8) , @RowCount int OUTPUT   " &
                        "AS " &
                        "    DELETE FROM ACCOUNTSINBANK " &
                        "    WHERE fACCOUNT = @Account AND fCURR = @Curr AND fTS = @TS " &
                        "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_setDefaultAccountNotDefault", Nothing)
                    ' Clears the default flag on every other account and currency pair and leaves
                    ' the given pair untouched. After an add or edit has set that pair's fDEFAULT,
                    ' calling this leaves it as the only default.
                    .CommandText =
                        "CREATE PROCEDURE asp_setDefaultAccountNotDefault " &
                            "  @Account nvarchar(22) , @Curr nchar(3)   " &
                        "AS " &
                        "    UPDATE ACCOUNTSINBANK " &
                        "      SET fDEFAULT = 0 " &
                        "    WHERE fDEFAULT = 1 AND (fACCOUNT <> @Account OR fCURR <> @Curr) "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_UpdateNextNumberForSettlAccount", Nothing)
                    ' Stores the next document number for a bank account. There is no fTS
                    ' condition, so it overwrites the value regardless of concurrent edits.
                    .CommandText =
                        "CREATE PROCEDURE asp_UpdateNextNumberForSettlAccount " &
                            "  @Account nvarchar(22) , @Curr nchar(3) , @NextNum nvarchar(13)   " &
                        "AS " &
                        "    UPDATE ACCOUNTSINBANK " &
                        "      SET fNEXTNUM = @NextNum " &
                        "    WHERE fACCOUNT = @Account AND fCURR = @Curr "
                    .ExecuteNonQuery()
                End With
            End Using

        End Sub

        ''' <summary>
        ''' Creates the cash desk procedures; a cash desk row is identified by fCODE alone, and a
        ''' separate procedure renames that code.
        ''' </summary>
        Protected Sub CreateSPsCashes()
            Using c As New SqlClient.SqlCommand
                With c
                    'asp_addCash
                    MyBase.DeleteSP("asp_addCash", Nothing)
                    .Connection = connection
                    ' Rejects an existing code with @Status 2. Otherwise it inserts the cash desk
                    ' with the company fields fTAXCODE, fCOMPANYNAME and fCOMPANYADDRESS set to
                    ' empty strings and fB2BPUBLISH set to 0. Those fields are filled only later
                    ' by asp_addCompanyData.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addCash " & _
                            "  @Code nvarchar(8) , @Caption nvarchar(50) , @Acc nvarchar(12) , @Default bit " & _
                            ", @NextNumIn nvarchar(13) , @NextNumOut nvarchar(13) , @Curr nchar(3) " & _
                            ", @ECRCrn nvarchar(13) , @ECRIP nvarchar(15) , @ECRPort char(5) " & _
                            ", @ECRPassword nvarchar(255) , @ECRDepWithVAT nvarchar(20) , @ECRDepWithOutVAT nvarchar(20) " & _
                            ", @ECRPrintMode char(1) , @Status int OUTPUT   " & _
                        "AS " & _
                        "    IF EXISTS( SELECT * FROM CASHES WHERE fCODE = @Code) " & _
                        "      SET @Status = 2 " & _
                        "    ELSE " & _
                        "      BEGIN " & _
                        "        INSERT INTO CASHES(fCODE, fCAPTION, fACC, fDEFAULT " & _
                        "                         , fNEXTNUMIN, fNEXTNUMOUT, fCURR " & _
                        "                         , fECRCRN, fECRIP, fECRPORT, fECRPASSWORD " & _
                        "                         , fECRDEPWITHVAT,fECRDEPWITHOUTVAT, fECRPRINTMODE " & _
                        "                         , fTAXCODE, fCOMPANYNAME, fCOMPANYADDRESS, fB2BPUBLISH) " & _
                        "                    VALUES(@Code, @Caption, @Acc, @Default " & _
                        "                         , @NextNumIn, @NextNumOut, @Curr " & _
                        "                         , @ECRCrn, @ECRIP, @ECRPort, @ECRPassword " & _
                        "                         , @ECRDepWithVAT,@ECRDepWithOutVAT, @ECRPrintMode, '', '', '', 0) " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_editCash", Nothing)
                    ' Every edit also resets the tax code, company name and company address to
                    ' empty strings and fB2BPUBLISH to 0. Company data added through
                    ' asp_addCompanyData is therefore lost after any later edit and must be added
                    ' again. fCODE is not changed here; asp_EditOnlyCashCode renames it.
                    .CommandText = _
                        "CREATE PROCEDURE asp_editCash " & _
                            "  @Code nvarchar(8) , @Caption nvarchar(50) , @Acc nvarchar(12) , @Default bit " & _
                            ", @NextNumIn nvarchar(13) , @NextNumOut nvarchar(13) , @Curr nchar(3) " & _
                            ", @ECRCrn nvarchar(13) , @ECRIP nvarchar(15) , @ECRPort char(5) " & _
                            ", @ECRPassword nvarchar(255) , @ECRDepWithVAT nvarchar(20) , @ECRDepWithOutVAT nvarchar(20) " & _
                            ", @ECRPrintMode char(1) , @TS varbinary(8) , @RowCount int OUTPUT   " & _
                        "AS " & _
                        "    UPDATE CASHES " & _
                        "      SET fCAPTION = @Caption " & _
                        "        , fACC = @Acc " & _
                        "        , fDEFAULT = @Default " & _
                        "        , fNEXTNUMIN  = @NextNumIn " & _
                        "        , fNEXTNUMOUT = @NextNumOut " & _
                        "        , fCURR = @Curr " & _
                        "        , fECRCRN = @ECRCrn " & _
                        "        , fECRIP = @ECRIP " & _
                        "        , fECRPORT = @ECRPort " & _
                        "        , fECRPASSWORD = @ECRPassword " & _
                        "        , fECRDEPWITHVAT = @ECRDepWithVAT " & _
                        "        , fECRDEPWITHOUTVAT = @ECRDepWithOutVAT " & _
                        "        , fECRPRINTMODE = @ECRPrintMode " & _
                        "        , fTAXCODE = '' " & _
                        "        , fCOMPANYNAME = '' " & _
                        "        , fCOMPANYADDRESS = '' " & _
                        "        , fB2BPUBLISH = 0 " & _
                        "    WHERE fCODE = @Code AND fTS = @TS " & _
                        "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_deleteCash", Nothing)
                    ' Deletes a cash desk only when the code and the caller's fTS still match;
                    ' @RowCount is 0 otherwise.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteCash " & _
                            "  @Code nvarchar(8) , @TS varbinary(8) , @RowCount int OUTPUT   " & _
                        "AS " & _
                        "    DELETE FROM CASHES " & _
                        "    WHERE fCODE = @Code AND fTS = @TS " & _
                        "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_setDefaultCashNotDefault", Nothing)
                    ' Clears the default flag on every cash desk except @Code. The given desk's
                    ' own flag is set through add or edit.
                    .CommandText = _
                        "CREATE PROCEDURE asp_setDefaultCashNotDefault " & _
                            "  @Code nvarchar(8)   " & _
                        "AS " & _
                        "    UPDATE CASHES " & _
                        "      SET fDEFAULT = 0 " & _
                        "    WHERE fDEFAULT = 1 AND fCODE <> @Code "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_UpdateNextNumberIn", Nothing)
                    ' Stores the next incoming document number for a cash desk without an fTS
                    ' check.
                    .CommandText = _
                    "CREATE PROCEDURE asp_UpdateNextNumberIn " & _
                        "  @Code nvarchar(8) , @NextNumIn nvarchar(13)   " & _
                    "AS " & _
                    "    UPDATE CASHES " & _
                    "      SET fNEXTNUMIN = @NextNumIn " & _
                    "    WHERE fCODE = @Code "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_UpdateNextNumberOut", Nothing)
                    ' Stores the next outgoing document number for a cash desk, also without an
                    ' fTS check.
                    .CommandText = _
                    "CREATE PROCEDURE asp_UpdateNextNumberOut " & _
                        "  @Code nvarchar(8) , @NextNumOut nvarchar(13)   " & _
                    "AS " & _
                    "    UPDATE CASHES " & _
                    "      SET fNEXTNUMOUT = @NextNumOut " & _
                    "    WHERE fCODE = @Code "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_EditOnlyCashCode", Nothing)
                    ' Any existing row with @NewCode gives @Status 2, including the desk's own row
                    ' when @NewCode equals @OldCode. When the update branch runs, @Status is 1
                    ' even if the fTS guard matched nothing, so @RowCount must be checked as well.
                    .CommandText = _
                        "CREATE PROCEDURE asp_EditOnlyCashCode " & _
                            "  @OldCode nvarchar(8) , @NewCode nvarchar(8) , @TS varbinary(8) " & _
                            ", @Status int OUTPUT , @RowCount int OUTPUT   " & _
                        "AS " & _
                        "    IF EXISTS( SELECT * FROM CASHES WHERE fCODE = @NewCode) " & _
                        "      SET @Status = 2 " & _
                        "    ELSE " & _
                        "      BEGIN " & _
                        "        UPDATE CASHES " & _
                        "          SET fCODE = @NewCode " & _
                        "        WHERE fCODE = @OldCode AND fTS = @TS " & _
                        "        SET @RowCount = @@ROWCOUNT " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_addCompanyData", Nothing)
                    ' Company data can be written once per cash desk: a desk whose fTAXCODE is
                    ' already non-empty gives @Status 2. An unknown @Code passes the EXISTS test,
                    ' updates nothing and still returns 1. The write also resets fB2BPUBLISH to 0.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addCompanyData " & _
                            "  @Code nvarchar(8) , @TaxCode nvarchar(15) " & _
                            ", @ECRCrn nvarchar(13) , @CompanyName nvarchar(50) , @CompanyAddress nvarchar(100) , @Status int OUTPUT   " & _
                        "AS " & _
                        "    IF EXISTS( SELECT * FROM CASHES WHERE fCODE = @Code and " & _
                        "                   fTAXCODE <> '') " & _
                        "      SET @Status = 2 " & _
                        "    ELSE " & _
                        "      BEGIN " & _
                        "        UPDATE CASHES " & _
                        "          SET fTAXCODE = @TaxCode " & _
                        "            , fECRCRN = @ECRCrn " & _
                        "            , fCOMPANYNAME = @CompanyName " & _
                        "            , fCOMPANYADDRESS = @CompanyAddress " & _
                        "            , fB2BPUBLISH = 0 " & _
                        "          WHERE fCODE = @Code " & _
                        "        SET @Status = 1 " & _
                        "      END "

                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_updateCompanyDataB2BPublish", Nothing)
                    ' Sets the publish flag to 1 for a cash desk. It is set back to 0 by
                    ' asp_addCompanyData and by every asp_editCash.
                    .CommandText = _
                        "CREATE PROCEDURE asp_updateCompanyDataB2BPublish " & _
                            "  @Code nvarchar(8)   " & _
                        "AS " & _
                        "    UPDATE CASHES " & _
                        "      SET fB2BPUBLISH = 1 " & _
                        "    WHERE fCODE = @Code "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the procedures for account correspondence pairs, where the pair fACC and
        ''' fACCCORR is the row's key.
        ''' </summary>
        Protected Sub CreateSPsAccCorrs()
            Using c As New SqlClient.SqlCommand
                With c
                    'asp_addAccCorr
                    MyBase.DeleteSP("asp_addAccCorr", Nothing)
                    .Connection = connection
                    ' A pair that already exists gives @Status 2; otherwise the pair and its
                    ' description are inserted and @Status is 1.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addAccCorr " & _
                            "  @Acc nvarchar(12) , @AccCorr nvarchar(12) , @Descr nvarchar(4000) , @Status int OUTPUT   " & _
                        "AS " & _
                        "    IF EXISTS( SELECT * FROM ACCCORRS WHERE fACC = @Acc AND fACCCORR = @AccCorr) " & _
                        "      SET @Status = 2 " & _
                        "    ELSE " & _
                        "      BEGIN " & _
                        "        INSERT INTO ACCCORRS(fACC, fACCCORR, fDESCR) " & _
                        "                      VALUES(@Acc, @AccCorr, @Descr) " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()

                    'asp_editAccCorr
                    MyBase.DeleteSP("asp_editAccCorr", Nothing)
                    ' The key pair itself can be changed. The duplicate test applies only when the
                    ' new pair differs from the old one, so saving only a new description does not
                    ' find the row's own key and report a clash. For example, changing (A, B) to
                    ' (A, C) gives @Status 2 if (A, C) exists. @RowCount must still be checked,
                    ' because @Status is 1 even when the fTS guard matched nothing.
                    .CommandText = _
                        "CREATE PROCEDURE asp_editAccCorr " & _
                            "  @Acc nvarchar(12) , @AccCorr nvarchar(12) " & _
                            ", @AccOld nvarchar(12) , @AccCorrOld nvarchar(12) , @Descr nvarchar(4000) " & _
                            ", @TS varbinary(8) , @Status int OUTPUT , @RowCount int OUTPUT   " & _
                        "AS " & _
                        "    IF EXISTS( SELECT * FROM ACCCORRS WHERE fACC = @Acc AND fACCCORR = @AccCorr " & _
                        "                        And (@Acc <> @AccOld Or @AccCorr <> @AccCorrOld)) " & _
                        "      SET @Status = 2 " & _
                        "    ELSE " & _
                        "      BEGIN " & _
                        "        UPDATE ACCCORRS " & _
                        "          SET fACC = @Acc " & _
                        "            , fACCCORR = @AccCorr " & _
                        "            , fDESCR = @Descr " & _
                        "        WHERE fACC = @AccOld AND fACCCORR = @AccCorrOld AND fTS = @TS " & _
                        "        SET @RowCount = @@ROWCOUNT " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()

                    'asp_deleteAccCorr
                    MyBase.DeleteSP("asp_deleteAccCorr", Nothing)
                    ' Deletes a correspondence pair only if its fTS is unchanged since it was
                    ' read; @RowCount reports 1 or 0.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteAccCorr " & _
                            "  @Acc nvarchar(12) , @AccCorr nvarchar(12) , @TS varbinary(8) , @RowCount int OUTPUT   " & _
                        "AS " & _
                        "    DELETE FROM ACCCORRS " & _
                        "    WHERE fACC = @Acc AND fACCCORR = @AccCorr AND fTS = @TS " & _
                        "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub


    End Class
End Namespace
