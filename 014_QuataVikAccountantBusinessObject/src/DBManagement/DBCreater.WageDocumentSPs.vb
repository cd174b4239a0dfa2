' Creates the SQL Server stored procedures that wage documents use on the WORDERS, WEMPLDEPHI,
' WEMPLPOSITIONHI, WENTRIES and WGFACTPERIOD tables, and starts the fixed-asset procedure
' builders. Each builder method takes one SqlCommand, points it at the inherited connection, and
' repeats the same pair of steps for every procedure: call DeleteSP with the procedure name, then
' set CommandText to a CREATE PROCEDURE text and run ExecuteNonQuery. Parameter sizes come from
' the gLen constants and CommonConstants.LenTimeStamp at build time, so changing a constant means
' running these builders again. Results go back through OUTPUT parameters such as @Status and
' @RowCount, or through a result set.
Imports System.Data.SqlClient

Imports QuataVik.Core
Imports QuataVik.Core.DBManagement

Imports QuataVik.Accountant.BusinessObjects.Properties

Namespace DBManagement

  Partial Friend Class DBCreater
    Inherits DBCreaterBase

    ' Separates the parameters of the procedures written below.
    Private Const sepComma As String = ","


#Region "Documents creation queries"

#Region "WOrders document processing queries"

    ''' <summary>
    ''' Builds the WORDERS procedures one after another on a single reused command. Each CREATE
    ''' PROCEDURE is sent as its own batch, because SQL Server requires CREATE PROCEDURE to be the
    ''' only statement in its batch. It also rejects a name that is already in use, so each creation
    ''' is preceded by a DeleteSP call for the same name. An exception from any ExecuteNonQuery ends
    ''' the method, and the procedures later in the sequence are not created in that call.
    ''' </summary>
    Protected Sub CreateSPsWOrders()

      ' Creates different worker salary orders DB query.

      Using cmd As New SqlCommand

        ' The Using block disposes the command after the last procedure is created or when a step
        ' throws; disposing a SqlCommand does not close the connection it was given.
        With cmd

          ' The connection must already be open, because ExecuteNonQuery throws
          ' InvalidOperationException on a closed connection.
          .Connection = connection


          ' Create 'asp_addWOrder' SP.

          DeleteSP("asp_addWOrder", Nothing)

          ' Duplicate rule: a row counts as existing when employee, FeeHold and date all match;
          ' @ISN plays no part in the check. Example: if employee 12 already has FeeHold X on date
          ' D, a call with 12, X, D inserts nothing and returns @Status = 2. The same call with
          ' any other date inserts the row and returns 1. The nchar size of @FeeHold is fixed from
          ' gLenFeesHolds when the procedure is created.
          .CommandText = "CREATE PROCEDURE asp_addWOrder" & vbNewLine _
                       & "  @ISN  uniqueidentifier " & sepComma & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @Date smalldatetime " & sepComma & vbNewLine _
                       & "  @FeeHold nchar(" & CStr(gLenFeesHolds) & ") " & sepComma & vbNewLine _
                       & "  @Summ money " & sepComma & vbNewLine _
                       & "  @Default bit " & sepComma & vbNewLine _
                       & "  @Status int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    IF EXISTS( SELECT fEMPLID FROM WORDERS " & vbNewLine _
                       & "                WHERE fEMPLID = @EmplID AND fFEEHOLD = @FeeHold AND fDATE = @Date) " & vbNewLine _
                       & "      SET @Status = 2 " & vbNewLine _
                       & "    ELSE " & vbNewLine _
                       & "      BEGIN " & vbNewLine _
                       & "        INSERT INTO WORDERS(fISN, fEMPLID, fDATE" & vbNewLine _
                       & "                          , fFEEHOLD, fSUMMA, fDEFAULT) " & vbNewLine _
                       & "                     VALUES(@ISN, @EmplID, @Date" & vbNewLine _
                       & "                          , @FeeHold, @Summ, @Default) " & vbNewLine _
                       & "        SET @Status = 1 " & vbNewLine _
                       & "      END "

          ' No SqlParameter objects are added to the command. The @ names exist only inside the
          ' procedure text, and values are supplied later by the code that calls each procedure.
          .ExecuteNonQuery()


          ' Create 'asp_editWOrder' SP.

          DeleteSP("asp_editWOrder", Nothing)

          ' Optimistic check: rows match on employee, FeeHold and the fTS value the caller passes
          ' in. @RowCount therefore comes back 0 when the row is gone or its fTS no longer equals
          ' @TS, and the caller can tell that nothing was written. Date is not part of the key, so
          ' every row of that employee and FeeHold whose fTS equals @TS is updated. The varbinary
          ' width of @TS comes from CommonConstants.LenTimeStamp.
          .CommandText = "CREATE PROCEDURE asp_editWOrder" & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @FeeHold nchar(" & CStr(gLenFeesHolds) & ") " & sepComma & vbNewLine _
                       & "  @Summ money " & sepComma & vbNewLine _
                       & "  @Default bit " & sepComma & vbNewLine _
                       & "  @TS varbinary(" & CStr(CommonConstants.LenTimeStamp) & ") " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    UPDATE WORDERS " & vbNewLine _
                       & "      SET fSUMMA = @Summ, fDEFAULT = @Default " & vbNewLine _
                       & "    WHERE fEMPLID = @EmplID AND fFEEHOLD = @FeeHold AND fTS = @TS " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_deleteDocWOrder' SP.

          DeleteSP("asp_deleteDocWOrder", Nothing)

          ' Deletes by the fISN identifier alone, with no fTS comparison, so a row is removed even
          ' if it changed after the caller read it. @RowCount is 0 when no row carries @ISN.
          .CommandText = "CREATE PROCEDURE asp_deleteDocWOrder" & vbNewLine _
                       & "  @ISN  uniqueidentifier " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WORDERS " & vbNewLine _
                       & "    WHERE fISN = @ISN " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWOrderEmpl' SP.

          DeleteSP("asp_deleteWOrderEmpl", Nothing)

          ' Removes every WORDERS row of the employee across all FeeHold values and dates.
          ' @RowCount reports how many rows went, and is 0 for an employee with no rows.
          .CommandText = "CREATE PROCEDURE asp_deleteWOrderEmpl" & vbNewLine _
                       & "  @EmplID  Int " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WORDERS " & vbNewLine _
                       & "    WHERE fEMPLID = @EmplID " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWOrder' SP.

          DeleteSP("asp_deleteWOrder", Nothing)

          ' Uses the same key as asp_editWOrder, including the fTS match. A stale @TS therefore
          ' deletes nothing and yields @RowCount = 0, whereas asp_deleteDocWOrder deletes
          ' regardless of fTS.
          .CommandText = "CREATE PROCEDURE asp_deleteWOrder" & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @FeeHold nchar(" & CStr(gLenFeesHolds) & ") " & sepComma & vbNewLine _
                       & "  @TS varbinary(" & CStr(CommonConstants.LenTimeStamp) & ") " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WORDERS " & vbNewLine _
                       & "    WHERE fEMPLID = @EmplID AND fFEEHOLD = @FeeHold AND fTS = @TS " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          'Create 'asp_addoreditWOrder' SP.

          DeleteSP("asp_addoreditWOrder", Nothing)

          ' Matches on employee and FeeHold only, not on the date as asp_addWOrder does. There are
          ' four cases. No row and @Summ > 0 inserts a row. No row and @Summ <= 0 does nothing. An
          ' existing row with @Summ > 0 updates fSUMMA and fDEFAULT on all matching rows, keeping
          ' their stored fISN and fDATE. An existing row with @Summ <= 0 deletes them. Example:
          ' @Summ = 0 for an employee who has FeeHold X removes X; a later call with 150 inserts
          ' it again. No OUTPUT parameter reports which branch ran.
          .CommandText = "CREATE PROCEDURE asp_addoreditWOrder" & vbNewLine _
                       & "  @ISN  uniqueidentifier " & sepComma & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @Date smalldatetime " & sepComma & vbNewLine _
                       & "  @FeeHold nchar(" & CStr(gLenFeesHolds) & ") " & sepComma & vbNewLine _
                       & "  @Summ money " & sepComma & vbNewLine _
                       & "  @Default bit " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    IF NOT EXISTS( SELECT fEMPLID FROM WORDERS " & vbNewLine _
                       & "                    WHERE fEMPLID = @EmplID AND fFEEHOLD = @FeeHold) " & vbNewLine _
                       & "      BEGIN " & vbNewLine _
                       & "        IF @Summ > 0 " & vbNewLine _
                       & "           INSERT INTO WORDERS(fISN, fDATE, fEMPLID, fFEEHOLD, fSUMMA, fDEFAULT) " & vbNewLine _
                       & "                        VALUES(@ISN, @Date, @EmplID, @FeeHold, @Summ, @Default) " & vbNewLine _
                       & "      END " & vbNewLine _
                       & "    ELSE " & vbNewLine _
                       & "      BEGIN " & vbNewLine _
                       & "        IF @Summ > 0 " & vbNewLine _
                       & "          UPDATE WORDERS SET fSUMMA = @Summ, fDEFAULT = @Default " & vbNewLine _
                       & "          WHERE fEMPLID = @EmplID AND fFEEHOLD = @FeeHold " & vbNewLine _
                       & "        ELSE " & vbNewLine _
                       & "          DELETE FROM WORDERS " & vbNewLine _
                       & "          WHERE fEMPLID = @EmplID AND fFEEHOLD = @FeeHold " & vbNewLine _
                       & "      END "

          .ExecuteNonQuery()


          ' Create 'asp_UpdateDefaultFeeForEmployee' SP.

          DeleteSP("asp_UpdateDefaultFeeForEmployee", Nothing)

          ' Clears fDEFAULT on the employee's default rows unless FeeHold and date both equal the
          ' arguments. It never sets the flag itself, so the kept row gets fDEFAULT = 1 through
          ' asp_addWOrder, asp_editWOrder or asp_addoreditWOrder. Example: with defaults on (X,
          ' D1) and (Y, D1), a call with Y, D1 clears only (X, D1). A call with Y, D2 clears both,
          ' because fDATE <> D2 is true for each.
          .CommandText = "CREATE PROCEDURE asp_UpdateDefaultFeeForEmployee" & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @FeeHold nchar(" & CStr(gLenFeesHolds) & ") " & sepComma & vbNewLine _
                       & "  @Date smalldatetime " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    UPDATE WORDERS " & vbNewLine _
                       & "      SET fDEFAULT = 0 " & vbNewLine _
                       & "    WHERE fDEFAULT = 1 AND fEMPLID = @EmplID " & vbNewLine _
                       & "                       AND (fFEEHOLD <> @FeeHold OR fDATE <> @Date) "


          ' Each CREATE ran as a separate batch, so a failure at this step leaves the WORDERS
          ' procedures created before it in place.
          .ExecuteNonQuery()

        End With

      End Using

    End Sub

#End Region

#Region "Worker new Dept and Pos. - start of work after dismissal processing queries"

    ''' <summary>
    ''' Builds the WEMPLDEPHI procedures with the same DeleteSP-then-CREATE sequence on one command.
    ''' The order number and department parameters are sized by gLenOrderNum and gLenDepartment.
    ''' </summary>
    Protected Sub CreateSPsWEmplDepHI()

      ' Creates different worker department change history and start of
      '   worker work after dismissal DB query.

      Using cmd As New SqlCommand

        With cmd

          ' This is the connection shared by every builder in the class; these commands are not
          ' given a transaction, so each CREATE takes effect as soon as it runs.
          .Connection = connection


          ' Create 'asp_addWEmplDepHI' SP.

          DeleteSP("asp_addWEmplDepHI", Nothing)

          ' Inserts without an existence check and has no OUTPUT parameter. Any rejection by the
          ' table reaches the caller as a SqlException rather than as a status value.
          .CommandText = "CREATE PROCEDURE asp_addWEmplDepHI" & vbNewLine _
                       & "  @ISN  uniqueidentifier " & sepComma & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @ORDERDATE smalldatetime " & sepComma & vbNewLine _
                       & "  @ORDERNUM nvarchar(" & CStr(gLenOrderNum) & ") " & sepComma & vbNewLine _
                       & "  @DEPARTMENT nchar(" & CStr(gLenDepartment) & ") " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    INSERT INTO WEMPLDEPHI(fISN, fEMPLID, fORDERDATE, fORDERNUM, fDEPARTMENT) " & vbNewLine _
                       & "                     VALUES(@ISN, @EmplID, @ORDERDATE, @ORDERNUM, @DEPARTMENT) "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWEmplDepHI' SP.

          DeleteSP("asp_deleteWEmplDepHI", Nothing)

          ' Removes one history row by fISN. @RowCount is 0 when the identifier is unknown.
          .CommandText = "CREATE PROCEDURE asp_deleteWEmplDepHI" & vbNewLine _
                       & "  @ISN  uniqueidentifier " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WEMPLDEPHI " & vbNewLine _
                       & "    WHERE fISN = @ISN " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWEmplDepHIByEmpl' SP.

          DeleteSP("asp_deleteWEmplDepHIByEmpl", Nothing)

          ' Removes the employee's entire department history. @RowCount is the number of rows
          ' removed.
          .CommandText = "CREATE PROCEDURE asp_deleteWEmplDepHIByEmpl" & vbNewLine _
                       & "  @EmplID  Int " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WEMPLDEPHI " & vbNewLine _
                       & "    WHERE fEMPLID = @EmplID " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_updateWEmplDepHIByEmpl' SP.

          DeleteSP("asp_updateWEmplDepHIByEmpl", Nothing)

          ' Overwrites order date, order number and department on every WEMPLDEPHI row of the
          ' employee, not only one of them. With three history rows, all three end up with the
          ' same values and @RowCount = 3.
          .CommandText = "CREATE PROCEDURE asp_updateWEmplDepHIByEmpl" & vbNewLine _
                       & "  @EmplID  Int " & sepComma & vbNewLine _
                       & "  @ORDERDATE smalldatetime " & sepComma & vbNewLine _
                       & "  @ORDERNUM nvarchar(" & CStr(gLenOrderNum) & ") " & sepComma & vbNewLine _
                       & "  @DEPARTMENT nchar(" & CStr(gLenDepartment) & ") " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    UPDATE WEMPLDEPHI SET fORDERDATE = @ORDERDATE, fORDERNUM = @ORDERNUM, fDEPARTMENT = @DEPARTMENT " & vbNewLine _
                       & "    WHERE fEMPLID = @EmplID " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_updateWEmplDepHI' SP.

          DeleteSP("asp_updateWEmplDepHI", Nothing)

          ' Update-or-insert keyed on @ISN. An existing row gets all four values, including a
          ' different employee; otherwise a new row is inserted. @RowCount is assigned only in the
          ' update branch. After an insert it is left unassigned, so the caller gets back whatever
          ' it sent in for that OUTPUT parameter and cannot rely on it to detect the insert.
          .CommandText = "CREATE PROCEDURE asp_updateWEmplDepHI" & vbNewLine _
                       & "  @ISN  uniqueidentifier " & sepComma & vbNewLine _
                       & "  @EmplID  Int " & sepComma & vbNewLine _
                       & "  @ORDERDATE smalldatetime " & sepComma & vbNewLine _
                       & "  @ORDERNUM nvarchar(" & CStr(gLenOrderNum) & ") " & sepComma & vbNewLine _
                       & "  @DEPARTMENT nchar(" & CStr(gLenDepartment) & ") " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    IF EXISTS (SELECT fEMPLID FROM WEMPLDEPHI WHERE fISN = @ISN) " & vbNewLine _
                       & "      BEGIN " & vbNewLine _
                       & "        UPDATE WEMPLDEPHI SET fEMPLID = @EmplID, fORDERNUM = @ORDERNUM, fORDERDATE = @ORDERDATE, fDEPARTMENT = @DEPARTMENT " & vbNewLine _
                       & "        WHERE fISN = @ISN " & vbNewLine _
                       & "        SET @RowCount = @@ROWCOUNT " & vbNewLine _
                       & "      END " & vbNewLine _
                       & "    ELSE " & vbNewLine _
                       & "      BEGIN  " & vbNewLine _
                       & "          INSERT INTO WEMPLDEPHI(fISN, fEMPLID, fORDERDATE, fORDERNUM, fDEPARTMENT) " & vbNewLine _
                       & "                       VALUES(@ISN, @EmplID, @ORDERDATE, @ORDERNUM, @DEPARTMENT) " & vbNewLine _
                       & "      END "

          ' After this runs, all WEMPLDEPHI procedures exist, since the method throws on the first
          ' step that fails.
          .ExecuteNonQuery()

        End With

      End Using

    End Sub


    Protected Sub CreateSPsWEmplPositionHI()

      ' Creates different worker position change history and start of
      '   worker work after dismissal DB query.

      Using cmd As New SqlCommand

        With cmd

          .Connection = connection


          ' Create 'asp_addWEmplPositionHI' SP.

          DeleteSP("asp_addWEmplPositionHI", Nothing)

          ' Like the department insert, this procedure performs no existence check and returns no
          ' status.
          .CommandText = "CREATE PROCEDURE asp_addWEmplPositionHI" & vbNewLine _
                       & "  @ISN  uniqueidentifier " & sepComma & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @ORDERDATE smalldatetime " & sepComma & vbNewLine _
                       & "  @ORDERNUM nvarchar(" & CStr(gLenOrderNum) & ") " & sepComma & vbNewLine _
                       & "  @POSITION nchar(" & CStr(gLenPosition) & ") " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    INSERT INTO WEMPLPOSITIONHI(fISN, fEMPLID, fORDERDATE, fORDERNUM, fPOSITION) " & vbNewLine _
                       & "                     VALUES(@ISN, @EmplID, @ORDERDATE, @ORDERNUM, @POSITION) "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWEmplPositionHI' SP.

          DeleteSP("asp_deleteWEmplPositionHI", Nothing)

          ' Removes one position-history row by fISN. @RowCount is 0 when it is not found.
          .CommandText = "CREATE PROCEDURE asp_deleteWEmplPositionHI" & vbNewLine _
                       & "  @ISN  uniqueidentifier " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WEMPLPOSITIONHI " & vbNewLine _
                       & "    WHERE fISN = @ISN " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWEmplPositionHIEmpl' SP.

          DeleteSP("asp_deleteWEmplPositionHIEmpl", Nothing)

          ' Removes every position-history row of the employee.
          .CommandText = "CREATE PROCEDURE asp_deleteWEmplPositionHIEmpl" & vbNewLine _
                       & "  @EmplID  Int " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WEMPLPOSITIONHI " & vbNewLine _
                       & "    WHERE fEMPLID = @EmplID " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_updateWEmplPositionHIByEmpl' SP.

          DeleteSP("asp_updateWEmplPositionHIByEmpl", Nothing)

          ' Unlike the department counterpart, this procedure has no @ORDERNUM and leaves
          ' fORDERNUM as stored. It rewrites order date and position on every history row of the
          ' employee.
          .CommandText = "CREATE PROCEDURE asp_updateWEmplPositionHIByEmpl" & vbNewLine _
                       & "  @EmplID  Int " & sepComma & vbNewLine _
                       & "  @ORDERDATE smalldatetime " & sepComma & vbNewLine _
                       & "  @POSITION nchar(" & CStr(gLenPosition) & ") " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    UPDATE WEMPLPOSITIONHI SET fORDERDATE = @ORDERDATE, fPOSITION = @POSITION " & vbNewLine _
                       & "    WHERE fEMPLID = @EmplID " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_updateWEmplPositionHI' SP.

          DeleteSP("asp_updateWEmplPositionHI", Nothing)

          ' Same upsert shape as asp_updateWEmplDepHI: @RowCount is set only when an existing fISN
          ' row was updated, never after the insert branch.
          .CommandText = "CREATE PROCEDURE asp_updateWEmplPositionHI" & vbNewLine _
                       & "  @ISN  uniqueidentifier " & sepComma & vbNewLine _
                       & "  @EmplID  Int " & sepComma & vbNewLine _
                       & "  @ORDERDATE smalldatetime " & sepComma & vbNewLine _
                       & "  @ORDERNUM nvarchar(" & CStr(gLenOrderNum) & ") " & sepComma & vbNewLine _
                       & "  @POSITION nchar(" & CStr(gLenPosition) & ") " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    IF EXISTS (SELECT fEMPLID FROM WEMPLPOSITIONHI WHERE fISN = @ISN) " & vbNewLine _
                       & "      BEGIN " & vbNewLine _
                       & "        UPDATE WEMPLPOSITIONHI SET fEMPLID = @EmplID, fORDERNUM = @ORDERNUM, fORDERDATE = @ORDERDATE, fPOSITION = @POSITION " & vbNewLine _
                       & "        WHERE fISN = @ISN " & vbNewLine _
                       & "        SET @RowCount = @@ROWCOUNT " & vbNewLine _
                       & "      END " & vbNewLine _
                       & "    ELSE " & vbNewLine _
                       & "      BEGIN  " & vbNewLine _
                       & "          INSERT INTO WEMPLPOSITIONHI(fISN, fEMPLID, fORDERDATE, fORDERNUM, fPOSITION) " & vbNewLine _
                       & "                       VALUES(@ISN, @EmplID, @ORDERDATE, @ORDERNUM, @POSITION) " & vbNewLine _
                       & "      END "

          .ExecuteNonQuery()

        End With

      End Using

    End Sub

#End Region

#Region "Salary calculation document processing queries"

    ''' <summary>
    ''' Builds the WENTRIES procedures, which cover row insertion, deletions by document, by
    ''' employee or by date, and the updates that write coefficients, tax sums and the base
    ''' reference back into rows. Some updates locate a row by fROWID and others by date, employee
    ''' and FeeHold together. A caller must therefore use the procedure that matches the key it
    ''' holds, because the date, employee and FeeHold triple can match several rows.
    ''' </summary>
    Protected Sub CreateSPsWEntries()

      'Creates salary calculation entries DB query.

      Using cmd As New SqlCommand

        With cmd

          ' Create 'asp_addWEntriesRow' SP.

          DeleteSP("asp_addWEntriesRow", Nothing)

          ' The connection is assigned after the first DeleteSP call. That call does not receive
          ' this command, so all that matters is that the assignment precedes the first
          ' ExecuteNonQuery.
          .Connection = connection

          ' The INSERT column list and the VALUES list pair up by position. Both follow an order
          ' that differs from the parameter declarations: for example, @FHMANDPENS is declared
          ' after @FHAVERAGEWAGES but listed after @FHEMPLOYERSOCIAL. A new column has to be
          ' declared and placed at the same position in both lists, or values land in the wrong
          ' columns. @SummIncTax feeds fINCTAXSUMM. fROWID is not supplied here, although later
          ' procedures look rows up by it. Every call adds a row, with no duplicate check.
          .CommandText = "CREATE PROCEDURE asp_addWEntriesRow" & vbNewLine _
                       & "  @Date smalldatetime " & sepComma & vbNewLine _
                       & "  @FactDate smalldatetime " & sepComma & vbNewLine _
                       & "  @VacDate smalldatetime " & sepComma & vbNewLine _
                       & "  @OpISN uniqueidentifier " & sepComma & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @Department nchar(" & CStr(gLenDepartment) & ") " & sepComma & vbNewLine _
                       & "  @FeeHold nchar(" & CStr(gLenFeesHolds) & ") " & sepComma & vbNewLine _
                       & "  @FHType char(1) " & sepComma & vbNewLine _
                       & "  @FHVARRS bit " & sepComma & vbNewLine _
                       & "  @FHINCOMETAX bit " & sepComma & vbNewLine _
                       & "  @FHCALCDUE bit " & sepComma & vbNewLine _
                       & "  @FHTRADEUNIONDUES bit " & sepComma & vbNewLine _
                       & "  @FHINCOMETYPE char(1) " & sepComma & vbNewLine _
                       & "  @FHREDUCEDINCOME bit " & sepComma & vbNewLine _
                       & "  @FHAVERAGEWAGES char(1) " & sepComma & vbNewLine _
                       & "  @FHMANDPENS bit " & sepComma & vbNewLine _
                       & "  @FHEMPLPENS bit " & sepComma & vbNewLine _
                       & "  @FHEMPLOYEESOCIAL bit " & sepComma & vbNewLine _
                       & "  @FHEMPLOYERSOCIAL bit " & sepComma & vbNewLine _
                       & "  @EMPLREZIDENT bit " & sepComma & vbNewLine _
                       & "  @EMPLINCOMETAX bit " & sepComma & vbNewLine _
                       & "  @EMPLREDUCEPENSION bit " & sepComma & vbNewLine _
                       & "  @EMPLTRADEUNIONPERC smallmoney " & sepComma & vbNewLine _
                       & "  @EMPLPARTICIPATION char(1) " & sepComma & vbNewLine _
                       & "  @EMPLSTAMPFEE char(1) " & sepComma & vbNewLine _
                       & "  @EMPLEmployerPerc smallmoney " & sepComma & vbNewLine _
                       & "  @EMPLEmployerSumm money " & sepComma & vbNewLine _
                       & "  @EMPLEMPLOYEESOCIAL bit " & sepComma & vbNewLine _
                       & "  @EMPLEMPLOYERSOCIAL bit " & sepComma & vbNewLine _
                       & "  @GenDays smallmoney " & sepComma & vbNewLine _
                       & "  @GenHours money " & sepComma & vbNewLine _
                       & "  @Days smallmoney " & sepComma & vbNewLine _
                       & "  @Hours money " & sepComma & vbNewLine _
                       & "  @Tabcode nchar(" & CStr(gLenTabel) & ") " & sepComma & vbNewLine _
                       & "  @Coeff money " & sepComma & vbNewLine _
                       & "  @Summ money " & sepComma & vbNewLine _
                       & "  @SummR money " & sepComma & vbNewLine _
                       & "  @SummIncTax money " & sepComma & vbNewLine _
                       & "  @SummMandPens money " & sepComma & vbNewLine _
                       & "  @SummStampFee money " & sepComma & vbNewLine _
                       & "  @PaidBy char(1) " & sepComma & vbNewLine _
                       & "  @Acc nvarchar(" & CStr(gLenSintAcc) & ") " & sepComma & vbNewLine _
                       & "  @AccCorr nvarchar(" & CStr(gLenSintAcc) & ") " & sepComma & vbNewLine _
                       & "  @PartID int  " & sepComma & vbNewLine _
                       & "  @PartIDCor int  " & sepComma & vbNewLine _
                       & "  @Analytic1 nvarchar(" & CStr(gLenSintAcc) & ") " & sepComma & vbNewLine _
                       & "  @Analytic2 nvarchar(" & CStr(gLenSintAcc) & ") " & sepComma & vbNewLine _
                       & "  @Base uniqueidentifier " & sepComma & vbNewLine _
                       & "  @SplitVacEntries bit " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    INSERT INTO WENTRIES(fDATE, fFACTDATE, fVACDATE, fOPISN, fEMPLID" & vbNewLine _
                       & "                       , fDEPARTMENT, fFEEHOLD, fFHTYPE, fFHVARRS, fFHINCOMETAX" & vbNewLine _
                       & "                       , fFHCALCDUE, fFHTRADEUNIONDUES, fFHINCOMETYPE" & vbNewLine _
                       & "                       , fFHREDUCEDINCOME, fFHAVERAGEWAGES, fFHEMPLOYEESOCIAL, fFHEMPLOYERSOCIAL" & vbNewLine _
                       & "                       , fFHMANDPENS, fFHEMPLPENS, fEMPLREZIDENT, fEMPLSTAMPFEE" & vbNewLine _
                       & "                       , fEMPLINCOMETAX, fEMPLREDUCEPENSION, fEMPLTRADEUNIONPERC" & vbNewLine _
                       & "                       , fEMPLPARTICIPATION, fEMPLEMPLOYERPERC, fEMPLEMPLOYERSUMM" & vbNewLine _
                       & "                       , fEMPLEMPLOYEESOCIAL, fEMPLEMPLOYERSOCIAL" & vbNewLine _
                       & "                       , fGENDAYS, fGENHOURS, fDAYS, fHOURS, fTABCODE, fCOEFF, fSUMM" & vbNewLine _
                       & "                       , fSUMMR, fINCTAXSUMM, fSUMMMANDPENS, fSUMMSTAMPFEE" & vbNewLine _
                       & "                       , fPAIDBY, fACC, fACCCORR, fBASE " & vbNewLine _
                       & "                       , fPARTID, fPARTIDCOR, fANALYTIC1, fANALYTIC2, fSPLITVACENTRIES ) " & vbNewLine _
                       & "                 VALUES(@Date, @FactDate, @VacDate, @OpISN, @EmplID " & vbNewLine _
                       & "                       , @Department, @FeeHold, @FHType, @FHVARRS, @FHINCOMETAX" & vbNewLine _
                       & "                       , @FHCALCDUE, @FHTRADEUNIONDUES, @FHINCOMETYPE" & vbNewLine _
                       & "                       , @FHREDUCEDINCOME, @FHAVERAGEWAGES, @FHEMPLOYEESOCIAL, @FHEMPLOYERSOCIAL" & vbNewLine _
                       & "                       , @FHMANDPENS, @FHEMPLPENS, @EMPLREZIDENT, @EMPLSTAMPFEE" & vbNewLine _
                       & "                       , @EMPLINCOMETAX, @EMPLREDUCEPENSION, @EMPLTRADEUNIONPERC" & vbNewLine _
                       & "                       , @EMPLPARTICIPATION, @EMPLEmployerPerc, @EMPLEmployerSumm" & vbNewLine _
                       & "                       , @EMPLEMPLOYEESOCIAL, @EMPLEMPLOYERSOCIAL" & vbNewLine _
                       & "                       , @GenDays, @GenHours, @Days, @Hours, @Tabcode, @Coeff, @Summ" & vbNewLine _
                       & "                       , @SummR, @SummIncTax, @SummMandPens, @SummStampFee" & vbNewLine _
                       & "                       , @PaidBy, @Acc, @AccCorr, @Base " & vbNewLine _
                       & "                       , @PartID, @PartIDCor, @Analytic1, @Analytic2, @SplitVacEntries ) "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWEntriesRowsForEmployee' SP.

          DeleteSP("asp_deleteWEntriesRowsForEmployee", Nothing)

          ' Deletes only the employee's rows belonging to document @OpISN. The same employee's
          ' rows in other documents stay.
          .CommandText = "CREATE PROCEDURE asp_deleteWEntriesRowsForEmployee" & vbNewLine _
                       & "  @OpISN uniqueidentifier " & sepComma & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WENTRIES WHERE fOPISN = @OpISN AND fEMPLID = @EmplID " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWEntriesRowsForDoc' SP.

          DeleteSP("asp_deleteWEntriesRowsForDoc", Nothing)

          ' Clears every row of one document. @RowCount = 0 means the document had no entries.
          .CommandText = "CREATE PROCEDURE asp_deleteWEntriesRowsForDoc" & vbNewLine _
                       & "  @OpISN uniqueidentifier " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WENTRIES WHERE fOPISN = @OpISN " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWEntriesRowForEmpl' SP.

          DeleteSP("asp_deleteWEntriesRowForEmpl", Nothing)

          ' Keys on employee and date only, so the employee's rows on that date are removed from
          ' every document and for every FeeHold.
          .CommandText = "CREATE PROCEDURE asp_deleteWEntriesRowForEmpl" & vbNewLine _
                       & "  @Date smalldatetime " & sepComma & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WENTRIES WHERE fEMPLID = @EmplID AND  fDATE = @Date " & vbNewLine _
                       & "   SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_updateWEntriesRowAfterSyntEntries' SP.

          DeleteSP("asp_updateWEntriesRowAfterSyntEntries", Nothing)

          ' Writes @Base into fBASE on all of the employee's rows for the date, across FeeHold
          ' values and documents. It has no OUTPUT parameter, so the caller cannot see how many
          ' rows were changed.
          .CommandText = "CREATE PROCEDURE asp_updateWEntriesRowAfterSyntEntries" & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @Date smalldatetime " & sepComma & vbNewLine _
                       & "  @Base uniqueidentifier " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    UPDATE WENTRIES SET fBASE = @Base " & vbNewLine _
                       & "    WHERE fEMPLID = @EmplID AND fDATE = @Date "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWentries_PttelEHOperationsEmployeesList1' SP.

          DeleteSP("asp_deleteWentries_PttelEHOperationsEmployeesList1", Nothing)
          ' The WHERE clause continues with the text that StringExtension.CreateListCondition
          ' returns for the given list string and the column fFEEHOLD. That text is joined
          ' directly after "@Date " and before the SET, so it must supply its own leading keyword
          ' for the procedure to parse. These lines join without vbNewLine, which T-SQL accepts
          ' because spaces separate the tokens. The list is fixed into the procedure when it is
          ' created.
          .CommandText = "CREATE PROCEDURE asp_deleteWentries_PttelEHOperationsEmployeesList1" & vbNewLine _
                        & "  @EmplID int " & sepComma & vbNewLine _
                        & "  @Date smalldatetime " & sepComma & vbNewLine _
                        & "  @RowCount int OUTPUT " & vbNewLine _
                        & "  AS " & vbNewLine _
                        & "    DELETE FROM WENTRIES " & _
                        "    WHERE fEMPLID = @EmplID AND fDATE = @Date " & StringExtension.CreateListCondition("- 971 973 941 942 943 946 947 948", "fFEEHOLD", " ", True) &
                        "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()


          ' Create 'asp_deleteWentries_PttelEHOperationsEmployeesList2' SP.

          DeleteSP("asp_deleteWentries_PttelEHOperationsEmployeesList2", Nothing)
          ' Built the same way as List1, but with a list string that begins with "+" rather than
          ' "-" and holds different values. The condition CreateListCondition builds from it
          ' decides which of the employee's rows on that date are deleted.
          .CommandText = "CREATE PROCEDURE asp_deleteWentries_PttelEHOperationsEmployeesList2" & vbNewLine _
                        & "  @EmplID int " & sepComma & vbNewLine _
                        & "  @Date smalldatetime " & sepComma & vbNewLine _
                        & "  @RowCount int OUTPUT " & vbNewLine _
                        & "  AS " & vbNewLine _
                        & "    DELETE FROM WENTRIES " & _
                        "    WHERE fEMPLID = @EmplID AND fDATE = @Date " & StringExtension.CreateListCondition("+ 951 971", "fFEEHOLD", " ", True) &
                        "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()


          ' Create 'asp_getSysFHOPISNFromWentries' SP.

          DeleteSP("asp_getSysFHOPISNFromWentries", Nothing)
          ' Returns at most one fOPISN as a result set rather than as an OUTPUT value, so the
          ' caller must read it with a reader or ExecuteScalar. @RowCount follows the SELECT: 1
          ' when a matching row exists and 0 otherwise. There is no ORDER BY, so when several rows
          ' match, which one's fOPISN comes back is not determined.
          .CommandText = "CREATE PROCEDURE asp_getSysFHOPISNFromWentries" & vbNewLine _
                        & "  @EmplID int " & sepComma & vbNewLine _
                        & "  @Date smalldatetime " & sepComma & vbNewLine _
                        & "  @RowCount int OUTPUT " & vbNewLine _
                        & "  AS " & vbNewLine _
                        & "    SELECT TOP(1) fOPISN FROM WENTRIES " & _
                        "    WHERE fEMPLID = @EmplID AND fDATE = @Date " & StringExtension.CreateListCondition("+ 905 951 904 911", "fFEEHOLD", " ", True) &
                        "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()


          ' Create 'asp_deleteWentries_CalcOneSalary1' SP.

          DeleteSP("asp_deleteWentries_CalcOneSalary1", Nothing)

          ' Uses the same construction as the list-based deletes, with a longer "+" list. It
          ' removes the employee's rows on that date that the generated fFEEHOLD condition
          ' selects.
          .CommandText = "CREATE PROCEDURE asp_deleteWentries_CalcOneSalary1" & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @Date smalldatetime " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WENTRIES " & _
                        "    WHERE fEMPLID = @EmplID AND fDATE = @Date " & StringExtension.CreateListCondition("+ 900 903 905 951 904 906 989 907 987 911", "fFEEHOLD", " ", True) &
                        "    SET @RowCount = @@ROWCOUNT "
          .ExecuteNonQuery()


          ' Create 'asp_editWentries_CalcOneSalary2' SP.

          DeleteSP("asp_editWentries_CalcOneSalary2", Nothing)

          ' Writes @Coeff into fCOEFF of every row matching date, employee and FeeHold.
          ' asp_editWentries_CalcTaxes2 resets fCOEFF to 0 on the same key, so running it after
          ' this procedure discards the coefficient.
          .CommandText = "CREATE PROCEDURE asp_editWentries_CalcOneSalary2" & vbNewLine _
                       & "  @Coeff money " & sepComma & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @Date smalldatetime " & sepComma & vbNewLine _
                       & "  @FeeHold nchar(" & CStr(gLenFeesHolds) & ") " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    UPDATE WENTRIES " & vbNewLine _
                       & "      SET fCOEFF = @Coeff " & vbNewLine _
                       & "    WHERE fDATE = @Date AND fEMPLID = @EmplID AND fFEEHOLD = @FeeHold " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_editWentries_CalcTaxes1' SP.

          DeleteSP("asp_editWentries_CalcTaxes1", Nothing)

          ' Updates a single row by fROWID with the income tax, mandatory pension and stamp fee
          ' sums and both hour figures. fCOEFF is left alone, unlike in CalcTaxes2. @RowCount = 0
          ' means no row has that id.
          .CommandText = "CREATE PROCEDURE asp_editWentries_CalcTaxes1" & vbNewLine _
                       & "  @IncTaxSumm money " & sepComma & vbNewLine _
                       & "  @MandPensSumm money " & sepComma & vbNewLine _
                       & "  @StampFeeSumm money " & sepComma & vbNewLine _
                       & "  @GenHours money " & sepComma & vbNewLine _
                       & "  @Hours money " & sepComma & vbNewLine _
                       & "  @RowID int " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    UPDATE WENTRIES " & vbNewLine _
                       & "      SET fINCTAXSUMM = @IncTaxSumm, fGENHOURS = @GenHours, fSUMMSTAMPFEE = @StampFeeSumm " & vbNewLine _
                       & "                      , fSUMMMANDPENS = @MandPensSumm, fHOURS = @Hours" & vbNewLine _
                       & "    WHERE fROWID = @RowID " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_editWentries_CalcTaxes2' SP.

          DeleteSP("asp_editWentries_CalcTaxes2", Nothing)

          ' Writes the same five values as CalcTaxes1 but keyed on date, employee and FeeHold, so
          ' one call can update several rows. It also sets fCOEFF to 0.
          .CommandText = "CREATE PROCEDURE asp_editWentries_CalcTaxes2" & vbNewLine _
                       & "  @IncTaxSumm money " & sepComma & vbNewLine _
                       & "  @MandPensSumm money " & sepComma & vbNewLine _
                       & "  @StampFeeSumm money " & sepComma & vbNewLine _
                       & "  @GenHours money " & sepComma & vbNewLine _
                       & "  @Hours money " & sepComma & vbNewLine _
                       & "  @Date smalldatetime " & sepComma & vbNewLine _
                       & "  @EmplID int " & sepComma & vbNewLine _
                       & "  @FeeHold nchar(" & CStr(gLenFeesHolds) & ") " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    UPDATE WENTRIES " & vbNewLine _
                       & "      SET fINCTAXSUMM = @IncTaxSumm, fGENHOURS = @GenHours, fSUMMSTAMPFEE = @StampFeeSumm " & vbNewLine _
                       & "            , fSUMMMANDPENS = @MandPensSumm, fHOURS = @Hours, fCOEFF = 0" & vbNewLine _
                       & "    WHERE fDATE = @Date AND fEMPLID = @EmplID AND fFEEHOLD = @FeeHold " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_editWentries_CalcTaxes3' SP.

          DeleteSP("asp_editWentries_CalcTaxes3", Nothing)

          ' @Summ is stored in fSUMMR, not fSUMM, so fSUMM keeps the amount written by
          ' asp_addWEntriesRow.
          .CommandText = "CREATE PROCEDURE asp_editWentries_CalcTaxes3" & vbNewLine _
                       & "  @Summ money " & sepComma & vbNewLine _
                       & "  @RowID int " & sepComma & vbNewLine _
                       & "  @RowCount int OUTPUT " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    UPDATE WENTRIES " & vbNewLine _
                       & "      SET fSUMMR = @Summ " & vbNewLine _
                       & "    WHERE fROWID = @RowID " & vbNewLine _
                       & "    SET @RowCount = @@ROWCOUNT "

          .ExecuteNonQuery()


          ' Create 'asp_editWentries_CalcIncTaxByPay' SP.

          DeleteSP("asp_editWentries_CalcIncTaxByPay", Nothing)

          ' The parameter names differ from the target columns: @SocTaxSumm goes into
          ' fSUMMMANDPENS and @GrossSumm into fSUMMSTAMPFEE. The update covers all of the
          ' employee's rows in document @OpISN. There is no @RowCount, so a call that matches
          ' nothing passes silently.
          .CommandText = "CREATE PROCEDURE asp_editWentries_CalcIncTaxByPay" & vbNewLine _
                       & "  @IncTaxSumm money " & sepComma & vbNewLine _
                       & "  @SocTaxSumm money " & sepComma & vbNewLine _
                       & "  @GrossSumm money " & sepComma & vbNewLine _
                       & "  @OpISN uniqueidentifier " & sepComma & vbNewLine _
                       & "  @EmplID int " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    UPDATE WENTRIES " & vbNewLine _
                       & "      SET fINCTAXSUMM = @IncTaxSumm, fSUMMMANDPENS = @SocTaxSumm, fSUMMSTAMPFEE = @GrossSumm " & vbNewLine _
                       & "    WHERE fOPISN = @OpISN AND fEMPLID = @EmplID "

          .ExecuteNonQuery()

        End With

      End Using

    End Sub


    ''' <summary>
    ''' Builds the insert and delete procedures for WGFACTPERIOD; both identify a period by fISN.
    ''' </summary>
    Protected Sub CreateSPsWGFactPeriod()

      ' Create DB queries for generated factual work period data 
      '   modification

      Using cmd As New SqlCommand

        With cmd

          ' Create 'asp_addWGFactPeriod' SP.
          DeleteSP("asp_addWGFactPeriod", Nothing)

          .Connection = connection

          ' Stores the period as given. Nothing checks that @StartDate precedes @EndDate or that
          ' @ISN is not already present.
          .CommandText = "CREATE PROCEDURE asp_addWGFactPeriod" & vbNewLine _
                       & "  @ISN uniqueidentifier " & sepComma & vbNewLine _
                       & "  @StartDate smalldatetime  " & sepComma & vbNewLine _
                       & "  @EndDate smalldatetime  " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    BEGIN " & vbNewLine _
                       & "      INSERT INTO WGFACTPERIOD(fISN, fSTARTDATE, fENDDATE) " & vbNewLine _
                       & "                          VALUES(@ISN, @StartDate, @EndDate) " & vbNewLine _
                       & "    END "

          .ExecuteNonQuery()


          ' Create 'asp_deleteWGFactPeriod' SP.

          DeleteSP("asp_deleteWGFactPeriod", Nothing)

          ' Deletes by fISN with no OUTPUT parameter, so an unknown @ISN changes nothing and
          ' reports nothing.
          .CommandText = "CREATE PROCEDURE asp_deleteWGFactPeriod" & vbNewLine _
                       & "  @ISN uniqueidentifier " & vbNewLine _
                       & "  AS " & vbNewLine _
                       & "    DELETE FROM WGFACTPERIOD " & vbNewLine _
                       & "    WHERE fISN = @ISN "

          .ExecuteNonQuery()

        End With

      End Using

    End Sub

#End Region

#Region "Fixed assets document processing queries"

    ''' <summary>
    ''' Runs the fixed-asset builders one after another in the listed order. An exception from any
    ''' of them stops the call, and the builders after it do not run.
    ''' </summary>
    Protected Sub CreateFixedAssetsSPs()

      ' Create DB queries for fixed assets processing

      CreateSPsFADepartment()
      CreateSPsFAGroups()
      CreateSPsFAType()
      CreateSPsFAINITVALUES()
      CreateSPsFAOperations()
      CreateSPsFAInvNum()
      CreateSPsFAMoveList()
      CreateSPsFAAMTList()
      CreateSPsFACalcList()
      CreateSPsFARest()
      CreateSPsFADraftMoveList()
      CreateSPsFADraftAMTList()
      CreateSPsFADraftCalcList()
      CreateSPsFADraft5Docs()

    End Sub

#End Region

#End Region

  End Class

End Namespace
