' Defines the SQL Server stored procedures that the accounting layer uses to write, delete and
' read rows of the QWHI register, the SALES register and the line-item tables of several document
' kinds. Each Create method builds one SqlCommand on the shared connection field. For each
' procedure it calls DeleteSP with the procedure name, sets CommandText to a CREATE PROCEDURE
' batch and runs ExecuteNonQuery. Only the procedure definitions are executed here, and no table
' rows change until callers invoke the procedures. CreateNewListsTablesSPs runs the line-item
' creators in a fixed sequence, and CreateSPsQWHI and CreateSPsSALES are separate entry points.
Imports QuataVik.Core.DBManagement

Namespace DBManagement
  Partial Friend Class DBCreater : Inherits DBCreaterBase

#Region "CreateSPsQWHI"
    ''' <summary>
    ''' Builds five procedures for the QWHI register: add, update and delete keyed on fBASE, and two
    ''' reads. The availability read gives each row a sign from fDBCR, where 0 subtracts fQTY and 1
    ''' adds it, so writers must set that bit consistently.
    ''' </summary>
    Protected Sub CreateSPsQWHI()
      ' End Using disposes only the command object, not the connection field, so the connection
      ' stays open for the next creator.
      Using command As New SqlClient.SqlCommand
        With command

          'asp_addQWHIRow
          DeleteSP("asp_addQWHIRow", Nothing)
          ' The connection is assigned once, after the first DeleteSP call and before the first
          ' ExecuteNonQuery. Every later CommandText in this With block reuses it, so moving this
          ' line below the first ExecuteNonQuery would run that statement with no connection.
          .Connection = connection
          ' The 23 parameters map one-to-one, in the same order, onto 23 QWHI columns. Adding a
          ' column means editing the parameter list, the column list and the VALUES list together,
          ' or values shift into the wrong columns. The declared widths cap input: @DocNum takes
          ' 13 characters, @Comment 255, @OtherCorObject 12 and @Op 3.
          .CommandText = "CREATE PROCEDURE asp_addQWHIRow " & _
"  @PartyBase uniqueidentifier " & _
", @PartyRow int " & _
", @Date smalldatetime " & _
", @OrderNum int " & _
", @MTID int " & _
", @FADep nchar(3) " & _
", @EmplID int " & _
", @Qty money " & _
", @CostSumm money " & _
", @Summ money " & _
", @Cur nchar(3) " & _
", @CurCostSumm money " & _
", @CurSumm money " & _
", @DBCR bit " & _
", @BASE uniqueidentifier " & _
", @Trans smallint " & _
", @RowID int " & _
", @DocNum nvarchar(13) " & _
", @Comment nvarchar(255) " & _
", @UserID smallint " & _
", @Op char(3) " & _
", @PartIdCorObject int " & _
", @OtherCorObject nvarchar(12) " & _
" " & _
" AS " & _
"    INSERT INTO QWHI(fPARTYBASE, fPARTYROW, fDATE, fORDERNUM, fMTID " & _
"                   , fFADEPARTMENT, fEMPLID " & _
"                   , fQTY, fCOSTSUMM, fSUMM, fCUR, fCURCOSTSUMM, fCURSUMM " & _
"                   , fDBCR, fBASE, fTRANS, fROWID, fDOCNUM, fCOMMENT, fUSERID, fOP " & _
"                   , fPARTIDCOROBJECT, fOTHERCOROBJECT) " & _
"              VALUES(@PartyBase, @PartyRow, @Date, @OrderNum, @MTID " & _
"                   , @FADep, @EmplID " & _
"                   , @Qty, @CostSumm, @Summ, @Cur, @CurCostSumm, @CurSumm " & _
"                   , @DBCR, @BASE, @Trans, @RowID, @DocNum, @Comment, @UserID, @Op " & _
"                   , @PartIdCorObject, @OtherCorObject) "
          ' This only creates the procedure. An SQL error in the batch surfaces here as a
          ' SqlException and skips every definition after it in this method.
          .ExecuteNonQuery()


          'asp_updateQWHIRow
          DeleteSP("asp_updateQWHIRow", Nothing)
          ' Rewrites only the document number, comment, user and the two correspondent-object
          ' fields. It does this on every QWHI row that shares fBASE, so all rows posted under one
          ' base change together, while quantities, sums, dates and fDBCR stay as inserted. An
          ' unknown @Base updates nothing and raises no error.
          .CommandText = "CREATE PROCEDURE asp_updateQWHIRow " & _
"  @Base uniqueidentifier " & _
", @DocNum nvarchar(13) " & _
", @Comment nvarchar(255) " & _
", @UserID smallint " & _
", @PartIdCorObject int " & _
", @OtherCorObject nvarchar(12) " & _
" " & _
" AS " & _
"    UPDATE QWHI " & _
"      SET fDOCNUM = @DocNum, fCOMMENT = @Comment, fUSERID = @UserID " & _
"        , fPARTIDCOROBJECT = @PartIdCorObject, fOTHERCOROBJECT = @OtherCorObject " & _
"    WHERE fBASE = @Base "
          .ExecuteNonQuery()


          'asp_deleteQWHIRow
          DeleteSP("asp_deleteQWHIRow", Nothing)
          ' Removes every row whose fBASE equals @ISN and returns the count through @RowCount. The
          ' SET must follow the DELETE directly because @@ROWCOUNT reflects only the last
          ' statement. For example, a base with three posted rows yields 3, and an unknown base
          ' yields 0.
          .CommandText = "CREATE PROCEDURE asp_deleteQWHIRow " & _
"  @ISN uniqueidentifier " & _
", @RowCount int OUTPUT " & _
" " & _
" AS " & _
"    DELETE FROM QWHI " & _
"    WHERE fBASE = @ISN " & _
"    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()


          '-------------------------------------------------------------


          'asp_getQWAvailList
          DeleteSP("asp_getQWAvailList", Nothing)
          ' Sums the balance per material for one department and employee, for dates up to and
          ' including @Date. Each row adds fQTY when fDBCR is 1 and subtracts it when fDBCR is 0.
          ' With rows of 10 (fDBCR 1) and 4 (fDBCR 0) the result is 6, which passes the HAVING
          ' filter. With 4 and 4 the result is 0, so that material is omitted, as is any material
          ' with a negative balance. fPRICE is always 0. The nolock hints read without shared
          ' locks, so uncommitted rows can be counted.
          .CommandText = "CREATE PROCEDURE asp_getQWAvailList " & _
"  @Date smalldatetime " & _
", @FADep nchar(3), @EmplID int " & _
" " & _
" AS " & _
"  SELECT H.fMTID, H.fFADEPARTMENT, H.fEMPLID , 0 AS fPRICE " & _
"       , M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fDESCR " & _
"       , SUM(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) AS QTY " & _
"  FROM QWHI AS H with(nolock) " & _
"    INNER JOIN MATERIALS AS M with(nolock) " & _
"            ON (H.fMTID = M.fMTID) " & _
"  WHERE fDATE <= @Date " & _
"    AND H.fFADEPARTMENT = @FADep AND H.fEMPLID = @EmplID " & _
"  GROUP BY H.fMTID, H.fFADEPARTMENT, H.fEMPLID " & _
"         , M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fDESCR " & _
"  HAVING Sum(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 else 1 END)) > 0 " & _
"  ORDER BY M.fMTCODE, H.fFADEPARTMENT, H.fEMPLID  "
          .ExecuteNonQuery()


          'asp_getQWList
          DeleteSP("asp_getQWList", Nothing)
          ' Returns every material with its account and descriptive columns, ordered by code. It
          ' takes no parameters and applies no filter, and unlike asp_getQWAvailList it does not
          ' touch QWHI.
          .CommandText = "CREATE PROCEDURE asp_getQWList " & _
" " & _
"AS " & _
"   SELECT M.fMTID, M.fACC " & _
"        , M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fDESCR " & _
"   FROM  MATERIALS AS M " & _
"   ORDER BY M.fMTCODE "
          .ExecuteNonQuery()

        End With

      End Using
    End Sub
#End Region

#Region "CreateSPsSALES"
    ''' <summary>
    ''' Creates the insert and delete procedures for the SALES register, using the same
    ''' DeleteSP-then-CREATE sequence as CreateSPsQWHI on its own command.
    ''' </summary>
    Protected Sub CreateSPsSALES()
      Using command As New SqlClient.SqlCommand
        With command

          'asp_addSALESRow
          DeleteSP("asp_addSALESRow", Nothing)
          .Connection = connection
          ' The 20 parameters map in order onto 20 SALES columns. @ItemType and @Op are declared
          ' as char(1) here, unlike the char(3) @Op of asp_addQWHIRow, so a longer code passed in
          ' is cut to one character.
          .CommandText = "CREATE PROCEDURE asp_addSALESRow " & _
"  @PartyBase uniqueidentifier " & _
", @PartyRow int " & _
", @Date smalldatetime " & _
", @ItemType char(1) " & _
", @ItemID int " & _
", @Storage nchar(3) " & _
", @Analytic1 nvarchar(12) " & _
", @Analytic2 nvarchar(12) " & _
", @Qty money " & _
", @CostSumm money " & _
", @CostVATSumm money " & _
", @Summ money " & _
", @VATSumm money " & _
", @Cur nchar(3) " & _
", @CurSumm money " & _
", @DBCR bit " & _
", @BASE uniqueidentifier " & _
", @Trans smallint " & _
", @RowID int " & _
", @Op char(1) " & _
"  AS " & _
"   INSERT INTO SALES(fPARTYBASE, fPARTYROW, fDATE, fITEMTYPE, fITEMID, fSTORAGE " & _
"                   , fANALYTIC1, fANALYTIC2, fQTY, fCOSTSUMM, fCOSTVATSUMM, fSUMM " & _
"                   , fVATSUMM, fCUR, fCURSUMM, fDBCR, fBASE, fTRANS, fROWID, fOP) " & _
"              VALUES(@PartyBase, @PartyRow, @Date, @ItemType, @ItemID, @Storage " & _
"                   , @Analytic1, @Analytic2, @Qty, @CostSumm, @CostVATSumm, @Summ " & _
"                   , @VATSumm, @Cur, @CurSumm, @DBCR, @BASE, @Trans, @RowID, @Op) "
          .ExecuteNonQuery()


          'asp_deleteSALESRow
          DeleteSP("asp_deleteSALESRow", Nothing)
          ' Follows the same contract as asp_deleteQWHIRow: every SALES row whose fBASE equals
          ' @ISN is removed, and @RowCount receives the count, which is 0 when nothing matched.
          .CommandText = "CREATE PROCEDURE asp_deleteSALESRow " & _
"  @ISN uniqueidentifier " & _
", @RowCount int OUTPUT " & _
"  AS " & _
"    DELETE FROM SALES " & _
"    WHERE fBASE = @ISN " & _
"    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()

        End With

      End Using
    End Sub
#End Region

#Region "CreateNewListsTablesSPs"
    ''' <summary>
    ''' Creates the line-item procedures for each document kind by calling the creators one after
    ''' another. Each creator opens and disposes its own command, so an exception in one creator
    ''' stops every creator listed after it.
    ''' </summary>
    Protected Sub CreateNewListsTablesSPs()
      CreateSPsMTIncomeList()
      CreateSPsMTIncomeRemList()
      CreateSPsMTImportDeclarationList()
      CreateSPsMTImportDeclarationSummsList()
      CreateSPsMTExpenseList()
      CreateSPsMTMoveList()
      CreateSPsMTInvoiceList()
      CreateSPsMTRetFromCustList()
      CreateSPsMTComplectationList()
      CreateSPsMTDecomplectationList()
      CreateSPsMTStockTakingList()
      CreateSPsMTOverheadExpList()
      CreateSPsMTExpDraftList()
      CreateSPsFAStockTakingListAndFASurplusList()
      CreateSPsReceivedServiceList()
      CreateSPsBaseDocList()
      CreateSPsGroupRevaluationList()
      CreateSPsReceivedTaxInvoiceList()
      CreateSPsMTRevaluationList()
      CreateSPsMTVATCorrectionList()
      CreateSPsQWIncomeRemList()
      CreateSPsQWExpDraftList()
      ' Runs last. Its add procedure writes into MTINCOMELIST, whose delete and load procedures
      ' CreateSPsMTIncomeList has already defined at the top of this sequence.
      CreateSPsMTPurchaseOrderList()
    End Sub

