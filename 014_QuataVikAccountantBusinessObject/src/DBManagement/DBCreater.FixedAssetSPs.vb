' Builds the SQL Server stored procedures for the fixed-assets tables: departments, asset types,
' groups, yearly initial values, operations, inventory numbers and the per-operation move list.
' Each method opens one SqlCommand on the shared connection, then repeats the same pair of steps
' for each procedure: call DeleteSP with the procedure name, then run the CREATE PROCEDURE text
' with ExecuteNonQuery. Insert procedures report duplicates through @Status (2 for an existing
' key, 1 for a new row). Update and delete procedures return @@ROWCOUNT. Several of them also
' match the row's fTS value, so a stale value changes nothing. Operations and inventory numbers
' hand back their new identity, and the move-list procedures take it as @OpID and @InvNumID.
Imports System.Data.SqlClient
Imports System.IO

Namespace DBManagement
  Partial Friend Class DBCreater
    Inherits QuataVik.Core.DBManagement.DBCreaterBase


#Region " SP create scripts methods "

#Region " Fixed Assets System "

    ''' <summary>
    ''' Creates the department add, edit, delete and change-code procedures. Me.connection must
    ''' already be open, since ExecuteNonQuery throws on a closed connection. If one CREATE fails,
    ''' the exception stops the method, so later procedures are not created and earlier ones stay in
    ''' place.
    ''' </summary>
    Protected Sub CreateSPsFADepartment()
      ' The command is disposed at End Using, but the connection it borrows is not closed by that,
      ' so the caller keeps ownership of Me.connection.
      Using cmd As New SqlCommand
        With cmd
          ' Each CREATE PROCEDURE is preceded by DeleteSP with the same name because CREATE fails
          ' when a procedure of that name already exists, which is what makes rerunning the method
          ' possible. This first call comes before Connection is assigned and does not go through
          ' cmd.
          Me.DeleteSP("asp_addFADepartment", Nothing)
          ' The connection is assigned once here; every later CommandText in this With block runs
          ' over it.
          .Connection = Me.connection
          ' Numeric lengths are joined into the text by string concatenation, so "nchar(" & 3 &
          ' ")" becomes nchar(3). Adding code "001" when a row with fCODE "001" exists sets
          ' @Status = 2 and inserts nothing; otherwise the row is inserted and @Status = 1.
          .CommandText = "CREATE PROCEDURE asp_addFADepartment " & _
                          "  @Code nchar(" & 3 & ") " & _
                          ", @Caption nvarchar(" & 50 & ") " & _
                          ", @EmplID int " & _
                          ", @ExpAcc nvarchar(" & 12 & ") " & _
                          ", @ExpAccQW nvarchar(" & 12 & ") " & _
                          ", @Status int OUTPUT " & _
                          "  AS " & _
                          "    IF EXISTS( SELECT * FROM FADEPARTMENTS WHERE fCODE = @Code) " & _
                          "      SET @Status = 2 " & _
                          "    ELSE " & _
                          "      BEGIN " & _
                          "        INSERT INTO FADEPARTMENTS(fCODE, fCAPTION, fEMPLID, fEXPACC, fEXPACCQW) " & _
                          "                           VALUES(@Code, @Caption, @EmplID, @ExpAcc, @ExpAccQW) " & _
                          "        SET @Status = 1 " & _
                          "      END "
          ' ExecuteNonQuery here only defines the procedure on the server; nothing is inserted
          ' until the procedure itself is called.
          .ExecuteNonQuery()
          Me.DeleteSP("asp_editFADepartment", Nothing)
          ' Only one of the two expense accounts changes per call. With @bQW = 0, fEXPACC gets
          ' @Acc and fEXPACCQW keeps its value; with @bQW = 1 (any non-zero bit), fEXPACCQW gets
          ' @Acc and fEXPACC is kept. The row must also match @TS. If fTS differs from the
          ' caller's copy, no row matches and @RowCount comes back 0.
          .CommandText = "CREATE PROCEDURE asp_editFADepartment " & _
                          "  @Code nchar(" & 3 & ") " & _
                          ", @Caption nvarchar(" & 50 & ") " & _
                          ", @EmplID int " & _
                          ", @Acc nvarchar(" & 12 & ") " & _
                          ", @bQW bit " & _
                          ", @TS varbinary(" & 8 & ") " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    UPDATE FADEPARTMENTS " & _
                          "      SET fEXPACC = ( CASE when (@bQW = 0) then  @Acc Else fEXPACC end ) " & _
                          "        , fEXPACCQW =( CASE when (@bQW = 0) then  fEXPACCQW Else @Acc end ) " & _
                          "        , fCAPTION = @Caption, fEMPLID = @EmplID " & _
                          "    WHERE fCODE = @Code AND fTS = @TS " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_deleteFADepartment", Nothing)
          ' Deletes only when both the code and the timestamp match, so @RowCount = 0 means the
          ' row is gone or was changed since it was read.
          .CommandText = "CREATE PROCEDURE asp_deleteFADepartment " & _
                          "  @Code nchar(" & 3 & ") " & _
                          ", @TS varbinary(" & 8 & ") " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    DELETE FROM FADEPARTMENTS " & _
                          "    WHERE fCODE = @Code AND fTS = @TS " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_EditOnlyFADepartmentCode", Nothing)
          ' Renames a department code after checking that @NewCode is free. If @NewCode equals
          ' @OldCode, the row finds itself and @Status = 2. On @Status = 2 the procedure leaves
          ' @RowCount unassigned. @Status = 1 only means the new code was free: if @OldCode/@TS
          ' match nothing, @RowCount is 0 while @Status is still 1, so callers check both outputs.
          .CommandText = "CREATE PROCEDURE asp_EditOnlyFADepartmentCode " & _
                          "  @OldCode nchar(" & 3 & ") " & _
                          ", @NewCode nchar(" & 3 & ") " & _
                          ", @TS varbinary(" & 8 & ") " & _
                          ", @Status int OUTPUT " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    IF EXISTS( SELECT * FROM FADEPARTMENTS WHERE fCODE = @NewCode) " & _
                          "      SET @Status = 2 " & _
                          "    ELSE " & _
                          "      BEGIN " & _
                          "        UPDATE FADEPARTMENTS " & _
                          "          SET fCODE = @NewCode " & _
                          "        WHERE fCODE = @OldCode AND fTS = @TS " & _
                          "        SET @RowCount = @@ROWCOUNT " & _
                          "        SET @Status = 1 " & _
                          "      END "
          .ExecuteNonQuery()
        End With
      End Using
    End Sub

    ''' <summary>
    ''' Creates the add, edit and delete procedures for asset types, following the same
    ''' DeleteSP-then-CREATE sequence on one command.
    ''' </summary>
    Protected Sub CreateSPsFAType()
      Using cmd As New SqlCommand
        With cmd
          Me.DeleteSP("asp_addFAType", Nothing)
          .Connection = Me.connection
          ' The type code is nchar(3) and @FAGroup is nchar(2), the same width as the group code
          ' in asp_addFAGroup. A code already present in FATYPES yields @Status = 2; otherwise the
          ' row is inserted and @Status = 1.
          .CommandText = "CREATE PROCEDURE asp_addFAType " & _
                          "  @Code nchar(" & 3 & ") " & _
                          ", @Caption nvarchar(" & 50 & ") " & _
                          ", @BalAcc nvarchar(" & 12 & ") " & _
                          ", @DepAcc nvarchar(" & 12 & ") " & _
                          ", @Uslife smallint " & _
                          ", @FAGroup nchar(" & 2 & ") " & _
                          ", @Path nvarchar(" & 32 & ") " & _
                          ", @Parent nchar(" & 3 & ") " & _
                          ", @Status int OUTPUT " & _
                          "  AS " & _
                          "    IF EXISTS( SELECT * FROM FATYPES WHERE fCODE = @Code) " & _
                          "      SET @Status = 2 " & _
                          "    ELSE " & _
                          "      BEGIN " & _
                          "        INSERT INTO FATYPES(fCODE, fCAPTION, fBALACC, fDEPACC, fUSLIFE, fFAGROUP, fPATH, fPARENT) " & _
                          "                     VALUES(@Code, @Caption, @BalAcc, @DepAcc, @Uslife, @FAGroup, @Path, @Parent) " & _
                          "        SET @Status = 1 " & _
                          "      END "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_editFAType", Nothing)
          ' Overwrites every column except fCODE, so callers pass the full current record, not
          ' just changed fields. The fCODE plus fTS match makes @RowCount 0 for a stale timestamp.
          .CommandText = "CREATE PROCEDURE asp_editFAType " & _
                          "  @Code nchar(" & 3 & ") " & _
                          ", @Caption nvarchar(" & 50 & ") " & _
                          ", @BalAcc nvarchar(" & 12 & ") " & _
                          ", @DepAcc nvarchar(" & 12 & ") " & _
                          ", @Uslife smallint " & _
                          ", @FAGroup nchar(" & 2 & ") " & _
                          ", @Path nvarchar(" & 32 & ") " & _
                          ", @Parent nchar(" & 3 & ") " & _
                          ", @TS varbinary(" & 8 & ") " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    UPDATE FATYPES " & _
                          "      SET fCAPTION = @Caption, fBALACC = @BalAcc, fDEPACC = @DepAcc " & _
                          "        , fUSLIFE = @Uslife, fFAGROUP = @FAGroup, fPATH = @Path, fPARENT = @Parent " & _
                          "     WHERE fCODE = @Code AND fTS = @TS " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_deleteFAType", Nothing)
          ' Same optimistic rule as the other deletes: code and timestamp must both match for
          ' @RowCount to be 1.
          .CommandText = "CREATE PROCEDURE asp_deleteFAType " & _
                          "  @Code nchar(" & 3 & ") " & _
                          ", @TS varbinary(" & 8 & ") " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    DELETE FROM FATYPES " & _
                          "    WHERE fCODE = @Code AND fTS = @TS " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
        End With
      End Using
    End Sub

    Protected Friend Sub CreateSPsFAGroups()
      Using cmd As New SqlCommand
        With cmd
          Me.DeleteSP("asp_addFAGroup", Nothing)
          .Connection = Me.connection
          ' @DepPercent is smallmoney, so it holds four decimal places. A duplicate fCODE gives
          ' @Status = 2 with no insert.
          .CommandText = "CREATE PROCEDURE asp_addFAGroup " & _
                          "  @Code nchar(" & 2 & ") " & _
                          ", @Caption nvarchar(" & 50 & ") " & _
                          ", @DepPercent smallmoney " & _
                          ", @Status int OUTPUT " & _
                          "  AS " & _
                          "    IF EXISTS( SELECT * FROM FAGROUPS WHERE fCODE = @Code) " & _
                          "      SET @Status = 2 " & _
                          "    ELSE " & _
                          "      BEGIN " & _
                          "        INSERT INTO FAGROUPS(fCODE, fCAPTION, fDEPPERCENT) " & _
                          "                      VALUES(@Code, @Caption, @DepPercent) " & _
                          "        SET @Status = 1 " & _
                          "      END "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_editFAGroup", Nothing)
          ' Only the caption and percent are updated; the code is the lookup key and cannot be
          ' changed by this procedure.
          .CommandText = "CREATE PROCEDURE asp_editFAGroup " & _
                          "  @Code nchar(" & 2 & ") " & _
                          ", @Caption nvarchar(" & 50 & ") " & _
                          ", @DepPercent smallmoney " & _
                          ", @TS varbinary(" & 8 & ") " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    UPDATE FAGROUPS " & _
                          "      SET fCAPTION = @Caption, fDEPPERCENT = @DepPercent " & _
                          "    WHERE fCODE = @Code AND fTS = @TS " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_deleteFAGroup", Nothing)
          ' Deletes a group only when @Code and @TS both match, so @RowCount is 0 when the row is
          ' missing or has a different fTS.
          .CommandText = "CREATE PROCEDURE asp_deleteFAGroup " & _
                          "  @Code nchar(" & 2 & ") " & _
                          ", @TS varbinary(" & 8 & ") " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    DELETE FROM FAGROUPS " & _
                          "    WHERE fCODE = @Code AND fTS = @TS " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
        End With
      End Using
    End Sub

    ''' <summary>
    ''' Creates procedures for FAINITVALUES, whose rows are keyed by the pair of code and year, not
    ''' by code alone.
    ''' </summary>
    Protected Friend Sub CreateSPsFAINITVALUES()
      Using cmd As New SqlCommand
        With cmd
          Me.DeleteSP("asp_addFAInitValue", Nothing)
          .Connection = Me.connection
          ' The duplicate check uses both columns. Code "01" for year 2020 and code "01" for year
          ' 2021 can coexist, but a second "01"/2020 returns @Status = 2.
          .CommandText = "CREATE PROCEDURE asp_addFAInitValue " & _
                          "  @CODE nchar(" & 2 & ") " & _
                          ", @YEAR smallint " & _
                          ", @SUMM money " & _
                          ", @Status int OUTPUT " & _
                          "  AS " & _
                          "    IF EXISTS( SELECT * FROM FAINITVALUES WHERE fCODE = @CODE AND fYEAR = @YEAR ) " & _
                          "      SET @Status = 2 " & _
                          "    ELSE " & _
                          "      BEGIN " & _
                          "        INSERT INTO FAINITVALUES(fCODE, fYEAR, fSUMM) " & _
                          "                          VALUES(@CODE, @YEAR, @SUMM) " & _
                          "        SET @Status = 1 " & _
                          "      END "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_editFAInitValue", Nothing)
          ' Only fSUMM changes. Code, year and timestamp must all match; otherwise @RowCount is 0.
          .CommandText = "CREATE PROCEDURE asp_editFAInitValue " & _
                          "  @CODE nchar(" & 2 & ") " & _
                          ", @YEAR smallint " & _
                          ", @SUMM money " & _
                          ", @TS varbinary(" & 8 & ") " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    UPDATE FAINITVALUES SET fSUMM = @SUMM " & _
                          "    WHERE fCODE = @CODE AND fYEAR = @YEAR AND fTS = @TS " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_deleteFAInitValue", Nothing)
          ' As with the edit, the row is removed only when code, year and fTS all match, and
          ' @RowCount reports whether that happened.
          .CommandText = "CREATE PROCEDURE asp_deleteFAInitValue " & _
                          "  @CODE nchar(" & 2 & ") " & _
                          ", @YEAR smallint " & _
                          ", @TS varbinary(" & 8 & ") " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    DELETE FROM FAINITVALUES " & _
                          "    WHERE fCODE = @CODE AND fYEAR = @YEAR AND fTS = @TS " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
        End With
      End Using
    End Sub

    Protected Sub CreateSPsFAOperations()
      Using cmd As New SqlCommand
        With cmd
          Me.DeleteSP("asp_addFAOperation", Nothing)
          .Connection = Me.connection
          ' No duplicate check and no @Status here: every call inserts a row. @OpID is filled from
          ' @@IDENTITY, the last identity value produced in the session, and callers pass it on to
          ' asp_addFAMoveList.
          .CommandText = "CREATE PROCEDURE asp_addFAOperation " & _
                          "  @ISN uniqueidentifier " & _
                          ", @Date smalldatetime " & _
                          ", @OrderNum int " & _
                          ", @Op char(" & 3 & ") " & _
                          ", @OpIndex tinyint " & _
                          ", @DepartOut nchar(" & 3 & ") " & _
                          ", @DepartIn nchar(" & 3 & ") " & _
                          ", @EmplIDRespOut int " & _
                          ", @EmplIDRespIn int " & _
                          ", @OpID bigint OUTPUT " & _
                          "  AS " & _
                          "    INSERT INTO FAOPERATIONS(fISN, fDATE, fORDERNUM, fOP, fOPINDEX " & _
                          "                           , fDEPARTOUT, fDEPARTIN " & _
                          "                           , fEMPLIDRESPOUT, fEMPLIDRESPIN) " & _
                          "                      VALUES(@ISN, @Date, @OrderNum, @Op, @OpIndex " & _
                          "                           , @DepartOut, @DepartIn " & _
                          "                           , @EmplIDRespOut, @EmplIDRespIn) " & _
                          "    SET @OpID = @@IDENTITY "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_editFAOperation", Nothing)
          ' Rows are located by @ISN and @Op with no timestamp check. fOP and fOPINDEX are not
          ' changed. @RowCount counts every row under that document with that operation code,
          ' which can be more than one.
          .CommandText = "CREATE PROCEDURE asp_editFAOperation " & _
                          "  @ISN uniqueidentifier " & _
                          ", @Date smalldatetime " & _
                          ", @OrderNum int " & _
                          ", @Op char(" & 3 & ") " & _
                          ", @DepartOut nchar(" & 3 & ") " & _
                          ", @DepartIn nchar(" & 3 & ") " & _
                          ", @EmplIDRespOut int " & _
                          ", @EmplIDRespIn int " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    UPDATE FAOPERATIONS " & _
                          "      SET fDATE = @Date " & _
                          "        , fORDERNUM = @OrderNum " & _
                          "        , fDEPARTOUT = @DepartOut " & _
                          "        , fDEPARTIN  = @DepartIn " & _
                          "        , fEMPLIDRESPOUT = @EmplIDRespOut " & _
                          "        , fEMPLIDRESPIN  = @EmplIDRespIn " & _
                          "    WHERE fISN = @ISN AND fOP = @Op " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_LoadFAOperation", Nothing)
          ' Returns all operations of one document sorted by fOPINDEX, including fOPID so each row
          ' can be linked to its move list.
          .CommandText = "CREATE PROCEDURE asp_LoadFAOperation " & _
                          "  @ISN uniqueidentifier " & _
                          "  AS" & _
                          "  SELECT " & _
                          "  fOPID, fDATE, fORDERNUM, fOP, fOPINDEX " & _
                          ", fDEPARTOUT, fDEPARTIN " & _
                          ", fEMPLIDRESPOUT, fEMPLIDRESPIN " & _
                          " FROM FAOPERATIONS " & _
                          " WHERE fISN = @ISN " & _
                          " ORDER BY fOPINDEX "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_deleteFAOperation", Nothing)
          ' Needs both @ISN and @OpID, so an operation id from another document deletes nothing
          ' and @RowCount is 0. Rows in FAMOVELIST for that operation are not touched here;
          ' asp_deleteFAMoveListByOpID removes them.
          .CommandText = "CREATE PROCEDURE asp_deleteFAOperation " & _
                          "  @ISN uniqueidentifier " & _
                          ", @OpID bigint " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    DELETE FROM FAOPERATIONS " & _
                          "    WHERE fISN = @ISN AND fOPID = @OpID " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
        End With
      End Using
    End Sub

    ''' <summary>
    ''' Creates the inventory-number procedures. A record is found by fBASE when edited, but by the
    ''' numeric fINVNUMID when its code is changed or it is deleted.
    ''' </summary>
    Protected Sub CreateSPsFAInvNum()
      Using cmd As New SqlCommand
        With cmd
          Me.DeleteSP("asp_addFAInvNum", Nothing)
          .Connection = Me.connection
          ' A duplicate fINVNUMCODE sets @Status = 2 and leaves @InvNumID unassigned. On insert,
          ' @Status = 1 and @InvNumID receives the identity through @@IDENTITY, which the
          ' move-list procedures take as @InvNumID.
          .CommandText = "CREATE PROCEDURE asp_addFAInvNum " & _
                          "  @InvNumCode nvarchar(" & 12 & ") " & _
                          ", @Card nvarchar(" & 8 & ") " & _
                          ", @Caption nvarchar(" & 255 & ") " & _
                          ", @FullCaption nvarchar(" & 255 & ") " & _
                          ", @Type nchar(" & 3 & ") " & _
                          ", @Group nchar(" & 2 & ") " & _
                          ", @DateIn smalldatetime " & _
                          ", @Maker nvarchar(" & 50 & ") " & _
                          ", @VATType char(1) " & _
                          ", @PurchaseMode char(1) " & _
                          ", @MakeYear smallint " & _
                          ", @SerialNum nvarchar(" & 20 & ") " & _
                          ", @Passport nvarchar(" & 25 & ") " & _
                          ", @Brand nvarchar(" & 20 & ") " & _
                          ", @ExpDate smalldatetime " & _
                          ", @PartAcc nvarchar(" & 12 & ") " & _
                          ", @Base uniqueidentifier " & _
                          ", @Status int OUTPUT " & _
                          ", @InvNumID int OUTPUT " & _
                          "  AS " & _
                          "    IF EXISTS( SELECT * FROM FAINVNUM WHERE fINVNUMCODE = @InvNumCode) " & _
                          "      SET @Status = 2 " & _
                          "    ELSE " & _
                          "      BEGIN " & _
                          "        INSERT INTO FAINVNUM(fINVNUMCODE, fCARD, fCAPTION, fFULLCAPTION, fTYPE " & _
                          "                           , fGROUP, fDATEIN, fMAKER, fVATTYPE, fPURCHASEMODE, fMAKEYEAR " & _
                          "                           , fSERIALNUM, fPASSPORT, fBRAND " & _
                          "                           , fEXPDATE, fPARTACC, fBASE) " & _
                          "                      VALUES(@InvNumCode, @Card, @Caption, @FullCaption, @Type " & _
                          "                           , @Group, @DateIn, @Maker, @VATType, @PurchaseMode, @MakeYear " & _
                          "                           , @SerialNum, @Passport, @Brand " & _
                          "                           , @ExpDate, @PartAcc, @Base) " & _
                          "        SET @Status = 1 " & _
                          "        SET @InvNumID = @@IDENTITY " & _
                          "      END "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_editFAInvNum", Nothing)
          ' Updates every descriptive column for rows whose fBASE equals @Base, with no timestamp
          ' check. fINVNUMCODE is left out; asp_EditOnlyInvNumCode is the only procedure here that
          ' changes it, because that path checks for duplicates.
          .CommandText = "CREATE PROCEDURE asp_editFAInvNum " & _
                          "  @Base uniqueidentifier " & _
                          ", @Card nvarchar(" & 8 & ") " & _
                          ", @Caption nvarchar(" & 255 & ") " & _
                          ", @FullCaption nvarchar(" & 255 & ") " & _
                          ", @Type nchar(" & 3 & ") " & _
                          ", @Group nchar(" & 2 & ") " & _
                          ", @DateIn smalldatetime " & _
                          ", @Maker nvarchar(" & 50 & ") " & _
                          ", @VATType char(1) " & _
                          ", @PurchaseMode char(1) " & _
                          ", @MakeYear smallint " & _
                          ", @SerialNum nvarchar(" & 20 & ") " & _
                          ", @Passport nvarchar(" & 25 & ") " & _
                          ", @Brand nvarchar(" & 20 & ") " & _
                          ", @ExpDate smalldatetime " & _
                          ", @PartAcc nvarchar(" & 12 & ") " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    UPDATE FAINVNUM " & _
                          "      SET fCARD = @Card, fCAPTION = @Caption, fFULLCAPTION = @FullCaption, fTYPE = @Type " & _
                          "        , fMAKER = @Maker, fVATTYPE = @VATType, fMAKEYEAR = @MakeYear " & _
                          "        , fDATEIN = @DateIn, fEXPDATE = @ExpDate, fGROUP = @Group " & _
                          "        , fSERIALNUM = @SerialNum, fPASSPORT = @Passport, fBRAND = @Brand " & _
                          "        , fPARTACC = @PartAcc, fPURCHASEMODE = @PurchaseMode " & _
                          "     WHERE fBASE = @Base " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_EditOnlyInvNumCode", Nothing)
          ' If @NewInvNumCode is already used, including by this same record, @Status = 2 and
          ' @RowCount is not assigned. Otherwise @Status = 1, and @RowCount is 0 when @InvNumID
          ' matches no row.
          .CommandText = "CREATE PROCEDURE asp_EditOnlyInvNumCode " & _
                          "  @InvNumID int " & _
                          ", @NewInvNumCode nvarchar(" & 12 & ") " & _
                          ", @Status int OUTPUT " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    IF EXISTS( SELECT * FROM FAINVNUM " & _
                          "          WHERE fINVNUMCODE = @NewInvNumCode) " & _
                          "      SET @Status = 2 " & _
                          "    ELSE " & _
                          "      BEGIN " & _
                          "        UPDATE FAINVNUM " & _
                          "          SET fINVNUMCODE = @NewInvNumCode " & _
                          "        WHERE fINVNUMID = @InvNumID " & _
                          "        SET @RowCount = @@ROWCOUNT " & _
                          "        SET @Status = 1 " & _
                          "      END "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_deleteFAInvNum", Nothing)
          ' Deletes by numeric id only, without a timestamp, so any caller with the id removes the
          ' row regardless of later edits.
          .CommandText = "CREATE PROCEDURE asp_deleteFAInvNum " & _
                          "  @InvNumID int " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    DELETE FROM FAINVNUM " & _
                          "    WHERE fINVNUMID = @InvNumID " & _
                          "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
        End With
      End Using
    End Sub

    ''' <summary>
    ''' Creates the move-list procedures that link an operation (fOPID) to inventory numbers
    ''' (fINVNUMID). Each row carries current accounts and default income-side accounts.
    ''' </summary>
    Protected Sub CreateSPsFAMoveList()
      Using cmd As New SqlCommand
        With cmd
          Me.DeleteSP("asp_addFAMoveList", Nothing)
          .Connection = Me.connection
          ' Inserts unconditionally and returns no output, so adding the same @OpID/@InvNumID pair
          ' twice produces two rows. Later edits and pair deletes then affect both.
          .CommandText = "CREATE PROCEDURE asp_addFAMoveList " & _
                          "  @OpID bigint " & _
                          ", @InvNumID int " & _
                          ", @RowNum int " & _
                          ", @BalAcc nvarchar(" & 12 & ") " & _
                          ", @DepAcc nvarchar(" & 12 & ") " & _
                          ", @ExpAcc nvarchar(" & 12 & ") " & _
                          ", @DefIncBalAcc nvarchar(" & 12 & ") " & _
                          ", @DefIncDepAcc nvarchar(" & 12 & ") " & _
                          ", @DefIncExpAcc nvarchar(" & 12 & ") " & _
                          "  AS " & _
                          "        INSERT INTO FAMOVELIST(fOPID, fINVNUMID, fROWNUM " & _
                          "                             , fBALACC, fDEPACC, fEXPACC, fDEFINCBALACC, fDEFINCDEPACC, fDEFINCEXPACC) " & _
                          "                        VALUES(@OpID, @InvNumID, @RowNum " & _
                          "                             , @BalAcc, @DepAcc, @ExpAcc, @DefIncBalAcc, @DefIncDepAcc, @DefIncExpAcc) "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_LoadFAMoveList", Nothing)
          ' The INNER JOIN drops move-list rows whose fINVNUMID has no FAINVNUM row.
          ' FAINVNUM.fCAPTION is renamed fINVNUMCAPTION so it is read as a separate column; rows
          ' come back in fROWNUM order.
          .CommandText = "CREATE PROCEDURE asp_LoadFAMoveList " & _
                              "  @OpID bigint " & _
                              "  AS" & _
                              "  SELECT " & _
                              "  fOPID, FAMOVELIST.fINVNUMID, fROWNUM " & _
                              ", fBALACC, fDEPACC, fEXPACC, fDEFINCBALACC, fDEFINCDEPACC, fDEFINCEXPACC " & _
                              ", FAINVNUM.fINVNUMCODE, FAINVNUM.fCAPTION AS fINVNUMCAPTION " & _
                              " FROM FAMOVELIST " & _
                              "   INNER JOIN FAINVNUM " & _
                              "           ON (FAINVNUM.fINVNUMID = FAMOVELIST.fINVNUMID) " & _
                              " WHERE fOPID = @OpID " & _
                              " ORDER BY fROWNUM "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_editFAMoveList", Nothing)
          ' The status sense is the reverse of the add procedures: @Status = 2 means the
          ' @OpID/@InvNumID pair does not exist, and @RowCount is then unassigned. fROWNUM is not
          ' updated, so row order set by the insert is kept.
          .CommandText = "CREATE PROCEDURE asp_editFAMoveList " & _
                          "  @OpID bigint " & _
                          ", @InvNumID int " & _
                          ", @BalAcc nvarchar(" & 12 & ") " & _
                          ", @DepAcc nvarchar(" & 12 & ") " & _
                          ", @ExpAcc nvarchar(" & 12 & ") " & _
                          ", @DefIncBalAcc nvarchar(" & 12 & ") " & _
                          ", @DefIncDepAcc nvarchar(" & 12 & ") " & _
                          ", @DefIncExpAcc nvarchar(" & 12 & ") " & _
                          ", @Status int OUTPUT " & _
                          ", @RowCount int OUTPUT " & _
                          "  AS " & _
                          "    IF NOT EXISTS( SELECT * FROM FAMOVELIST " & _
                          "          WHERE fOPID = @OpID AND fINVNUMID = @InvNumID) " & _
                          "      SET @Status = 2 " & _
                          "    ELSE " & _
                          "      BEGIN " & _
                          "        UPDATE FAMOVELIST " & _
                          "          SET fBALACC = @BalAcc " & _
                          "            , fDEPACC = @DepAcc " & _
                          "            , fEXPACC = @ExpAcc " & _
                          "            , fDEFINCBALACC = @DefIncBalAcc " & _
                          "            , fDEFINCDEPACC = @DefIncDepAcc " & _
                          "            , fDEFINCEXPACC = @DefIncExpAcc " & _
                          "        WHERE fOPID = @OpID And fINVNUMID = @InvNumID " & _
                          "        Set @RowCount = @@ROWCOUNT " & _
                          "        Set @Status = 1 " & _
                          "      End "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_deleteFAMoveListByOpID", Nothing)
          ' Removes every move-list row of an operation; @RowCount gives how many were deleted,
          ' and 0 is returned for an operation with no rows.
          .CommandText = "CREATE PROCEDURE asp_deleteFAMoveListByOpID " & _
                              "  @OpID bigint " & _
                              ", @RowCount int OUTPUT " & _
                              "  As " & _
                              "    DELETE FROM FAMOVELIST " & _
                              "    WHERE fOPID = @OpID " & _
                              "    Set @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
          Me.DeleteSP("asp_deleteFAMoveListByInvNumID", Nothing)
          ' Removes only the rows for one inventory number within one operation. Other operations
          ' that reference the same @InvNumID are unaffected.
          .CommandText = "CREATE PROCEDURE asp_deleteFAMoveListByInvNumID " & _
                              "  @OpID bigint " & _
                              ", @InvNumID int " & _
                              ", @RowCount int OUTPUT " & _
                              "  As " & _
                              "    DELETE FROM FAMOVELIST " & _
                              "    WHERE fOPID = @OpID And fINVNUMID = @InvNumID " & _
                              "    Set @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()
        End With
      End Using
    End Sub

#End Region


#End Region ' SP create scripts methods

  End Class

End Namespace
