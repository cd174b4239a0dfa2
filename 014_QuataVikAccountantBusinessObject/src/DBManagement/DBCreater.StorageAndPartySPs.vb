' Builds the stored procedures for storages, parties (PARTIES and QWPARTIES) and the MTHI
' stock-movement ledger as dynamic T-SQL text, and creates each one on the database. Each of the
' four methods opens one SqlCommand and points it at the inherited connection once. Then, for
' every procedure, it calls DeleteSP on the name, sets a new CREATE PROCEDURE text and runs
' ExecuteNonQuery, so the procedures are created one after another in the order written. Write
' procedures report their outcome through OUTPUT parameters such as @Status and @RowCount, while
' the ledger queries return result sets built from signed sums over MTHI. None of the created
' procedures calls another, so the methods can run in any order relative to each other.
Imports System.Data.SqlClient

Namespace DBManagement
    Partial Class DBCreater
        Inherits QuataVik.Core.DBManagement.DBCreaterBase

        ''' <summary>
        ''' Creates the storage procedures. Codes are nchar(3), so a two-character code is stored
        ''' padded with a trailing space, and SQL Server cuts a longer value passed to the parameter
        ''' down to three characters. Edit, delete and code change match on both fCODE and fTS,
        ''' using the 8-byte value the caller read earlier.
        ''' </summary>
        Protected Sub CreateSPsStorage()
            ' The Using block disposes the command once every procedure is created. An exception
            ' from any ExecuteNonQuery skips the remaining procedures of this method.
            Using comm As New SqlClient.SqlCommand
                With comm

                    ' CREATE PROCEDURE fails when a procedure with the same name already exists,
                    ' so each creation is preceded by a DeleteSP call for that exact name.
                    Me.DeleteSP("asp_addStorage", Nothing)
                    ' Set once here; the same command object, and so the same connection, carries
                    ' every CREATE statement below, and only CommandText changes between them.
                    .Connection = connection
                    ' Widths are concatenated into the text, so "nchar(" & 3 & ")" yields
                    ' "nchar(3)". The procedure sets @Status to 2 without inserting when the code
                    ' is already taken, and to 1 after inserting. It writes fDEFAULT as given and
                    ' does not clear the flag on other rows; asp_setDefaultStorageNotDefault does
                    ' that.
                    .CommandText = "CREATE PROCEDURE asp_addStorage " _
                        & "  @Code nchar(" & 3 & ") " _
                        & ", @Caption nvarchar(" & 50 & ") " _
                        & ", @Respons nvarchar(" & 50 & ") " _
                        & ", @Address nvarchar(" & 255 & ") " _
                        & ", @Default bit " _
                        & ", @Status int OUTPUT " _
                        & "  As " _
                        & "    If EXISTS( Select * FROM STORAGE WHERE fCODE = @Code) " _
                        & "      Set @Status = 2 " _
                        & "    Else " _
                        & "      BEGIN " _
                        & "        INSERT INTO STORAGE(fCODE, fCAPTION, fRESPONS, fADDRESS, fDEFAULT) " _
                        & "                     VALUES(@Code, @Caption, @Respons, @Address, @Default) " _
                        & "        Set @Status = 1 " _
                        & "      End "
                    ' Running this batch only defines the procedure; no STORAGE row changes at
                    ' this point.
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_editStorage", Nothing)
                    ' The code itself is not editable here, only the other four columns. The row
                    ' is matched on code and fTS together, so @RowCount is 1 on success and 0 when
                    ' no row has that code with that @TS, for example when its fTS has changed
                    ' since the caller read it.
                    .CommandText = "CREATE PROCEDURE asp_editStorage " _
                        & "  @Code nchar(" & 3 & ") " _
                        & ", @Caption nvarchar(" & 50 & ") " _
                        & ", @Respons nvarchar(" & 50 & ") " _
                        & ", @Address nvarchar(" & 255 & ") " _
                        & ", @Default bit " _
                        & ", @TS varbinary(" & 8 & ") " _
                        & ", @RowCount int OUTPUT " _
                        & "  As " _
                        & "    UPDATE STORAGE " _
                        & "      Set fCAPTION = @Caption " _
                        & "        , fRESPONS = @Respons " _
                        & "        , fADDRESS = @Address " _
                        & "        , fDEFAULT = @Default " _
                        & "    WHERE fCODE = @Code And fTS = @TS " _
                        & "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()


                    Me.DeleteSP("asp_deleteStorage", Nothing)
                    ' Uses the same code-plus-fTS match as the edit. @RowCount 0 means nothing was
                    ' deleted, either because the code is gone or because its fTS no longer equals
                    ' @TS.
                    .CommandText = "CREATE PROCEDURE asp_deleteStorage " _
                        & "  @Code nchar(" & 3 & ") " _
                        & ", @TS varbinary(" & 8 & ") " _
                        & ", @RowCount int OUTPUT " _
                        & "  As " _
                        & "    DELETE FROM STORAGE " _
                        & "    WHERE fCODE = @Code And fTS = @TS " _
                        & "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_setDefaultStorageNotDefault", Nothing)
                    ' Clears fDEFAULT on every other storage that has it set and leaves @Code's
                    ' own row untouched. Calling it with the code of a storage just saved as
                    ' default leaves that storage as the single default. No row count is returned,
                    ' and a code that matches no storage clears the flag on all of them.
                    .CommandText = "CREATE PROCEDURE asp_setDefaultStorageNotDefault " _
                        & "  @Code nchar(" & 3 & ") " _
                        & "  As " _
                        & "    UPDATE STORAGE " _
                        & "      Set fDEFAULT = 0 " _
                        & "    WHERE fDEFAULT = 1 And fCODE <> @Code "
                    .ExecuteNonQuery()


                    Me.DeleteSP("asp_EditOnlyStorageCode", Nothing)
                    ' Renames a storage code. The existence check runs on @NewCode, so passing the
                    ' same value as @OldCode gives @Status 2, because the old row itself matches.
                    ' On that branch @RowCount is never assigned. With @Status 1, @RowCount is
                    ' still 0 when @OldCode and @TS match no row, so @Status 1 alone does not
                    ' prove the rename happened.
                    .CommandText = "CREATE PROCEDURE asp_EditOnlyStorageCode " _
                        & "  @OldCode nchar(" & 3 & ") " _
                        & ", @NewCode nchar(" & 3 & ") " _
                        & ", @TS varbinary(" & 8 & ") " _
                        & ", @Status int OUTPUT " _
                        & ", @RowCount int OUTPUT " _
                        & "  As " _
                        & "    If EXISTS( Select * FROM STORAGE WHERE fCODE = @NewCode) " _
                        & "      Set @Status = 2 " _
                        & "    Else " _
                        & "      BEGIN " _
                        & "        UPDATE STORAGE " _
                        & "          Set fCODE = @NewCode " _
                        & "        WHERE fCODE = @OldCode And fTS = @TS " _
                        & "        Set @RowCount = @@ROWCOUNT " _
                        & "        Set @Status = 1 " _
                        & "      End "
                    .ExecuteNonQuery()

                End With
            End Using
        End Sub