#Region "CreateSPsMTIncomeList"
    ''' <summary>
    ''' Creates the add, delete and load procedures for MTINCOMELIST. All three use fISN as the key
    ''' that ties line rows to one document.
    ''' </summary>
    Protected Sub CreateSPsMTIncomeList()
      Using command As New SqlClient.SqlCommand
        With command

          'asp_addMTIncomeList
          DeleteSP("asp_addMTIncomeList", Nothing)
          .Connection = connection
          ' Inserts one line per call. The caller supplies @RowNum, which fixes the order of lines
          ' on load, and @RowID separately. @VAT is a bit and @Discount is smallmoney, unlike the
          ' money-typed amounts.
          .CommandText = "CREATE PROCEDURE asp_addMTIncomeList " & _
"  @ISN uniqueidentifier " & _
", @RowNum smallint " & _
", @MTID int " & _
", @InitialCost money " & _
", @Discount smallmoney " & _
", @Cost money " & _
", @CostVAT money " & _
", @VAT bit " & _
", @Quantity money " & _
", @Summa money " & _
", @Acc nvarchar(12) " & _
", @CPACode nvarchar(10) " & _
", @RowID int " & _
"  AS " & _
"      BEGIN " & _
"        INSERT INTO MTINCOMELIST(fISN, fROWNUM, fMTID, fINITIALCOST, fDISCOUNT " & _
"                               , fCOST, fCOSTVAT, fVAT, fQUANTITY, fSUMMA, fACC, fCPACODE, fROWID) " & _
"                          VALUES(@ISN, @RowNum, @MTID, @InitialCost, @Discount " & _
"                               , @Cost, @CostVAT, @VAT, @Quantity, @Summa, @Acc, @CPACode, @RowID) " & _
"      END "
          .ExecuteNonQuery()


          'asp_deleteMTIncomeList
          DeleteSP("asp_deleteMTIncomeList", Nothing)
          ' Removes all lines of one document at once. The only delete here is keyed on fISN, so
          ' changing a single line through these procedures means deleting by fISN and adding
          ' every line again.
          .CommandText = "CREATE PROCEDURE asp_deleteMTIncomeList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    DELETE FROM MTINCOMELIST " & _
