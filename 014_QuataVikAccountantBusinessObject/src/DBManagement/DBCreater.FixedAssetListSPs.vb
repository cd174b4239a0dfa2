' Defines a set of SQL Server stored procedures over fixed-asset tables by running one CREATE
' PROCEDURE batch at a time through the inherited connection, plus one routine that runs the
' material-related creators in sequence. Each fixed-asset method follows the same order: ask the
' base class DeleteSP to clear a procedure name, then execute the CREATE text for that name,
' reusing a single SqlCommand. The list tables are keyed by an operation id plus an
' inventory-number id and get add, load and delete procedures; FAAMTLIST also gets an edit
' procedure. FAREST is keyed by inventory number alone and gets add, edit and delete procedures
' that report through an output status. No procedure body runs here: executing the CREATE text
' only stores the procedure, and the business code calls it later by name.
Imports System.Data.SqlClient

Namespace DBManagement
    Partial Friend Class DBCreater
        Inherits QuataVik.Core.DBManagement.DBCreaterBase

#Region "              FA"

        ''' <summary>
        ''' Installs five procedures for FAAMTLIST: insert one row, load all rows of an operation,
        ''' edit the row for an (operation, inventory number) pair, and delete by operation or by
        ''' pair. Nothing here is wrapped in Try, so a SqlException from any ExecuteNonQuery leaves
        ''' the procedures created before it in place and skips the rest. The caller then has to
        ''' rerun the whole method, which is possible because every name is passed to DeleteSP again
        ''' before its CREATE.
        ''' </summary>
        Protected Sub CreateSPsFAAMTList()
            ' One command object carries all five CREATE texts in turn; Using disposes it on exit,
            ' including when an exception escapes.
            Using cmd As New SqlCommand
                With cmd
                    ' SQL Server rejects CREATE PROCEDURE for a name that already exists, so each
                    ' CREATE below is preceded by a DeleteSP call for the same name. That pairing
                    ' is what lets the method run against a database that already holds an earlier
                    ' definition.
                    MyBase.DeleteSP("asp_addFAAMTList", Nothing)
                    ' Set once here; every later ExecuteNonQuery in this block reuses this
                    ' connection because only CommandText changes afterwards.
                    .Connection = connection
                    ' Plain insert with no existence check and no status output, so calling it
                    ' twice with the same @OpID and @InvNumID stores two rows unless a table
                    ' constraint rejects the second. @RowNum is stored as given and is what the
                    ' load procedure sorts by. As stored-procedure parameters, @ExpAcc and
                    ' @DefIncExpAcc are nvarchar(12), so a longer account code passed by a caller
                    ' is cut to its first 12 characters. @Depart is nchar(3), so a value of two
                    ' characters is padded with a space to three.
                    .CommandText = "CREATE PROCEDURE asp_addFAAMTList " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @RowNum int " + _
                                   ", @IsOpAMT bit " + _
                                   ", @Depart nchar(3) " + _
                                   ", @EmplIDResp int " + _
                                   ", @ExpAcc nvarchar(12) " + _
                                   ", @DefIncExpAcc nvarchar(12) " + _
                                   ", @FinDepSum money " + _
                                   ", @TaxDepSum money " + _
                                   ", @DefIncDepSum money " + _
                                   "  As " + _
                                   "        INSERT INTO FAAMTLIST(fOPID, fINVNUMID, fROWNUM " + _
                                   "                            , fISOPAMT, fDEPART, fEMPLIDRESP " + _
                                   "                            , fEXPACC, fDEFINCEXPACC, fFINDEPSUM, fTAXDEPSUM, fDEFINCDEPSUM) " + _
                                   "                       VALUES(@OpID, @InvNumID, @RowNum " + _
                                   "                            , @IsOpAMT, @Depart, @EmplIDResp " + _
                                   "                            , @ExpAcc, @DefIncExpAcc, @FinDepSum, @TaxDepSum, @DefIncDepSum) "
                    ' Stores the procedure and does not run the INSERT. CREATE PROCEDURE has to be
                    ' the only statement in its batch, which is why each definition is sent as its
                    ' own ExecuteNonQuery instead of being joined into one command text.
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_LoadFAAMTList", Nothing)
                    ' Returns the rows of one operation sorted by fROWNUM, each extended with the
                    ' code and caption of its inventory number. fINVNUMID is qualified with the
                    ' table name because both joined tables have that column. The caption is
                    ' renamed fINVNUMCAPTION, and readers of the result go by that name. Because
                    ' of the INNER JOIN, a list row whose fINVNUMID has no FAINVNUM row is left
                    ' out of the result, so the returned count can be lower than the stored count.
                    .CommandText = "CREATE PROCEDURE asp_LoadFAAMTList " + _
                                   "  @OpID bigint " + _
                                   "  As " + _
                                   " Select " + _
                                   "  fOPID, FAAMTLIST.fINVNUMID, fROWNUM " + _
                                   ", fISOPAMT, fDEPART, fEMPLIDRESP " + _
                                   ", fEXPACC, fDEFINCEXPACC, fFINDEPSUM, fTAXDEPSUM, fDEFINCDEPSUM " + _
                                   ", FAINVNUM.fINVNUMCODE, FAINVNUM.fCAPTION As fINVNUMCAPTION " + _
                                   " FROM FAAMTLIST " + _
                                   "   INNER JOIN FAINVNUM " + _
                                   "           On (FAINVNUM.fINVNUMID = FAAMTLIST.fINVNUMID) " + _
                                   " WHERE fOPID = @OpID " + _
                                   " ORDER BY fROWNUM "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_editFAAMTList", Nothing)
                    ' Looks rows up by the (fOPID, fINVNUMID) pair, not by row number, and never
                    ' changes fROWNUM. If no row matches, @Status is 2 and @RowCount is left
                    ' unassigned by the procedure. Otherwise the update runs and @Status is 1.
                    ' @RowCount is set straight after the UPDATE because a simple SET assignment
                    ' resets @@ROWCOUNT to 1; if the two SETs were swapped, @RowCount would report
                    ' 1 whatever the UPDATE touched. If two rows share a pair, both get the same
                    ' values and @RowCount comes back as 2.
                    .CommandText = "CREATE PROCEDURE asp_editFAAMTList " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @IsOpAMT bit " + _
                                   ", @Depart nchar(3) " + _
                                   ", @EmplIDResp int " + _
                                   ", @ExpAcc nvarchar(12) " + _
                                   ", @DefIncExpAcc nvarchar(12) " + _
                                   ", @FinDepSum money " + _
                                   ", @TaxDepSum money " + _
                                   ", @DefIncDepSum money " + _
                                   ", @Status int OUTPUT " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    If Not EXISTS( Select * FROM FAAMTLIST " + _
                                   "          WHERE fOPID = @OpID And fINVNUMID = @InvNumID) " + _
                                   "      Set @Status = 2 " + _
                                   "    Else " + _
                                   "      BEGIN " + _
                                   "        UPDATE FAAMTLIST " + _
                                   "          Set fISOPAMT = @IsOpAMT " + _
                                   "            , fDEPART = @Depart " + _
                                   "            , fEMPLIDRESP = @EmplIDResp " + _
                                   "            , fEXPACC = @ExpAcc " + _
                                   "            , fDEFINCEXPACC = @DefIncExpAcc " + _
                                   "            , fFINDEPSUM = @FinDepSum " + _
                                   "            , fTAXDEPSUM = @TaxDepSum " + _
                                   "            , fDEFINCDEPSUM = @DefIncDepSum " + _
                                   "        WHERE fOPID = @OpID And fINVNUMID = @InvNumID " + _
                                   "        Set @RowCount = @@ROWCOUNT " + _
                                   "        Set @Status = 1 " + _
                                   "      End "
                    ' The money parameters keep four decimal places. A caller passing 10.12345
                    ' therefore stores 10.1235 in fFINDEPSUM.
                    .ExecuteNonQuery()

                    'asp_deleteByOpID AND asp_deleteByInvNumID
                    MyBase.DeleteSP("asp_deleteFAAMTListByOpID", Nothing)
                    ' Removes every row of the operation in one statement. @RowCount tells the
                    ' caller how many rows were removed, and it is 0 when the operation had none.
                    ' Unlike the edit procedure there is no @Status, so a caller can only tell an
                    ' empty operation from a successful delete by the count.
                    .CommandText = "CREATE PROCEDURE asp_deleteFAAMTListByOpID " + _
                                   "  @OpID bigint " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FAAMTLIST " + _
                                   "    WHERE fOPID = @OpID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_deleteFAAMTListByInvNumID", Nothing)
                    ' Narrower form of the delete above: removes only the rows of one inventory
                    ' number within one operation, leaving the other rows and their fROWNUM values
                    ' unchanged. Gaps in the row numbering do not affect loading, which only sorts
                    ' by fROWNUM.
                    .CommandText = "CREATE PROCEDURE asp_deleteFAAMTListByInvNumID " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FAAMTLIST " + _
                                   "    WHERE fOPID = @OpID And fINVNUMID = @InvNumID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    ' The last CREATE of this method. After it returns, all five FAAMTLIST
                    ' procedures exist under their fixed names.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Installs four procedures for FACALCLIST: insert, load by operation, and delete by
        ''' operation or by (operation, inventory number) pair. It creates no edit procedure, so a
        ''' caller that needs to change one row works with the add and delete procedures only.
        ''' </summary>
        Protected Sub CreateSPsFACalcList()
            Using cmd As New SqlCommand
                With cmd
                    ' Cleared before the connection is assigned. DeleteSP receives no command from
                    ' this block, so the order of these two lines does not matter to the CREATE
                    ' that follows.
                    MyBase.DeleteSP("asp_addFACalcList", Nothing)
                    .Connection = connection
                    ' Each row holds three parallel groups of values, financial, tax and deferred
                    ' income, and each group has a data-changed flag, a balance sum, a depreciate
                    ' flag and a useful life. The financial and tax groups also carry a
                    ' liquidation sum; the deferred-income group has no such column here. Useful
                    ' life is smallint, so values above 32767 are rejected when the procedure is
                    ' called. As with the other list inserts, nothing stops duplicate pairs.
                    .CommandText = "CREATE PROCEDURE asp_addFACalcList " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @RowNum int " + _
                                   ", @FinIsDataChanged bit " + _
                                   ", @FinBalSum money " + _
                                   ", @FinIsDepreciate bit " + _
                                   ", @FinLiqSum money " + _
                                   ", @FinUsefulLife smallint " + _
                                   ", @TaxIsDataChanged bit " + _
                                   ", @TaxBalSum money " + _
                                   ", @TaxIsDepreciate bit " + _
                                   ", @TaxLiqSum money " + _
                                   ", @TaxUsefulLife smallint " + _
                                   ", @DefIncIsDataChanged bit " + _
                                   ", @DefIncBalSum money " + _
                                   ", @DefIncIsDepreciate bit " + _
                                   ", @DefIncUsefulLife smallint " + _
                                   "  As " + _
                                   "        INSERT INTO FACALCLIST(fOPID, fINVNUMID, fROWNUM " + _
                                   "                             , fFINISDATACHANGED " + _
                                   "                             , fFINBALSUM, fFINISDEPRECIATE, fFINLIQSUM, fFINUSEFULLIFE " + _
                                   "                             , fTAXISDATACHANGED " + _
                                   "                             , fTAXBALSUM, fTAXISDEPRECIATE, fTAXLIQSUM, fTAXUSEFULLIFE " + _
                                   "                             , fDEFINCISDATACHANGED " + _
                                   "                             , fDEFINCBALSUM, fDEFINCISDEPRECIATE, fDEFINCUSEFULLIFE) " + _
                                   "                        VALUES(@OpID, @InvNumID, @RowNum " + _
                                   "                             , @FinIsDataChanged " + _
                                   "                             , @FinBalSum, @FinIsDepreciate, @FinLiqSum, @FinUsefulLife " + _
                                   "                             , @TaxIsDataChanged " + _
                                   "                             , @TaxBalSum, @TaxIsDepreciate, @TaxLiqSum, @TaxUsefulLife " + _
                                   "                             , @DefIncIsDataChanged " + _
                                   "                             , @DefIncBalSum, @DefIncIsDepreciate, @DefIncUsefulLife) "
                    ' Like every ExecuteNonQuery in this file, this only defines the procedure; no
                    ' FACALCLIST row is written here.
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_LoadFACalcList", Nothing)
                    ' Same shape as the other list loads: filtered by @OpID, ordered by fROWNUM,
                    ' and joined to FAINVNUM for fINVNUMCODE and the caption renamed
                    ' fINVNUMCAPTION. A row with no matching FAINVNUM entry is dropped from the
                    ' result.
                    .CommandText = "CREATE PROCEDURE asp_LoadFACalcList " + _
                                   "  @OpID bigint " + _
                                   "  As " + _
                                   " Select " + _
                                   "  fOPID, FACALCLIST.fINVNUMID, fROWNUM " + _
                                   ", fFINISDATACHANGED, fFINBALSUM, fFINISDEPRECIATE, fFINLIQSUM, fFINUSEFULLIFE " + _
                                   ", fTAXISDATACHANGED, fTAXBALSUM, fTAXISDEPRECIATE, fTAXLIQSUM, fTAXUSEFULLIFE " + _
                                   ", fDEFINCISDATACHANGED, fDEFINCBALSUM, fDEFINCISDEPRECIATE, fDEFINCUSEFULLIFE " + _
                                   ", FAINVNUM.fINVNUMCODE, FAINVNUM.fCAPTION As fINVNUMCAPTION " + _
                                   " FROM FACALCLIST " + _
                                   "   INNER JOIN FAINVNUM " + _
                                   "           On (FAINVNUM.fINVNUMID = FACALCLIST.fINVNUMID) " + _
                                   " WHERE fOPID = @OpID " + _
                                   " ORDER BY fROWNUM "
                    .ExecuteNonQuery()

                    'asp_deleteByOpID AND asp_deleteByInvNumID
                    MyBase.DeleteSP("asp_deleteFACalcListByOpID", Nothing)
                    ' Reports the number of removed rows in @RowCount, set straight after the
                    ' DELETE before any other statement can reset @@ROWCOUNT.
                    .CommandText = "CREATE PROCEDURE asp_deleteFACalcListByOpID " + _
                                   "  @OpID bigint " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FACALCLIST " + _
                                   "    WHERE fOPID = @OpID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_deleteFACalcListByInvNumID", Nothing)
                    ' Deletes only the (operation, inventory number) pair. With two rows sharing
                    ' the pair, both go and @RowCount is 2.
                    .CommandText = "CREATE PROCEDURE asp_deleteFACalcListByInvNumID " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FACALCLIST " + _
                                   "    WHERE fOPID = @OpID And fINVNUMID = @InvNumID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Installs add, edit and delete procedures for FAREST. Unlike the list tables, these rows
        ''' are identified by the inventory-number id alone, with no operation id, so at most one
        ''' row per inventory number gets in through the add procedure. No load procedure for FAREST
        ''' is created in this method.
        ''' </summary>
        Protected Sub CreateSPsFARest()
            Using cmd As New SqlCommand
                With cmd
                    ' Same clear-then-create pairing as the list methods; it lets the method be
                    ' rerun over a database that already holds these procedures.
                    MyBase.DeleteSP("asp_addFARest", Nothing)
                    .Connection = connection
                    ' Checks for an existing row first. If one is found, @Status is 2 and nothing
                    ' is inserted; otherwise the row is inserted and @Status is 1. The
                    ' smalldatetime parameters keep minute precision, so a time such as 10:29:59
                    ' is stored as 10:30. They only cover 1900-01-01 to 2079-06-06, and a date
                    ' outside that range fails the call. @State is char(1), so only the first
                    ' character of a longer value is kept.
                    .CommandText = "CREATE PROCEDURE asp_addFARest " + _
                                   "  @InvNumID int " + _
                                   ", @MoveLastDate smalldatetime " + _
                                   ", @State Char(1) " + _
                                   ", @Depart nchar(3) " + _
                                   ", @EmplIDResp int " + _
                                   ", @BalAcc nvarchar(12) " + _
                                   ", @DepAcc nvarchar(12) " + _
                                   ", @ExpAcc nvarchar(12) " + _
                                   ", @DefIncBalAcc nvarchar(12) " + _
                                   ", @DefIncDepAcc nvarchar(12) " + _
                                   ", @DefIncExpAcc nvarchar(12) " + _
                                   ", @FinCalcLastDate smalldatetime " + _
                                   ", @FinBalRem money " + _
                                   ", @FinIsDepreciate bit " + _
                                   ", @FinLiqRem money " + _
                                   ", @FinUsefulLife smallint " + _
                                   ", @FinDepRem money " + _
                                   ", @TaxCalcLastDate smalldatetime " + _
                                   ", @TaxBalRem money " + _
                                   ", @TaxIsDepreciate bit " + _
                                   ", @TaxLiqRem money " + _
                                   ", @TaxUsefulLife smallint " + _
                                   ", @TaxDepRem money " + _
                                   ", @DefIncCalcLastDate smalldatetime " + _
                                   ", @DefIncBalRem money " + _
                                   ", @DefIncIsDepreciate bit " + _
                                   ", @DefIncUsefulLife smallint " + _
                                   ", @DefIncDepRem money " + _
                                   ", @AMTLastDate smalldatetime " + _
                                   ", @FinFullDepRem money " + _
                                   ", @TaxFullDepRem money " + _
                                   ", @DefIncFullDepRem money " + _
                                   ", @Status int OUTPUT " + _
                                   "  As " + _
                                   "    If EXISTS( Select * FROM FAREST WHERE fINVNUMID = @InvNumID) " + _
                                   "      Set @Status = 2 " + _
                                   "    Else " + _
                                   "      BEGIN " + _
                                   "        INSERT INTO FAREST(fINVNUMID " + _
                                   "                         , fMOVELASTDATE, fSTATE, fDEPART, fEMPLIDRESP " + _
                                   "                         , fBALACC, fDEPACC, fEXPACC " + _
                                   "                         , fDEFINCBALACC, fDEFINCDEPACC, fDEFINCEXPACC " + _
                                   "                         , fFINCALCLASTDATE " + _
                                   "                         , fFINBALREM, fFINISDEPRECIATE, fFINLIQREM, fFINUSEFULLIFE, fFINDEPREM " + _
                                   "                         , fTAXCALCLASTDATE " + _
                                   "                         , fTAXBALREM, fTAXISDEPRECIATE, fTAXLIQREM, fTAXUSEFULLIFE, fTAXDEPREM " + _
                                   "                         , fDEFINCCALCLASTDATE " + _
                                   "                         , fDEFINCBALREM, fDEFINCISDEPRECIATE, fDEFINCUSEFULLIFE, fDEFINCDEPREM " + _
                                   "                         , fAMTLASTDATE, fFINFULLDEPREM, fTAXFULLDEPREM, fDEFINCFULLDEPREM) " + _
                                   "                    VALUES(@InvNumID " + _
                                   "                         , @MoveLastDate, @State, @Depart, @EmplIDResp " + _
                                   "                         , @BalAcc, @DepAcc, @ExpAcc " + _
                                   "                         , @DefIncBalAcc, @DefIncDepAcc, @DefIncExpAcc " + _
                                   "                         , @FinCalcLastDate " + _
                                   "                         , @FinBalRem, @FinIsDepreciate, @FinLiqRem, @FinUsefulLife, @FinDepRem " + _
                                   "                         , @TaxCalcLastDate " + _
                                   "                         , @TaxBalRem, @TaxIsDepreciate, @TaxLiqRem, @TaxUsefulLife, @TaxDepRem " + _
                                   "                         , @DefIncCalcLastDate " + _
                                   "                         , @DefIncBalRem, @DefIncIsDepreciate, @DefIncUsefulLife, @DefIncDepRem " + _
                                   "                         , @AMTLastDate, @FinFullDepRem, @TaxFullDepRem, @DefIncFullDepRem) " + _
                                   "        Set @Status = 1 " + _
                                   "      End "
                    ' Defines the procedure only; its status check runs when the business code
                    ' calls it.
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_editFARest", Nothing)
                    ' Mirror of the add procedure: @Status is 2 when no row exists for @InvNumID,
                    ' else every stored column except the key is overwritten and @Status is 1. It
                    ' is a full replace, so a caller that wants to change one field must still
                    ' pass the current values of all the others, or they are overwritten. This
                    ' procedure returns no row count.
                    .CommandText = "CREATE PROCEDURE asp_editFARest " + _
                                   "  @InvNumID int " + _
                                   ", @MoveLastDate smalldatetime " + _
                                   ", @State char(1) " + _
                                   ", @Depart nchar(3) " + _
                                   ", @EmplIDResp int " + _
                                   ", @BalAcc nvarchar(12) " + _
                                   ", @DepAcc nvarchar(12) " + _
                                   ", @ExpAcc nvarchar(12) " + _
                                   ", @DefIncBalAcc nvarchar(12) " + _
                                   ", @DefIncDepAcc nvarchar(12) " + _
                                   ", @DefIncExpAcc nvarchar(12) " + _
                                   ", @FinCalcLastDate smalldatetime " + _
                                   ", @FinBalRem money " + _
                                   ", @FinIsDepreciate bit " + _
                                   ", @FinLiqRem money " + _
                                   ", @FinUsefulLife smallint " + _
                                   ", @FinDepRem money " + _
                                   ", @TaxCalcLastDate smalldatetime " + _
                                   ", @TaxBalRem money " + _
                                   ", @TaxIsDepreciate bit " + _
                                   ", @TaxLiqRem money " + _
                                   ", @TaxUsefulLife smallint " + _
                                   ", @TaxDepRem money " + _
                                   ", @DefIncCalcLastDate smalldatetime " + _
                                   ", @DefIncBalRem money " + _
                                   ", @DefIncIsDepreciate bit " + _
                                   ", @DefIncUsefulLife smallint " + _
                                   ", @DefIncDepRem money " + _
                                   ", @AMTLastDate smalldatetime " + _
                                   ", @FinFullDepRem money " + _
                                   ", @TaxFullDepRem money " + _
                                   ", @DefIncFullDepRem money " + _
                                   ", @Status int OUTPUT " + _
                                   "  As " + _
                                   "    If Not EXISTS( Select * FROM FAREST WHERE fINVNUMID = @InvNumID) " + _
                                   "      Set @Status = 2 " + _
                                   "    Else " + _
                                   "      BEGIN " + _
                                   "        UPDATE FAREST " + _
                                   "          Set fMOVELASTDATE = @MoveLastDate, fSTATE = @State " + _
                                   "            , fDEPART = @Depart, fEMPLIDRESP = @EmplIDResp " + _
                                   "            , fBALACC = @BalAcc, fDEPACC = @DepAcc, fEXPACC = @ExpAcc " + _
                                   "            , fDEFINCBALACC = @DefIncBalAcc, fDEFINCDEPACC = @DefIncDepAcc, fDEFINCEXPACC = @DefIncExpAcc " + _
                                   "            , fFINCALCLASTDATE = @FinCalcLastDate " + _
                                   "            , fFINBALREM = @FinBalRem, fFINISDEPRECIATE = @FinIsDepreciate " + _
                                   "            , fFINLIQREM = @FinLiqRem, fFINUSEFULLIFE = @FinUsefulLife, fFINDEPREM = @FinDepRem " + _
                                   "            , fTAXCALCLASTDATE = @TaxCalcLastDate " + _
                                   "            , fTAXBALREM = @TaxBalRem, fTAXISDEPRECIATE = @TaxIsDepreciate " + _
                                   "            , fTAXLIQREM = @TaxLiqRem, fTAXUSEFULLIFE = @TaxUsefulLife, fTAXDEPREM = @TaxDepRem " + _
                                   "            , fDEFINCCALCLASTDATE = @DefIncCalcLastDate " + _
                                   "            , fDEFINCBALREM = @DefIncBalRem, fDEFINCISDEPRECIATE = @DefIncIsDepreciate " + _
                                   "            , fDEFINCUSEFULLIFE = @DefIncUsefulLife, fDEFINCDEPREM = @DefIncDepRem " + _
                                   "            , fAMTLASTDATE = @AMTLastDate " + _
                                   "            , fFINFULLDEPREM = @FinFullDepRem, fTAXFULLDEPREM = @TaxFullDepRem " + _
                                   "            , fDEFINCFULLDEPREM = @DefIncFullDepRem " + _
                                   "        WHERE fINVNUMID = @InvNumID " + _
                                   "        Set @Status = 1 " + _
                                   "      End "
                    ' The two FAREST procedures share one parameter list and one status
                    ' convention, so a change to a column in one needs the same change in the
                    ' other.
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_deleteFARest", Nothing)
                    ' Deletes the single rest row of an inventory number. @RowCount is 0 when
                    ' there was none, and it is the caller's only signal, as this procedure has no
                    ' @Status.
                    .CommandText = "CREATE PROCEDURE asp_deleteFARest " + _
                                   "  @InvNumID int " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FAREST " + _
                                   "    WHERE fINVNUMID = @InvNumID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Installs four procedures for FADRAFTMOVELIST: insert, load by operation, and delete by
        ''' operation or by (operation, inventory number) pair. Each row stores account codes and
        ''' depreciate flags for the financial, tax and deferred-income groups, with no amounts.
        ''' </summary>
        Protected Sub CreateSPsFADraftMoveList()
            Using cmd As New SqlCommand
                With cmd
                    MyBase.DeleteSP("asp_addFADraftMoveList", Nothing)
                    .Connection = connection
                    ' Plain insert without a status or existence check. The six account parameters
                    ' are nvarchar(12), so a longer code passed in is cut to 12 characters when
                    ' the procedure is called.
                    .CommandText = "CREATE PROCEDURE asp_addFADraftMoveList " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @RowNum int " + _
                                   ", @BalAcc nvarchar(12) " + _
                                   ", @DepAcc nvarchar(12) " + _
                                   ", @ExpAcc nvarchar(12) " + _
                                   ", @DefIncBalAcc nvarchar(12) " + _
                                   ", @DefIncDepAcc nvarchar(12) " + _
                                   ", @DefIncExpAcc nvarchar(12) " + _
                                   ", @FinIsDepreciate bit " + _
                                   ", @TaxIsDepreciate bit " + _
                                   ", @DefIncIsDepreciate bit " + _
                                   "  As " + _
                                   "        INSERT INTO FADRAFTMOVELIST(fOPID, fINVNUMID, fROWNUM " + _
                                   "                                  , fBALACC, fDEPACC, fEXPACC " + _
                                   "                                  , fDEFINCBALACC, fDEFINCDEPACC, fDEFINCEXPACC " + _
                                   "                                  , fFINISDEPRECIATE, fTAXISDEPRECIATE, fDEFINCISDEPRECIATE ) " + _
                                   "                             VALUES(@OpID, @InvNumID, @RowNum " + _
                                   "                                  , @BalAcc, @DepAcc, @ExpAcc " + _
                                   "                                  , @DefIncBalAcc, @DefIncDepAcc, @DefIncExpAcc " + _
                                   "                                  , @FinIsDepreciate, @TaxIsDepreciate, @DefIncIsDepreciate) "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_LoadFADraftMoveList", Nothing)
                    ' Returns the operation's rows sorted by fROWNUM, with the inventory code and
                    ' caption from FAINVNUM. As in the other loads, rows without a FAINVNUM match
                    ' are not returned.
                    .CommandText = "CREATE PROCEDURE asp_LoadFADraftMoveList " + _
                                   "  @OpID bigint " + _
                                   "  As " + _
                                   " Select " + _
                                   "  fOPID, FADRAFTMOVELIST.fINVNUMID, fROWNUM " + _
                                   ", fBALACC, fDEPACC, fEXPACC " + _
                                   ", fDEFINCBALACC, fDEFINCDEPACC, fDEFINCEXPACC " + _
                                   ", fFINISDEPRECIATE, fTAXISDEPRECIATE, fDEFINCISDEPRECIATE " + _
                                   ", FAINVNUM.fINVNUMCODE, FAINVNUM.fCAPTION As fINVNUMCAPTION " + _
                                   " FROM FADRAFTMOVELIST " + _
                                   "   INNER JOIN FAINVNUM " + _
                                   "           On (FAINVNUM.fINVNUMID = FADRAFTMOVELIST.fINVNUMID) " + _
                                   " WHERE fOPID = @OpID " + _
                                   " ORDER BY fROWNUM "
                    .ExecuteNonQuery()

                    'asp_deleteByOpID AND asp_deleteByInvNumID
                    MyBase.DeleteSP("asp_deleteFADraftMoveListByOpID", Nothing)
                    ' Clears the whole draft of one operation and returns how many rows went in
                    ' @RowCount.
                    .CommandText = "CREATE PROCEDURE asp_deleteFADraftMoveListByOpID " + _
                                   "  @OpID bigint " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FADRAFTMOVELIST " + _
                                   "    WHERE fOPID = @OpID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_deleteFADraftMoveListByInvNumID", Nothing)
                    ' Removes one inventory number from one operation's draft; the other rows of
                    ' that operation stay.
                    .CommandText = "CREATE PROCEDURE asp_deleteFADraftMoveListByInvNumID " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FADRAFTMOVELIST " + _
                                   "    WHERE fOPID = @OpID And fINVNUMID = @InvNumID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Installs four procedures for FADRAFTAMTLIST: insert, load by operation, and delete by
        ''' operation or by (operation, inventory number) pair. This is the smallest row shape in
        ''' the file: an ordering number plus two expense account codes.
        ''' </summary>
        Protected Sub CreateSPsFADraftAMTList()
            Using cmd As New SqlCommand
                With cmd
                    MyBase.DeleteSP("asp_addFADraftAMTList", Nothing)
                    .Connection = connection
                    ' Only the two expense accounts are stored per row, each limited to 12
                    ' characters by its parameter type. Duplicate (operation, inventory number)
                    ' pairs are not checked here.
                    .CommandText = "CREATE PROCEDURE asp_addFADraftAMTList " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @RowNum int " + _
                                   ", @ExpAcc nvarchar(12) " + _
                                   ", @DefIncExpAcc nvarchar(12) " + _
                                   "  AS " + _
                                   "        INSERT INTO FADRAFTAMTLIST(fOPID, fINVNUMID, fROWNUM, fEXPACC, fDEFINCEXPACC) " + _
                                   "                            VALUES(@OpID, @InvNumID, @RowNum, @ExpAcc, @DefIncExpAcc) "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_LoadFADraftAMTList", Nothing)
                    ' Same pattern as the other list loads: one operation, fROWNUM order, and the
                    ' inventory code and caption joined in from FAINVNUM.
                    .CommandText = "CREATE PROCEDURE asp_LoadFADraftAMTList " + _
                                   "  @OpID bigint " + _
                                   "  AS " + _
                                   " SELECT " + _
                                   "  fOPID, FADRAFTAMTLIST.fINVNUMID, fROWNUM, fEXPACC, fDEFINCEXPACC " + _
                                   ", FAINVNUM.fINVNUMCODE, FAINVNUM.fCAPTION As fINVNUMCAPTION " + _
                                   " FROM FADRAFTAMTLIST " + _
                                   "   INNER JOIN FAINVNUM " + _
                                   "           ON (FAINVNUM.fINVNUMID = FADRAFTAMTLIST.fINVNUMID) " + _
                                   " WHERE fOPID = @OpID " + _
                                   " ORDER BY fROWNUM "
                    .ExecuteNonQuery()

                    'asp_deleteByOpID AND asp_deleteByInvNumID
                    MyBase.DeleteSP("asp_deleteFADraftAMTListByOpID", Nothing)
                    ' @RowCount is assigned straight after the DELETE, the only place where
                    ' @@ROWCOUNT still reflects it.
                    .CommandText = "CREATE PROCEDURE asp_deleteFADraftAMTListByOpID " + _
                                   "  @OpID bigint " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FADRAFTAMTLIST " + _
                                   "    WHERE fOPID = @OpID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_deleteFADraftAMTListByInvNumID", Nothing)
                    ' Pair-scoped delete. If the pair has no rows, @RowCount returns 0 and nothing
                    ' else changes.
                    .CommandText = "CREATE PROCEDURE asp_deleteFADraftAMTListByInvNumID " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FADRAFTAMTLIST " + _
                                   "    WHERE fOPID = @OpID And fINVNUMID = @InvNumID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Installs four procedures for FADRAFTCALCLIST: insert, load by operation, and delete by
        ''' operation or by (operation, inventory number) pair.
        ''' </summary>
        Protected Sub CreateSPsFADraftCalcList()
            Using cmd As New SqlCommand
                With cmd
                    MyBase.DeleteSP("asp_addFADraftCalcList", Nothing)
                    .Connection = connection
                    ' Each row stores a depreciate flag and useful life for the financial, tax and
                    ' deferred-income groups. The liquidation sum is stored only for the financial
                    ' and tax groups, the same split as in FACALCLIST. The parameter order here
                    ' differs from FACALCLIST: useful life comes before the liquidation sum.
                    ' Callers that bind parameters by name are unaffected by that order.
                    .CommandText = "CREATE PROCEDURE asp_addFADraftCalcList " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @RowNum int " + _
                                   ", @FinIsDepreciate bit " + _
                                   ", @FinUsefulLife smallint " + _
                                   ", @FinLiqSum money " + _
                                   ", @TaxIsDepreciate bit " + _
                                   ", @TaxUsefulLife smallint " + _
                                   ", @TaxLiqSum money " + _
                                   ", @DefIncIsDepreciate bit " + _
                                   ", @DefIncUsefulLife smallint " + _
                                   "  As " + _
                                   "        INSERT INTO FADRAFTCALCLIST(fOPID, fINVNUMID, fROWNUM " + _
                                   "                                  , fFINISDEPRECIATE, fFINUSEFULLIFE, fFINLIQSUM " + _
                                   "                                  , fTAXISDEPRECIATE, fTAXUSEFULLIFE, fTAXLIQSUM " + _
                                   "                                  , fDEFINCISDEPRECIATE, fDEFINCUSEFULLIFE) " + _
                                   "                             VALUES(@OpID, @InvNumID, @RowNum " + _
                                   "                                  , @FinIsDepreciate, @FinUsefulLife, @FinLiqSum " + _
                                   "                                  , @TaxIsDepreciate, @TaxUsefulLife, @TaxLiqSum " + _
                                   "                                  , @DefIncIsDepreciate, @DefIncUsefulLife) "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_LoadFADraftCalcList", Nothing)
                    ' Returns the draft rows in fROWNUM order with the inventory code and caption.
                    ' An inventory id missing from FAINVNUM drops that row from the result.
                    .CommandText = "CREATE PROCEDURE asp_LoadFADraftCalcList " + _
                                   "  @OpID bigint " + _
                                   "  As " + _
                                   " Select " + _
                                   "  fOPID, FADRAFTCALCLIST.fINVNUMID, fROWNUM " + _
                                   ", fFINISDEPRECIATE, fFINUSEFULLIFE, fFINLIQSUM " + _
                                   ", fTAXISDEPRECIATE, fTAXUSEFULLIFE, fTAXLIQSUM " + _
                                   ", fDEFINCISDEPRECIATE, fDEFINCUSEFULLIFE " + _
                                   ", FAINVNUM.fINVNUMCODE, FAINVNUM.fCAPTION As fINVNUMCAPTION " + _
                                   " FROM FADRAFTCALCLIST " + _
                                   "   INNER JOIN FAINVNUM " + _
                                   "           On (FAINVNUM.fINVNUMID = FADRAFTCALCLIST.fINVNUMID) " + _
                                   " WHERE fOPID = @OpID " + _
                                   " ORDER BY fROWNUM "
                    .ExecuteNonQuery()

                    'asp_deleteByOpID AND asp_deleteByInvNumID
                    MyBase.DeleteSP("asp_deleteFADraftCalcListByOpID", Nothing)
                    ' Removes all draft calculation rows of the operation and reports the count in
                    ' @RowCount.
                    .CommandText = "CREATE PROCEDURE asp_deleteFADraftCalcListByOpID " + _
                                   "  @OpID bigint " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FADRAFTCALCLIST " + _
                                   "    WHERE fOPID = @OpID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_deleteFADraftCalcListByInvNumID", Nothing)
                    ' Removes only the rows for the given inventory number within the operation.
                    .CommandText = "CREATE PROCEDURE asp_deleteFADraftCalcListByInvNumID " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FADRAFTCALCLIST " + _
                                   "    WHERE fOPID = @OpID And fINVNUMID = @InvNumID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Installs three procedures for FADRAFT5DOCS: insert, load by operation, and delete by
        ''' operation. The table has no row-number column, and no pair-level delete is created here,
        ''' so single-asset removal within an operation is not offered.
        ''' </summary>
        Protected Sub CreateSPsFADraft5Docs()
            Using cmd As New SqlCommand
                With cmd
                    MyBase.DeleteSP("asp_addFADraft5Docs", Nothing)
                    .Connection = connection
                    ' Stores new balance, depreciate, useful-life and depreciation values per
                    ' group, with a liquidation sum for the financial and tax groups only. As with
                    ' the list inserts, there is no check for an existing (operation, inventory
                    ' number) row.
                    .CommandText = "CREATE PROCEDURE asp_addFADraft5Docs " + _
                                   "  @OpID bigint " + _
                                   ", @InvNumID int " + _
                                   ", @FinNewBalSum money " + _
                                   ", @FinNewIsDepreciate bit " + _
                                   ", @FinNewUsefulLife smallint " + _
                                   ", @FinNewLiqSum money " + _
                                   ", @FinNewDepSum money " + _
                                   ", @TaxNewBalSum money " + _
                                   ", @TaxNewIsDepreciate bit " + _
                                   ", @TaxNewUsefulLife smallint " + _
                                   ", @TaxNewLiqSum money " + _
                                   ", @TaxNewDepSum money " + _
                                   ", @DefIncNewBalSum money " + _
                                   ", @DefIncNewIsDepreciate bit " + _
                                   ", @DefIncNewUsefulLife smallint " + _
                                   ", @DefIncNewDepSum money " + _
                                   "  As " + _
                                   "        INSERT INTO FADRAFT5DOCS(fOPID, fINVNUMID " + _
                                   "                               , fFINNEWBALSUM, fFINNEWISDEPRECIATE, fFINNEWUSEFULLIFE " + _
                                   "                               , fFINNEWLIQSUM, fFINNEWDEPSUM " + _
                                   "                               , fTAXNEWBALSUM, fTAXNEWISDEPRECIATE, fTAXNEWUSEFULLIFE " + _
                                   "                               , fTAXNEWLIQSUM, fTAXNEWDEPSUM " + _
                                   "                               , fDEFINCNEWBALSUM, fDEFINCNEWISDEPRECIATE, fDEFINCNEWUSEFULLIFE " + _
                                   "                               , fDEFINCNEWDEPSUM) " + _
                                   "                          VALUES(@OpID, @InvNumID " + _
                                   "                               , @FinNewBalSum, @FinNewIsDepreciate, @FinNewUsefulLife " + _
                                   "                               , @FinNewLiqSum, @FinNewDepSum " + _
                                   "                               , @TaxNewBalSum, @TaxNewIsDepreciate, @TaxNewUsefulLife " + _
                                   "                               , @TaxNewLiqSum, @TaxNewDepSum " + _
                                   "                               , @DefIncNewBalSum, @DefIncNewIsDepreciate, @DefIncNewUsefulLife " + _
                                   "                               , @DefIncNewDepSum) "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_LoadFADraft5Docs", Nothing)
                    ' Unlike the other loads this one has no ORDER BY, since there is no fROWNUM
                    ' to sort on. The order of the returned rows is therefore not defined and can
                    ' change between calls, so a reader must not depend on it.
                    .CommandText = "CREATE PROCEDURE asp_LoadFADraft5Docs " + _
                                   "  @OpID bigint " + _
                                   "  As " + _
                                   " Select " + _
                                   "  fOPID, FADRAFT5DOCS.fINVNUMID " + _
                                   ", fFINNEWBALSUM, fFINNEWISDEPRECIATE, fFINNEWUSEFULLIFE " + _
                                   ", fFINNEWLIQSUM, fFINNEWDEPSUM " + _
                                   ", fTAXNEWBALSUM, fTAXNEWISDEPRECIATE, fTAXNEWUSEFULLIFE " + _
                                   ", fTAXNEWLIQSUM, fTAXNEWDEPSUM " + _
                                   ", fDEFINCNEWBALSUM, fDEFINCNEWISDEPRECIATE, fDEFINCNEWUSEFULLIFE " + _
                                   ", fDEFINCNEWDEPSUM " + _
                                   ", FAINVNUM.fINVNUMCODE, FAINVNUM.fCAPTION As fINVNUMCAPTION " + _
                                   " FROM FADRAFT5DOCS " + _
                                   "   INNER JOIN FAINVNUM " + _
                                   "           On (FAINVNUM.fINVNUMID = FADRAFT5DOCS.fINVNUMID) " + _
                                   " WHERE fOPID = @OpID "
                    .ExecuteNonQuery()

                    MyBase.DeleteSP("asp_deleteFADraft5DocsByOpID", Nothing)
                    ' The only delete for this table works on the whole operation; @RowCount
                    ' reports how many rows went, and 0 means none existed.
                    .CommandText = "CREATE PROCEDURE asp_deleteFADraft5DocsByOpID " + _
                                   "  @OpID bigint " + _
                                   ", @RowCount int OUTPUT " + _
                                   "  As " + _
                                   "    DELETE FROM FADRAFT5DOCS " + _
                                   "    WHERE fOPID = @OpID " + _
                                   "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

#End Region

#Region "Materials"
        '########################################### Material
        Protected Sub CreateMaterialsSPs()
            ' Runs the material-related procedure creators one after another in this fixed order.
            ' Nothing here catches exceptions, so a failure in one call stops the sequence and
            ' leaves the later creators unrun. CreateSPsCPACodes is called through MyBase, which
            ' makes it the base class's method even if this class declares one with the same name.
            CreateSPsQntUnit()
            CreateSPsMaterials()
            CreateSPsMaterGrp()
            MyBase.CreateSPsCPACodes()
            CreateSPsMTComplects()
            CreateSPsMTPriceList()
            CreateSPsStorage()
            CreateSPsPartnersMT()
            CreateSPsParties()
            CreateSPsMTHI()
            CreateSPsSALES()
            CreateSPsQWParties()
            CreateSPsQWHI()
        End Sub

#End Region
    End Class
End Namespace
