Imports QuataVik.Core.DBManagement
Imports System.Data.SqlClient
Imports QuataVik.Accountant.Localization
Namespace DBManagement
    Partial Friend Class DBCreater
        Inherits DBCreaterBase

        ''' <summary>
        ''' Creates the save and delete procedures for material invoice lines, plus the loader for
        ''' return-to-supplier lines. One command object serves every procedure: Connection is set
        ''' once and each step only replaces CommandText. The connection must already be open;
        ''' ExecuteNonQuery on a closed connection throws InvalidOperationException. There is no
        ''' error handling here, so a failing step throws out of the method and the procedures after
        ''' it are not created.
        ''' </summary>
        Protected Sub CreateSPsMTInvoiceList()

            ' Using disposes only the command when the block ends. The connection it borrows is
            ' not closed here and stays open for the next method.
            Using cmd As New SqlCommand

                ' The With block only shortens access to cmd. If an ExecuteNonQuery below throws,
                ' control leaves the With and the Using together, and the Using still disposes cmd
                ' before the exception reaches the caller.
                With cmd

                    ' asp_addMTInvoiceList
                    DeleteSP("asp_addMTInvoiceList", Nothing)

                    ' DeleteSP above runs before cmd has a connection and is not handed cmd, so it
                    ' does not work through this command. From this assignment on, each batch of
                    ' cmd is sent over connection.
                    .Connection = connection
                    ' CREATE PROCEDURE must be the only statement in its batch, so each procedure
                    ' gets its own CommandText and its own ExecuteNonQuery call. The DeleteSP call
                    ' just above has to leave the name free first, because creating a procedure
                    ' under a name that already exists fails. Every fragment after the first
                    ' begins with a space or a comma. Dropping that leading space would fuse two
                    ' tokens, as in "asp_addMTInvoiceList@ISN", and the CREATE would fail.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMTInvoiceList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @ItemType char(1)" & _
                        " , @ItemID int" & _
                        " , @ItemName nvarchar(255)" & _
                        " , @UnitBrief nchar(" & gLenBriefQNTUNIT & ")" & _
                        " , @Storage nchar(" & gLenStorage & ")" & _
                        " , @Quantity money" & _
                        " , @InitPrice money" & _
                        " , @Discount smallmoney" & _
                        " , @Price money" & _
                        " , @Summa money" & _
                        " , @Summa1 money" & _
                        " , @EnvFeePercent smallmoney" & _
                        " , @EnvFeeSumma money" & _
                        " , @VAT bit" & _
                        " , @ExpMethod char(1)" & _
                        " , @AccExpense nvarchar(" & gLenSintAcc & ")" & _
                        " , @AccIncome nvarchar(" & gLenSintAcc & ")" & _
                        " , @RowID int" & _
                        " , @PartyMethod bit" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO MTINVOICELIST(fISN, fROWNUM, fITEMTYPE, fITEMID, fITEMNAME, fUNITBRIEF" & _
                        "                                 , fSTORAGE, fQUANTITY, fINITPRICE, fDISCOUNT, fPRICE" & _
                        "                                 , fSUMMA, fSUMMA1, fENVFEEPERCENT, fENVFEESUMMA, fVAT" & _
                        "                                 , fEXPMETHOD, fACCEXPENSE, fACCINCOME" & _
                        "                                 , fROWID, fPARTYMETHOD )" & _
                        "                            VALUES(@ISN, @RowNum, @ItemType, @ItemID, @ItemName, @UnitBrief" & _
                        "                                 , @Storage, @Quantity, @InitPrice, @Discount, @Price" & _
                        "                                 , @Summa, @Summa1, @EnvFeePercent, @EnvFeeSumma, @VAT" & _
                        "                                 , @ExpMethod, @AccExpense, @AccIncome" & _
                        "                                 , @RowID, @PartyMethod)" & _
                       "       END "
                    ' Executing this only creates the procedure; the INSERT runs when the
                    ' application later calls it. No parameter has a default, so every call must
                    ' pass all 21 of them or SQL Server rejects the call. @Discount and
                    ' @EnvFeePercent are smallmoney: four decimal places with a ceiling of
                    ' 214,748.3647. A value of 12.5 fits; a value above that ceiling is rejected
                    ' with an overflow.
                    .ExecuteNonQuery()

                    ' asp_deleteMTInvoiceList
                    DeleteSP("asp_deleteMTInvoiceList", Nothing)

                    ' Removes every line of one document in a single statement. An ISN that has no
                    ' lines affects zero rows and raises no error, so the call also succeeds for a
                    ' document that was never saved.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMTInvoiceList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM MTINVOICELIST" & _
                        "     WHERE fISN = @ISN "
                    ' asp_addMTInvoiceList only inserts and never updates. Replacing a document's
                    ' lines therefore takes this delete first, then one add call per line. Adds
                    ' alone would keep the old lines beside the new ones, unless a key on the
                    ' table refuses them.
                    .ExecuteNonQuery()


                    '--------------------
                    '--MTRetToSupList----
                    '--------------------

                    ' asp_LoadMTRetToSupList
                    DeleteSP("asp_LoadMTRetToSupList", Nothing)

                    ' Return-to-supplier lines are read from MTINVOICELIST, so this loader returns
                    ' what asp_addMTInvoiceList writes and asp_deleteMTInvoiceList clears. Both
                    ' joins are inner joins. A line is left out when its fITEMID matches no
                    ' MATERIALS.fMTID, whatever its fITEMTYPE, or when that material's fUNIT has
                    ' no QNTUNIT.fCODE. fISN and fROWNUM are not qualified, so they resolve only
                    ' while LIST is the one joined table that has columns with those names.
                    .CommandText = _
                        "CREATE PROCEDURE asp_LoadMTRetToSupList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     SELECT" & _
                        "       LIST.fROWNUM, LIST.fSTORAGE, LIST.fITEMID AS MTID" & _
                        "     , LIST.fQUANTITY, LIST.fPRICE, LIST.fSUMMA, LIST.fVAT" & _
                        "     , LIST.fEXPMETHOD, MT.fEXPMETHOD AS MTEXPMETHOD" & _
                        "     , LIST.fROWID, LIST.fPARTYMETHOD" & _
                        "     , MT.fMTCODE, MT.fCAPTION AS fMTNAME, MT.fFULLCAPTION" & _
                        "     , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF" & _
                        "     FROM MTINVOICELIST AS LIST" & _
                        "            INNER JOIN MATERIALS AS MT" & _
                        "                    ON (LIST.fITEMID = MT.fMTID)" & _
                        "            INNER JOIN QNTUNIT" & _
                        "                    ON (QNTUNIT.fCODE = MT.fUNIT)" & _
                        "     WHERE fISN = @ISN" & _
                        "     ORDER BY fROWNUM "
                    ' This, too, only creates the loader. Its SELECT returns lines ordered by
                    ' fROWNUM, which is smallint, so positive row numbers stop at 32767.
                    .ExecuteNonQuery()

                End With

            End Using

        End Sub

        Protected Sub CreateSPsMTRetFromCustList()

            ' A new SqlCommand per method starts with empty CommandText and no parameters, so
            ' nothing from another method's batches can reach these ones.
            Using cmd As New SqlCommand

                ' Members with a leading dot belong to cmd. connection, DeleteSP and the gLen
                ' widths have no dot, so they resolve outside the command.
                With cmd

                    ' asp_addMTRetFromCustList
                    DeleteSP("asp_addMTRetFromCustList", Nothing)

                    ' Each CommandText is sent with no parameters on cmd. The @ names inside it
                    ' are declarations of the procedure being created, not values for this
                    ' command, so no line data is checked until the procedure is called.
                    .Connection = connection
                    ' Text parameter widths are read from gLenSintAcc, gLenStorage and
                    ' gLenBriefQNTUNIT when the procedure is built. Changing one of these
                    ' constants affects a procedure only after it is rebuilt. A longer string
                    ' passed to a procedure parameter is cut to the declared width without an
                    ' error.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMTRetFromCustList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @ItemType char(1)" & _
                        " , @ItemID int" & _
                        " , @ItemName nvarchar(255)" & _
                        " , @UnitBrief nchar(" & gLenBriefQNTUNIT & ")" & _
                        " , @Storage nchar(" & gLenStorage & ")" & _
                        " , @Quantity money" & _
                        " , @InitPrice money" & _
                        " , @Discount smallmoney" & _
                        " , @Price money" & _
                        " , @Summa money" & _
                        " , @VAT bit" & _
                        " , @CostPrice money" & _
                        " , @CostSumma money" & _
                        " , @VATSumma money" & _
                        " , @AccCost nvarchar(" & gLenSintAcc & ")" & _
                        " , @AccExpense nvarchar(" & gLenSintAcc & ")" & _
                        " , @AccIncome nvarchar(" & gLenSintAcc & ")" & _
                        " , @RowID int" & _
                        " , @PartyBase uniqueidentifier" & _
                        " , @PartyRow int" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO MTRETFROMCUSTLIST(fISN, fROWNUM, fITEMTYPE, fITEMID, fITEMNAME, fUNITBRIEF" & _
                        "                                     , fSTORAGE, fQUANTITY, fINITPRICE, fDISCOUNT, fPRICE, fSUMMA, fVAT" & _
                        "                                     , fCOSTPRICE, fCOSTSUMMA, fVATSUMMA" & _
                        "                                     , fACCCOST, fACCEXPENSE, fACCINCOME, fROWID, fPARTYBASE, fPARTYROW)" & _
                        "                                VALUES(@ISN, @RowNum, @ItemType, @ItemID, @ItemName, @UnitBrief" & _
                        "                                     , @Storage, @Quantity, @InitPrice, @Discount, @Price, @Summa, @VAT" & _
                        "                                     , @CostPrice, @CostSumma, @VATSumma" & _
                        "                                     , @AccCost, @AccExpense, @AccIncome, @RowID, @PartyBase, @PartyRow)" & _
                        "       END "
                    ' All 23 parameters lack defaults, so a call that omits one fails rather than
                    ' storing NULL.
                    .ExecuteNonQuery()

                    ' asp_deleteMTRetFromCustList
                    DeleteSP("asp_deleteMTRetFromCustList", Nothing)

                    ' With the default ANSI_NULLS setting, fISN = NULL is never true, so calling
                    ' this procedure with a NULL @ISN deletes no lines rather than clearing the
                    ' table.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMTRetFromCustList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM MTRETFROMCUSTLIST" & _
                        "     WHERE fISN = @ISN "
                    ' No transaction wraps these batches. If this one fails,
                    ' asp_addMTRetFromCustList stays created, asp_deleteMTRetFromCustList is not
                    ' created, and the exception leaves the method.
                    .ExecuteNonQuery()

                End With

            End Using

        End Sub

        ''' <summary>
        ''' Builds the add and delete procedures for MTCOMPLECTATIONLIST lines. A line keeps item
        ''' type and ID, quantity, sum, expense method, one account, row ID and party method. No
        ''' name, price, storage or unit text is stored with it, and this method builds no loader.
        ''' </summary>
        Protected Sub CreateSPsMTComplectationList()

            ' cmd is a local of this method, so DeleteSP, which is not passed cmd, cannot change
            ' its CommandText or connection.
            Using cmd As New SqlCommand

                With cmd

                    ' asp_addMTComplectationList
                    DeleteSP("asp_addMTComplectationList", Nothing)

                    .Connection = connection
                    ' @ItemType is char(1), so a longer string passed on the call is cut to one
                    ' character: "MX" would arrive as "M". @Acc takes its width from gLenSintAcc
                    ' at the moment this string is built.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMTComplectationList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @ItemType char(1)" & _
                        " , @ItemID int" & _
                        " , @Quantity money" & _
                        " , @Summa money" & _
                        " , @ExpMethod char(1)" & _
                        " , @Acc nvarchar(" & gLenSintAcc & ")" & _
                        " , @RowID int" & _
                        " , @PartyMethod bit" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO MTCOMPLECTATIONLIST(fISN, fROWNUM" & _
                        "                                       , fITEMTYPE, fITEMID" & _
                        "                                       , fQUANTITY, fSUMMA, fEXPMETHOD, fACC, fROWID, fPARTYMETHOD)" & _
                        "                                  VALUES(@ISN, @RowNum" & _
                        "                                       , @ItemType, @ItemID" & _
                        "                                       , @Quantity, @Summa, @ExpMethod, @Acc, @RowID, @PartyMethod)" & _
                        "       END "
                    ' @PartyMethod is bit, so a nonzero number passed for it is stored as 1 and
                    ' zero as 0. The procedure adds no rule of its own to any value.
                    .ExecuteNonQuery()

                    ' asp_deleteMTComplectationList
                    DeleteSP("asp_deleteMTComplectationList", Nothing)

                    ' The DELETE matches on fISN only, whatever a line's fROWNUM or fITEMTYPE, so
                    ' this procedure cannot remove just part of a document's lines.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMTComplectationList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM MTCOMPLECTATIONLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()


                End With

            End Using

        End Sub

        ''' <summary>
        ''' Decomplectation lines hold a bare material ID with no item type. That is why the loader
        ''' below joins fMTID directly to MATERIALS.
        ''' </summary>
        Protected Sub CreateSPsMTDecomplectationList()

            ' cmd lives only for this method and sends three batches: the add procedure, the
            ' delete procedure, then the loader.
            Using cmd As New SqlCommand

                With cmd


                    '-------------------------
                    '----MTDecomplectationList
                    '-------------------------

                    ' asp_addMTDecomplectationList
                    DeleteSP("asp_addMTDecomplectationList", Nothing)

                    .Connection = connection
                    ' @PricePart and @SummaPart are stored as passed, and nothing checks their
                    ' product against @Quantity. Quantity 4, price part 2.5 and sum part 9 are
                    ' saved just as given, not corrected to a sum of 10.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMTDecomplectationList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @MTID int" & _
                        " , @Quantity money" & _
                        " , @PricePart money" & _
                        " , @SummaPart money" & _
                        " , @Acc nvarchar(" & gLenSintAcc & ")" & _
                        " , @RowID int" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO MTDECOMPLECTATIONLIST(fISN, fROWNUM, fMTID" & _
                        "                                         , fQUANTITY, fPRICEPART, fSUMMAPART, fACC, fROWID)" & _
                        "                                    VALUES(@ISN, @RowNum, @MTID" & _
                        "                                         , @Quantity, @PricePart, @SummaPart, @Acc, @RowID)" & _
                        "       END "
                    ' Once this batch succeeds, the add procedure stays in the database even if a
                    ' later batch of this method fails. The delete and loader batches below do not
                    ' depend on it.
                    .ExecuteNonQuery()

                    ' asp_deleteMTDecomplectationList
                    DeleteSP("asp_deleteMTDecomplectationList", Nothing)

                    ' Clears all MTDECOMPLECTATIONLIST lines of one document in one statement. The
                    ' loader below reads the same table by the same fISN, so after this delete it
                    ' returns an empty result for that ISN.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMTDecomplectationList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM MTDECOMPLECTATIONLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()

                    ' asp_LoadMTDecomplectationList
                    DeleteSP("asp_LoadMTDecomplectationList", Nothing)

                    ' Both joins are inner joins, so a line whose material is missing from
                    ' MATERIALS, or whose unit is missing from QNTUNIT, is absent from the result.
                    ' The caller then sees fewer lines than were saved. Rows come back in fROWNUM
                    ' order.
                    .CommandText = _
                        "CREATE PROCEDURE asp_LoadMTDecomplectationList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     SELECT" & _
                        "       LIST.fROWNUM, LIST.fMTID" & _
                        "     , LIST.fQUANTITY, LIST.fPRICEPART, LIST.fSUMMAPART, LIST.fACC" & _
                        "     , LIST.fROWID" & _
                        "     , MT.fMTCODE, MT.fCAPTION AS fMTNAME, MT.fFULLCAPTION" & _
                        "    , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF" & _
                        "     FROM MTDECOMPLECTATIONLIST AS LIST" & _
                        "       INNER JOIN MATERIALS AS MT" & _
                        "               ON (LIST.fMTID = MT.fMTID)" & _
                        "       INNER JOIN QNTUNIT" & _
                        "               ON (QNTUNIT.fCODE = MT.fUNIT)" & _
                        "     WHERE fISN = @ISN" & _
                        "     ORDER BY fROWNUM "
                    ' If MATERIALS or QNTUNIT does not exist yet, SQL Server defers resolving the
                    ' name, so this CREATE can succeed and the error appears at the first call. If
                    ' the table exists but lacks a named column, the CREATE itself fails here.
                    .ExecuteNonQuery()


                End With

            End Using

        End Sub


        Protected Sub CreateSPsMTStockTakingList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addMTStockTakingList
                    DeleteSP("asp_addMTStockTakingList", Nothing)

                    .Connection = connection
                    ' The procedure stores @VarianceQuantity as passed and never derives it. With
                    ' @AccQuantity 10 and @ActualQuantity 7, the stored variance is whatever the
                    ' caller sends, whether -3, 3 or another number. The sums get no variance
                    ' column at all.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMTStockTakingList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @MTID int" & _
                        " , @AccQuantity money" & _
                        " , @ActualQuantity money" & _
                        " , @VarianceQuantity money" & _
                        " , @AccSumma money" & _
                        " , @ActualSumma money" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO MTSTOCKTAKINGLIST(fISN, fROWNUM, fMTID" & _
                        "                                     , fACCQUANTITY, fACTUALQUANTITY, fVARIANCEQUANTITY" & _
                        "                                     , fACCSUMMA, fACTUALSUMMA)" & _
                        "                                VALUES(@ISN, @RowNum, @MTID" & _
                        "                                     , @AccQuantity, @ActualQuantity, @VarianceQuantity" & _
                        "                                     , @AccSumma, @ActualSumma)" & _
                        "       END "
                    ' @RowNum is smallint, as in the other line procedures, so a row number of
                    ' 40000 cannot be passed. The call fails before any line is inserted.
                    .ExecuteNonQuery()

                    ' asp_deleteMTStockTakingList
                    DeleteSP("asp_deleteMTStockTakingList", Nothing)

                    ' Stock-taking lines are cleared by fISN only. Nothing here keys on the
                    ' material, so two lines for the same @MTID in one document are both removed.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMTStockTakingList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM MTSTOCKTAKINGLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()


                End With

            End Using
        End Sub

        Protected Sub CreateSPsMTOverheadExpList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addMTOverheadExpList
                    DeleteSP("asp_addMTOverheadExpList", Nothing)

                    .Connection = connection
                    ' @Coeff is smallmoney and keeps four decimal places, like @Discount in the
                    ' invoice lines. @Summa and @DistrSumma are stored side by side. Nothing in
                    ' the procedure computes @DistrSumma from @Coeff or checks it against @Summa.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMTOverheadExpList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @Include bit" & _
                        " , @MTID int" & _
                        " , @Quantity money" & _
                        " , @Summa money" & _
                        " , @DistrSumma money" & _
                        " , @Acc nvarchar(" & gLenSintAcc & ")" & _
                        " , @RowID int" & _
                        " , @Coeff smallmoney" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO MTOVERHEADEXPLIST(fISN, fROWNUM, fINCLUDE, fMTID, fQUANTITY" & _
                        "                                     , fSUMMA, fDISTRSUMMA, fACC, fROWID, fCOEFF)" & _
                        "                                VALUES(@ISN, @RowNum, @Include, @MTID, @Quantity" & _
                        "                                     , @Summa, @DistrSumma, @Acc, @RowID, @Coeff)" & _
                        "       END "
                    ' @Include is bit: 1 and 0 are stored as given, and any other nonzero number
                    ' as 1. The row is written whether the flag is on or off, so the procedure
                    ' itself never skips a line.
                    .ExecuteNonQuery()

                    ' asp_deleteMTOverheadExpList
                    DeleteSP("asp_deleteMTOverheadExpList", Nothing)

                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMTOverheadExpList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM MTOVERHEADEXPLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()


                End With

            End Using
        End Sub

        Protected Sub CreateSPsMTExpDraftList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addMTExpDraftList
                    DeleteSP("asp_addMTExpDraftList", Nothing)

                    .Connection = connection
                    ' With no row-number column, a stored line does not keep its position in the
                    ' document. Each line takes one account, @Acc, whose width follows
                    ' gLenSintAcc.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMTExpDraftList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowID int" & _
                        " , @PartyBase uniqueidentifier" & _
                        " , @PartyRow int" & _
                        " , @Quantity money" & _
                        " , @Summa money" & _
                        " , @Acc nvarchar(" & gLenSintAcc & ")" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO MTEXPDRAFTLIST(fISN, fROWID, fPARTYBASE, fPARTYROW" & _
                        "                                  , fQUANTITY, fSUMMA, fACC)" & _
                        "                             VALUES(@ISN, @RowID, @PartyBase, @PartyRow" & _
                        "                                  , @Quantity, @Summa, @Acc)" & _
                        "       END "
                    ' Creates asp_addMTExpDraftList. Its seven parameters fill the seven listed
                    ' columns by position, so fACC receives @Acc.
                    .ExecuteNonQuery()

                    ' asp_deleteMTExpDraftList
                    DeleteSP("asp_deleteMTExpDraftList", Nothing)

                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMTExpDraftList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM MTEXPDRAFTLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()

                End With

            End Using
        End Sub

        ''' <summary>
        ''' Same shape as the material draft lines, but without an account column.
        ''' </summary>
        Protected Sub CreateSPsQWExpDraftList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addQWExpDraftList
                    DeleteSP("asp_addQWExpDraftList", Nothing)

                    .Connection = connection
                    ' Six parameters fill six columns in the listed order. As in MTEXPDRAFTLIST,
                    ' this table has no row number, so a document's lines are told apart only by
                    ' @RowID and the party pair.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addQWExpDraftList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowID int" & _
                        " , @PartyBase uniqueidentifier" & _
                        " , @PartyRow int" & _
                        " , @Quantity money" & _
                        " , @Summa money" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO QWEXPDRAFTLIST(fISN, fROWID, fPARTYBASE, fPARTYROW" & _
                        "                                  , fQUANTITY, fSUMMA)" & _
                        "                             VALUES(@ISN, @RowID, @PartyBase, @PartyRow" & _
                        "                                  , @Quantity, @Summa)" & _
                        "       END "
                    .ExecuteNonQuery()

                    ' asp_deleteQWExpDraftList
                    DeleteSP("asp_deleteQWExpDraftList", Nothing)

                    ' Clears the QWEXPDRAFTLIST lines of one document. The material draft lines in
                    ' MTEXPDRAFTLIST have their own delete procedure and are left untouched.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteQWExpDraftList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM QWEXPDRAFTLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()

                End With

            End Using
        End Sub

        ''' <summary>
        ''' Builds four procedures in a fixed order: add and delete for FASTOCKTAKINGLIST, then add
        ''' and delete for FASURPLUSLIST. All four go through one command, so a failure in the
        ''' stock-taking pair leaves both surplus procedures uncreated.
        ''' </summary>
        Protected Sub CreateSPsFAStockTakingListAndFASurplusList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addFAStockTakingList
                    DeleteSP("asp_addFAStockTakingList", Nothing)

                    .Connection = connection
                    ' A stock-taking line refers to an existing asset by @InvNumID and stores book
                    ' and counted quantity and value. The surplus procedure further down takes no
                    ' asset ID and stores code, name and other details as text instead.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addFAStockTakingList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @InvNumID int" & _
                        " , @AccQuantity money" & _
                        " , @ActualQuantity money" & _
                        " , @AccValue money" & _
                        " , @ActualValue money" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO FASTOCKTAKINGLIST(fISN, fROWNUM, fINVNUMID" & _
                        "                                      , fACCQUANTITY, fACTUALQUANTITY" & _
                        "                                     , fACCVALUE, fACTUALVALUE)" & _
                        "                                VALUES(@ISN, @RowNum, @InvNumID" & _
                        "                                     , @AccQuantity, @ActualQuantity" & _
                        "                                     , @AccValue, @ActualValue)" & _
                        "       END "
                    .ExecuteNonQuery()

                    ' asp_deleteFAStockTakingList
                    DeleteSP("asp_deleteFAStockTakingList", Nothing)

                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteFAStockTakingList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM FASTOCKTAKINGLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()

                    ' asp_addFASurplusList
                    DeleteSP("asp_addFASurplusList", Nothing)

                    ' Assigning the same connection again leaves cmd unchanged. The surplus
                    ' batches run over the connection already used for the stock-taking ones.
                    .Connection = connection
                    ' Code, serial number and passport widths come from FixAsset constants. The
                    ' name width, 50, and @MakeYear as smallint, ranging up to 32767, are fixed
                    ' here.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addFASurplusList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @InvNumCode nvarchar(" & gLenFAInvNum & ")" & _
                        " , @InvNumName nvarchar(50)" & _
                        " , @ActualValue money" & _
                        " , @MakeYear smallint" & _
                        " , @SerialNum nvarchar(" & gLenFASerialNum & ")" & _
                        " , @Passport nvarchar(" & gLenPassportNum & ")" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO FASURPLUSLIST(fISN, fROWNUM, fINVNUMCODE, fINVNUMNAME" & _
                        "                                 , fACTUALVALUE, fMAKEYEAR" & _
                        "                                 , fSERIALNUM, fPASSPORT)" & _
                        "                            VALUES(@ISN, @RowNum, @InvNumCode, @InvNumName" & _
                        "                                 , @ActualValue, @MakeYear" & _
                        "                                 , @SerialNum, @Passport)" & _
                        "       END "
                    .ExecuteNonQuery()

                    ' asp_deleteFASurplusList
                    DeleteSP("asp_deleteFASurplusList", Nothing)

                    ' Each of the two tables has its own delete procedure, so clearing a
                    ' document's stock-taking lines and its surplus lines takes two calls.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteFASurplusList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM FASURPLUSLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()

                End With

            End Using
        End Sub

        Protected Sub CreateSPsReceivedServiceList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addReceivedServiceList
                    DeleteSP("asp_addReceivedServiceList", Nothing)

                    .Connection = connection
                    ' @Price, @PriceVAT, the @VAT bit and @Summa are all stored as passed. The
                    ' procedure does not derive one price from the other, and it does not check
                    ' @Summa against @Quantity times either price.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addReceivedServiceList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @ServID int" & _
                        " , @ServName nvarchar(" & CommonConstants.LenMTCaption & ")" & _
                        " , @Quantity money" & _
                        " , @Price money" & _
                        " , @PriceVAT money" & _
                        " , @VAT bit" & _
                        " , @Summa money" & _
                        " , @Acc nvarchar(" & gLenSintAcc & ")" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO RECEIVEDSERVICELIST(fISN, fROWNUM, fSERVID, fSERVNAME, fQUANTITY" & _
                        "                                       , fPRICE, fPRICEVAT, fVAT, fSUMMA, fACC)" & _
                        "                                  VALUES(@ISN, @RowNum, @ServID, @ServName, @Quantity" & _
                        "                                       , @Price, @PriceVAT, @VAT, @Summa, @Acc)" & _
                        "       END "
                    .ExecuteNonQuery()


                    ' asp_deleteReceivedServiceList
                    DeleteSP("asp_deleteReceivedServiceList", Nothing)

                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteReceivedServiceList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM RECEIVEDSERVICELIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()


                End With

            End Using
        End Sub

        ''' <summary>
        ''' Builds the add and delete procedures for lines stored in BASEDOCSLIST. The procedures
        ''' are named BaseDocList while the table name has DOCS, so a text search for one spelling
        ''' does not find the other.
        ''' </summary>
        Protected Sub CreateSPsBaseDocList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addBaseDocList
                    DeleteSP("asp_addBaseDocList", Nothing)

                    .Connection = connection
                    ' @DocDate is smalldatetime, which keeps minutes but not seconds, so a time
                    ' with seconds is rounded to the nearest minute when the call converts it.
                    ' @Price, @Quantity and @Summa are stored independently: price 2.5 and
                    ' quantity 4 do not force a sum of 10.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addBaseDocList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @DocDate smalldatetime" & _
                        " , @DocNum nvarchar(" & gLenDocNum & ")" & _
                        " , @DocName nvarchar(" & CommonConstants.LenCaption & ")" & _
                        " , @Comment nvarchar(255)" & _
                        " , @Price money" & _
                        " , @Quantity money" & _
                        " , @Summa money" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO BASEDOCSLIST(fISN, fROWNUM, fDOCDATE, fDOCNUM, fDOCNAME" & _
                        "                                , fCOMMENT, fPRICE, fQUANTITY, fSUMMA)" & _
                        "                           VALUES(@ISN, @RowNum, @DocDate, @DocNum, @DocName" & _
                        "                                , @Comment, @Price, @Quantity, @Summa)" & _
                        "       END "
                    ' @Comment is fixed at nvarchar(255). @DocNum and @DocName take their widths
                    ' from gLenDocNum and CommonConstants.LenCaption when this string is built.
                    .ExecuteNonQuery()

                    ' asp_deleteBaseDocList
                    DeleteSP("asp_deleteBaseDocList", Nothing)

                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteBaseDocList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM BASEDOCSLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()


                End With

            End Using
        End Sub

        ''' <summary>
        ''' Revaluation lines have no row number, and asp_deleteGroupRevaluationList removes them
        ''' all by document ISN. No loader is built in this method.
        ''' </summary>
        Protected Sub CreateSPsGroupRevaluationList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addGroupRevaluationList
                    DeleteSP("asp_addGroupRevaluationList", Nothing)

                    ' @Analytic1 and @Analytic2 take the account width gLenSintAcc, the same as
                    ' @Acc. @CurrCode is nchar, so inside the procedure a shorter code is padded
                    ' with spaces up to CommonConstants.LenCurrency.
                    .Connection = connection
                    ' The column list puts fSUMM before fANALYTIC1, while @Summ is declared second
                    ' to last. Declaration order does not matter; VALUES follows the column list,
                    ' and that positional pairing decides which value lands in which column.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addGroupRevaluationList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @Acc nvarchar(" & gLenSintAcc & ")" & _
                        " , @PartID int" & _
                        " , @Analytic1 nvarchar(" & gLenSintAcc & ")" & _
                        " , @Analytic2 nvarchar(" & gLenSintAcc & ")" & _
                        " , @CurrCode nchar(" & CommonConstants.LenCurrency & ")" & _
                        " , @Summ money" & _
                        " , @Trans smallint" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO GROUPREVALUATIONLIST(fISN, fACC, fPARTID, fSUMM, fANALYTIC1, fANALYTIC2, fCUR, fTRANS)" & _
                        "                                   VALUES(@ISN, @Acc, @PartID, @Summ, @Analytic1, @Analytic2, @CurrCode, @Trans)" & _
                        "       END "
                    ' @PartID is int and @Trans is smallint, and both are stored as passed. A
                    ' @Trans above 32767 makes the call fail.
                    .ExecuteNonQuery()

                    ' asp_deleteGroupRevaluationList
                    DeleteSP("asp_deleteGroupRevaluationList", Nothing)

                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteGroupRevaluationList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM GROUPREVALUATIONLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()

                End With

            End Using
        End Sub

        Protected Sub CreateSPsReceivedTaxInvoiceList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addReceivedTaxInvoiceList
                    DeleteSP("asp_addReceivedTaxInvoiceList", Nothing)

                    ' @ItemName is fixed at nvarchar(150), while @ItemNameFromDirectory follows
                    ' CommonConstants.LenMTCaption, so the two names can differ in width as well
                    ' as in text.
                    .Connection = connection
                    ' In the @ItemExternalCode width, * binds before &, so the width is gLenMaterial
                    ' times three. A gLenMaterial of 20 would give nvarchar(60). The INSERT pairs
                    ' columns and values by position, not by name. @Quantity lands in fQTY, and
                    ' @ItemID sits before @ItemTypeCaption to match the column list. Add any new
                    ' column at the same position in both lists. @VAT is money here, not the bit
                    ' it is in the other line procedures.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addReceivedTaxInvoiceList" & _
                        "   @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @ItemType char(1)" & _
                        " , @ItemTypeCaption nvarchar(50)" & _
                        " , @ItemID int" & _
                        " , @ItemCode nvarchar(" & gLenMaterial & ")" & _
                        " , @ItemNameFromDirectory nvarchar(" & CommonConstants.LenMTCaption & ")" & _
                        " , @ItemExternalCode nvarchar(" & gLenMaterial * 3 & ")" & _
                        " , @ItemName nvarchar(150)" & _
                        " , @UnitID smallint" & _
                        " , @UnitBrief nchar(" & gLenBriefQNTUNIT & ")" & _
                        " , @Volume money" & _
                        " , @Quantity money" & _
                        " , @Price money" & _
                        " , @Discount smallmoney" & _
                        " , @Summa money" & _
                        " , @TarePrice money" & _
                        " , @ExciseRate money" & _
                        " , @Excise money" & _
                        " , @VAT money" & _
                        " , @SummaVAT money" & _
                        " , @TotalSum money" & _
                        " " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO RECEIVEDTAXINVOICELIST(fISN, fROWNUM, fITEMTYPE, fITEMID, fITEMTYPECAPTION, fITEMCODE" & _
                        "                                          , fITEMNAMEFROMDIRECTORY, fITEMEXTERNALCODE, fITEMNAME" & _
                        "                                          , fUNITID, fUNITBRIEF, fVOLUME, fQTY, fPRICE, fDISCOUNT, fSUMMA, fTAREPRICE" & _
                        "                                          , fEXCISERATE, fEXCISE, fVAT, fSUMMAVAT, fTOTALSUM)" & _
                        "                                     VALUES(@ISN, @RowNum, @ItemType, @ItemID, @ItemTypeCaption, @ItemCode" & _
                        "                                          , @ItemNameFromDirectory, @ItemExternalCode, @ItemName" & _
                        "                                          , @UnitID, @UnitBrief, @Volume, @Quantity, @Price, @Discount, @Summa, @TarePrice" & _
                        "                                          , @ExciseRate, @Excise, @VAT, @SummaVAT, @TotalSum)" & _
                        "       END "
                    ' @UnitBrief is declared nchar, so inside the procedure a shorter brief is
                    ' padded with spaces to the declared width. With a width of 5, "kg" would
                    ' reach the INSERT as "kg" plus three spaces. The same holds for @Storage in
                    ' the invoice procedures.
                    .ExecuteNonQuery()

                    ' asp_deleteReceivedTaxInvoiceList
                    DeleteSP("asp_deleteReceivedTaxInvoiceList", Nothing)

                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteReceivedTaxInvoiceList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM RECEIVEDTAXINVOICELIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()


                End With

            End Using
        End Sub

        Protected Sub CreateSPsReconciliationCalcsList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addReconciliationCalcsList
                    DeleteSP("asp_addReconciliationCalcsList", Nothing)

                    .Connection = connection
                    ' @Type comes before @ISN here, as in asp_addReconciliationAccList below,
                    ' while the other add procedures in this file start with @ISN. A caller
                    ' passing values by position must keep this order; one passing them by name is
                    ' unaffected.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addReconciliationCalcsList" & _
                        "   @Type char(1)" & _
                        " , @ISN uniqueidentifier" & _
                        " , @BASEDOCISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @Date smalldatetime" & _
                        " , @BaseDocDescr nvarchar(" & CommonConstants.LenCaption & ")" & _
                        " , @TransComment nvarchar(50)" & _
                        " , @DBSumm money" & _
                        " , @CRSumm money" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO RECONCILIATIONCALCSLIST(fTYPE, fISN, fBASEDOCISN, fROWNUM" & _
                        "                                           , fDATE, fBASEDOCDESCR, fTRANSCOMMENT" & _
                        "                                           , fDBSUMM, fCRSUMM)" & _
                        "                                      VALUES(@Type, @ISN, @BASEDOCISN, @RowNum" & _
                        "                                           , @Date, @BaseDocDescr, @TransComment" & _
                       "                                          , @DBSumm, @CRSumm)" & _
                        "       END "
                    ' @DBSumm and @CRSumm are separate money columns, each stored as passed.
                    ' Nothing here requires one of them to be zero.
                    .ExecuteNonQuery()

                    ' asp_deleteReconciliationCalcsList
                    DeleteSP("asp_deleteReconciliationCalcsList", Nothing)

                    ' Removing lines takes only @ISN, so this procedure cannot clear the lines of
                    ' a single @Type within a document.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteReconciliationCalcsList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM RECONCILIATIONCALCSLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()

                    ' asp_LoadReconciliationCalcsList
                    DeleteSP("asp_LoadReconciliationCalcsList", Nothing)

                    ' This loader has no join, so every stored line of the document is returned,
                    ' ordered by fROWNUM.
                    .CommandText = _
                        "CREATE PROCEDURE asp_LoadReconciliationCalcsList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     SELECT" & _
                        "       fTYPE, fBASEDOCISN, fROWNUM, fDATE" & _
                        "     , fBASEDOCDESCR, fTRANSCOMMENT, fDBSUMM, fCRSUMM" & _
                        "     FROM RECONCILIATIONCALCSLIST" & _
                        "     WHERE fISN = @ISN" & _
                        "     ORDER BY fROWNUM "
                    ' Creates the loader. fTYPE is returned with each line, so a caller that needs
                    ' the lines of one type separates them after loading.
                    .ExecuteNonQuery()

                End With

            End Using
        End Sub

        ''' <summary>
        ''' Account lines store opening debit and credit balances per account. Their loader below
        ''' joins the chart of accounts to fetch the caption.
        ''' </summary>
        Protected Sub CreateSPsReconciliationAccList()

            Using cmd As New SqlCommand

                With cmd

                    ' asp_addReconciliationAccList
                    DeleteSP("asp_addReconciliationAccList", Nothing)

                    .Connection = connection
                    ' The account width follows gLenSintAcc. The stray space inside "nvarchar(... )"
                    ' makes no difference to SQL Server.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addReconciliationAccList" & _
                        "   @Type char(1)" & _
                        " , @ISN uniqueidentifier" & _
                        " , @RowNum smallint" & _
                        " , @Account nvarchar(" & gLenSintAcc & " )" & _
                        " , @DBRem money" & _
                        " , @CRRem money" & _
                        "  " & _
                        " AS" & _
                        "       BEGIN" & _
                        "         INSERT INTO RECONCILIATIONACCLIST(fTYPE, fISN, fROWNUM ,fACCOUNT, fDBREM, fCRREM)" & _
                        "                                    VALUES(@Type, @ISN, @RowNum, @Account, @DBRem, @CRRem)" & _
                        "        END "
                    ' @DBRem and @CRRem are stored as passed, and nothing requires one of them to
                    ' be zero. A line can therefore carry both a debit and a credit balance for
                    ' the same account.
                    .ExecuteNonQuery()

                    ' asp_deleteReconciliationAccList
                    DeleteSP("asp_deleteReconciliationAccList", Nothing)

                    ' As with the calcs lines, deletion goes by @ISN alone and removes lines of
                    ' every @Type together.
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteReconciliationAccList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     DELETE FROM RECONCILIATIONACCLIST" & _
                        "     WHERE fISN = @ISN "
                    .ExecuteNonQuery()

                    ' asp_LoadReconciliationAccList
                    DeleteSP("asp_LoadReconciliationAccList", Nothing)

                    ' The inner join on CHARTOFACC leaves out any line whose fACCOUNT has no
                    ' matching fACC. A saved line for an account later missing from the chart is
                    ' therefore not returned. fISN and fROWNUM are not qualified, so they resolve
                    ' only while L is the one joined table that has columns with those names.
                    .CommandText = _
                        "CREATE PROCEDURE asp_LoadReconciliationAccList" & _
                        "   @ISN uniqueidentifier" & _
                        "  " & _
                        " AS" & _
                        "     SELECT" & _
                        "       L.fTYPE, L.fROWNUM, L.fACCOUNT, L.fDBREM, L.fCRREM, C.fCAPTION" & _
                        "     FROM RECONCILIATIONACCLIST AS L" & _
                        "         INNER JOIN CHARTOFACC AS C ON (L.fACCOUNT = C.fACC)" & _
                        "     WHERE fISN = @ISN" & _
                        "     ORDER BY fROWNUM "
                    ' fCAPTION is read from CHARTOFACC on each load, not stored with the line. A
                    ' caption changed in the chart shows up the next time the lines are loaded,
                    ' without any resave.
                    .ExecuteNonQuery()

                End With

            End Using
        End Sub

    End Class

End Namespace