"    WHERE fISN = @ISN "
          .ExecuteNonQuery()


          'asp_LoadMTIncomeList
          DeleteSP("asp_LoadMTIncomeList", Nothing)
          ' Returns the document's lines in fROWNUM order, together with the material code,
          ' caption and full caption and the unit's fraction and brief. Both joins are INNER, so a
          ' line is left out when its fMTID has no MATERIALS row or its material's fUNIT has no
          ' QNTUNIT row.
          .CommandText = "CREATE PROCEDURE asp_LoadMTIncomeList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    SELECT " & _
"      LIST.fROWNUM, LIST.fMTID " & _
"    , LIST.fQUANTITY, LIST.fSUMMA, LIST.fINITIALCOST, LIST.fDISCOUNT " & _
"    , LIST.fCOST, LIST.fCOSTVAT, LIST.fVAT, LIST.fACC, LIST.fCPACODE " & _
"    , LIST.fROWID " & _
"    , MT.fMTCODE, MT.fCAPTION AS fMTNAME, MT.fFULLCAPTION " & _
"    , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF " & _
"    FROM MTINCOMELIST AS LIST " & _
"           INNER JOIN MATERIALS AS MT " & _
"                   ON (LIST.fMTID = MT.fMTID) " & _
"           INNER JOIN QNTUNIT " & _
"                   ON (QNTUNIT.fCODE = MT.fUNIT) " & _
"    WHERE fISN = @ISN " & _
"    ORDER BY fROWNUM "
          .ExecuteNonQuery()

        End With
      End Using
    End Sub
