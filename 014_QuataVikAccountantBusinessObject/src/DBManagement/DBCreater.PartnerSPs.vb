' Installs the SQL Server stored procedures for partners, partner types, partners' bank accounts
' and business addresses, tax invoice numbers, waybill and invoice identifiers, and standard
' comments. Each Protected Sub uses one SqlCommand over the shared connection and handles one
' table group. For each procedure it calls DeleteSP with the name, then runs a CREATE PROCEDURE
' text. The generated procedures share conventions: @Status 1 means done and 2 means the key
' already exists, and many edits and deletes match on the caller's fTS value so that @RowCount or
' a NULL timestamp shows a stale read.
Imports System.Data.SqlClient
Imports QuataVik.Core.DBManagement
Imports System.IO

Namespace DBManagement

    Partial Friend Class DBCreater
        Inherits DBCreaterBase

#Region "Protected methods"

        ''' <summary>
        ''' Creates the six PARTNERS procedures: add, full edit, code-only edit, default-account
        ''' edit, actor edit and delete. The connection must already be open, because
        ''' SqlCommand.ExecuteNonQuery throws on a closed connection.
        ''' </summary>
        Protected Sub CreateSPsPartners()
            ' One command object is reused for every CREATE in this method, and Using disposes it
            ' even when a CREATE throws partway through. The procedures created before the failure
            ' stay in place.
            Using cmd As New SqlCommand
                With cmd
                    ' CREATE PROCEDURE fails in SQL Server when a procedure of the same name
                    ' exists, so each CREATE depends on the DeleteSP call just before it. This
                    ' call runs before .Connection is assigned, so it cannot use this command's
                    ' connection.
                    DeleteSP("asp_addPartner", Nothing)
                    .Connection = connection
                    ' Each procedure is sent as its own command because CREATE PROCEDURE must be
                    ' the first statement in its batch. The partner code is the duplicate key: if
                    ' fPARTCODE already holds @PartCode, only @Status = 2 is set and @TS and
                    ' @PartID are left unassigned. Otherwise the row is inserted, the new fTS is
                    ' captured through OUTPUT into a table variable, and @PartID is read from
                    ' @@IDENTITY, the last identity value the session produced.
                    .CommandText = "CREATE PROCEDURE asp_addPartner " & _
                        "  @PartCode nvarchar(12) , @Caption nvarchar(50) , @FullCaption nvarchar(255) " & _
                        ", @Type nchar(5) , @SettlAcc nvarchar(22) " & _
                        ", @Foreign bit , @Taxcode nvarchar(20) , @VATPayer bit , @Address nvarchar(255) " & _
                        ", @BusinessAddress nvarchar(255) " & _
                        ", @ManagerPost nvarchar(32) , @ManagerFIO nvarchar(50) " & _
                        ", @ChiefAccPost nvarchar(32) , @ChiefAccFIO nvarchar(50) " & _
                        ", @PartStateRegister nvarchar(32) , @Passport nvarchar(32) " & _
                        ", @MainAim nvarchar(50) , @Phone nvarchar(50) " & _
                        ", @Email nvarchar(129) , @Contract nvarchar(50) " & _
                        ", @ContractDate smalldatetime , @SaleDiscountPercent smallmoney " & _
                        ", @PartISN uniqueidentifier " & _
                        ", @BuyerAdditionalData nvarchar(255) " & _
                        ", @BuyerShippingMethod nvarchar(255) " & _
                        ", @ByWhomFio nvarchar(255) " & _
                        ", @AuthorizationDate smalldatetime " & _
                        ", @AuthorizationNumber nvarchar(255) " & _
                        ", @ActorID int " & _
                        ", @b2bState tinyint , @b2bUserCount int , @b2bProductCount int " & _
                        ", @BODY nvarchar(3000) " & _
                        ", @TS varbinary(8) OUTPUT " & _
                        ", @Status int OUTPUT " & _
                        ", @PartID int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM PARTNERS WHERE fPARTCODE = @PartCode) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        DECLARE @T table(fTS varbinary(8)) " & _
                      "        INSERT INTO PARTNERS(fPARTCODE, fCAPTION, fFULLCAPTION, fTYPE " & _
                      "                           , fSETTLACC, fTAXCODE, fVATPAYER, fADDRESS, fFOREIGN " & _
                      "                           , fBUSINESSADDRESS, fMANAGERPOST, fMANAGERFIO " & _
                      "                           , fCHIEFACCPOST, fCHIEFACCFIO, fPARTSTATEREGISTER " & _
                      "                           , fPASSPORT, fMAINAIM, fPHONE, fEMAIL, fCONTRACT " & _
                      "                           , fCONTRACTDATE, fSALEDISCOUNTPERCENT, fPARTISN " & _
                      "                           , fBUYERADDITIONALDATA, fBUYERSHIPPINGMETHOD, fBYWHOMFIO " & _
                      "                           , fAUTHORIZATIONDATE, fAUTHORIZATIONNUMBER, fACTORID " & _
                      "                           , fB2BSTATE, fB2BUSERCOUNT, fB2BPRODUCTCOUNT, fBODY) " & _
                      "                      OUTPUT inserted.fTS INTO @T " & _
                      "                      VALUES(@PartCode, @Caption, @FullCaption, @Type " & _
                      "                           , @SettlAcc, @Taxcode, @VATPayer, @Address, @Foreign " & _
                      "                           , @BusinessAddress, @ManagerPost, @ManagerFIO " & _
                      "                           , @ChiefAccPost, @ChiefAccFIO, @PartStateRegister " & _
                      "                           , @Passport, @MainAim, @Phone, @Email, @Contract " & _
                      "                           , @ContractDate, @SaleDiscountPercent, @PartISN " & _
                      "                           , @BuyerAdditionalData, @BuyerShippingMethod, @ByWhomFio " & _
                      "                           , @AuthorizationDate, @AuthorizationNumber, @ActorID  " & _
                      "                           , @b2bState, @b2bUserCount, @b2bProductCount, @BODY) " & _
                        "        SET @TS = (SELECT fTS FROM @T) " & _
                      "        SET @Status = 1 " & _
                      "        SET @PartID = @@IDENTITY " & _
                        "      END "
                    ' Only the DDL runs here, so no parameters are attached to the command. The
                    ' procedure body runs only when client code later calls asp_addPartner.
                    .ExecuteNonQuery()


                    ' The command keeps its Connection from the first CREATE, so only CommandText
                    ' is replaced from here on.
                    DeleteSP("asp_editPartner", Nothing)
                    ' The full edit matches the row on both fPARTID and the caller's fTS, so a row
                    ' changed since it was read is not overwritten. For example, if the caller
                    ' holds an old fTS, no row matches: @RowCount becomes 0, @T stays empty, and
                    ' the scalar subquery gives @TSO = NULL. On success @RowCount is 1 and @TSO
                    ' carries the new fTS for the caller's next edit. fPARTCODE is not in the SET
                    ' list; asp_EditOnlyPartCode changes it.
                    .CommandText = "CREATE PROCEDURE asp_editPartner " & _
                        "  @PartID int , @Caption nvarchar(50) , @FullCaption nvarchar(255) " & _
                        ", @Type nchar(5) , @SettlAcc nvarchar(22) " & _
                        ", @Foreign bit , @Taxcode nvarchar(20) , @VATPayer bit , @Address nvarchar(255) " & _
                        ", @BusinessAddress nvarchar(255) " & _
                        ", @ManagerPost nvarchar(32) , @ManagerFIO nvarchar(50) " & _
                        ", @ChiefAccPost nvarchar(32) , @ChiefAccFIO nvarchar(50) " & _
                        ", @PartStateRegister nvarchar(32) , @Passport nvarchar(32) " & _
                        ", @MainAim nvarchar(50) , @Phone nvarchar(50) " & _
                        ", @Email nvarchar(129) , @Contract nvarchar(50) " & _
                        ", @ContractDate smalldatetime , @SaleDiscountPercent smallmoney " & _
                        ", @BuyerAdditionalData nvarchar(255) " & _
                        ", @BuyerShippingMethod nvarchar(255) " & _
                        ", @ByWhomFio nvarchar(255) " & _
                        ", @AuthorizationDate smalldatetime " & _
                        ", @AuthorizationNumber nvarchar(255) " & _
                        ", @ActorID int " & _
                        ", @b2bState tinyint , @b2bUserCount int , @b2bProductCount int " & _
                        ", @BODY nvarchar(3000) " & _
                        ", @TSI varbinary(8) , @TSO varbinary(8) OUTPUT " & _
                        ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    DECLARE @T table(fTS varbinary(8)) " & _
                      "    UPDATE PARTNERS " & _
                      "      SET fCAPTION = @Caption, fFULLCAPTION = @FullCaption " & _
                      "        , fTYPE = @Type, fSETTLACC = @SettlAcc, fTAXCODE = @Taxcode, fVATPAYER = @VATPayer " & _
                      "        , fADDRESS = @Address, fBUSINESSADDRESS = @BusinessAddress " & _
                      "        , fMANAGERPOST = @ManagerPost, fMANAGERFIO = @ManagerFIO " & _
                      "        , fCHIEFACCPOST = @ChiefAccPost, fCHIEFACCFIO = @ChiefAccFIO " & _
                      "        , fPARTSTATEREGISTER= @PartStateRegister, fPASSPORT = @Passport, fMAINAIM = @MainAim " & _
                      "        , fPHONE = @Phone, fEMAIL = @Email, fFOREIGN = @Foreign, fCONTRACT = @Contract " & _
                      "        , fCONTRACTDATE = @ContractDate, fSALEDISCOUNTPERCENT = @SaleDiscountPercent " & _
                      "        , fBUYERADDITIONALDATA = @BuyerAdditionalData, fBUYERSHIPPINGMETHOD = @BuyerShippingMethod " & _
                      "        , fBYWHOMFIO = @ByWhomFio, fAUTHORIZATIONDATE = @AuthorizationDate " & _
                      "        , fAUTHORIZATIONNUMBER = @AuthorizationNumber, fACTORID = @ActorID " & _
                      "        , fB2BSTATE = @b2bState , fB2BUSERCOUNT = @b2bUserCount, fB2BPRODUCTCOUNT = @b2bProductCount " & _
                      "        , fBODY = @BODY " & _
                      "    OUTPUT inserted.fTS INTO @T " & _
                      "    WHERE fPARTID = @PartID And fTS = @TSI " & _
                      "    SET @RowCount = @@ROWCOUNT " & _
                        "    SET @TSO = (SELECT fTS FROM @T) "

                    ' @@ROWCOUNT is read right after the UPDATE, before any other statement could
                    ' reset it. That order is why the SET @RowCount line comes before the SET @TSO
                    ' line.
                    .ExecuteNonQuery()

                    ' Renaming a partner code is a separate procedure because it needs the same
                    ' duplicate check that adding a partner uses.
                    DeleteSP("asp_EditOnlyPartCode", Nothing)
                    ' The duplicate check does not exclude the partner itself, so passing the
                    ' partner's current code also yields @Status = 2. When @Status is 2, @RowCount
                    ' is never assigned. When @Status is 1, @RowCount can still be 0 if fTS no
                    ' longer matches. Unlike the full edit, the new timestamp is not returned.
                    .CommandText = "CREATE PROCEDURE asp_EditOnlyPartCode " & _
                        "  @PartID int , @NewPartCode nvarchar(12) , @TS varbinary(8) " & _
                        ", @Status int OUTPUT " & _
                        ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM PARTNERS " & _
                      "          WHERE fPARTCODE = @NewPartCode) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        UPDATE PARTNERS " & _
                      "          SET fPARTCODE = @NewPartCode " & _
                      "        WHERE fPARTID = @PartID And fTS = @TS " & _
                      "        SET @RowCount = @@ROWCOUNT " & _
                      "        SET @Status = 1 " & _
                        "      END "

                    .ExecuteNonQuery()

                    ' Sets the partner's fSETTLACC with no timestamp check and no row count. It
                    ' overwrites whatever is stored for that fPARTID.
                    DeleteSP("asp_editPartDefaultAccount", Nothing)
                    .CommandText = "CREATE PROCEDURE asp_editPartDefaultAccount " & _
                        "  @PartID int , @Account nvarchar(22) " & _
                      "  AS " & _
                      "    UPDATE PARTNERS SET fSETTLACC = @Account " & _
                      "    WHERE fPARTID = @PartID "
                    ' This procedure has no OUTPUT parameters, so a call that matches no partner
                    ' gives the caller no signal.
                    .ExecuteNonQuery()

                    DeleteSP("asp_EditActorID", Nothing)
                    ' Changes only fACTORID, with the same fTS guard as the full edit. There is no
                    ' @RowCount, so callers tell a mismatch apart by @TSO being NULL, because
                    ' nothing was written to @T.
                    .CommandText = "CREATE PROCEDURE asp_EditActorID " & _
                          "  @PartID int , @ActorID int , @TSI varbinary(8) , @TSO varbinary(8) OUTPUT " & _
                      " AS " & _
                      "    DECLARE @T table(fTS varbinary(8)) " & _
                      "    UPDATE PARTNERS " & _
                      "      SET fACTORID = @ActorID " & _
                      "      OUTPUT inserted.fTS INTO @T " & _
                      "      WHERE fPARTID = @PartID And fTS = @TSI " & _
                      "    SET @TSO = (SELECT fTS FROM @T) "

                    .ExecuteNonQuery()

                    ' Deletion also requires the caller's fTS. With a stale value, @RowCount = 0
                    ' and the row stays.
                    DeleteSP("asp_deletePartner", Nothing)
                    ' The procedure deletes only from PARTNERS. The partner's rows in
                    ' PARTACCOUNTSINBANK and PARTBUSINESSADDRESS have their own delete-all
                    ' procedures, which this procedure does not call.
                    .CommandText = "CREATE PROCEDURE asp_deletePartner " & _
                        "  @PartID int , @TS varbinary(8) , @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    DELETE FROM PARTNERS " & _
                      "    WHERE fPARTID = @PartID And fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the PARTTYPE procedures: add, edit, delete and code rename. The row is keyed by
        ''' the five-character fCODE and has an fPATH and an fPARENT code.
        ''' </summary>
        Protected Sub CreateSPsPartType()
            Using cmd As New SqlCommand
                With cmd
                    DeleteSP("asp_addPartType", Nothing)
                    .Connection = connection
                    ' @Status = 2 when fCODE already exists; then nothing is inserted. The new
                    ' row's fTS is not returned, so a caller must read it back before editing with
                    ' asp_editPartType.
                    .CommandText = "CREATE PROCEDURE asp_addPartType " & _
                        "  @Code nchar(5) , @Caption nvarchar(50) " & _
                        ", @Path nvarchar(48) " & _
                        ", @Parent nchar(5) " & _
                        ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM PARTTYPE WHERE fCODE = @Code) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        INSERT INTO PARTTYPE(fCODE, fCAPTION, fPATH, fPARENT) " & _
                      "                      VALUES(@Code, @Caption, @Path, @Parent) " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()

                    DeleteSP("asp_editPartType", Nothing)
                    ' Updates the caption, path and parent of the type named by @Code, guarded by
                    ' fTS. @RowCount of 0 means the code is missing or the timestamp differs. The
                    ' code itself cannot change here.
                    .CommandText = "CREATE PROCEDURE asp_editPartType " & _
                        "  @Code nchar(5) , @Caption nvarchar(50) " & _
                        ", @Path nvarchar(48) " & _
                        ", @Parent nchar(5) " & _
                        ", @TS varbinary(8) , @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    UPDATE PARTTYPE " & _
                      "      SET fCAPTION = @Caption " & _
                      "        , fPATH = @Path " & _
                        "        , fPARENT = @Parent " & _
                      "    WHERE fCODE = @Code And fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    DeleteSP("asp_deletePartType", Nothing)
                    ' A delete guarded by code and timestamp, with the affected count in
                    ' @RowCount.
                    .CommandText = "CREATE PROCEDURE asp_deletePartType " & _
                        "  @Code nchar(5) , @TS varbinary(8) , @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    DELETE FROM PARTTYPE " & _
                      "    WHERE fCODE = @Code And fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    DeleteSP("asp_EditOnlyPartTypeCode", Nothing)
                    ' Changes fCODE and fPATH together in one UPDATE, so a type's path can follow
                    ' its new code. The existence check on @NewCode also catches @NewCode =
                    ' @OldCode, which returns @Status = 2 without touching the row. When @Status
                    ' is 2, @RowCount is left unassigned.
                    .CommandText = "CREATE PROCEDURE asp_EditOnlyPartTypeCode " & _
                        "  @OldCode nchar(5) , @NewCode nchar(5) " & _
                        ", @Path nvarchar(48) " & _
                        ", @TS varbinary(8) " & _
                        ", @Status int OUTPUT " & _
                        ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM PARTTYPE WHERE fCODE = @NewCode) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        UPDATE PARTTYPE " & _
                      "          SET fCODE = @NewCode " & _
                      "            , fPATH = @Path " & _
                      "        WHERE fCODE = @OldCode And fTS = @TS " & _
                      "        SET @RowCount = @@ROWCOUNT " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the PARTACCOUNTSINBANK procedures. A partner's account is identified by the pair
        ''' fPARTID and fACCOUNT, and fDEFAULT marks the default account.
        ''' </summary>
        Protected Sub CreateSPsPartnerAccountsInBank()
            Using cmd As New SqlCommand
                With cmd
                    DeleteSP("asp_addPartAccInBank", Nothing)
                    .Connection = connection
                    ' The duplicate check is per partner. Two partners may hold the same account
                    ' number, but one partner may not list it twice. Adding a row with @Default =
                    ' 1 does not clear other defaults; asp_setPartDefaultAccountNotDefault does
                    ' that separately.
                    .CommandText = "CREATE PROCEDURE asp_addPartAccInBank " & _
                        "  @PartID int , @Account nvarchar(22) " & _
                        ", @Caption nvarchar(50) , @Default bit " & _
                        ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM PARTACCOUNTSINBANK " & _
                      "               WHERE fPARTID = @PartID And fACCOUNT = @Account) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        INSERT INTO PARTACCOUNTSINBANK(fPARTID, fACCOUNT, fCAPTION, fDEFAULT) " & _
                      "                                VALUES(@PartID, @Account, @Caption, @Default) " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()

                    DeleteSP("asp_editPartAccInBank", Nothing)
                    ' The duplicate check applies only when the account number actually changes.
                    ' For example, with @OldAccount = @Account = '111', the condition @Account <>
                    ' @OldAccount is false, so the caption or default flag is updated without a
                    ' false @Status = 2. Changing '111' to '222' when '222' already exists for
                    ' this partner gives @Status = 2 and leaves @RowCount unassigned. The UPDATE
                    ' finds the row by the old number and fTS.
                    .CommandText = "CREATE PROCEDURE asp_editPartAccInBank " & _
                        "  @PartID int , @Account nvarchar(22) " & _
                        ", @OldAccount nvarchar(22) " & _
                        ", @Caption nvarchar(50) , @Default bit " & _
                        ", @TS varbinary(8) , @RowCount int OUTPUT " & _
                        ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM PARTACCOUNTSINBANK " & _
                      "               WHERE fPARTID = @PartID And fACCOUNT = @Account " & _
                      "                 And @Account <> @OldAccount) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        UPDATE PARTACCOUNTSINBANK " & _
                      "          SET fACCOUNT = @Account " & _
                      "            , fCAPTION = @Caption " & _
                      "            , fDEFAULT = @Default " & _
                      "        WHERE fPARTID = @PartID And fACCOUNT = @OldAccount And fTS = @TS " & _
                      "        SET @RowCount = @@ROWCOUNT " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()

                    DeleteSP("asp_deletePartAccInBank", Nothing)
                    ' Deletes one account row only when partner, account and fTS all match, and
                    ' returns the count in @RowCount.
                    .CommandText = "CREATE PROCEDURE asp_deletePartAccInBank " & _
                        "  @PartID int , @Account nvarchar(22) " & _
                        ", @TS varbinary(8) , @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    DELETE FROM PARTACCOUNTSINBANK " & _
                      "    WHERE fPARTID = @PartID And fACCOUNT = @Account And fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    DeleteSP("asp_deletePartAllAccInBank", Nothing)
                    ' Removes every bank account of the partner with no timestamp check. A partner
                    ' with no accounts simply deletes zero rows.
                    .CommandText = "CREATE PROCEDURE asp_deletePartAllAccInBank " & _
                        "  @PartID int " & _
                      "  AS " & _
                      "    DELETE FROM PARTACCOUNTSINBANK " & _
                      "    WHERE fPARTID = @PartID "
                    .ExecuteNonQuery()

                    DeleteSP("asp_setPartDefaultAccountNotDefault", Nothing)
                    ' Clears fDEFAULT on the partner's other default accounts and keeps @Account
                    ' as it is. For example, if A and B are both marked default and C is not, a
                    ' call with B sets A to 0 and leaves B and C unchanged. It never sets @Account
                    ' itself to 1, so the caller must store that flag through the add or edit
                    ' procedure.
                    .CommandText = "CREATE PROCEDURE asp_setPartDefaultAccountNotDefault " & _
                        "  @PartID int , @Account nvarchar(22) " & _
                      "  AS " & _
                      "    UPDATE PARTACCOUNTSINBANK " & _
                      "      SET fDEFAULT = 0 " & _
                      "    WHERE fDEFAULT = 1 And fPARTID = @PartID And fACCOUNT <> @Account "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the insert and the delete-all procedures for PARTBUSINESSADDRESS rows, which
        ''' belong to a partner through fPARTID.
        ''' </summary>
        Protected Sub CreateSPsPartnerBusinessAddresses()
            Using cmd As New SqlCommand
                With cmd
                    DeleteSP("asp_addPartBusAddress", Nothing)
                    .Connection = connection
                    ' There is no duplicate check, so @Status is always 1 once the INSERT
                    ' succeeds. @RowID comes from @@IDENTITY and identifies the new address row.
                    .CommandText = "CREATE PROCEDURE asp_addPartBusAddress " & _
                        "  @PartID int , @Caption nvarchar(255) " & _
                        ", @Default bit " & _
                        ", @Status int OUTPUT " & _
                        ", @RowID int OUTPUT " & _
                      "  AS " & _
                      "      INSERT INTO PARTBUSINESSADDRESS(fPARTID, fCAPTION, fDEFAULT) " & _
                      "                               VALUES(@PartID, @Caption, @Default)" & _
                        "       SET @RowID = @@IDENTITY " & _
                        "      SET @Status = 1 "

                    .ExecuteNonQuery()

                    DeleteSP("asp_deletePartAllBusAddress", Nothing)
                    ' Removes every business address of the partner, without any timestamp.
                    .CommandText = "CREATE PROCEDURE asp_deletePartAllBusAddress " & _
                        "  @PartID int " & _
                      "  AS " & _
                      "    DELETE FROM PARTBUSINESSADDRESS " & _
                      "    WHERE fPARTID = @PartID "
                    .ExecuteNonQuery()

                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the TAXINVOICENUMBERS procedures. A tax invoice number is identified by the pair
        ''' fSERIAL (one character) and fNUMBER, and fISN links it to a document.
        ''' </summary>
        Protected Sub CreateSPsTaxInvoiceNumbers()
            Using cmd As New SqlCommand
                With cmd
                    DeleteSP("asp_addTaxInvNum", Nothing)
                    .Connection = connection
                    ' @Status = 2 when the serial and number pair already exists. The same number
                    ' under a different serial is accepted.
                    .CommandText = "CREATE PROCEDURE asp_addTaxInvNum " & _
                        "  @ReceiptDate smalldatetime , @Serial nchar(1) " & _
                        ", @Number nvarchar(10) " & _
                        ", @Type char(1) " & _
                        ", @Special bit , @Annuled bit " & _
                        ", @ISN uniqueidentifier " & _
                        ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM TAXINVOICENUMBERS " & _
                      "          WHERE fSERIAL = @Serial And fNUMBER = @Number) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        INSERT INTO TAXINVOICENUMBERS(fRECEIPTDATE, fSERIAL, fNUMBER, fTYPE " & _
                      "                                    , fSPECIAL, fANNULED, fISN) " & _
                      "                               VALUES(@ReceiptDate, @Serial, @Number, @Type " & _
                        "                                    , @Special, @Annuled, @ISN) " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()

                    DeleteSP("asp_editTaxInvNum", Nothing)
                    ' The duplicate check applies only when the serial or the number changes. For
                    ' example, old 'A'/'0001' to new 'A'/'0001' skips the check and only refreshes
                    ' the other columns. Old 'A'/'0001' to new 'B'/'0001', when 'B'/'0001' exists,
                    ' yields @Status = 2. The UPDATE finds the row by the old pair and fTS; fISN
                    ' is not changed here.
                    .CommandText = "CREATE PROCEDURE asp_editTaxInvNum " & _
                        "  @ReceiptDate smalldatetime , @SerialNew nchar(1) " & _
                        ", @NumberNew nvarchar(10) " & _
                        ", @SerialOld nchar(1) , @NumberOld nvarchar(10) " & _
                        ", @Type char(1) " & _
                        ", @Special bit , @Annuled bit " & _
                        ", @TS varbinary(8) , @Status int OUTPUT , @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM TAXINVOICENUMBERS " & _
                      "               WHERE fSERIAL = @SerialNew And fNUMBER = @NumberNew " & _
                      "                 And (@SerialNew <> @SerialOld Or @NumberNew <> @NumberOld)) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        UPDATE TAXINVOICENUMBERS " & _
                      "          SET fRECEIPTDATE = @ReceiptDate " & _
                      "            , fSERIAL = @SerialNew " & _
                      "            , fNUMBER = @NumberNew " & _
                      "            , fTYPE = @Type " & _
                      "            , fSPECIAL = @Special " & _
                      "            , fANNULED = @Annuled " & _
                      "        WHERE fSERIAL = @SerialOld And fNUMBER = @NumberOld And fTS = @TS " & _
                      "        SET @RowCount = @@ROWCOUNT " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()

                    DeleteSP("asp_deleteTaxInvNum", Nothing)
                    ' A delete guarded by serial, number and fTS.
                    .CommandText = "CREATE PROCEDURE asp_deleteTaxInvNum " & _
                        "  @Serial nchar(1) , @Number nvarchar(10) " & _
                        ", @TS varbinary(8) , @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    DELETE FROM TAXINVOICENUMBERS " & _
                      "    WHERE fSERIAL = @Serial And fNUMBER = @Number And fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    DeleteSP("asp_editTaxInvNumDocISN", Nothing)
                    ' Rebinds the invoice number to another document through fISN, with no
                    ' timestamp guard. @RowCount is 0 when the serial and number pair does not
                    ' exist.
                    .CommandText = "CREATE PROCEDURE asp_editTaxInvNumDocISN " & _
                        "  @Serial nchar(1) , @Number nvarchar(10) " & _
                        ", @ISN uniqueidentifier , @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    UPDATE TAXINVOICENUMBERS " & _
                      "      SET fISN = @ISN " & _
                      "    WHERE fSERIAL = @Serial And fNUMBER = @Number " & _
                      "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the save and delete procedures for WAYBILLINVOICEIDS, where each row is keyed by
        ''' fISN.
        ''' </summary>
        Protected Sub CreateSPsWayBillInvoiceIds()
            Using cmd As New SqlCommand
                With cmd
                    DeleteSP("asp_storeWayBillInvoiceIds", Nothing)
                    .Connection = connection
                    ' Works as an upsert. If a row with @ISN exists, only fWAYBILLID and
                    ' fINVOICEID are overwritten, and fDOCTYPE keeps the value from the first
                    ' insert. If no row exists, all four columns are inserted. The procedure
                    ' returns neither a status nor a row count.
                    .CommandText = "CREATE PROCEDURE asp_storeWayBillInvoiceIds " & _
                        "  @ISN uniqueidentifier , @DocType tinyint , @WayBillId nvarchar(10) " & _
                        ", @InvoiceId nvarchar(10) " & _
                      "  AS " & _
                      "    if exists(select * " & _
                      "              from WAYBILLINVOICEIDS " & _
                      "              where fISN = @ISN) " & _
                      "        begin " & _
                      "          update WAYBILLINVOICEIDS " & _
                      "          set fWAYBILLID = @WayBillId " & _
                      "            , fINVOICEID = @InvoiceId " & _
                      "          where fISN = @ISN " & _
                      "        end " & _
                      "    else " & _
                      "        begin " & _
                      "          insert into WAYBILLINVOICEIDS (fISN, fDOCTYPE, fWAYBILLID, fINVOICEID) " & _
                      "                                 VALUES (@ISN, @DocType, @WayBillId, @InvoiceId) " & _
                        "        end "
                    .ExecuteNonQuery()

                    DeleteSP("asp_deleteWayBillInvoiceIds", Nothing)
                    ' Deletes by fISN only; calling it for an ISN that has no row is harmless and
                    ' deletes nothing.
                    .CommandText = "CREATE PROCEDURE asp_deleteWayBillInvoiceIds " & _
                        "  @ISN uniqueidentifier " & _
                    "  AS " & _
                    "    delete from WAYBILLINVOICEIDS " & _
                    "    where fISN = @ISN "
                    .ExecuteNonQuery()

                End With
            End Using
        End Sub

        ''' <summary>
        ''' Creates the STDCOMM procedures, keyed by a three-character fCODE, following the same
        ''' add, edit and delete pattern as the part types.
        ''' </summary>
        Protected Sub CreateSPsStdComment()
            Using cmd As New SqlCommand
                With cmd
                    DeleteSP("asp_addStdComment", Nothing)
                    .Connection = connection
                    ' @Status = 2 when fCODE is already in use; then no row is inserted.
                    .CommandText = "CREATE PROCEDURE asp_addStdComment " & _
                        "  @Code nchar(3) , @Caption nvarchar(255) " & _
                        ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM STDCOMM WHERE fCODE = @Code) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        INSERT INTO STDCOMM(fCODE, fCAPTION) " & _
                      "                     VALUES(@Code, @Caption) " & _
                        "        SET @Status = 1 " & _
                        "      END "
                    .ExecuteNonQuery()

                    DeleteSP("asp_editStdComment", Nothing)
                    ' Only the caption can change. The fTS guard makes @RowCount 0 when the
                    ' comment was edited or deleted after the caller read it.
                    .CommandText = "CREATE PROCEDURE asp_editStdComment " & _
                        "  @Code nchar(3) , @Caption nvarchar(255) " & _
                        ", @TS varbinary(8) , @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    UPDATE STDCOMM " & _
                      "      SET fCAPTION = @Caption " & _
                      "    WHERE fCODE = @Code And fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    DeleteSP("asp_deleteStdComment", Nothing)
                    ' A delete guarded by code and fTS; @RowCount reports 1 on success and 0
                    ' otherwise.
                    .CommandText = "CREATE PROCEDURE asp_deleteStdComment " & _
                        "  @Code nchar(3) , @TS varbinary(8) , @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    DELETE FROM STDCOMM " & _
                      "    WHERE fCODE = @Code And fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

#End Region

    End Class

End Namespace
