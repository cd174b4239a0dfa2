' Builds the stored procedures for a set of code-keyed reference tables and for wage-document
' tables by sending CREATE PROCEDURE text over the class's shared connection. Each Create method
' opens one SqlCommand and sets its Connection once. For every procedure it then calls DeleteSP
' with that procedure's name, replaces CommandText and runs ExecuteNonQuery, so the command and
' Me.connection are the only state the steps share. The add procedures for code-keyed tables
' report through @Status, where 2 means the key already exists and 1 means the row was inserted;
' several of those tables also get fTS-guarded edit and delete procedures and a code-rename
' procedure. The wage-document tables are keyed by a uniqueidentifier ISN and get plain insert,
' delete and load procedures with no status or concurrency check.
Imports System.Data.SqlClient

Imports QuataVik.Core.DBManagement

Namespace DBManagement
	Partial Friend Class DBCreater : Inherits DBCreaterBase

#Region " CREATE SPs "

#Region " CREATE SPs Code "

        Protected Sub CreateSPsPositions()

            Const FUNC_NAME As String = "[CreateSPsPositions]"

            ' The Using block disposes the command even when an ExecuteNonQuery throws partway
            ' through the list of procedures.
            Using cmd As New SqlCommand()
                With cmd
                    ' ============================================= asp_addPosition
                    DeleteSP("asp_addPosition", Nothing)
                    ' The connection is set once here and kept for every later CREATE in this With
                    ' block, because only CommandText changes between steps. Me.connection must
                    ' already be open, or ExecuteNonQuery throws InvalidOperationException.
                    .Connection = Me.connection

                    ' VB's & turns the integer 3 into text, so the SQL reads nchar(3). Example:
                    ' the first call with code ENG inserts the row and returns @Status = 1, and a
                    ' second call with ENG finds it, inserts nothing and returns @Status = 2.
                    ' Because nchar pads and SQL Server comparisons ignore trailing spaces, AB and
                    ' AB followed by a space count as the same code.
                    .CommandText = "CREATE PROCEDURE asp_addPosition " & _
                      "  @Code nchar(" & 3 & ") " & _
                      ", @Caption nvarchar(" & 50 & ") " & _
                      ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM POSITIONS WHERE fCODE = @Code ) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        INSERT INTO POSITIONS(fCODE, fCAPTION) " & _
                      "                       VALUES(@Code, @Caption) " & _
                      "        SET @Status = 1 " & _
                      "      END "

                    ' This runs only the CREATE statement and does not execute the procedure. If
                    ' it fails, the SqlException leaves the method and the procedures after it in
                    ' this method are not created.
                    .ExecuteNonQuery()

                    ' ============================================= asp_editPosition
                    DeleteSP("asp_editPosition", Nothing)

                    ' Only the caption can change here, and the update applies only while the
                    ' row's fTS still equals the value the caller passes. @RowCount is 1 on
                    ' success and 0 when the code is gone or fTS differs, and the caller cannot
                    ' tell those two cases apart from this value.
                    .CommandText = "CREATE PROCEDURE asp_editPosition " & _
                      "  @Code nchar(" & 3 & ") " & _
                      ", @Caption nvarchar(" & 50 & ") " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    UPDATE POSITIONS " & _
                      "      SET fCAPTION = @Caption " & _
                      "    WHERE fCODE = @Code AND fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "

                    .ExecuteNonQuery()

                    ' ============================================= asp_deletePosition
                    DeleteSP("asp_deletePosition", Nothing)

                    ' The delete uses the same fTS guard as the edit, so @RowCount = 0 means
                    ' nothing was removed, either because the row has gone or because its fTS no
                    ' longer matches.
                    .CommandText = "CREATE PROCEDURE asp_deletePosition " & _
                      "  @Code nchar(" & 3 & ") " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    DELETE FROM POSITIONS " & _
                      "    WHERE fCODE = @Code AND fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "

                    .ExecuteNonQuery()

                    ' ============================================= asp_EditOnlyPositionCode
                    DeleteSP("asp_EditOnlyPositionCode", Nothing)

                    ' Codes change only through this procedure, since asp_editPosition never
                    ' writes fCODE. Example: OldCode = NewCode finds its own row in the EXISTS
                    ' check and returns @Status = 2. @Status = 1 with @RowCount = 0 means the new
                    ' code was free but the old row did not match on code and fTS, so callers must
                    ' check both outputs. When @Status = 2, @RowCount is never assigned and
                    ' returns whatever value the caller passed in.
                    .CommandText = "CREATE PROCEDURE asp_EditOnlyPositionCode " & _
                      "  @OldCode nchar(" & 3 & ") " & _
                      ", @NewCode nchar(" & 3 & ") " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @Status int OUTPUT " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM POSITIONS WHERE fCODE = @NewCode) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        UPDATE POSITIONS " & _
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
        ''' Creates the same four kinds of procedure as CreateSPsPositions for PROFESSIONS, with
        ''' codes four characters wide instead of three.
        ''' </summary>
        Protected Sub CreateSPsProfessions()

            Const FUNC_NAME As String = "[CreateSPsProfessions]"

            Using cmd As New SqlCommand()
                With cmd
                    ' ============================================= asp_addProfession
                    DeleteSP("asp_addProfession", Nothing)
                    .Connection = Me.connection

                    ' The width 4 appears in every procedure of this group. Callers should bind
                    ' code parameters of the same size, because SQL Server silently cuts a longer
                    ' string passed to a procedure parameter to the declared length.
                    .CommandText = "CREATE PROCEDURE asp_addProfession " & _
                      "  @Code nchar(" & 4 & ") " & _
                      ", @Caption nvarchar(" & 50 & ") " & _
                      ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM PROFESSIONS WHERE fCODE = @Code ) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        INSERT INTO PROFESSIONS(fCODE, fCAPTION) " & _
                      "                         VALUES(@Code, @Caption) " & _
                      "        SET @Status = 1 " & _
                      "      END "

                    .ExecuteNonQuery()

                    ' ============================================= asp_editProfession
                    DeleteSP("asp_editProfession", Nothing)

                    ' This has the same fTS-guarded caption update as asp_editPosition, so
                    ' @RowCount = 0 means either the code is missing or the fTS value is stale.
                    .CommandText = "CREATE PROCEDURE asp_editProfession " & _
                      "  @Code nchar(" & 4 & ") " & _
                      ", @Caption nvarchar(" & 50 & ") " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    UPDATE PROFESSIONS " & _
                      "      SET fCAPTION = @Caption " & _
                      "    WHERE fCODE = @Code AND fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "

                    .ExecuteNonQuery()

                    ' ============================================= asp_deleteProfession
                    DeleteSP("asp_deleteProfession", Nothing)

                    ' This removes at most the one row matching both the code and fTS, and reports
                    ' 1 or 0 in @RowCount.
                    .CommandText = "CREATE PROCEDURE asp_deleteProfession " & _
                      "  @Code nchar(" & 4 & ") " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    DELETE FROM PROFESSIONS " & _
                      "    WHERE fCODE = @Code AND fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "

                    .ExecuteNonQuery()

                    ' ============================================= asp_EditOnlyProfessionCode
                    DeleteSP("asp_EditOnlyProfessionCode", Nothing)

                    ' The rename follows the asp_EditOnlyPositionCode rules: it returns @Status =
                    ' 2 when NewCode is taken, including when it equals OldCode, and otherwise
                    ' @Status = 1 together with the number of rows renamed.
                    .CommandText = "CREATE PROCEDURE asp_EditOnlyProfessionCode " & _
                      "  @OldCode nchar(" & 4 & ") " & _
                      ", @NewCode nchar(" & 4 & ") " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @Status int OUTPUT " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM PROFESSIONS WHERE fCODE = @NewCode) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        UPDATE PROFESSIONS " & _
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
        ''' Only an add procedure is created for COUNTRIES, so nothing here changes or removes a
        ''' country row.
        ''' </summary>
        Protected Sub CreateSPsCountries()

            Const FUNC_NAME As String = "[CreateSPsCountries]"

            Using cmd As New SqlCommand()
                With cmd
                    ' ============================================= asp_addCountry
                    DeleteSP("asp_addCountry", Nothing)
                    .Connection = Me.connection

                    ' A duplicate three-character code returns @Status = 2 and leaves the existing
                    ' caption as it was.
                    .CommandText = "CREATE PROCEDURE asp_addCountry " & _
                      "  @Code nchar(" & 3 & ") " & _
                      ", @Caption nvarchar(" & 50 & ") " & _
                      ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM COUNTRIES WHERE fCODE = @Code ) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        INSERT INTO COUNTRIES(fCODE, fCAPTION) " & _
                      "                       VALUES(@Code, @Caption) " & _
                      "        SET @Status = 1 " & _
                      "      END "

                    .ExecuteNonQuery()

                End With

            End Using

        End Sub

        ''' <summary>
        ''' Creates add, edit and delete procedures for INCOMETAX, whose rows are identified by the
        ''' pair fID and fSCALEDATE rather than by fID alone.
        ''' </summary>
        Protected Sub CreateSPsIncomeTax()
            ' ================================================================================================
            Using cmd As New SqlCommand()
                With cmd
                    ' ============================================= asp_addIncomeTax
                    DeleteSP("asp_addIncomeTax", Nothing)
                    .Connection = Me.connection

                    ' Example: ID 1 with one scale date and ID 1 with another scale date both
                    ' insert with @Status = 1, while repeating either pair returns @Status = 2.
                    ' smalldatetime keeps only minutes, so two times that round to the same minute
                    ' count as the same scale date.
                    .CommandText = "CREATE PROCEDURE asp_addIncomeTax " & _
                      "  @ID smallint " & _
                      ", @SUMMA money " & _
                      ", @PERCENT smallmoney " & _
                      ", @SCALEDATE smalldatetime " & _
                      ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM INCOMETAX WHERE fID = @ID And fSCALEDATE = @SCALEDATE ) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        INSERT INTO INCOMETAX(fID, fSUMMA, fPERCENT, fSCALEDATE) " & _
                      "                       VALUES(@ID, @SUMMA, @PERCENT, @SCALEDATE) " & _
                      "        SET @Status = 1 " & _
                      "      END "

                    .ExecuteNonQuery()

                    ' ============================================= asp_editIncomeTax
                    DeleteSP("asp_editIncomeTax", Nothing)

                    ' Only the amount and the percent can change, because ID and scale date are
                    ' part of the match, so moving a row to another date needs a delete and an
                    ' add. @PERCENT is smallmoney, whose range is roughly plus or minus 214,748.
                    .CommandText = "CREATE PROCEDURE asp_editIncomeTax " & _
                      "  @ID smallint " & _
                      ", @SUMMA money " & _
                      ", @PERCENT smallmoney " & _
                      ", @SCALEDATE smalldatetime " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    UPDATE INCOMETAX " & _
                      "      SET fSUMMA = @SUMMA, fPERCENT = @PERCENT " & _
                      "    WHERE fID = @ID AND fSCALEDATE = @SCALEDATE AND fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "

                    .ExecuteNonQuery()

                    ' ============================================= asp_deleteIncomeTax
                    DeleteSP("asp_deleteIncomeTax", Nothing)

                    ' Deleting needs the ID, the scale date and a matching fTS together. If any
                    ' one of them differs, @RowCount is 0 and nothing is removed.
                    .CommandText = "CREATE PROCEDURE asp_deleteIncomeTax " & _
                      "  @ID smallint " & _
                      ", @SCALEDATE smalldatetime " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    DELETE FROM INCOMETAX " & _
                      "    WHERE fID = @ID AND fSCALEDATE = @SCALEDATE AND fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "

                    .ExecuteNonQuery()

                End With

            End Using

        End Sub

        ''' <summary>
        ''' Only an add procedure is created for LOCATIONS.
        ''' </summary>
        Protected Sub CreateSPsLOCATIONS()
            ' ================================================================================================
            Using cmd As New SqlCommand()
                With cmd
                    ' ============================================= asp_addLocation
                    DeleteSP("asp_addLocation", Nothing)
                    .Connection = Me.connection

                    ' Unlike the other tables, this code is nvarchar(7), so it is stored without
                    ' padding, although the EXISTS comparison still ignores trailing spaces. @TYPE
                    ' is a single non-Unicode character.
                    .CommandText = "CREATE PROCEDURE asp_addLocation " & _
                      "  @CODE nvarchar(" & 7 & ") " & _
                      ", @CAPTION nvarchar(" & 50 & ") " & _
                      ", @TYPE char(1) " & _
                      ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM LOCATIONS WHERE fCODE = @CODE ) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        INSERT INTO LOCATIONS(fCODE, fCAPTION, fTYPE) " & _
                      "                       VALUES(@CODE, @CAPTION, @TYPE) " & _
                      "        SET @Status = 1 " & _
                      "      END "

                    .ExecuteNonQuery()

                End With

            End Using

        End Sub

        ''' <summary>
        ''' Creates insert, delete, load and edit procedures for the rows of one wage document in
        ''' WGDOCSLIST, where every row carries the document's ISN and an employee ID.
        ''' </summary>
        Protected Sub CreateSPsWGDocSList()
            ' ================================================================================================
            Using cmd As New SqlCommand()
                With cmd
                    ' ============================================= asp_addWGDocsList
                    DeleteSP("asp_addWGDocsList", Nothing)
                    .Connection = Me.connection

                    ' There is no existence check and no @Status, so the procedure itself rejects
                    ' no duplicates and only table constraints can. The INSERT lists Department
                    ' before EmplID, but each value still goes to its named column. @Days is
                    ' smallmoney, so fractional days such as 0.5 can be stored.
                    .CommandText = "CREATE PROCEDURE asp_addWGDocsList " & _
                      "  @ISN uniqueidentifier " & _
                      ", @RowNum smallint " & _
                      ", @EmplID int " & _
                      ", @Department nchar(" & 3 & ") " & _
                      ", @Days smallmoney " & _
                      ", @Hours money " & _
                      ", @Summa money " & _
                      ", @SummaR money " & _
                      "  AS " & _
                      "      BEGIN " & _
                      "        INSERT INTO WGDOCSLIST(fISN, fROWNUM, fDEPARTMENT, fEMPLID " & _
                      "                             , fDAYS, fHOURS, fSUMM, fSUMMR) " & _
                      "                        VALUES(@ISN, @RowNum, @Department, @EmplID " & _
                      "                             , @Days, @Hours, @Summa, @SummaR) " & _
                      "      END "

                    .ExecuteNonQuery()

                    ' ============================================= asp_deleteWGDocsList
                    DeleteSP("asp_deleteWGDocsList", Nothing)

                    ' Removes every row of one document. A document with no rows deletes nothing
                    ' and raises no error, and no count is returned.
                    .CommandText = "CREATE PROCEDURE asp_deleteWGDocsList " & _
                      "  @ISN uniqueidentifier " & _
                      "  AS " & _
                      "    DELETE FROM WGDOCSLIST " & _
                      "    WHERE fISN = @ISN "

                    .ExecuteNonQuery()

                    ' ============================================= asp_deleteOneRowFromWGDocsList
                    DeleteSP("asp_deleteOneRowFromWGDocsList", Nothing)

                    ' If the same employee appears on several rows of one document, all of those
                    ' rows are deleted.
                    .CommandText = "CREATE PROCEDURE asp_deleteOneRowFromWGDocsList " & _
                      "  @ISN uniqueidentifier " & _
                      ", @EmplID int " & _
                      "  AS " & _
                      "    DELETE FROM WGDOCSLIST " & _
                      "    WHERE fISN = @ISN AND fEMPLID = @EmplID"

                    .ExecuteNonQuery()

                    ' ============================================= asp_deleteEmplRowsFromWGDocsList
                    DeleteSP("asp_deleteEmplRowsFromWGDocsList", Nothing)

                    ' Example: if employee 7 has WENTRIES rows for @Date whose fBASE values are
                    ' documents X and Y, this deletes only employee 7's rows from X and Y, and
                    ' other employees' rows in those documents stay. fDATE must equal @Date
                    ' exactly.
                    .CommandText = "CREATE PROCEDURE asp_deleteEmplRowsFromWGDocsList " & _
                      "  @EmplID int " & _
                      ", @Date smalldatetime  " & _
                      "  AS " & _
                      "    DELETE FROM WGDOCSLIST " & _
                      "    WHERE fEMPLID = @EmplID AND " & _
                      "    fISN IN (SELECT fBASE FROM WENTRIES AS E WHERE E.fEMPLID = @EmplID " & _
                      "                                                AND E.fDATE = @Date) "
                    .ExecuteNonQuery()


                    ' ============================================= asp_LoadWGDocsList
                    DeleteSP("asp_LoadWGDocsList", Nothing)

                    ' The INNER JOIN drops any list row whose fEMPLID has no EMPLOYEES row, so the
                    ' result can have fewer rows than the document. The employee's caption is
                    ' returned under the name fEMPLNAME, and rows come back in fROWNUM order.
                    .CommandText = "CREATE PROCEDURE asp_LoadWGDocsList " & _
                       "  @ISN uniqueidentifier " & _
                       "  AS " & _
                       "    SELECT " & _
                       "     LIST.fROWNUM, LIST.fEMPLID, E.fCAPTION AS fEMPLNAME, LIST.fDEPARTMENT " & _
                       "   , LIST.fDAYS, LIST.fHOURS, LIST.fSUMM, LIST.fSUMMR, E.fEMPLCODE " & _
                       "    FROM WGDOCSLIST AS LIST " & _
                       "           INNER JOIN EMPLOYEES AS E " & _
                       "                   ON (LIST.fEMPLID = E.fEMPLID) " & _
                       "    WHERE fISN = @ISN " & _
                       "    ORDER BY LIST.fROWNUM "

                    ' Here ExecuteNonQuery only stores the SELECT. The result set appears only
                    ' when the procedure is executed later through a command that reads rows.
                    .ExecuteNonQuery()

                    ' ============================================= asp_editWGDocsList
                    DeleteSP("asp_editWGDocsList", Nothing)
                    .Connection = Me.connection

                    ' This updates days, hours and fSUMMR for every row of the employee in the
                    ' document. fSUMM, department and row number are left unchanged. With no fTS
                    ' check and no row count, a missing row is silently not updated.
                    .CommandText = "CREATE PROCEDURE asp_editWGDocsList " & _
                      "  @ISN uniqueidentifier " & _
                      ", @EmplID int " & _
                      ", @Days smallmoney " & _
                      ", @Hours money " & _
                      ", @SummaR money " & _
                      "  AS " & _
                      "      BEGIN " & _
                      "        UPDATE WGDOCSLIST SET fDAYS = @Days, fHOURS = @Hours " & _
                      "                            , fSUMMR = @SummaR " & _
                      "        WHERE  fISN = @ISN  AND fEMPLID =  @EmplID " & _
                      "      END "

                    .ExecuteNonQuery()

                End With

            End Using

        End Sub

        ''' <summary>
        ''' Creates insert, delete and load procedures for WGAVERAGELIST, whose rows belong to one
        ''' document ISN and are ordered by fROWNUM.
        ''' </summary>
        Protected Sub CreateSPsWGAverageList()
            ' ================================================================================================
            Using cmd As New SqlCommand()
                With cmd
                    ' ============================================= asp_addWGAverageList
                    DeleteSP("asp_addWGAverageList", Nothing)
                    .Connection = Me.connection

                    ' Each row stores a seven-character year-month text, an amount, an include
                    ' flag, a bonus amount and a comment with its numeric code. There is no
                    ' duplicate check on ISN or row number.
                    .CommandText = "CREATE PROCEDURE asp_addWGAverageList " & _
                      "  @ISN uniqueidentifier " & _
                      ", @RowNum smallint " & _
                      ", @YearMonth nvarchar(" & 7 & ") " & _
                      ", @Summa money " & _
                      ", @Include bit " & _
                      ", @BonusSumma money " & _
                      ", @Comment nvarchar(" & 50 & ") " & _
                      ", @CommentCode smallint " & _
                      "  AS " & _
                      "      BEGIN " & _
                      "        INSERT INTO WGAVERAGELIST(fISN, fROWNUM, fYEARMONTH, fSUMM, fINCLUDE " & _
                      "                                , fBONUSSUMM, fCOMMENT, fCOMMENTCODE) " & _
                      "                           VALUES(@ISN, @RowNum, @YearMonth, @Summa, @Include " & _
                      "                                , @BonusSumma, @Comment, @CommentCode) " & _
                      "      END "

                    .ExecuteNonQuery()

                    ' ============================================= asp_deleteWGAverageList
                    DeleteSP("asp_deleteWGAverageList", Nothing)

                    ' Removes every row of the document with no count returned, so repeating the
                    ' call on an already-empty document does nothing.
                    .CommandText = "CREATE PROCEDURE asp_deleteWGAverageList " & _
                      "  @ISN uniqueidentifier " & _
                      "  AS " & _
                      "    DELETE FROM WGAVERAGELIST " & _
                      "    WHERE fISN = @ISN "

                    .ExecuteNonQuery()

                    ' ============================================= asp_deleteEmplRowFromWGAverageList
                    DeleteSP("asp_deleteEmplRowFromWGAverageList", Nothing)

                    ' Deletes the average list that one of the employee's own WENTRIES rows for
                    ' @Date points to through fBASE. Other employees' lists stay.
                    .CommandText = "CREATE PROCEDURE asp_deleteEmplRowFromWGAverageList " & _
                      "  @EmplID int " & _
                      ", @Date smalldatetime  " & _
                      "  AS " & _
                      "    DELETE FROM WGAVERAGELIST " & _
                      "    WHERE fISN IN (SELECT fBASE FROM WENTRIES AS E WHERE E.fEMPLID = @EmplID " & _
                      "                                                     AND E.fDATE = @Date) "
                    .ExecuteNonQuery()

                    ' ============================================= asp_LoadWGAverageList
                    DeleteSP("asp_LoadWGAverageList", Nothing)

                    ' Columns return with fROWNUM first, and rows come back in fROWNUM order, so
                    ' callers get them in the sequence they were numbered.
                    .CommandText = "CREATE PROCEDURE asp_LoadWGAverageList " & _
                       "  @ISN uniqueidentifier " & _
                       "  AS " & _
                       "    SELECT" & _
                       "     fROWNUM, fYEARMONTH, fSUMM, fINCLUDE, fBONUSSUMM, fCOMMENT, fCOMMENTCODE " & _
                       "    FROM WGAVERAGELIST " & _
                       "    WHERE fISN = @ISN " & _
                       "    ORDER BY fROWNUM "
                    .ExecuteNonQuery()

                End With

            End Using

        End Sub

        ''' <summary>
        ''' Creates insert, delete and load procedures for the WGINITAVG table, keyed per document
        ''' by ISN like the other wage lists.
        ''' </summary>
        Protected Sub CreateSPsWGInitAverage()
            ' ================================================================================================
            Using cmd As New SqlCommand()
                With cmd
                    ' ============================================= asp_addWGInitAverage
                    DeleteSP("asp_addWGInitAverage", Nothing)
                    .Connection = Me.connection

                    ' The parameters are named @Summ and @BonusSumm, not @Summa and @BonusSumma as
                    ' in asp_addWGAverageList, so callers binding by name must use these exact
                    ' spellings.
                    .CommandText = "CREATE PROCEDURE asp_addWGInitAverage " & _
                      "  @ISN uniqueidentifier " & _
                      ", @RowNum smallint " & _
                      ", @YearMonth nvarchar(" & 7 & ") " & _
                      ", @Summ money " & _
                      ", @Include bit " & _
                      ", @BonusSumm money " & _
                      ", @BenefitSumm money " & _
                      "  AS " & _
                      "      BEGIN " & _
                      "        INSERT INTO WGINITAVG(fISN, fROWNUM, fYEARMONTH, fSUMM, fINCLUDE " & _
                      "                            , fBONUSSUMM, fBENEFITSUMM) " & _
                      "                       VALUES(@ISN, @RowNum, @YearMonth, @Summ, @Include " & _
                      "                            , @BonusSumm, @BenefitSumm) " & _
                      "      END "

                    .ExecuteNonQuery()

                    ' ============================================= asp_deleteWGInitAverage
                    DeleteSP("asp_deleteWGInitAverage", Nothing)

                    ' Removes every WGINITAVG row of one document. There is no per-row or
                    ' per-employee variant in this group.
                    .CommandText = "CREATE PROCEDURE asp_deleteWGInitAverage " & _
                      "  @ISN uniqueidentifier " & _
                      "  AS " & _
                      "    DELETE FROM WGINITAVG " & _
                      "    WHERE fISN = @ISN "

                    .ExecuteNonQuery()

                    ' ============================================= asp_LoadWGInitAverage
                    DeleteSP("asp_LoadWGInitAverage", Nothing)

                    ' The columns return with fYEARMONTH before fROWNUM, an order that differs
                    ' from asp_LoadWGAverageList, so code reading fields by position must follow
                    ' this order.
                    .CommandText = "CREATE PROCEDURE asp_LoadWGInitAverage " & _
                       "  @ISN uniqueidentifier " & _
                       "  AS " & _
                       "    SELECT   " & _
                       "     fYEARMONTH, fROWNUM, fSUMM, fINCLUDE, fBONUSSUMM, fBENEFITSUMM " & _
                       "    FROM WGINITAVG " & _
                       "    WHERE fISN = @ISN " & _
                       "    ORDER BY fROWNUM"
                    .ExecuteNonQuery()

                End With

            End Using

        End Sub

        ''' <summary>
        ''' Creates add, edit, delete and rename procedures for WTABELS, whose key is a
        ''' two-character nchar code.
        ''' </summary>
        Protected Sub CreateSPsWTables()
            ' ================================================================================================
            Using cmd As New SqlCommand()
                With cmd
                    ' ============================================= asp_addWTabel
                    DeleteSP("asp_addWTabel", Nothing)
                    .Connection = Me.connection

                    ' Each row holds a year, a smallmoney hours value, twelve smallint month
                    ' values, an auto-check flag and a version number. A code that already exists
                    ' returns @Status = 2 and leaves the stored row unchanged.
                    .CommandText = "CREATE PROCEDURE asp_addWTabel " & _
                      "  @CODE nchar(" & 2 & ") " & _
                      ", @CAPTION nvarchar(" & 50 & ") " & _
                      ", @YEAR smallint " & _
                      ", @HOURS smallmoney " & _
                      ", @MONTH01 smallint " & _
                      ", @MONTH02 smallint " & _
                      ", @MONTH03 smallint " & _
                      ", @MONTH04 smallint " & _
                      ", @MONTH05 smallint " & _
                      ", @MONTH06 smallint " & _
                      ", @MONTH07 smallint " & _
                      ", @MONTH08 smallint " & _
                      ", @MONTH09 smallint " & _
                      ", @MONTH10 smallint " & _
                      ", @MONTH11 smallint " & _
                      ", @MONTH12 smallint " & _
                      ", @AutoCheck bit " & _
                      ", @Version smallint " & _
                      ", @Status int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM WTABELS WHERE fCODE = @CODE ) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        INSERT INTO WTABELS(fCODE, fCAPTION, fYEAR, fHOURS, fMONTH01, fMONTH02 " & _
                      "                          , fMONTH03, fMONTH04, fMONTH05, fMONTH06, fMONTH07 " & _
                      "                          , fMONTH08, fMONTH09, fMONTH10, fMONTH11, fMONTH12 " & _
                      "                          , fAUTOCHECK, fVERSION) " & _
                      "                     VALUES(@CODE, @CAPTION, @YEAR, @HOURS, @MONTH01, @MONTH02 " & _
                      "                          , @MONTH03, @MONTH04, @MONTH05, @MONTH06, @MONTH07 " & _
                      "                          , @MONTH08, @MONTH09, @MONTH10, @MONTH11, @MONTH12 " & _
                      "                          , @AutoCheck, @Version) " & _
                      "        SET @Status = 1 " & _
                      "      END "

                    .ExecuteNonQuery()

                    ' ============================================= asp_editWTabel
                    DeleteSP("asp_editWTabel", Nothing)

                    ' Every column is rewritten, but the WHERE clause also requires fCODE = @CODE,
                    ' so the code stays the same and renaming goes through asp_EditOnlyTabelCode.
                    ' @RowCount = 0 means the code is missing or fTS is stale.
                    .CommandText = "CREATE PROCEDURE asp_editWTabel " & _
                      "  @CODE nchar(" & 2 & ") " & _
                      ", @CAPTION nvarchar(" & 50 & ") " & _
                      ", @YEAR smallint " & _
                      ", @HOURS smallmoney " & _
                      ", @MONTH01 smallint " & _
                      ", @MONTH02 smallint " & _
                      ", @MONTH03 smallint " & _
                      ", @MONTH04 smallint " & _
                      ", @MONTH05 smallint " & _
                      ", @MONTH06 smallint " & _
                      ", @MONTH07 smallint " & _
                      ", @MONTH08 smallint " & _
                      ", @MONTH09 smallint " & _
                      ", @MONTH10 smallint " & _
                      ", @MONTH11 smallint " & _
                      ", @MONTH12 smallint " & _
                      ", @AutoCheck bit " & _
                      ", @Version smallint " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    UPDATE WTABELS " & _
                      "      SET fCODE = @CODE, fCAPTION = @CAPTION, fYEAR = @YEAR, fHOURS = @HOURS " & _
                      "        , fMONTH01 = @MONTH01, fMONTH02 = @MONTH02, fMONTH03 = @MONTH03 " & _
                      "        , fMONTH04 = @MONTH04, fMONTH05 = @MONTH05, fMONTH06 = @MONTH06 " & _
                      "        , fMONTH07 = @MONTH07, fMONTH08 = @MONTH08, fMONTH09 = @MONTH09 " & _
                      "        , fMONTH10 = @MONTH10, fMONTH11 = @MONTH11, fMONTH12 = @MONTH12 " & _
                      "        , fAUTOCHECK = @AutoCheck, fVERSION = @Version " & _
                      "    WHERE fCODE = @CODE AND fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "

                    .ExecuteNonQuery()

                    ' ============================================= asp_deleteWTabel
                    DeleteSP("asp_deleteWTabel", Nothing)

                    ' The delete has the same code-and-fTS guard, and its result is reported only
                    ' through @RowCount.
                    .CommandText = "CREATE PROCEDURE asp_deleteWTabel " & _
                      "  @CODE nchar(" & 2 & ") " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    DELETE FROM WTABELS " & _
                      "    WHERE fCODE = @CODE AND fTS = @TS " & _
                      "    SET @RowCount = @@ROWCOUNT "

                    .ExecuteNonQuery()

                    ' ============================================= asp_EditOnlyTabelCode
                    DeleteSP("asp_EditOnlyTabelCode", Nothing)

                    ' This follows the same status rules as the other rename procedures: @Status =
                    ' 2 when the new code exists or equals the old one, and otherwise @Status = 1
                    ' with @RowCount showing whether the old row matched.
                    .CommandText = "CREATE PROCEDURE asp_EditOnlyTabelCode " & _
                      "  @OldCode nchar(" & 2 & ") " & _
                      ", @NewCode nchar(" & 2 & ") " & _
                      ", @TS varbinary(" & 8 & ") " & _
                      ", @Status int OUTPUT " & _
                      ", @RowCount int OUTPUT " & _
                      "  AS " & _
                      "    IF EXISTS( SELECT * FROM WTABELS WHERE fCODE = @NewCode) " & _
                      "      SET @Status = 2 " & _
                      "    ELSE " & _
                      "      BEGIN " & _
                      "        UPDATE WTABELS " & _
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
        ''' Creates add, edit, delete and rename procedures for WFEESHOLDS, whose key is a
        ''' three-character code, and whose rows carry a type, a two-character tab code, a
        ''' coefficient and many flags.
        ''' </summary>
        Protected Sub CreateSPsWFeesHolds()
            ' ================================================================================================
            Using cmd As New SqlCommand()
                With cmd
                    ' ============================================= asp_addWFeesHold
                    DeleteSP("asp_addWFeesHold", Nothing)
                    .Connection = Me.connection

                    ' @TABCODE has the same nchar(2) width as the WTABELS code. Parameters are
                    ' declared in a different order from the INSERT column list, and each value is
                    ' bound by name, so only the names matter. @ISINACTUALHOURSCALC is stored in
                    ' column fISINACTHOURSCALC.
                    .CommandText = "CREATE PROCEDURE asp_addWFeesHold " & _
                       "  @CODE nchar(" & 3 & ") " & _
                       ", @CAPTION nvarchar(" & 50 & ") " & _
                       ", @TYPE char(" & 1 & ") " & _
                       ", @TABCODE nchar(" & 2 & ") " & _
                       ", @COEFF smallmoney " & _
                       ", @VARRS bit " & _
                       ", @INCOMETAX bit " & _
                       ", @CALCDUE bit " & _
                       ", @TRADEUNIONDUES bit " & _
                       ", @INCOMETYPE char(1) " & _
                       ", @REDUCEDINCOME bit " & _
                       ", @MANDATORYPENSION bit " & _
                       ", @EMPLOYERPENSION bit " & _
                       ", @EMPLOYEESOCIAL bit " & _
                       ", @EMPLOYERSOCIAL bit " & _
                       ", @AVERAGEWAGES char(1) " & _
                       ", @ACCCODE nvarchar( " & 12 & ") " & _
                       ", @ISINACTUALHOURSCALC bit " & _
                       ", @Status int OUTPUT " & _
                       "  AS " & _
                       "    IF EXISTS( SELECT * FROM WFEESHOLDS WHERE fCODE = @CODE ) " & _
                       "      SET @Status = 2 " & _
                       "    ELSE " & _
                       "      BEGIN " & _
                       "        INSERT INTO WFEESHOLDS(fCODE, fCAPTION, fTYPE, fTABCODE, fCOEFF " & _
                       "                             , fVARRS, fINCOMETAX, fINCOMETYPE, fREDUCEDINCOME " & _
                       "                             , fCALCDUE, fTRADEUNIONDUES " & _
                       "                             , fMANDATORYPENSION, fEMPLOYERPENSION, fEMPLOYEESOCIAL, fEMPLOYERSOCIAL " & _
                       "                             , fAVERAGEWAGES, fACCCODE, fISINACTHOURSCALC ) " & _
                       "                        VALUES(@CODE, @CAPTION, @TYPE, @TABCODE, @COEFF " & _
                       "                             , @VARRS, @INCOMETAX, @INCOMETYPE, @REDUCEDINCOME " & _
                       "                             , @CALCDUE, @TRADEUNIONDUES " & _
                       "                             , @MANDATORYPENSION, @EMPLOYERPENSION, @EMPLOYEESOCIAL, @EMPLOYERSOCIAL " & _
                       "                             , @AVERAGEWAGES, @ACCCODE, @ISINACTUALHOURSCALC ) " & _
                       "        SET @Status = 1 " & _
                       "      END "

                    .ExecuteNonQuery()

                    ' ============================================= asp_editWFeesHold
                    DeleteSP("asp_editWFeesHold", Nothing)

                    ' Every column except fCODE is overwritten from the parameters, so callers
                    ' must supply all the flags, even unchanged ones, or they will be replaced.
                    ' The fTS guard gives @RowCount = 0 when the row is gone or has a different
                    ' fTS.
                    .CommandText = "CREATE PROCEDURE asp_editWFeesHold " & _
                       "  @CODE nchar(" & 3 & ") " & _
                       ", @CAPTION nvarchar(" & 50 & ") " & _
                       ", @TYPE char(" & 1 & ") " & _
                       ", @TABCODE nchar(" & 2 & ") " & _
                       ", @COEFF smallmoney " & _
                       ", @VARRS bit " & _
                       ", @INCOMETAX bit " & _
                       ", @INCOMETYPE char(1) " & _
                       ", @REDUCEDINCOME bit " & _
                       ", @CALCDUE bit " & _
                       ", @TRADEUNIONDUES bit " & _
                       ", @MANDATORYPENSION bit " & _
                       ", @EMPLOYERPENSION bit " & _
                       ", @EMPLOYEESOCIAL bit " & _
                       ", @EMPLOYERSOCIAL bit " & _
                       ", @AVERAGEWAGES char(1) " & _
                       ", @ACCCODE nvarchar( " & 12 & ") " & _
                       ", @ISINACTUALHOURSCALC bit " & _
                       ", @TS varbinary(" & 8 & ") " & _
                       ", @RowCount int OUTPUT " & _
                       "  AS " & _
                       "    UPDATE WFEESHOLDS " & _
                       "      SET fCAPTION = @CAPTION, fTYPE = @TYPE, fTABCODE = @TABCODE " & _
                       "        , fCOEFF = @COEFF, fVARRS = @VARRS, fINCOMETAX = @INCOMETAX " & _
                       "        , fINCOMETYPE = @INCOMETYPE, fREDUCEDINCOME = @REDUCEDINCOME " & _
                       "        , fCALCDUE = @CALCDUE, fTRADEUNIONDUES = @TRADEUNIONDUES " & _
                       "        , fMANDATORYPENSION = @MANDATORYPENSION, fEMPLOYERPENSION = @EMPLOYERPENSION " & _
                       "        , fEMPLOYEESOCIAL = @EMPLOYEESOCIAL, fEMPLOYERSOCIAL = @EMPLOYERSOCIAL, fAVERAGEWAGES = @AVERAGEWAGES " & _
                       "        , fACCCODE = @ACCCODE , fISINACTHOURSCALC = @ISINACTUALHOURSCALC " & _
                       "    WHERE fCODE = @CODE AND fTS = @TS " & _
                       "    SET @RowCount = @@ROWCOUNT "

                    .ExecuteNonQuery()

                    ' ============================================= asp_deleteWFeesHold
                    DeleteSP("asp_deleteWFeesHold", Nothing)

                    ' This removes the row only when both code and fTS match, and reports 1 or 0
                    ' in @RowCount.
                    .CommandText = "CREATE PROCEDURE asp_deleteWFeesHold " & _
                       "  @CODE nchar(" & 3 & ") " & _
                       ", @TS varbinary(" & 8 & ") " & _
                       ", @RowCount int OUTPUT " & _
                       "  AS " & _
                       "    DELETE FROM WFEESHOLDS " & _
                       "    WHERE fCODE = @CODE AND fTS = @TS " & _
                       "    SET @RowCount = @@ROWCOUNT "

                    .ExecuteNonQuery()

                    ' ============================================= asp_EditOnlyWFeeHoldCode
                    DeleteSP("asp_EditOnlyWFeeHoldCode", Nothing)

                    ' Rename rules match the other EditOnly procedures: @Status = 2 when NewCode
                    ' is taken, and otherwise @Status = 1, with @RowCount = 0 when the old code
                    ' and fTS did not match.
                    .CommandText = "CREATE PROCEDURE asp_EditOnlyWFeeHoldCode " & _
                       "  @OldCode nchar(" & 3 & ") " & _
                       ", @NewCode nchar(" & 3 & ") " & _
                       ", @TS varbinary(" & 8 & ") " & _
                       ", @Status int OUTPUT " & _
                       ", @RowCount int OUTPUT " & _
                       "  AS " & _
                       "    IF EXISTS( SELECT * FROM WFEESHOLDS WHERE fCODE = @NewCode) " & _
                       "      SET @Status = 2 " & _
                       "    ELSE " & _
                       "      BEGIN " & _
                       "        UPDATE WFEESHOLDS " & _
                       "          SET fCODE = @NewCode " & _
                       "        WHERE fCODE = @OldCode AND fTS = @TS " & _
                       "        SET @RowCount = @@ROWCOUNT " & _
                       "        SET @Status = 1 " & _
                       "      END "

                    .ExecuteNonQuery()

                End With

            End Using

        End Sub

#End Region

#End Region

    End Class
End Namespace