#End Region

#Region "CreateSPsMTPurchaseOrderList"
    ''' <summary>
    ''' Defines only an add procedure, and it targets MTINCOMELIST rather than a table of its own.
    ''' Because the table and the fISN key are shared, asp_LoadMTIncomeList and
    ''' asp_deleteMTIncomeList also read and remove the rows it writes.
    ''' </summary>
    Protected Sub CreateSPsMTPurchaseOrderList()
      Using command As New SqlClient.SqlCommand
        With command

          'asp_addMTPurchaseOrderList
          DeleteSP("asp_addMTPurchaseOrderList", Nothing)
          .Connection = connection
          ' Only the material, quantity, row number and row id come from the caller. fINITIALCOST,
          ' fDISCOUNT, fCOST, fCOSTVAT, fVAT and fSUMMA are written as 0, and fACC and fCPACODE as
          ' empty strings.
          .CommandText = "CREATE PROCEDURE asp_addMTPurchaseOrderList " & _
"  @ISN uniqueidentifier " & _
", @RowNum smallint " & _
", @MTID int " & _
", @Quantity money " & _
", @RowID int " & _
"  AS " & _
"      BEGIN " & _
"        INSERT INTO MTINCOMELIST(fISN, fROWNUM, fMTID, fINITIALCOST, fDISCOUNT " & _
"                               , fCOST, fCOSTVAT, fVAT, fQUANTITY, fSUMMA, fACC, fCPACODE, fROWID) " & _
"                          VALUES(@ISN, @RowNum, @MTID, 0, 0 " & _
"                               , 0, 0, 0, @Quantity, 0, '', '', @RowID) " & _
"      END "
          .ExecuteNonQuery()

        End With
      End Using
    End Sub
#End Region

#Region "CreateSPsMTIncomeRemList"
    ''' <summary>
    ''' Applies the same three-procedure pattern to MTINCOMEREMLIST, where each line also carries
    ''' its own storage code and VAT sum.
    ''' </summary>
    Protected Sub CreateSPsMTIncomeRemList()
      Using command As New SqlClient.SqlCommand
        With command

          'asp_addMTIncomeRemList
          DeleteSP("asp_addMTIncomeRemList", Nothing)
          .Connection = connection
          .CommandText = "CREATE PROCEDURE asp_addMTIncomeRemList " & _
"  @ISN uniqueidentifier " & _
", @RowNum smallint " & _
", @Storage nchar(3) " & _
", @MTID int " & _
", @Cost money " & _
", @Quantity money " & _
", @Summa money " & _
", @VATSumma money " & _
", @Acc nvarchar(12) " & _
", @RowID int " & _
"  AS " & _
"      BEGIN " & _
"        INSERT INTO MTINCOMEREMLIST(fISN, fROWNUM, fSTORAGE, fMTID " & _
"                                  , fCOST, fQUANTITY, fSUMMA, fVATSUMMA " & _
"                                  , fACC, fROWID) " & _
"                             VALUES(@ISN, @RowNum, @Storage, @MTID " & _
"                                  , @Cost, @Quantity, @Summa, @VATSumma " & _
"                                  , @Acc, @RowID) " & _
"      END "
          .ExecuteNonQuery()


          'asp_deleteMTIncomeRemList
          DeleteSP("asp_deleteMTIncomeRemList", Nothing)
          .CommandText = "CREATE PROCEDURE asp_deleteMTIncomeRemList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    DELETE FROM MTINCOMEREMLIST " & _
"    WHERE fISN = @ISN "
          .ExecuteNonQuery()


          'asp_LoadMTIncomeRemList
          DeleteSP("asp_LoadMTIncomeRemList", Nothing)
          ' Adds the material's fVAT flag to the output, taken from MATERIALS rather than from the
          ' line. As in the other loads, the INNER joins drop lines that have no matching material
          ' or unit.
          .CommandText = "CREATE PROCEDURE asp_LoadMTIncomeRemList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    SELECT " & _
"      LIST.fROWNUM, LIST.fMTID, LIST.fSTORAGE " & _
"    , LIST.fQUANTITY, LIST.fCOST, LIST.fSUMMA " & _
"    , LIST.fVATSUMMA, LIST.fACC, LIST.fROWID " & _
"    , MT.fMTCODE, MT.fCAPTION AS fMTNAME, MT.fFULLCAPTION, MT.fVAT " & _
"    , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF " & _
"    FROM MTINCOMEREMLIST AS LIST " & _
"              INNER JOIN MATERIALS AS MT " & _
"                      ON (LIST.fMTID = MT.fMTID) " & _
"              INNER JOIN QNTUNIT " & _
"                      ON (QNTUNIT.fCODE = MT.fUNIT) " & _
"    WHERE fISN = @ISN " & _
"    ORDER BY fROWNUM "
          .ExecuteNonQuery()

        End With
      End Using
    End Sub
#End Region

#Region "CreateSPsMTImportDeclarationList"
    ''' <summary>
    ''' Lines in MTIMPORTDECLARATIONLIST point back to a source document through fBASEISN and
    ''' fBASEROWID, and the load procedure resolves that link.
    ''' </summary>
    Protected Sub CreateSPsMTImportDeclarationList()
      Using command As New SqlClient.SqlCommand
        With command

          'asp_addMTImportDeclarationList
          DeleteSP("asp_addMTImportDeclarationList", Nothing)
          .Connection = connection
          .CommandText = "CREATE PROCEDURE asp_addMTImportDeclarationList " & _
"  @ISN uniqueidentifier " & _
", @RowNum smallint " & _
", @MTID int " & _
", @CPACode nvarchar(10) " & _
", @Quantity money " & _
", @Summa money " & _
", @CustomsDuty money " & _
", @VATSumma money " & _
", @Acc nvarchar(12) " & _
", @Storage nchar(3) " & _
", @BaseISN uniqueidentifier " & _
", @BaseRowID int " & _
", @RowID int " & _
"  AS " & _
"      BEGIN " & _
"        INSERT INTO MTIMPORTDECLARATIONLIST(fISN, fROWNUM, fMTID, fCPACODE " & _
"                                          , fQUANTITY, fSUMMA, fCUSTOMSDUTY, fVATSUMMA " & _
"                                          , fACC, fSTORAGE, fBASEISN, fBASEROWID, fROWID) " & _
"                                     VALUES(@ISN, @RowNum, @MTID, @CPACode " & _
"                                          , @Quantity, @Summa, @CustomsDuty, @VATSumma " & _
"                                          , @Acc, @Storage, @BaseISN, @BaseRowID, @RowID) " & _
"      END "
          .ExecuteNonQuery()


          'asp_deleteMTImportDeclarationList
          DeleteSP("asp_deleteMTImportDeclarationList", Nothing)
          .CommandText = "CREATE PROCEDURE asp_deleteMTImportDeclarationList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    DELETE FROM MTIMPORTDECLARATIONLIST " & _
"    WHERE fISN = @ISN "
          .ExecuteNonQuery()


          'asp_LoadMTImportDeclarationList
          DeleteSP("asp_LoadMTImportDeclarationList", Nothing)
          ' Joins DOCUMENTS on fBASEISN and returns that document's date and number as fINCOMEDATE
          ' and fINCOMEDOCNUM. Because the join is INNER, a line whose fBASEISN matches no
          ' DOCUMENTS row is not returned, nor is a line whose material or unit is missing. The
          ' WHERE clause writes LIST.fISN because DOCUMENTS also has an fISN column, which would
          ' make an unqualified name ambiguous.
          .CommandText = "CREATE PROCEDURE asp_LoadMTImportDeclarationList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    SELECT " & _
"      LIST.fROWNUM, LIST.fMTID, LIST.fCPACODE " & _
"    , LIST.fQUANTITY, LIST.fSUMMA, LIST.fCUSTOMSDUTY, LIST.fVATSUMMA " & _
"    , LIST.fACC, LIST.fSTORAGE, LIST.fBASEISN, LIST.fBASEROWID, LIST.fROWID " & _
"    , DOC.fDATE AS fINCOMEDATE, DOC.fDOCNUM AS fINCOMEDOCNUM " & _
"    , MT.fMTCODE, MT.fCAPTION AS fMTNAME " & _
"    , QNT.fFRACTION AS fUNITFRACTION, QNT.fBRIEF AS fUNITBRIEF " & _
"    FROM MTIMPORTDECLARATIONLIST AS LIST " & _
"                      INNER JOIN DOCUMENTS AS DOC " & _
"                              ON (LIST.fBASEISN = DOC.fISN) " & _
"                      INNER JOIN MATERIALS AS MT " & _
"                              ON (LIST.fMTID = MT.fMTID) " & _
"                      INNER JOIN QNTUNIT AS QNT " & _
"                             ON (QNT.fCODE = MT.fUNIT) " & _
"    WHERE LIST.fISN = @ISN " & _
"    ORDER BY fROWNUM "
          .ExecuteNonQuery()

        End With

      End Using
    End Sub

    ''' <summary>
    ''' Stores per-document totals, one row for each fCPACODE under an fISN: the total customs value
    ''' and the duty and VAT percentages, both as smallmoney. The load returns these rows ordered by
    ''' fCPACODE, and the delete clears all of a document's totals.
    ''' </summary>
    Protected Sub CreateSPsMTImportDeclarationSummsList()
      Using command As New SqlClient.SqlCommand
        With command

          'asp_addMTImportDeclarationSummsList
          DeleteSP("asp_addMTImportDeclarationSummsList", Nothing)
          .Connection = connection
          .CommandText = "CREATE PROCEDURE asp_addMTImportDeclarationSummsList " & _