#Region " Parties SPs creation."
        ''' <summary>
        ''' Creates the PARTIES procedures. Every update here keys a party row by fPARTYBASE plus
        ''' fPARTYROW, except asp_editPartyBASE. None of these procedures returns a status or row
        ''' count, so a key that matches nothing is a no-op with no signal to the caller.
        ''' </summary>
        Protected Sub CreateSPsParties()

            Using comm As New SqlClient.SqlCommand

                With comm

                    Me.DeleteSP("asp_addParty", Nothing)

                    .Connection = connection
                    ' Inserts one party row and takes the global party reference, the expiry date
                    ' and its document reference from the caller. The procedure does no duplicate
                    ' check of its own on the party key.
                    .CommandText = "CREATE PROCEDURE asp_addParty " _
                        & "  @Date smalldatetime " _
                        & ", @PartyBase uniqueIdentifier " _
                        & ", @PartyRow int " _
                        & ", @Cost money " _
                        & ", @CostVAT money " _
                        & ", @VAT bit " _
                        & ", @GlobalPartyBase uniqueIdentifier " _
                        & ", @GlobalPartyRow int " _
                        & ", @MTID int " _
                        & ", @Trans smallint " _
                        & ", @PartID int " _
                        & ", @ExpiredDate smalldatetime " _
                        & ", @ExpiredDocISN uniqueIdentifier " _
                        & "  As " _
                        & "   INSERT INTO PARTIES(fDATE, fPARTYBASE, fPARTYROW, fCOST, fCOSTVAT, fVAT " _
                        & "                     , fGLOBALPARTYBASE, fGLOBALPARTYROW " _
                        & "                     , fMTID, fPARTID, fTRANS, fEXPIREDDATE, fEXPDATEDOCISN ) " _
                        & "                VALUES(@Date, @PartyBase, @PartyRow, @Cost, @CostVAT, @VAT " _
                        & "                     , @GlobalPartyBase, @GlobalPartyRow " _
                        & "                     , @MTID, @PartID, @Trans, @ExpiredDate, @ExpiredDocISN ) "
                    .ExecuteNonQuery()


                    Me.DeleteSP("asp_editParty", Nothing)
                    ' Rewrites the date, material, transaction, partner and cost fields of one
                    ' party. The global party reference and the expiry fields keep their values;
                    ' in this file those columns change only through asp_editPartyBASE and
                    ' asp_editPartyExpiredDate.
                    .CommandText = "CREATE PROCEDURE asp_editParty " _
                        & "  @Date smalldatetime " _
                        & ", @PartyBase uniqueIdentifier " _
                        & ", @PartyRow int " _
                        & ", @Cost money " _
                        & ", @CostVAT money " _
                        & ", @VAT bit " _
                        & ", @MTID int " _
                        & ", @Trans smallint " _
                        & ", @PartID int " _
                        & "  As " _
                        & "    UPDATE PARTIES " _
                        & "      Set fDATE = @Date, fMTID = @MTID, fTRANS = @Trans " _
                        & "        , fPARTID = @PartID, fCOST = @Cost, fCOSTVAT = @CostVAT, fVAT = @VAT " _
                        & "    WHERE fPARTYBASE = @PartyBase And fPARTYROW = @PartyRow "
                    .ExecuteNonQuery()


                    ' Because the WHERE clause uses fMTID and fPARTYROW, the party base columns of
                    ' the matched rows are overwritten rather than used to find them. Every
                    ' PARTIES row of that material with that row number is rewritten at once.
                    Me.DeleteSP("asp_editPartyBASE", Nothing)
                    ' Matched on the material and @PartyRow, e.g. the shared row -2 of an
                    ' average-cost material, which gets the new @PartyBase as its own global party.
                    ' The material's other batches stay as they are.
                    .CommandText = "CREATE PROCEDURE asp_editPartyBASE " _
                        & "  @Date smalldatetime " _
                        & ", @PartyBase uniqueIdentifier " _
                        & ", @PartyRow int " _
                        & ", @Cost money " _
                        & ", @CostVAT money " _
                        & ", @VAT bit " _
                        & ", @MTID int " _
                        & ", @Trans smallint " _
                        & ", @PartID int " _
                        & "  As " _
                        & "    UPDATE PARTIES " _
                        & "      Set fPARTYBASE = @PartyBase, fPARTYROW = @PartyRow " _
                        & "        , fGLOBALPARTYBASE = @PartyBase, fGLOBALPARTYROW = @PartyRow " _
                        & "        , fDATE = @Date, fMTID = @MTID, fTRANS = @Trans " _
                        & "        , fPARTID = @PartID, fCOST = @Cost, fCOSTVAT = @CostVAT, fVAT = @VAT " _
                        & "    WHERE fMTID = @MTID And fPARTYROW = @PartyRow "
                    .ExecuteNonQuery()


                    Me.DeleteSP("asp_editPartyExpiredDate", Nothing)
                    ' Touches only the two expiry columns, so the caller needs just the party key
                    ' and the new expiry data, without the cost and date fields the other edits
                    ' require.
                    .CommandText = "CREATE PROCEDURE asp_editPartyExpiredDate " _
                        & " @PartyBase uniqueIdentifier " _
                        & ", @PartyRow int " _
                        & ", @ExpiredDate smalldatetime " _
                        & ", @ExpiredDocISN uniqueIdentifier " _
                        & "  As " _
                        & "    UPDATE PARTIES " _
                        & "      Set fEXPIREDDATE = @ExpiredDate, fEXPDATEDOCISN = @ExpiredDocISN " _
                        & "    WHERE fPARTYBASE = @PartyBase And fPARTYROW = @PartyRow "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_editPartyCost", Nothing)
                    ' Updates only cost, cost with VAT and the VAT flag of one party, keyed as in
                    ' asp_editParty, and leaves dates, material and partner unchanged.
                    .CommandText = "CREATE PROCEDURE asp_editPartyCost " _
                        & "  @PartyBase uniqueIdentifier " _
                        & ", @PartyRow int " _
                        & ", @Cost money " _
                        & ", @CostVAT money " _
                        & ", @VAT bit " _
                        & "  As " _
                        & "    UPDATE PARTIES " _
                        & "      Set fCOST = @Cost, fCOSTVAT = @CostVAT, fVAT = @VAT " _
                        & "    WHERE fPARTYBASE = @PartyBase And fPARTYROW = @PartyRow  "
                    .ExecuteNonQuery()
                End With

            End Using
        End Sub
#End Region

#Region " QW.Parties SPs creation."
        ''' <summary>
        ''' Creates the QWPARTIES procedures. They mirror asp_addParty and asp_editParty against a
        ''' separate table whose insert carries no expiry-date columns.
        ''' </summary>
        Protected Sub CreateSPsQWParties()

            Using comm As New SqlClient.SqlCommand
                With comm

                    Me.DeleteSP("asp_addQWParty", Nothing)
                    .Connection = connection
                    ' Uses the same column mapping as asp_addParty except fEXPIREDDATE and
                    ' fEXPDATEDOCISN, which are neither taken as parameters nor written.
                    .CommandText = "CREATE PROCEDURE asp_addQWParty " _
                        & "  @Date smalldatetime " _
                        & ", @PartyBase uniqueIdentifier " _
                        & ", @PartyRow int " _
                        & ", @Cost money " _
                        & ", @CostVAT money " _
                        & ", @VAT bit " _
                        & ", @GlobalPartyBase uniqueIdentifier " _
                        & ", @GlobalPartyRow int " _
                        & ", @MTID int " _
                        & ", @Trans smallint " _
                        & ", @PartID int " _
                        & "  As " _
                        & "   INSERT INTO QWPARTIES(fDATE, fPARTYBASE, fPARTYROW, fCOST, fCOSTVAT, fVAT " _
                        & "                       , fGLOBALPARTYBASE, fGLOBALPARTYROW " _
                        & "                       , fMTID, fPARTID, fTRANS) " _
                        & "                  VALUES(@Date, @PartyBase, @PartyRow, @Cost, @CostVAT, @VAT " _
                        & "                       , @GlobalPartyBase, @GlobalPartyRow " _
                        & "                       , @MTID, @PartID, @Trans) "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_editQWParty", Nothing)
                    ' Keyed by fPARTYBASE and fPARTYROW as in asp_editParty, and updates the same
                    ' set of columns. The parameter list places @MTID before @Cost, unlike
                    ' asp_editParty.
                    .CommandText = "CREATE PROCEDURE asp_editQWParty " _
                        & "  @Date smalldatetime " _
                        & ", @PartyBase uniqueIdentifier " _
                        & ", @PartyRow int " _
                        & ", @MTID int " _
                        & ", @Cost money " _
                        & ", @CostVAT money " _
                        & ", @VAT bit " _
                        & ", @Trans smallint " _
                        & ", @PartID int " _
                        & "  As " _
                        & "    UPDATE QWPARTIES " _
                        & "      Set fDATE = @Date, fMTID = @MTID, fTRANS = @Trans " _
                        & "        , fPARTID = @PartID, fCOST = @Cost, fCOSTVAT = @CostVAT, fVAT = @VAT " _
                        & "    WHERE fPARTYBASE = @PartyBase And fPARTYROW = @PartyRow "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
#End Region

#Region " MTHI SPs creation."
        ''' <summary>
        ''' Creates the MTHI ledger procedures: an insert, an update of descriptive fields, a
        ''' delete, and read-only queries for stock on hand, balances and turnovers. The balance
        ''' queries read fDBCR as the sign: rows with fDBCR 0 count negative and the others
        ''' positive. For example, receiving 10 of a material and issuing 4 gives a balance of 6.
        ''' </summary>
        Protected Sub CreateSPsMTHI()
            Using comm As New SqlClient.SqlCommand
                With comm

                    Me.DeleteSP("asp_addMTHIRow", Nothing)

                    .Connection = connection
                    ' Inserts one ledger row exactly as supplied. Amounts and quantity are stored
                    ' as given, and the balance queries below apply the sign from fDBCR, so a
                    ' negative quantity passed here would reverse its effect on those balances.
                    .CommandText = "CREATE PROCEDURE asp_addMTHIRow " _
                        & "  @PartyBase uniqueidentifier " _
                        & ", @PartyRow int " _
                        & ", @Date smalldatetime " _
                        & ", @OrderNum int " _
                        & ", @MTID int " _
                        & ", @Storage nchar(" & 3 & ") " _
                        & ", @Acc nvarchar(" & 12 & ") " _
                        & ", @Analytic1 nvarchar(" & 12 & ") " _
                        & ", @Analytic2 nvarchar(" & 12 & ") " _
                        & ", @Qty money " _
                        & ", @CostSumm money " _
                        & ", @CostVATSumm money " _
                        & ", @Summ money " _
                        & ", @VATSumm money " _
                        & ", @Cur nchar(" & 3 & ") " _
                        & ", @CurCostSumm money " _
                        & ", @CurSumm money " _
                        & ", @DBCR bit " _
                        & ", @BASE uniqueidentifier " _
                        & ", @Trans smallint " _
                        & ", @RowID int " _
                        & ", @DocNum nvarchar(" & 13 & ") " _
                        & ", @Comment nvarchar(" & 255 & ") " _
                        & ", @UserID smallint " _
                        & ", @Op Char(1) " _
                        & ", @PartIdCorObject int " _
                        & ", @OtherCorObject nvarchar(" & 12 & ") " _
                        & "  As " _
                        & "    INSERT INTO MTHI(fPARTYBASE, fPARTYROW, fDATE, fORDERNUM, fMTID, fSTORAGE " _
                        & "                  , fACC, fANALYTIC1, fANALYTIC2, fQTY, fCOSTSUMM, fCOSTVATSUMM " _
                        & "                  , fSUMM, fVATSUMM, fCUR, fCURCOSTSUMM, fCURSUMM " _
                        & "                  , fDBCR, fBASE, fTRANS, fROWID, fDOCNUM, fCOMMENT, fUSERID, fOP " _
                        & "                  , fPARTIDCOROBJECT, fOTHERCOROBJECT) " _
                        & "             VALUES(@PartyBase, @PartyRow, @Date, @OrderNum, @MTID, @Storage " _
                        & "                  , @Acc, @Analytic1, @Analytic2, @Qty, @CostSumm, @CostVATSumm " _
                        & "                  , @Summ, @VATSumm, @Cur, @CurCostSumm, @CurSumm " _
                        & "                  , @DBCR, @BASE, @Trans, @RowID, @DocNum, @Comment, @UserID, @Op " _
                        & "                  , @PartIdCorObject, @OtherCorObject) "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_updateMTHIRow", Nothing)
                    ' Changes only document number, comment, user, counterparties and analytics,
                    ' never quantities, amounts, dates or storage, so no balance query result
                    ' moves. It applies to every row whose fBASE equals @Base, so all lines
                    ' written with one base value change together.
                    .CommandText = "CREATE PROCEDURE asp_updateMTHIRow " _
                        & "  @Base uniqueidentifier " _
                        & ", @DocNum nvarchar(" & 13 & ") " _
                        & ", @Comment nvarchar(" & 255 & ") " _
                        & ", @UserID smallint " _
                        & ", @PartIdCorObject int " _
                        & ", @OtherCorObject nvarchar(" & 12 & ") " _
                        & ", @Analytic1 nvarchar(" & 12 & ") " _
                        & ", @Analytic2 nvarchar(" & 12 & ") " _
                        & "  As " _
                        & "    UPDATE MTHI " _
                        & "      Set fDOCNUM = @DocNum, fCOMMENT = @Comment, fUSERID = @UserID " _
                        & "        , fPARTIDCOROBJECT = @PartIdCorObject, fOTHERCOROBJECT = @OtherCorObject " _
                        & "        , fANALYTIC1 = @Analytic1, fANALYTIC2 = @Analytic2 " _
                        & "    WHERE fBASE = @Base "
                    .ExecuteNonQuery()


                    Me.DeleteSP("asp_deleteMTHIRow", Nothing)
                    ' Deletes every ledger row whose fBASE equals @ISN. @RowCount reports how many
                    ' were removed, for example 3 when three rows share that base, and 0 when none
                    ' matched.
                    .CommandText = "CREATE PROCEDURE asp_deleteMTHIRow " _
                        & "  @ISN uniqueidentifier " _
                        & ", @RowCount int OUTPUT " _
                        & "  As " _
                        & "    DELETE FROM MTHI " _
                        & "    WHERE fBASE = @ISN " _
                        & "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    ' The queries in asp_getMTAvailwithPrices read every table WITH(nolock), so
                    ' rows from transactions not yet committed can appear in the stock and price
                    ' figures.
                    Me.DeleteSP("asp_getMTAvailwithPrices", Nothing)
                    ' pList keeps, for each material, the price rows of the given type and
                    ' currency dated on or before @Date with no later such row, which is the price
                    ' in force at @Date. With prices dated the 1st and the 10th and @Date on the
                    ' 15th, only the 10th survives. Two rows on the same latest date both survive,
                    ' and the material then appears once per row. MTAvail nets quantity per
                    ' material at @Storage through @Date and keeps only positive stock, so a fully
                    ' issued material (net 0) is left out. Materials without a price get price 0,
                    ' type 0 and currency ''.
                    .CommandText = "CREATE PROCEDURE asp_getMTAvailwithPrices " _
                        & "  @Date smalldatetime " _
                        & ", @Storage nchar(" & 3 & ")" _
                        & ", @PriceListType Char(1) " _
                        & ", @Cur nchar(" & 3 & ") " _
                        & "  As " _
                        & "     With pList " _
                        & "    As " _
                        & "    (Select * " _
                        & "     FROM [MTPRICELIST] P With(nolock) " _
                        & "     WHERE fTYPE = @PriceListType " _
                        & "       And fDATE <= @Date " _
                        & "       And fCUR = @Cur " _
                        & "       And Not EXISTS (Select * " _
                        & "                       FROM [MTPRICELIST] P1 With(nolock) " _
                        & "                       WHERE P1.fMTID = P.fMTID " _
                        & "                         And P.fTYPE = @PriceListType " _
                        & "                         And P1.fTYPE = P.fTYPE " _
                        & "                         And P1.fCUR = @Cur " _
                        & "                         And P1.fDATE <= @Date " _
                        & "                         And P1.fDATE > P.fDATE)), " _
                        & "  MTAvail As " _
                        & "      (Select H.fMTID, H.fSTORAGE " _
                        & "             , SUM(H.fQTY * (Case H.fDBCR When 0 Then -1 Else 1 End)) As QTY " _
                        & "       FROM MTHI As H With(nolock) " _
                        & "       WHERE H.fDATE <= @Date " _
                        & "         And H.fSTORAGE = @Storage " _
                        & "       GROUP BY H.fMTID, H.fSTORAGE " _
                        & "       HAVING Sum(H.fQTY * (Case H.fDBCR When 0 Then -1 Else 1 End)) > 0 ) " _
                        & " Select AV.fMTID, AV.fSTORAGE, AV.QTY " _
                        & "       , M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fDESCR " _
                        & "       , IsNull(P.fPRICE, 0) As fPRICE " _
                        & "       , IsNull(P.fTYPE , 0) As fTYPE " _
                        & "       , IsNull(P.fCUR , '') AS fCUR " _
                        & "  FROM MTAvail AS AV " _
                        & "            INNER JOIN MATERIALS AS M with(nolock) " _
                        & "                    ON (AV.fMTID = M.fMTID) " _
                        & "       LEFT OUTER JOIN pList AS P " _
                        & "                    ON (AV.fMTID = P.fMTID) " _
                        & "  ORDER BY M.fMTCODE, AV.fSTORAGE  "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTAvailwithoutPrices", Nothing)
                    ' Applies the same positive-stock filter as asp_getMTAvailwithPrices but skips
                    ' the price list: fPRICE is the literal 0 and QTY is the last column. Only
                    ' MTHI is read uncommitted, while MATERIALS is read with normal locking.
                    .CommandText = "CREATE PROCEDURE asp_getMTAvailwithoutPrices " _
                        & "  @Date smalldatetime " _
                        & ", @Storage nchar(" & 3 & ") AS " _
                        & "  SELECT H.fMTID, H.fSTORAGE, 0 AS fPRICE " _
                        & "       , M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fDESCR " _
                        & "       , SUM(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) AS QTY " _
                        & "  FROM MTHI AS H WITH(READUNCOMMITTED) " _
                        & "    INNER JOIN MATERIALS AS M " _
                        & "            ON (H.fMTID = M.fMTID) " _
                        & "  WHERE fDATE <= @Date " _
                        & "    AND H.fSTORAGE = @Storage " _
                        & "  GROUP BY H.fMTID, H.fSTORAGE, M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fDESCR " _
                        & "  HAVING Sum(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 else 1 END)) > 0 " _
                        & "  ORDER BY M.fMTCODE, H.fSTORAGE  "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTListwithPrices", Nothing)
                    ' Lists every material, with or without stock, joined to the price in force at
                    ' @Date chosen exactly as in asp_getMTAvailwithPrices, and adds fACC. These
                    ' reads carry no nolock hint.
                    .CommandText = "CREATE PROCEDURE asp_getMTListwithPrices " _
                             & "  @Date smalldatetime " _
                             & ", @PriceListType char(1) " _
                             & ", @Cur nchar(" & 3 & ") " _
                             & "  AS " _
                             & "     WITH pList " _
                             & "    AS " _
                             & "    (SELECT * " _
                             & "    FROM [MTPRICELIST] P " _
                             & "    WHERE fTYPE = @PriceListType " _
                             & "      AND fDATE <= @Date " _
                             & "      AND fCUR = @Cur " _
                             & "      AND NOT EXISTS (SELECT * " _
                             & "                      FROM [MTPRICELIST] P1 " _
                             & "                      WHERE P1.fMTID = P.fMTID " _
                             & "                        AND P.fTYPE = @PriceListType " _
                             & "                        AND P1.fTYPE = P.fTYPE " _
                             & "                        AND P1.fCUR = @Cur " _
                             & "                        AND P1.fDATE <= @Date " _
                             & "                        AND P1.fDATE > P.fDATE)) " _
                             & "   SELECT M.fMTID, M.fACC " _
                             & "        , M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fDESCR " _
                             & "        , IsNull(P.fPRICE, 0) AS fPRICE " _
                             & "        , IsNull(P.fTYPE , 0) AS fTYPE " _
                             & "        , IsNull(P.fCUR , '') AS fCUR " _
                             & "   FROM  MATERIALS AS M " _
                             & "     LEFT OUTER JOIN pList AS P " _
                             & "                  ON (M.fMTID = P.fMTID) " _
                             & "   ORDER BY M.fMTCODE "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTRemForDateByStorage", Nothing)
                    ' Returns exactly one row with the net cost, net cost with VAT and net
                    ' quantity of one material at one storage, counting movements dated up to and
                    ' including @Date. With no matching rows SUM gives NULL, and IsNull turns each
                    ' value into 0.
                    .CommandText = "CREATE PROCEDURE asp_getMTRemForDateByStorage " _
                        & "  @Storage nchar(" & 3 & ") " _
                        & ", @MTID int " _
                        & ", @Date smalldatetime " _
                        & "  AS " _
                        & "    SELECT  " _
                        & "         IsNull(Sum(CASE fDBCR WHEN 0 Then -fCOSTSUMM  ELSE fCOSTSUMM END), 0) AS SUMM " _
                        & "       , IsNull(Sum(CASE fDBCR WHEN 0 Then -fCOSTVATSUMM ELSE fCOSTVATSUMM END), 0) AS VATSUMM " _
                        & "       , IsNull(Sum(CASE fDBCR WHEN 0 Then -fQTY ELSE fQTY END), 0) AS QTY " _
                        & "    FROM MTHI " _
                        & "    WHERE fSTORAGE = @Storage AND fMTID = @MTID " _
                        & "      AND fDATE <= @Date "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTRemForDateByStorageAndAcc", Nothing)
                    ' Unlike the other balance queries, this one filters on fDATE < @Date, so
                    ' movements dated exactly @Date are excluded and the result is the balance
                    ' before that date. It also narrows to one account and returns no VAT sum.
                    .CommandText = "CREATE PROCEDURE asp_getMTRemForDateByStorageAndAcc " _
                        & "  @Storage nchar(" & 3 & ") " _
                        & ", @MTID int " _
                        & ", @Acc nvarchar(" & 12 & ") " _
                        & ", @Date smalldatetime " _
                        & "  AS " _
                        & "    SELECT  " _
                        & "         IsNull(Sum(CASE fDBCR WHEN 0 Then -fCOSTSUMM  ELSE fCOSTSUMM END), 0) AS SUMM " _
                        & "       , IsNull(Sum(CASE fDBCR WHEN 0 Then -fQTY ELSE fQTY END), 0 ) AS QTY " _
                        & "    FROM MTHI " _
                        & "    WHERE fSTORAGE = @Storage AND fMTID = @MTID AND fACC = @Acc " _
                        & "      AND fDATE < @Date "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTRemForDate", Nothing)
                    ' Works like asp_getMTRemForDateByStorage but sums across every storage of the
                    ' material, still including @Date and still returning one row.
                    .CommandText = "CREATE PROCEDURE asp_getMTRemForDate " _
                        & "  @MTID int " _
                        & ", @Date smalldatetime " _
                        & "  AS " _
                        & "    SELECT  " _
                        & "         IsNull(Sum(CASE fDBCR WHEN 0 Then -fCOSTSUMM ELSE fCOSTSUMM END), 0) AS SUMM " _
                        & "       , IsNull(Sum(CASE fDBCR WHEN 0 Then -fCOSTVATSUMM ELSE fCOSTVATSUMM END), 0) AS VATSUMM " _
                        & "       , IsNull(Sum(CASE fDBCR WHEN 0 Then -fQTY  ELSE fQTY END), 0) AS QTY " _
                        & "    FROM MTHI " _
                        & "    WHERE fMTID = @MTID " _
                        & "      AND fDATE <= @Date "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTTurnOperByStorage", Nothing)
                    ' Sums unsigned amounts and quantity for one operation type at one storage
                    ' within the BETWEEN range, which includes both ends, and splits them by
                    ' fDBCR, so up to two rows come back. Because of GROUP BY, no matching rows
                    ' means an empty result rather than a zero row; the ISNULLs only cover NULL
                    ' values inside a group.
                    .CommandText = "CREATE PROCEDURE asp_getMTTurnOperByStorage " _
                        & "  @MTID int " _
                        & ", @OpType char(1) " _
                        & ", @Storage nchar(" & 3 & ") " _
                        & ", @StartDate smalldatetime " _
                        & ", @EndDate smalldatetime " _
                        & "  AS " _
                        & "    SELECT fDBCR  " _
                        & "         , ISNULL(SUM(fCOSTSUMM)   , 0) AS SUMM " _
                        & "         , ISNULL(SUM(fCOSTVATSUMM), 0) AS VATSUMM " _
                        & "         , ISNULL(SUM(fQTY)        , 0) AS QTY " _
                        & "    FROM MTHI " _
                        & "    WHERE fMTID = @MTID AND fOP = @OpType  " _
                        & "         AND fSTORAGE = @Storage AND fDATE BETWEEN @StartDate AND @EndDate" _
                        & "    GROUP BY fDBCR "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTTurnOper", Nothing)
                    ' Uses the same split by fDBCR as asp_getMTTurnOperByStorage, over every
                    ' storage. It also returns no rows, rather than zeros, when nothing matches.
                    .CommandText = "CREATE PROCEDURE asp_getMTTurnOper " _
                        & "  @MTID int " _
                        & ", @OpType char(1) " _
                        & ", @StartDate smalldatetime " _
                        & ", @EndDate smalldatetime " _
                        & "  AS " _
                        & "    SELECT fDBCR  " _
                        & "         , ISNULL(SUM(fCOSTSUMM)   , 0) AS SUMM " _
                        & "         , ISNULL(SUM(fCOSTVATSUMM), 0) AS VATSUMM " _
                        & "         , ISNULL(SUM(fQTY)        , 0) AS QTY " _
                        & "    FROM MTHI " _
                        & "    WHERE fMTID = @MTID AND fOP = @OpType  " _
                        & "      AND fDATE BETWEEN @StartDate AND @EndDate " _
                        & "    GROUP BY fDBCR"
                    .ExecuteNonQuery()


                    Me.DeleteSP("asp_getMTMoveTurn", Nothing)
                    ' Sums only the incoming side (fDBCR 1) of rows with fOP 'M' at @StorageIn
                    ' whose fOTHERCOROBJECT is @StorageOut, so it counts what arrived in one
                    ' storage from the other. Without GROUP BY it always returns one row, with
                    ' zeros when nothing matches.
                    .CommandText = "CREATE PROCEDURE asp_getMTMoveTurn " _
                        & "  @MTID int  " _
                        & ", @StorageIn nchar(" & 3 & ") " _
                        & ", @StorageOut nchar(" & 3 & ") " _
                        & ", @StartDate smalldatetime " _
                        & ", @EndDate smalldatetime " _
                        & "  AS " _
                        & "    SELECT ISNULL(SUM(fCOSTSUMM)   , 0) AS SUMM " _
                        & "         , ISNULL(SUM(fCOSTVATSUMM), 0) AS VATSUMM " _
                        & "         , ISNULL(SUM(fQTY)        , 0) AS QTY " _
                        & "    FROM MTHI " _
                        & "    WHERE fMTID = @MTID AND fOP = 'M'  " _
                        & "     AND fSTORAGE = @StorageIn AND fOTHERCOROBJECT = @StorageOut  " _
                        & "      AND fDATE BETWEEN @StartDate AND @EndDate AND fDBCR= 1 "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTTurnSale", Nothing)
                    ' Sums fSUMM and fVATSUMM, not the cost columns used above, plus fQTY, over
                    ' rows with fOP 'R' or 'T' in the inclusive date range. fDBCR is ignored, so
                    ' quantities of both directions are added together.
                    .CommandText = "CREATE PROCEDURE asp_getMTTurnSale " _
                        & "  @MTID int  " _
                        & ", @StartDate smalldatetime " _
                        & ", @EndDate smalldatetime " _
                        & "  AS " _
                        & "    SELECT ISNULL(SUM(fSUMM)   , 0) AS SUMM " _
                        & "         , ISNULL(SUM(fVATSUMM), 0) AS VATSUMM " _
                        & "         , ISNULL(SUM(fQTY)    , 0) AS QTY " _
                        & "    FROM MTHI " _
                        & "    WHERE fMTID = @MTID " _
                        & "      AND fOP IN ('R','T') " _
                        & "      AND fDATE BETWEEN @StartDate AND @EndDate "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTTurnSaleByStorage", Nothing)
                    ' Applies the same sums and operation filter as asp_getMTTurnSale, restricted
                    ' to rows of one storage.
                    .CommandText = "CREATE PROCEDURE asp_getMTTurnSaleByStorage " _
                        & "  @MTID int  " _
                        & ", @StartDate smalldatetime " _
                        & ", @EndDate smalldatetime " _
                        & ", @Storage nchar(" & 3 & ") " _
                        & "  AS " _
                        & "    SELECT ISNULL(SUM(fSUMM)   , 0) AS SUMM " _
                        & "         , ISNULL(SUM(fVATSUMM), 0) AS VATSUMM " _
                        & "         , ISNULL(SUM(fQTY)    , 0) AS QTY " _
                        & "    FROM MTHI " _
                        & "    WHERE fMTID = @MTID " _
                        & "      AND fOP IN ('R','T') " _
                        & "      AND fDATE BETWEEN @StartDate AND @EndDate AND fSTORAGE = @Storage "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTTurnSaleByPartner", Nothing)
                    ' Applies the same sums and operation filter as asp_getMTTurnSale, restricted
                    ' to rows whose fPARTIDCOROBJECT equals @PartID.
                    .CommandText = "CREATE PROCEDURE asp_getMTTurnSaleByPartner " _
                        & "  @MTID int  " _
                        & ", @StartDate smalldatetime " _
                        & ", @EndDate smalldatetime " _
                        & ", @PartID int  " _
                        & "  AS " _
                        & "    SELECT ISNULL(SUM(fSUMM)    , 0) AS SUMM " _
                        & "         , ISNULL(SUM(fVATSUMM) , 0) AS VATSUMM " _
                        & "         , ISNULL(SUM(fQTY)     , 0) AS QTY " _
                        & "    FROM MTHI " _
                        & "    WHERE fMTID = @MTID " _
                        & "      AND fOP IN ('R','T') " _
                        & "      AND fDATE BETWEEN @StartDate AND @EndDate AND fPARTIDCOROBJECT = @PartID "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTCostSaleSumByPartner", Nothing)
                    ' Uses the same filter as asp_getMTTurnSaleByPartner but sums the cost
                    ' columns, so for equal arguments both procedures cover exactly the same rows.
                    ' It returns one row, with zeros when nothing matches.
                    .CommandText = "CREATE PROCEDURE asp_getMTCostSaleSumByPartner " _
                        & "  @MTID int  " _
                        & ", @StartDate smalldatetime " _
                        & ", @EndDate smalldatetime " _
                        & ", @PartID int  " _
                        & "  AS " _
                        & "    SELECT ISNULL(SUM(fCOSTSUMM)    , 0) AS COSTSUMM " _
                        & "         , ISNULL(SUM(fCOSTVATSUMM) , 0) AS COSTVATSUMM " _
                        & "    FROM MTHI " _
                        & "    WHERE fMTID = @MTID " _
                        & "      AND fOP IN ('R','T') " _
                        & "      AND fDATE BETWEEN @StartDate AND @EndDate AND fPARTIDCOROBJECT = @PartID "
                    .ExecuteNonQuery()


                    Me.DeleteSP("asp_getMTTurnSaleByStoragePartner", Nothing)
                    ' Combines the storage and partner filters of the two preceding sale queries
                    ' while keeping the same sums.
                    .CommandText = "CREATE PROCEDURE asp_getMTTurnSaleByStoragePartner " _
                        & "  @MTID int  " _
                        & ", @StartDate smalldatetime " _
                        & ", @EndDate smalldatetime " _
                        & ", @Storage nchar(" & 3 & ") " _
                        & ", @PartID int  " _
                        & "  AS " _
                        & "    SELECT ISNULL(SUM(fSUMM)    , 0) AS SUMM " _
                        & "         , ISNULL(SUM(fVATSUMM) , 0) AS VATSUMM " _
                        & "         , ISNULL(SUM(fQTY)     , 0) AS QTY " _
                        & "    FROM MTHI " _
                        & "    WHERE fMTID = @MTID " _
                        & "      AND fOP IN ('R','T') " _
                        & "      AND fDATE BETWEEN @StartDate AND @EndDate " _
                        & "      AND fSTORAGE = @Storage AND fPARTIDCOROBJECT = @PartID "
                    .ExecuteNonQuery()

                    Me.DeleteSP("asp_getMTCostSaleSumByStoragePartner", Nothing)
                    ' Cost-side counterpart of asp_getMTTurnSaleByStoragePartner with an identical
                    ' filter, returning cost and cost-with-VAT sums in one row.
                    .CommandText = "CREATE PROCEDURE asp_getMTCostSaleSumByStoragePartner " _
                        & "  @MTID int  " _
                        & ", @StartDate smalldatetime " _
                        & ", @EndDate smalldatetime " _
                        & ", @Storage nchar(" & 3 & ") " _
                        & ", @PartID int  " _
                        & "  AS " _
                        & "    SELECT ISNULL(SUM(fCOSTSUMM)    , 0) AS COSTSUMM " _
                        & "         , ISNULL(SUM(fCOSTVATSUMM) , 0) AS COSTVATSUMM " _
                        & "    FROM MTHI " _
                        & "    WHERE fMTID = @MTID " _
                        & "      AND fOP IN ('R','T') " _
                        & "      AND fDATE BETWEEN @StartDate AND @EndDate " _
                        & "      AND fSTORAGE = @Storage AND fPARTIDCOROBJECT = @PartID "
                    .ExecuteNonQuery()
                End With
            End Using

        End Sub
#End Region

    End Class
End Namespace
