' Creates the stored procedures that add, edit, delete and re-key quantity units, materials,
' partner item mappings, material groups, material sets and price-list entries. Each of the six
' Protected Subs owns one SqlCommand, reuses it for several CREATE PROCEDURE batches on the shared
' connection, and sends each batch on its own with ExecuteNonQuery. Before each CREATE it calls
' DeleteSP with the same procedure name. The generated procedures follow a common pattern. Inserts
' and key changes first test for a duplicate key, leaving @Status at 2 without writing or setting
' it to 1 after writing. Edits and deletes only touch a row whose fTS equals the value the caller
' passes in, and report the rows affected through @RowCount.
Option Strict On
Imports QuataVik.Core.DBManagement
Imports System.Data.SqlClient

Namespace DBManagement

    Partial Friend Class DBCreater
        Inherits DBCreaterBase

#Region "Create SPs"

        ''' <summary>
        ''' Builds the four procedures for the QNTUNIT table, which is keyed by the three-character
        ''' fCODE: add, edit, delete, and a separate procedure that changes only the code.
        ''' </summary>
        Protected Sub CreateSPsQntUnit()
            ' The single command is disposed by Using once all four CREATE batches have run. If
            ' any ExecuteNonQuery throws, the procedures after it are not created.
            Using command As New SqlClient.SqlCommand
                With command
                    ' CREATE PROCEDURE raises an error when the name is already taken, so each
                    ' CREATE in this file is preceded by a DeleteSP call for the same name. Here
                    ' that call happens before the command's connection is assigned, so it does
                    ' not depend on this command.
                    DeleteSP("asp_addQntUnit", Nothing)
                    ' The connection is set once and kept for every later CommandText on this
                    ' command. Only the text is replaced between batches.
                    .Connection = connection
                    ' The size literals are joined as text, so "nchar(" & 3 & ")" becomes nchar(3)
                    ' in the generated SQL. Changing a number here changes the parameter size the
                    ' procedure accepts. @Status is 2 when the code already exists, and nothing is
                    ' inserted. It is 1 after the insert.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addQntUnit " & _
                        "  @Code nchar(" & 3 & ") " & _
                        ", @Caption nvarchar(" & 50 & ") " & _
                        ", @Brief nchar(" & 6 & ") " & _
                        ", @Fraction bit " & _
                        ", @UnitID smallint " & _
                        ", @Status int OUTPUT  " & _
                        " As " & _
                        "    If EXISTS( Select * FROM QNTUNIT WHERE fCODE = @Code) " & _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        INSERT INTO QNTUNIT(fCODE, fCAPTION, fBRIEF, fFRACTION, fUNITID) " & _
                        "                     VALUES(@Code, @Caption, @Brief, @Fraction, @UnitID) " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    ' CREATE PROCEDURE has to be the only statement in its batch. Running each
                    ' CommandText separately keeps every procedure definition in its own batch.
                    .ExecuteNonQuery()

                    ' The edit matches both the code and the caller's fTS. If another writer has
                    ' changed fTS since the caller read the row, no row matches, @RowCount returns
                    ' 0 and nothing is changed. The code itself is not updated here.
                    DeleteSP("asp_editQntUnit", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_editQntUnit " & _
                        "  @Code nchar(" & 3 & ") " & _
                        ", @Caption nvarchar(" & 50 & ") " & _
                        ", @Brief nchar(" & 6 & ") " & _
                        ", @Fraction bit " & _
                        ", @UnitID smallint " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    UPDATE QNTUNIT " & _
                        "      Set fCAPTION = @Caption " & _
                        "        , fBRIEF = @Brief " & _
                        "        , fFRACTION = @Fraction " & _
                        "        , fUNITID = @UnitID " & _
                        "    WHERE fCODE = @Code And fTS = @TS " & _
                        "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    ' Deletion uses the same code-plus-fTS match. @RowCount is 1 when the row was
                    ' removed and 0 when the code is absent or fTS differs.
                    DeleteSP("asp_deleteQntUnit", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteQntUnit " & _
                        "  @Code nchar(" & 3 & ") " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    DELETE FROM QNTUNIT " & _
                        "    WHERE fCODE = @Code And fTS = @TS " & _
                        "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    ' Renaming first checks that @NewCode is free. If it is, @Status is set to 1
                    ' even when the fTS check then matches no row. The caller must read @RowCount
                    ' too: Status 1 with RowCount 0 means nothing was renamed.
                    DeleteSP("asp_EditOnlyQntUnitCode", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_EditOnlyQntUnitCode " & _
                        "  @OldCode nchar(" & 3 & ") " & _
                        ", @NewCode nchar(" & 3 & ") " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @Status int OUTPUT " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    If EXISTS( Select * FROM QNTUNIT WHERE fCODE = @NewCode) " & _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        UPDATE QNTUNIT " & _
                        "          Set fCODE = @NewCode " & _
                        "        WHERE fCODE = @OldCode And fTS = @TS " & _
                        "        Set @RowCount = @@ROWCOUNT " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds the procedures for MATERIALS rows. Rows are identified by the numeric fMTID for
        ''' edit and delete, while fMTCODE is the unique code checked on insert and on code change.
        ''' </summary>
        Protected Sub CreateSPsMaterials()
            Using command As New SqlClient.SqlCommand
                With command
                    DeleteSP("asp_addMT", Nothing)
                    .Connection = connection
                    ' The insert maps parameters to columns by position in the VALUES list, not by
                    ' parameter order: @B2BExported goes to fEXPORTEDB2B, which comes before
                    ' @ExpMethod. If a column is added, both lists must be extended at the same
                    ' position. @TS, @Status and @MTID are outputs. On a duplicate fMTCODE, only
                    ' @Status is assigned, with the value 2.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMT " & _
                        "  @MTCode nvarchar(" & 20 & ") " & _
                        ", @Caption nvarchar(" & 200 & ") " & _
                        ", @FullCaption nvarchar(" & 255 & ") " & _
                        ", @Unit nchar(" & 3 & ") " & _
                        ", @Group nchar(" & 5 & ") " & _
                        ", @CPACode nvarchar(" & 10 & ") " & _
                        ", @Acc nvarchar(" & 12 & ") " & _
                        ", @ExpMethod Char(1) " & _
                        ", @Descr nvarchar(" & 255 & ") " & _
                        ", @BarCode nvarchar(" & 20 & ") " & _
                        ", @ExternalCode nvarchar(" & 20 & ") " & _
                        ", @VAT bit " & _
                        ", @MinQTY money " & _
                        ", @MaxQTY money " & _
                        ", @Coeff smallmoney " & _
                        ", @EcoFeeRate smallmoney " & _
                        ", @B2BExported bit " & _
                        ", @TS varbinary(" & 8 & ") OUTPUT " & _
                        ", @Status int OUTPUT " & _
                        ", @MTID int OUTPUT " & _
                        ", @BODY nvarchar(" & 3000 & ") " & _
                        ", @MTSaleIncomeAcc nvarchar(" & 12 & ") " & _
                        ", @MTRetailSaleIncomeAcc nvarchar(" & 12 & ") " & _
                        ", @MTSaleExpenseAcc nvarchar(" & 12 & ") " & _
                        "  As " & _
                        "    If EXISTS( Select * FROM MATERIALS WHERE fMTCODE = @MTCode) " & _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        Declare @T table(fTS varbinary(" & 8 & ")) " & _
                        "        INSERT INTO MATERIALS(fMTCODE, fCAPTION, fFULLCAPTION, fUNIT " & _
                        "                            , fGROUP, fCPACODE, fACC, fEXPORTEDB2B, fEXPMETHOD " & _
                        "                            , fDESCR, fBARCODE, fEXTERNALCODE, fVAT, fMINQTY, fMAXQTY, fCOEFF, fECOFEERATE, fBODY " & _
                        "                           , fINCOMEACC, fRETAILINCOMEACC, fEXPENSEACC) " & _
                        "                       OUTPUT inserted.fTS INTO @T " & _
                        "                       VALUES(@MTCode, @Caption, @FullCaption, @Unit " & _
                        "                            , @Group, @CPACode, @Acc, @B2BExported, @ExpMethod " & _
                        "                            , @Descr, @BarCode, @ExternalCode, @VAT, @MinQTY, @MaxQTY, @Coeff, @EcoFeeRate, @BODY " & _
                        "                            , @MTSaleIncomeAcc, @MTRetailSaleIncomeAcc, @MTSaleExpenseAcc) " & _
                        "        Set @TS = (Select fTS FROM @T) " & _
                        "        Set @Status = 1 " & _
                        "        Set @MTID = @@IDENTITY " & _
                        "      End "
                    .ExecuteNonQuery()

                    ' Updates every descriptive and account column of a material found by fMTID,
                    ' as long as @TSI still matches fTS. The row's fMTCODE is left unchanged.
                    DeleteSP("asp_editMT", Nothing)
                    ' The updated row's fTS is captured in @T and returned as @TSO. When no row
                    ' matches, @T stays empty, the subquery yields NULL, @TSO comes back NULL and
                    ' @RowCount is 0. A caller can use either output to detect a conflicting
                    ' change.
                    .CommandText = _
                        "CREATE PROCEDURE asp_editMT " & _
                        "  @MTID int " & _
                        ", @Caption nvarchar(" & 200 & ") " & _
                        ", @FullCaption nvarchar(" & 255 & ") " & _
                        ", @Unit nchar(" & 3 & ") " & _
                        ", @Group nchar(" & 5 & ") " & _
                        ", @CPACode nvarchar(" & 10 & ") " & _
                        ", @Acc nvarchar(" & 12 & ") " & _
                        ", @ExpMethod Char(1) " & _
                        ", @Descr nvarchar(" & 255 & ") " & _
                        ", @BarCode nvarchar(" & 20 & ") " & _
                        ", @ExternalCode nvarchar(" & 20 & ") " & _
                        ", @VAT bit " & _
                        ", @MinQTY money " & _
                        ", @Coeff smallmoney " & _
                        ", @EcoFeeRate smallmoney " & _
                        ", @MaxQTY money " & _
                        ", @BODY nvarchar(" & 3000 & ") " & _
                        ", @MTSaleIncomeAcc nvarchar(" & 12 & ") " & _
                        ", @MTRetailSaleIncomeAcc nvarchar(" & 12 & ") " & _
                        ", @MTSaleExpenseAcc nvarchar(" & 12 & ") " & _
                        ", @TSI varbinary(" & 8 & ") " & _
                        ", @TSO varbinary(" & 8 & ") OUTPUT " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    Declare @T table(fTS varbinary(" & 8 & ")) " & _
                        "    UPDATE MATERIALS " & _
                        "      Set fCAPTION = @Caption " & _
                        "        , fFULLCAPTION = @FullCaption " & _
                        "        , fUNIT = @Unit " & _
                        "        , fGROUP = @Group " & _
                        "        , fCPACODE = @CPACode " & _
                        "        , fACC = @Acc " & _
                        "        , fEXPMETHOD = @ExpMethod " & _
                        "        , fDESCR = @Descr " & _
                        "        , fBARCODE = @BarCode " & _
                        "        , fEXTERNALCODE = @ExternalCode " & _
                        "        , fVAT = @VAT " & _
                        "        , fMINQTY = @MinQTY " & _
                        "        , fMAXQTY = @MaxQTY " & _
                        "        , fCOEFF = @Coeff " & _
                        "        , fECOFEERATE = @EcoFeeRate " & _
                        "        , fBODY = @BODY " & _
                        "        , fINCOMEACC = @MTSaleIncomeAcc " & _
                        "        , fRETAILINCOMEACC = @MTRetailSaleIncomeAcc " & _
                        "        , fEXPENSEACC = @MTSaleExpenseAcc " & _
                        "    OUTPUT inserted.fTS INTO @T " & _
                        "    WHERE fMTID = @MTID And fTS = @TSI " & _
                        "    Set @RowCount = @@ROWCOUNT " & _
                        "    Set @TSO = (Select fTS FROM @T) "
                    .ExecuteNonQuery()

                    ' Changes only fMTCODE. It first rejects a code already used by any material,
                    ' including the same row, so resubmitting the unchanged code returns @Status
                    ' 2. @Status 1 still needs @RowCount 1 to confirm that the fTS check passed.
                    DeleteSP("asp_EditOnlyMTCode", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_EditOnlyMTCode " & _
                        "  @MTID int " & _
                        ", @NewMTCode nvarchar(" & 20 & ") " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @Status int OUTPUT " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    If EXISTS( Select * FROM MATERIALS WHERE fMTCODE = @NewMTCode) " & _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        UPDATE MATERIALS " & _
                        "          Set fMTCODE = @NewMTCode " & _
                        "        WHERE fMTID = @MTID And fTS = @TS " & _
                        "        Set @RowCount = @@ROWCOUNT " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    .ExecuteNonQuery()

                    ' Sets only the fEXPORTEDB2B flag. This procedure has no @RowCount. A stale
                    ' @TSI leaves @T empty, so @TSO returns NULL, and that is the caller's only
                    ' sign that nothing was updated.
                    DeleteSP("asp_EditB2BData", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_EditB2BData " & _
                        "  @MTID int " & _
                        ", @B2BExported bit " & _
                        ", @TSI varbinary(" & 8 & ") " & _
                        ", @TSO varbinary(" & 8 & ") OUTPUT  " & _
                        "As " & _
                        "    Declare @T table(fTS varbinary(" & 8 & ")) " & _
                        "    UPDATE MATERIALS " & _
                        "      Set fEXPORTEDB2B = @B2BExported " & _
                        "      OUTPUT inserted.fTS INTO @T " & _
                        "      WHERE fMTID = @MTID And fTS = @TSI " & _
                        "    Set @TSO = (Select fTS FROM @T) "
                    .ExecuteNonQuery()

                    ' Removes the material whose fMTID and fTS both match. @RowCount reports
                    ' whether it was deleted.
                    DeleteSP("asp_deleteMT", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMT " & _
                        "  @MTID int " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    DELETE FROM MATERIALS " & _
                        "    WHERE fMTID = @MTID And fTS = @TS " & _
                        "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds the procedures for PARTNERSMT rows, which link a partner's own item code and unit
        ''' to an item. The duplicate check treats fPARTID, fPARTITEMCODE and fPARTITEMUNIT together
        ''' as the key.
        ''' </summary>
        Protected Sub CreateSPsPartnersMT()
            Using command As New SqlClient.SqlCommand
                With command
                    DeleteSP("asp_addPartnerMT", Nothing)
                    .Connection = connection
                    ' The procedure text is built in pieces with &=. Every fragment begins or ends
                    ' with spaces so the joined words stay separate, for example " As " followed
                    ' by "    If EXISTS". A fragment trimmed of that padding could merge two words
                    ' into one token.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addPartnerMT " & _
                        "  @PartID  int " & _
                        ", @Type Char(1) " & _
                        ", @PartItemCode nvarchar(" & 60 & ") " & _
                        ", @PartItemCaption nvarchar(" & 150 & ") " & _
                        ", @PartItemUnit nchar(" & 3 & ") " & _
                        ", @PartItemUnitID smallint " & _
                        ", @PartItemUnitName nvarchar(" & 50 & ") " & _
                        ", @Coeff smallmoney " & _
                        ", @ItemID int " & _
                        ", @Status int OUTPUT  " & _
                        " As "
                    ' A mapping is a duplicate only when partner, item code and unit all match an
                    ' existing row. The same partner code with a different unit is allowed.
                    .CommandText &= _
                        "    If EXISTS( Select * FROM PARTNERSMT " & _
                        "               WHERE fPARTID = @PartID " & _
                        "                 And fPARTITEMCODE = @PartItemCode And fPARTITEMUNIT = @PartItemUnit ) "
                    ' @Status 2 means the mapping already exists and nothing was inserted. 1 means
                    ' the row was added.
                    .CommandText &= _
                        "       Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        INSERT INTO PARTNERSMT (fPARTID, fTYPE, fPARTITEMCODE, fPARTITEMCAPTION " & _
                        "            , fPARTITEMUNIT, fPARTITEMUNITID, fPARTITEMUNITNAME, fCOEFF, fITEMID) " & _
                        "                         VALUES(@PartID, @Type, @PartItemCode, @PartItemCaption " & _
                        "                   , @PartItemUnit, @PartItemUnitID, @PartItemUnitName, @Coeff, @ItemID) " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    .ExecuteNonQuery()

                    ' Can change any key part of the mapping, so it takes the old and new partner,
                    ' code and unit side by side. It also takes both a new and an old unit name.
                    DeleteSP("asp_editPartnerMT", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_editPartnerMT " & _
                        "  @PartID int " & _
                        ", @OldPartID int " & _
                        ", @Type Char(1) " & _
                        ", @PartItemCode nvarchar(" & 60 & ") " & _
                        ", @OldPartItemCode nvarchar(" & 60 & ") " & _
                        ", @PartItemCaption nvarchar(" & 150 & ") " & _
                        ", @PartItemUnit nchar(" & 3 & ") " & _
                        ", @OldPartItemUnit nchar(" & 3 & ") " & _
                        ", @PartItemUnitID smallint " & _
                        ", @PartItemUnitName nvarchar(" & 50 & ") " & _
                        ", @OldPartItemUnitName nvarchar(" & 50 & ") " & _
                        ", @Coeff smallmoney " & _
                        ", @ItemID int " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @Status int OUTPUT " & _
                        ", @RowCount int OUTPUT  " & _
                        " As "
                    ' The extra OR condition counts a match as a conflict only when some key part
                    ' actually changes. For example, if only the caption is edited, all three
                    ' pairs are equal, every <> is false, EXISTS is false and the update proceeds.
                    ' If the code changes to one already used by that partner and unit, @Status
                    ' becomes 2.
                    .CommandText &= _
                        "    If EXISTS( Select * FROM PARTNERSMT " & _
                        "               WHERE fPARTID = @PartID " & _
                        "                 And fPARTITEMCODE = @PartItemCode And fPARTITEMUNIT = @PartItemUnit " & _
                        "                 And (@PartID <> @OldPartID Or @PartItemCode <> @OldPartItemCode " & _
                        "                      Or @PartItemUnit <> @OldPartItemUnit )) "
                    ' The WHERE clause selects rows only by @OldPartID and fTS. Which rows are
                    ' updated depends on the fTS values those rows hold. @RowCount returns how
                    ' many rows the UPDATE touched, and @Status 1 is set whatever that count is.
                    .CommandText &= _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        UPDATE PARTNERSMT " & _
                        "            Set fPARTID = @PartID " & _
                        "             , fPARTITEMCODE = @PartItemCode " & _
                        "             , fTYPE = @Type " & _
                        "             , fPARTITEMCAPTION = @PartItemCaption " & _
                        "             , fPARTITEMUNIT = @PartItemUnit " & _
                        "             , fPARTITEMUNITID = @PartItemUnitID " & _
                        "             , fPARTITEMUNITNAME = @PartItemUnitName " & _
                        "             , fCOEFF = @Coeff " & _
                        "             , fITEMID = @ItemID " & _
                        "        WHERE fPARTID = @OldPartID And fTS = @TS " & _
                        "        Set @RowCount = @@ROWCOUNT " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    .ExecuteNonQuery()

                    ' Deletes one mapping selected by partner, item code, unit and fTS. The WHERE
                    ' clause is assembled over the next two appends. @PartItemUnitID is a declared
                    ' parameter that callers must supply.
                    DeleteSP("asp_deletePartnerMT", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_deletePartnerMT " & _
                        "  @PartID int " & _
                        ", @PartItemCode nvarchar(" & 60 & ") " & _
                        ", @PartItemUnit nchar(" & 3 & ") " & _
                        ", @PartItemUnitID smallint " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    DELETE FROM PARTNERSMT "
                    ' The trailing space at the end of each fragment keeps "fTS = @TS" apart from
                    ' the following "Set" once the pieces are joined.
                    .CommandText &= _
                        "    WHERE fPARTID = @PartID And fPARTITEMCODE = @PartItemCode " & _
                        "          And fPARTITEMUNIT = @PartItemUnit And fTS = @TS "
                    .CommandText &= _
                        "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds the procedures for MATERGRP, the material groups keyed by a five-character fCODE.
        ''' Each group also stores fPATH and an fPARENT code, and both are supplied by the caller.
        ''' </summary>
        Protected Sub CreateSPsMaterGrp()
            Using command As New SqlClient.SqlCommand
                With command
                    DeleteSP("asp_addMTGroup", Nothing)
                    .Connection = connection
                    ' @Path is accepted as given, up to 48 characters, and stored without being
                    ' derived from @Parent. The only validation is the duplicate-code check, which
                    ' returns @Status 2.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMTGroup " & _
                        "  @Code nchar(" & 5 & ") " & _
                        ", @Caption nvarchar(" & 50 & ") " & _
                        ", @Path nvarchar(" & 48 & ") " & _
                        ", @Parent nchar(" & 5 & ") " & _
                        ", @Status int OUTPUT  " & _
                        " As " & _
                        "    If EXISTS( Select * FROM MATERGRP WHERE fCODE = @Code) " & _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        INSERT INTO MATERGRP(fCODE, fCAPTION, fPATH, fPARENT) " & _
                        "                      VALUES(@Code, @Caption, @Path, @Parent) " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    .ExecuteNonQuery()

                    ' Changes the caption, path and parent of the group matched by code and fTS.
                    ' The code stays the same, and a stale fTS gives @RowCount 0.
                    DeleteSP("asp_editMTGroup", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_editMTGroup " & _
                        "  @Code nchar(" & 5 & ") " & _
                        ", @Caption nvarchar(" & 50 & ") " & _
                        ", @Path nvarchar(" & 48 & ") " & _
                        ", @Parent nchar(" & 5 & ") " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    UPDATE MATERGRP " & _
                        "      Set fCAPTION = @Caption " & _
                        "        , fPATH = @Path " & _
                        "        , fPARENT = @Parent " & _
                        "    WHERE fCODE = @Code And fTS = @TS " & _
                        "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    ' Deletes a group by code and fTS. Other MATERGRP rows that name this code in
                    ' fPARENT are not touched by this procedure.
                    DeleteSP("asp_deleteMTGroup", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMTGroup " & _
                        "  @Code nchar(" & 5 & ") " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    DELETE FROM MATERGRP " & _
                        "    WHERE fCODE = @Code And fTS = @TS " & _
                        "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    ' Renames a group code and replaces its fPATH in the same UPDATE, so the
                    ' caller must send the path that fits the new code. As with the other code
                    ' changes, @Status 1 with @RowCount 0 means the fTS check failed.
                    DeleteSP("asp_EditOnlyMTGroupCode", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_EditOnlyMTGroupCode " & _
                        "  @OldCode nchar(" & 5 & ") " & _
                        ", @NewCode nchar(" & 5 & ") " & _
                        ", @Path nvarchar(" & 48 & ") " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @Status int OUTPUT " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    If EXISTS( Select * FROM MATERGRP WHERE fCODE = @NewCode) " & _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        UPDATE MATERGRP " & _
                        "          Set fCODE = @NewCode " & _
                        "            , fPATH = @Path " & _
                        "        WHERE fCODE = @OldCode And fTS = @TS " & _
                        "        Set @RowCount = @@ROWCOUNT " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds the procedures for MTCOMPLECTS, which link a destination material to a source
        ''' material with a type and quantities. The three-part key is fMTDESTID, fTYPE and
        ''' fMTSOURCEID.
        ''' </summary>
        Protected Sub CreateSPsMTComplects()
            Using command As New SqlClient.SqlCommand
                With command
                    DeleteSP("asp_addMTComplects", Nothing)
                    .Connection = connection
                    ' A duplicate exists when the same destination already has the same source
                    ' under the same type. The same source under another type is a separate row.
                    ' The fQTY, fCOMPLECTQTY and fSUMMPART values are stored as passed.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMTComplects " & _
                        "  @MTDestID int " & _
                        ", @Type Char(1) " & _
                        ", @MTSourceID int " & _
                        ", @QTY money " & _
                        ", @ComplectQTY money " & _
                        ", @SummPart money " & _
                        ", @Status int OUTPUT  " & _
                        " As " & _
                        "    If EXISTS( Select * FROM MTCOMPLECTS " & _
                        "          WHERE fMTDESTID = @MTDestID And fTYPE = @Type " & _
                        "            And fMTSOURCEID = @MTSourceID) " & _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        INSERT INTO MTCOMPLECTS(fMTDESTID, fMTSOURCEID " & _
                        "                              , fQTY, fCOMPLECTQTY, fSUMMPART, fTYPE) " & _
                        "                         VALUES(@MTDestID, @MTSourceID " & _
                        "                              , @QTY, @ComplectQTY, @SummPart, @Type) " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    .ExecuteNonQuery()

                    ' Changes the type, source and amounts of one link. The old type and source
                    ' locate the row, the new ones are written. The conflict check ignores the
                    ' row's own key when neither type nor source changes, so editing only
                    ' quantities never returns @Status 2.
                    DeleteSP("asp_editMTComplects", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_editMTComplects " & _
                        "  @MTDestID int " & _
                        ", @TypeOld Char(1) " & _
                        ", @TypeNew Char(1) " & _
                        ", @MTSourceOldID int " & _
                        ", @MTSourceNewID int " & _
                        ", @QTY money " & _
                        ", @ComplectQTY money " & _
                        ", @SummPart money " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @Status int OUTPUT " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    If EXISTS( Select * FROM MTCOMPLECTS " & _
                        "          WHERE fMTDESTID = @MTDestID " & _
                        "            And fTYPE = @TypeNew And fMTSOURCEID = @MTSourceNewID " & _
                        "            And (@TypeNew <> @TypeOld Or @MTSourceNewID <> @MTSourceOldID)) " & _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        UPDATE MTCOMPLECTS " & _
                        "          Set fTYPE = @TypeNew " & _
                        "            , fMTSOURCEID = @MTSourceNewID " & _
                        "            , fQTY = @QTY " & _
                        "            , fCOMPLECTQTY = @ComplectQTY " & _
                        "            , fSUMMPART = @SummPart " & _
                        "        WHERE fMTDESTID = @MTDestID And fTYPE = @TypeOld " & _
                        "          And fMTSOURCEID = @MTSourceOldID And fTS = @TS " & _
                        "        Set @RowCount = @@ROWCOUNT " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    .ExecuteNonQuery()

                    ' Deletes the link selected by all three key parts and fTS. @RowCount is 0
                    ' when the link is missing or was changed since it was read.
                    DeleteSP("asp_deleteMTComplects", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMTComplects " & _
                        "  @MTDestID int " & _
                        ", @Type Char(1) " & _
                        ", @MTSourceID int " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    DELETE FROM MTCOMPLECTS " & _
                        "    WHERE fMTDESTID = @MTDestID And fTYPE = @Type " & _
                        "      And fMTSOURCEID = @MTSourceID And fTS = @TS " & _
                        "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Builds the procedures for MTPRICELIST, where a price row is keyed by date, material,
        ''' price type and currency, plus a lookup of the price in force on a given date.
        ''' </summary>
        Protected Sub CreateSPsMTPriceList()
            Using command As New SqlClient.SqlCommand
                With command
                    DeleteSP("asp_addMTPriceList", Nothing)
                    .Connection = connection
                    ' Only one price may exist for each date, material, type and currency
                    ' combination. A second price on the same day for the same combination returns
                    ' @Status 2.
                    .CommandText = _
                        "CREATE PROCEDURE asp_addMTPriceList " & _
                        "  @Date smalldatetime " & _
                        ", @MTID int " & _
                        ", @Type Char(1) " & _
                        ", @Cur nchar(" & 3 & ") " & _
                        ", @Price money " & _
                        ", @Status int OUTPUT  " & _
                        " As " & _
                        "    If EXISTS( Select * FROM MTPRICELIST WHERE fDATE = @Date And fMTID = @MTID " & _
                        "                                           And fTYPE = @Type And fCUR = @Cur ) " & _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        INSERT INTO MTPRICELIST(fDATE, fMTID, fTYPE, fCUR, fPRICE) " & _
                        "                         VALUES(@Date, @MTID, @Type, @Cur, @Price) " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    .ExecuteNonQuery()

                    ' The material stays fixed, while the date, type and currency may all change.
                    ' The conflict check counts a matching row only when at least one of the three
                    ' key parts changes. For example, changing only @Price with old and new keys
                    ' equal skips the check, and the update matches by the old key plus fTS.
                    DeleteSP("asp_editMTPriceList", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_editMTPriceList " & _
                        "  @MTID int " & _
                        ", @DateNew smalldatetime " & _
                        ", @TypeNew Char(1) " & _
                        ", @CurNew nchar(" & 3 & ") " & _
                        ", @DateOld smalldatetime " & _
                        ", @TypeOld Char(1) " & _
                        ", @CurOld nchar(" & 3 & ") " & _
                        ", @Price money " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @Status int OUTPUT " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    If EXISTS( Select * FROM MTPRICELIST WHERE fDATE = @DateNew And fMTID = @MTID " & _
                        "                                           And fTYPE = @TypeNew And fCUR = @CurNew " & _
                        "             And (@DateNew <> @DateOld Or @TypeNew <> @TypeOld Or @CurNew <> @CurOld)) " & _
                        "      Set @Status = 2 " & _
                        "    Else " & _
                        "      BEGIN " & _
                        "        UPDATE MTPRICELIST " & _
                        "          Set fDATE  = @DateNew " & _
                        "            , fTYPE  = @TypeNew " & _
                        "            , fCUR   = @CurNew " & _
                        "            , fPRICE = @Price " & _
                        "        WHERE fDATE = @DateOld And fMTID = @MTID " & _
                        "          And fTYPE = @TypeOld And fCUR = @CurOld " & _
                        "          And fTS = @TS " & _
                        "        Set @RowCount = @@ROWCOUNT " & _
                        "        Set @Status = 1 " & _
                        "      End "
                    .ExecuteNonQuery()

                    ' Deletes one price by its full key and fTS. @RowCount tells whether the row
                    ' was removed.
                    DeleteSP("asp_deleteMTPriceList", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_deleteMTPriceList " & _
                        "  @Date smalldatetime " & _
                        ", @MTID int " & _
                        ", @Type Char(1) " & _
                        ", @Cur nchar(" & 3 & ") " & _
                        ", @TS varbinary(" & 8 & ") " & _
                        ", @RowCount int OUTPUT  " & _
                        " As " & _
                        "    DELETE FROM MTPRICELIST " & _
                        "    WHERE fDATE = @Date And fMTID = @MTID " & _
                        "      And fTYPE = @Type And fCUR = @Cur And fTS = @TS " & _
                        "    Set @RowCount = @@ROWCOUNT "
                    .ExecuteNonQuery()

                    ' Returns every fPRICE for the material, type and currency dated on or before
                    ' @Date, newest first, so the first row is the price in force. For example,
                    ' with prices on day 10 and day 20, a query for day 15 returns the day-10
                    ' price first. A query for day 5 returns no rows.
                    DeleteSP("asp_getMTPriceByDate", Nothing)
                    .CommandText = _
                        "CREATE PROCEDURE asp_getMTPriceByDate " & _
                        "  @Date smalldatetime " & _
                        ", @MTID int " & _
                        ", @PriceType Char(1) " & _
                        ", @Cur nchar(" & 3 & ") " & _
                        "  As " & _
                        "     Select fPRICE " & _
                        "     FROM MTPRICELIST " & _
                        "     WHERE fTYPE = @PriceType And fCUR = @Cur " & _
                        "       And fDATE <= @Date And fMTID = @MTID " & _
                        "     ORDER BY fDATE DESC "
                    ' ExecuteNonQuery here only runs the CREATE PROCEDURE statement. The SELECT
                    ' inside the procedure runs only when the procedure itself is later called.
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

#End Region

    End Class

End Namespace