"  @ISN uniqueidentifier " & _
", @CPACode nvarchar(10) " & _
", @TotalCustomsValue money " & _
", @TotalCustomsDutyPercent smallmoney " & _
", @TotalVATPercent smallmoney " & _
"  AS " & _
"      BEGIN " & _
"        INSERT INTO MTIMPORTDECLARATIONSUMMSLIST(fISN, fCPACODE, fTOTALCUSTOMSVALUE " & _
"                                               , fTOTALCUSTOMSDUTYPERCENT, fTOTALVATPERCENT) " & _
"                                          VALUES(@ISN, @CPACode, @TotalCustomsValue " & _
"                                               , @TotalCustomsDutyPercent, @TotalVATPercent) " & _
"      END "
          .ExecuteNonQuery()


          'asp_deleteMTImportDeclarationSummsList
          DeleteSP("asp_deleteMTImportDeclarationSummsList", Nothing)
          .CommandText = "CREATE PROCEDURE asp_deleteMTImportDeclarationSummsList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    DELETE FROM MTIMPORTDECLARATIONSUMMSLIST " & _
"    WHERE fISN = @ISN "
          .ExecuteNonQuery()


          'asp_LoadMTImportDeclarationSummsList
          DeleteSP("asp_LoadMTImportDeclarationSummsList", Nothing)
          .CommandText = "CREATE PROCEDURE asp_LoadMTImportDeclarationSummsList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    SELECT " & _
"      fCPACODE, fTOTALCUSTOMSVALUE, fTOTALCUSTOMSDUTYPERCENT, fTOTALVATPERCENT " & _
"    FROM MTIMPORTDECLARATIONSUMMSLIST " & _
"    WHERE fISN = @ISN " & _
"    ORDER BY fCPACODE "
          .ExecuteNonQuery()

        End With

      End Using
    End Sub
#End Region

#Region "CreateSPsQWIncomeRemList"
    ''' <summary>
    ''' These lines carry a department and an employee instead of a storage code. The load also
    ''' joins EMPLOYEES to return fEMPLCODE, so a line whose fEMPLID matches no employee is dropped,
    ''' along with lines lacking a material or unit.
    ''' </summary>
    Protected Sub CreateSPsQWIncomeRemList()
      Using command As New SqlClient.SqlCommand
        With command

          'asp_addQWIncomeRemList
          DeleteSP("asp_addQWIncomeRemList", Nothing)
          .Connection = connection
          .CommandText = "CREATE PROCEDURE asp_addQWIncomeRemList " & _
"  @ISN uniqueidentifier " & _
", @RowNum smallint " & _
", @Department nchar(3) " & _
", @EmplID int " & _
", @MTID int " & _
", @Cost money " & _
", @Quantity money " & _
", @Summa money " & _
", @RowID int " & _
"  AS " & _
"      BEGIN " & _
"        INSERT INTO QWINCOMEREMLIST(fISN, fROWNUM, fDEPARTMENT, fEMPLID, fMTID " & _
"                                  , fCOST, fQUANTITY, fSUMMA, fROWID) " & _
"                             VALUES(@ISN, @RowNum, @Department, @EmplID, @MTID " & _
"                                  , @Cost, @Quantity, @Summa, @RowID) " & _
"      END "
          .ExecuteNonQuery()


          'asp_deleteQWIncomeRemList
          DeleteSP("asp_deleteQWIncomeRemList", Nothing)
          .CommandText = "CREATE PROCEDURE asp_deleteQWIncomeRemList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    DELETE FROM QWINCOMEREMLIST " & _
"    WHERE fISN = @ISN "
          .ExecuteNonQuery()


          'asp_LoadQWIncomeRemList
          DeleteSP("asp_LoadQWIncomeRemList", Nothing)
          .CommandText = "CREATE PROCEDURE asp_LoadQWIncomeRemList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    SELECT " & _
"      LIST.fROWNUM, LIST.fMTID, LIST.fDEPARTMENT, LIST.fEMPLID " & _
"    , LIST.fQUANTITY, LIST.fCOST, LIST.fSUMMA, LIST.fROWID " & _
"    , MT.fMTCODE, MT.fCAPTION AS fMTNAME, MT.fFULLCAPTION " & _
"    , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF " & _
"    , EMPL.fEMPLCODE " & _
"    FROM QWINCOMEREMLIST AS LIST " & _
"              INNER JOIN MATERIALS AS MT " & _
"                      ON (LIST.fMTID = MT.fMTID) " & _
"              INNER JOIN QNTUNIT " & _
"                      ON (QNTUNIT.fCODE = MT.fUNIT) " & _
"              INNER JOIN EMPLOYEES AS EMPL " & _
"                      ON (LIST.fEMPLID = EMPL.fEMPLID) " & _
"    WHERE fISN = @ISN " & _
"    ORDER BY fROWNUM "
          .ExecuteNonQuery()

        End With
      End Using
    End Sub
#End Region

#Region "CreateSPsMTExpenseList"
    ''' <summary>
    ''' Each expense line stores its own fEXPMETHOD code and an fPARTYMETHOD bit, next to the
    ''' quantity and sum.
    ''' </summary>
    Protected Sub CreateSPsMTExpenseList()
      Using command As New SqlClient.SqlCommand
        With command

          'asp_addMTExpenseList
          DeleteSP("asp_addMTExpenseList", Nothing)
          .Connection = connection
          .CommandText = "CREATE PROCEDURE asp_addMTExpenseList " & _
"  @ISN uniqueidentifier " & _
", @RowNum smallint " & _
", @MTID int " & _
", @Quantity money " & _
", @Summa money " & _
", @ExpMethod char(1) " & _
", @RowID int " & _
", @PartyMethod bit " & _
"  AS " & _
"      BEGIN " & _
"        INSERT INTO MTEXPENSELIST(fISN, fROWNUM, fMTID " & _
"                                , fQUANTITY, fSUMMA, fEXPMETHOD " & _
"                                , fROWID, fPARTYMETHOD) " & _
"                           VALUES(@ISN, @RowNum, @MTID " & _
"                                , @Quantity, @Summa, @ExpMethod " & _
"                                , @RowID, @PartyMethod) " & _
"      END "
          .ExecuteNonQuery()


          'asp_deleteMTExpenseList
          DeleteSP("asp_deleteMTExpenseList", Nothing)
          .CommandText = "CREATE PROCEDURE asp_deleteMTExpenseList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    DELETE FROM MTEXPENSELIST " & _
"    WHERE fISN = @ISN "
          .ExecuteNonQuery()


          'asp_LoadMTExpenseList
          DeleteSP("asp_LoadMTExpenseList", Nothing)
          ' Returns both the line's fEXPMETHOD and the material's fEXPMETHOD, aliasing the second
          ' as MTEXPMETHOD so the two same-named columns stay distinct in the result set.
          .CommandText = "CREATE PROCEDURE asp_LoadMTExpenseList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    SELECT " & _
"      LIST.fROWNUM, LIST.fMTID " & _
"    , LIST.fQUANTITY, LIST.fSUMMA " & _
"    , LIST.fEXPMETHOD, MT.fEXPMETHOD AS MTEXPMETHOD " & _
"    , LIST.fROWID " & _
"    , LIST.fPARTYMETHOD " & _
"    , MT.fMTCODE, MT.fCAPTION AS fMTNAME, MT.fFULLCAPTION " & _
"    , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF " & _
"    FROM MTEXPENSELIST AS LIST " & _
"           INNER JOIN MATERIALS AS MT " & _
"                   ON (LIST.fMTID = MT.fMTID) " & _
"           INNER JOIN QNTUNIT " & _
"                   ON (QNTUNIT.fCODE = MT.fUNIT) " & _
"    WHERE fISN = @ISN " & _
"    ORDER BY fROWNUM "
          .ExecuteNonQuery()

        End With
      End Using
    End Sub
#End Region

#Region "CreateSPsMTMoveList"
    ''' <summary>
    ''' Works like the expense list, with an extra fACCINCEXP value of up to 12 characters on each
    ''' line. Its load likewise returns the material's method as MTEXPMETHOD alongside the line's
    ''' own.
    ''' </summary>
    Protected Sub CreateSPsMTMoveList()
      Using command As New SqlClient.SqlCommand
        With command

          'asp_addMTMoveList
          DeleteSP("asp_addMTMoveList", Nothing)
          .Connection = connection
          .CommandText = "CREATE PROCEDURE asp_addMTMoveList " & _
"  @ISN uniqueidentifier " & _
", @RowNum smallint " & _
", @MTID int " & _
", @Quantity money " & _
", @Summa money " & _
", @AccIncExp nvarchar(12) " & _
", @ExpMethod char(1) " & _
", @RowID int " & _
", @PartyMethod bit " & _
"  AS " & _
"      BEGIN " & _
"        INSERT INTO MTMOVELIST(fISN, fROWNUM, fMTID " & _
"                             , fQUANTITY, fSUMMA, fACCINCEXP, fEXPMETHOD, fROWID, fPARTYMETHOD) " & _
"                        VALUES(@ISN, @RowNum, @MTID " & _
"                             , @Quantity, @Summa, @AccIncExp, @ExpMethod, @RowID, @PartyMethod) " & _
"      END "
          .ExecuteNonQuery()


          'asp_deleteMTMoveList
          DeleteSP("asp_deleteMTMoveList", Nothing)
          .CommandText = "CREATE PROCEDURE asp_deleteMTMoveList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    DELETE FROM MTMOVELIST " & _
"    WHERE fISN = @ISN "
          .ExecuteNonQuery()


          'asp_LoadMTMoveList
          DeleteSP("asp_LoadMTMoveList", Nothing)
          .CommandText = "CREATE PROCEDURE asp_LoadMTMoveList " & _
"  @ISN uniqueidentifier " & _
"  AS " & _
"    SELECT " & _
"      LIST.fROWNUM, LIST.fMTID " & _
"    , LIST.fQUANTITY, LIST.fSUMMA " & _
"    , LIST.fACCINCEXP " & _
"    , LIST.fEXPMETHOD " & _
"    , LIST.fROWID " & _
"    , LIST.fPARTYMETHOD, MT.fEXPMETHOD AS MTEXPMETHOD " & _
"    , MT.fMTCODE, MT.fCAPTION AS fMTNAME, MT.fFULLCAPTION " & _
"    , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF " & _
"    FROM MTMOVELIST AS LIST " & _
"           INNER JOIN MATERIALS AS MT " & _
"                   ON (LIST.fMTID = MT.fMTID) " & _
"           INNER JOIN QNTUNIT " & _
"                   ON (QNTUNIT.fCODE = MT.fUNIT) " & _
"    WHERE fISN = @ISN " & _
"    ORDER BY fROWNUM "
          .ExecuteNonQuery()

        End With
      End Using
    End Sub
#End Region

#End Region

  End Class
End Namespace
