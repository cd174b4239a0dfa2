' Schema and data upgrade steps for the accountant database, each one carried by the DBManager
' partial class and tied to a version number. The _SQL steps take a DBCreater and use its column
' check so that each column is added only when it is missing. They return the target version
' without storing it. The _VB steps rewrite data through commands on the shared mBOS connection
' and then write the target version into CoreParams().DBVersion. Convert6027To6030_VB also calls
' the two Friend helpers, which round memorial order sums and seed formula codes.
Imports QuataVik.Accountant.BusinessObjects.DBManagement.INIT
Imports QuataVik.Core

Namespace DBManagement
    Partial Public Class DBManager
        Inherits QuataVik.Core.DBManagement.DBManagerBase

        ''' <summary>
        ''' Adds the 6113 columns to PARTNERSMT, MATERIALS, SERVICES, PARTNERS,
        ''' RECEIVEDTAXINVOICELIST, BANKTRANSACTIONS and RECEIVEDSERVICELIST. Each block probes for
        ''' one column and, if that column is absent, adds all of the block's columns. A rerun after
        ''' a partial failure therefore skips any block whose probed column already exists.
        ''' </summary>
        Private Function Convert6112To6113_SQL(ByVal xDBCreater As DBManagement.DBCreater) As Integer

            Dim xTableName As String
            xTableName = ""

            xTableName = "PARTNERSMT"
            ' Only fPARTITEMUNITID is probed; when it exists, fPARTITEMUNITNAME is taken to exist
            ' as well, since one ALTER adds both.
            If Not xDBCreater.ExistsColumnInTable(xTableName, "fPARTITEMUNITID") Then
                'Create column fPARTITEMUNITID and  fPARTITEMUNITNAME
                Using xSqlCommand As New SqlClient.SqlCommand
                    With xSqlCommand
                        .Connection = mBOS.Connection
                        ' 3600 seconds gives each ALTER and UPDATE up to an hour, far beyond the
                        ' 30-second SqlCommand default, because these statements touch every row
                        ' of the table.
                        .CommandTimeout = 3600

                        ' SQL Server refuses to add a NOT NULL column without a default to a table
                        ' that already has rows. So each column is added as nullable, every row is
                        ' given a value, and only then is the column altered to NOT NULL.
                        .CommandText = " ALTER TABLE " & xTableName & "     ADD fPARTITEMUNITID smallint " _
                                           & "      , fPARTITEMUNITNAME nvarchar(" & 50 & ") "
                        .ExecuteNonQuery()

                        .CommandText = " UPDATE " & xTableName & " SET fPARTITEMUNITID = 0, fPARTITEMUNITNAME = '' "
                        .ExecuteNonQuery()

                        ' ALTER COLUMN changes one column per statement, so each column is
                        ' tightened separately; this succeeds only because the UPDATE above left
                        ' no NULLs.
                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fPARTITEMUNITID smallint NOT NULL "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fPARTITEMUNITNAME nvarchar(" & 50 & ") NOT NULL "
                        .ExecuteNonQuery()

                    End With
                End Using
            End If


            xTableName = "MATERIALS"
            ' Two passes share one block: i = 0 handles MATERIALS and i = 1 switches the name to
            ' SERVICES, so fEXPORTEDB2B is checked and added separately in each table.
            For i As Integer = 0 To 1
                If i = 1 Then
                    xTableName = "SERVICES"
                End If
                If Not xDBCreater.ExistsColumnInTable(xTableName, "fEXPORTEDB2B") Then
                    'Create column fEXPORTEDB2B
                    Using xSqlCommand As New SqlClient.SqlCommand
                        With xSqlCommand
                            .Connection = mBOS.Connection
                            .CommandTimeout = 3600

                            .CommandText = " ALTER TABLE " & xTableName & "     ADD fEXPORTEDB2B bit "
                            .ExecuteNonQuery()

                            .CommandText = " UPDATE " & xTableName & " SET fEXPORTEDB2B = 0"
                            .ExecuteNonQuery()

                            .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fEXPORTEDB2B bit NOT NULL "
                            .ExecuteNonQuery()
                        End With
                    End Using
                End If
            Next

            xTableName = "MATERIALS"
            If Not xDBCreater.ExistsColumnInTable(xTableName, "fCPACODE") Then
                'Create column fCPACODE
                Using xSqlCommand As New SqlClient.SqlCommand
                    With xSqlCommand
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600

                        ' MATERIALS gets fCPACODE plus the money columns fMINQTY and fMAXQTY in
                        ' one statement, while SERVICES below gets only fCPACODE; each table is
                        ' probed on fCPACODE on its own.
                        .CommandText = " ALTER TABLE " & xTableName & "    ADD fCPACODE nvarchar(" & 10 & ") " _
                                           & "     , fMINQTY money " _
                                           & "     , fMAXQTY money "
                        .ExecuteNonQuery()

                        .CommandText = " UPDATE " & xTableName & " SET fCPACODE = '', fMINQTY = 0, fMAXQTY = 0 "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fCPACODE nvarchar(" & 10 & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fMINQTY money NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fMAXQTY money NOT NULL "
                        .ExecuteNonQuery()

                    End With
                End Using
            End If

            xTableName = "SERVICES"
            If Not xDBCreater.ExistsColumnInTable(xTableName, "fCPACODE") Then
                'Create column fCPACODE
                Using xSqlCommand As New SqlClient.SqlCommand
                    With xSqlCommand
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600

                        .CommandText = " ALTER TABLE " & xTableName & "    ADD fCPACODE nvarchar(" & 10 & ") "
                        .ExecuteNonQuery()

                        .CommandText = " UPDATE " & xTableName & " SET fCPACODE = '' "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fCPACODE nvarchar(" & 10 & ") NOT NULL "
                        .ExecuteNonQuery()

                    End With
                End Using
            End If

            'Partners
            xTableName = "PARTNERS"
            If Not xDBCreater.ExistsColumnInTable(xTableName, "fEMAIL") Then
                'Create column fEMAIL
                Using xSqlCommand As New SqlClient.SqlCommand
                    With xSqlCommand
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600

                        .CommandText = " ALTER TABLE " & xTableName & "  ADD fEMAIL nvarchar(" & 129 & ") "
                        .ExecuteNonQuery()

                        .CommandText = " UPDATE " & xTableName & " SET fEMAIL = '' "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fEMAIL nvarchar(" & 129 & ") NOT NULL "
                        .ExecuteNonQuery()

                    End With
                End Using
            End If


            xTableName = "RECEIVEDTAXINVOICELIST"
            If Not xDBCreater.ExistsColumnInTable(xTableName, "fITEMEXTERNALCODE") Then
                'Create column fITEMEXTERNALCODE
                Using xSqlCommand As New SqlClient.SqlCommand
                    With xSqlCommand
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600

                        ' The three column definitions are joined with &= into one ALTER, so the
                        ' three columns are added together or not at all.
                        .CommandText = " ALTER TABLE " & xTableName & "    ADD fITEMID int "
                        .CommandText &= "      , fITEMEXTERNALCODE nvarchar(" & 20 & ") "
                        .CommandText &= "      , fUNITID smallint "
                        .ExecuteNonQuery()

                        ' Existing rows get fITEMID -1, an empty external code and unit 0 before
                        ' the columns become NOT NULL.
                        .CommandText = " UPDATE " & xTableName & " SET fITEMID = -1, fITEMEXTERNALCODE = '', fUNITID = 0 "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fITEMID int NOT NULL "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fITEMEXTERNALCODE nvarchar(" & 20 & ") NOT NULL "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fUNITID smallint NOT NULL "
                        .ExecuteNonQuery()

                    End With
                End Using
            End If

            xTableName = "BANKTRANSACTIONS"
            If Not xDBCreater.ExistsColumnInTable(xTableName, "fTRANSACTIONID") Then
                'Create column fTRANSACTIONID
                Using xSqlCommand As New SqlClient.SqlCommand
                    With xSqlCommand
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600

                        .CommandText = " ALTER TABLE " & xTableName & "   ADD fTRANSACTIONID nvarchar(" & 20 & ") "
                        .ExecuteNonQuery()

                        .CommandText = " UPDATE " & xTableName & " SET fTRANSACTIONID = '' "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fTRANSACTIONID nvarchar(" & 20 & ") NOT NULL "
                        .ExecuteNonQuery()

                    End With
                End Using
            End If

            xTableName = "RECEIVEDSERVICELIST"
            If Not xDBCreater.ExistsColumnInTable(xTableName, "fSERVNAME") Then
                'Create column fSERVNAME
                Using xSqlCommand As New SqlClient.SqlCommand
                    With xSqlCommand
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600

                        .CommandText = " ALTER TABLE " & xTableName & "   ADD fSERVNAME nvarchar(" & 200 & ") "
                        .ExecuteNonQuery()

                        ' Blanking every row first means rows with no matching SERVICES entry
                        ' still hold '' when the column becomes NOT NULL. The join below then
                        ' copies the caption: a row with fSERVID 5 takes the fCAPTION of service
                        ' 5, while a row whose fSERVID matches nothing keeps ''.
                        .CommandText = " UPDATE " & xTableName & " SET fSERVNAME = '' "
                        .ExecuteNonQuery()

                        .CommandText = "UPDATE L SET L.fSERVNAME = S.fCAPTION " _
                                    & "FROM " & xTableName & " AS L INNER JOIN SERVICES AS S  " _
                                    & " ON L.fSERVID = S.fSERVID "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fSERVNAME nvarchar(" & 200 & ") NOT NULL "
                        .ExecuteNonQuery()

                    End With
                End Using
            End If

            ' Reports the target version to the caller; unlike the _VB steps, nothing here writes
            ' DBVersion.
            Return DBVersionLogNumbers.DBV_6113
        End Function

        ''' <summary>
        ''' Clears fBASEISN on every document of the payment order type and leaves all other
        ''' document types untouched.
        ''' </summary>
        Private Function Convert6108To6109_VB() As Integer
            Dim xResult As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6109

            Using xSqlCommand As New SqlClient.SqlCommand
                xSqlCommand.Connection = mBOS.Connection()
                xSqlCommand.CommandTimeout = 3600
                xSqlCommand.CommandText = "UPDATE DOCUMENTS SET fBASEISN = null WHERE fDOCTYPE = " & DocumentType.PayOrdDoc
                xSqlCommand.ExecuteNonQuery()
            End Using

            ' The version is recorded only after the UPDATE succeeds, so an exception leaves the
            ' stored version unchanged and the step can be run again.
            mBOS.CoreParams().DBVersion = xResult

            Return xResult
        End Function

        Private Function Convert6112To6113_VB() As Integer
            Dim xResult As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6113

            ' ImportElement writes the 6113 parameter values using the same mBOS instance; the
            ' version is recorded only after that call returns.
            Dim xImpElem As New ImportElement(mBOS)
            xImpElem.New_Param_Values_6113()

            mBOS.CoreParams().DBVersion = xResult
            Return xResult
        End Function

        ''' <summary>
        ''' Adds fACTORID and fVATPAYER to PARTNERS, each under its own existence check, so one can
        ''' still be added on a run where the other already exists.
        ''' </summary>
        Private Function Convert6113To6114_SQL(ByVal xDBCreater As DBManagement.DBCreater) As Integer

            Dim xTableName As String
            xTableName = ""

            xTableName = "PARTNERS"
            If Not xDBCreater.ExistsColumnInTable(xTableName, "fACTORID") Then
                'Create column fACTORID 
                Using xSqlCommand As New SqlClient.SqlCommand
                    With xSqlCommand
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600

                        .CommandText = " ALTER TABLE " & xTableName & "    ADD fACTORID int "
                        .ExecuteNonQuery()

                        ' Existing partners get fACTORID -1 before the column becomes NOT NULL.
                        .CommandText = " UPDATE " & xTableName & " SET fACTORID = -1 "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fACTORID int NOT NULL "
                        .ExecuteNonQuery()

                    End With
                End Using
            End If

            ' xTableName still holds PARTNERS from above, so this check and its ALTERs target the
            ' same table.
            If Not xDBCreater.ExistsColumnInTable(xTableName, "fVATPAYER") Then
                'Create column fVATPAYER 
                Using xSqlCommand As New SqlClient.SqlCommand
                    With xSqlCommand
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600

                        .CommandText = " ALTER TABLE " & xTableName & "    ADD fVATPAYER bit "
                        .ExecuteNonQuery()

                        ' Every existing partner starts as a VAT payer (1) before the column
                        ' becomes NOT NULL.
                        .CommandText = " UPDATE " & xTableName & " SET fVATPAYER = 1 "
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fVATPAYER bit NOT NULL "
                        .ExecuteNonQuery()

                    End With
                End Using
            End If

            ' Returns the target version as a plain number and, like the other _SQL step, does not
            ' write DBVersion.
            Return 6114
        End Function

        ''' <summary>
        ''' Sets fEXPIREDDATE to CommonConstants.maxOPDate on every party that still has a positive
        ''' net quantity in MTHI, then records version 6114.
        ''' </summary>
        Private Function Convert6113To6114_VB() As Integer
            Dim xResult As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6114

            Using xSqlCommand As New SqlClient.SqlCommand
                xSqlCommand.Connection = mBOS.Connection()
                ' The CTE nets MTHI quantities per party base and row, counting rows with fDBCR =
                ' 0 as negative and all others as positive. A party with an incoming 10 (fDBCR 1)
                ' and an outgoing 4 (fDBCR 0) nets 6 and is updated, while a party netting 0 or
                ' less keeps its date. ISNULL turns a NULL sum into 0, so such a party fails the >
                ' 0 test.
                xSqlCommand.CommandTimeout = 3600

                ''Po istoricheskim dannim FIFO ...
                xSqlCommand.CommandText = " With AvailParties AS  " _
                                       & " ( " _
                                       & vbTab & "SELECT fPARTYBASE, fPARTYROW " _
                                       & "    FROM MTHI " _
                                       & "    group by fPARTYBASE, fPARTYROW " _
                                       & "    having ISNULL(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) > 0 " _
                                       & "   ) " _
                                       & " UPDATE PARTIES set fEXPIREDDATE = @ExpDate " _
                                       & " FROM PARTIES AS P inner join AvailParties AS AV  " _
                                       & "      ON (AV.fPARTYBASE = P.fPARTYBASE AND AV.fPARTYROW = P.fPARTYROW) "
                ' The date goes in as a SmallDateTime parameter instead of being concatenated into
                ' the text, so no date-to-string conversion is involved.
                xSqlCommand.Parameters.Add("@ExpDate", SqlDbType.SmallDateTime).Value = CommonConstants.maxOPDate
                xSqlCommand.ExecuteNonQuery()

            End Using

            mBOS.CoreParams().DBVersion = xResult
            Return xResult
        End Function

        ''' <summary>
        ''' Inserts four formula rows whose codes, captions and expressions come from three parallel
        ''' arrays read at the same index i, so element 0 of each array belongs together.
        ''' </summary>
        Friend Sub AddAdditional07FormulaCodes()
            Dim xRedCodes(4 - 1) As String
            Dim xRedFormulas(4 - 1) As String
            Dim xRedCaptions(4 - 1) As String

            xRedCodes(0) = "07/101"
            xRedCodes(1) = "07/102"
            xRedCodes(2) = "07/201"
            xRedCodes(3) = "07/202"

            xRedFormulas(0) = "RemDB(""1400"")"
            xRedFormulas(1) = "RemCR(""3100"")"
            xRedFormulas(2) = "RemDB(""1100"")"
            xRedFormulas(3) = "RemDB(""1210,1220,1230,1290"")"

            xRedCaptions(0) = "დებიტორული დავალიანება"
            xRedCaptions(1) = "კრედიტორული დავალიანება"
            xRedCaptions(2) = "სალაროს ნაშთი"
            xRedCaptions(3) = "ანგარიშსწორების ანგარიშების ნაშთი"

            Using xSqlCommand As New SqlClient.SqlCommand
                With xSqlCommand
                    .Connection = mBOS.Connection()
                    ' The IF NOT EXISTS guard skips any code already present, so repeated calls
                    ' add no duplicates and never overwrite an existing formula.
                    .CommandText = "If Not exists(Select fCODE from FORMULAS where fCODE = @CODE) " _
                                 & "              INSERT INTO FORMULAS(fCODE, fCAPTION, fEXPRESSION) " _
                                 & "                           VALUES (@CODE, @CAPTION, @FORMULA   ) "
                    ' The parameters are created once with fixed sizes and reused; the loop only
                    ' swaps their values before each execute.
                    .Parameters.Add("@CODE", SqlDbType.NVarChar, 20)
                    .Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50)
                    .Parameters.Add("@FORMULA", SqlDbType.NVarChar, 8000)
                    For i As Integer = 0 To 4 - 1
                        .Parameters("@CODE").Value = xRedCodes(i)
                        .Parameters("@CAPTION").Value = xRedCaptions(i)
                        .Parameters("@FORMULA").Value = xRedFormulas(i)
                        .ExecuteNonQuery()
                    Next
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Rounds fSUMM to two decimal places on memorial order documents only, so 12.3456 becomes
        ''' 12.35; a rerun leaves already rounded values unchanged.
        ''' </summary>
        Friend Sub UpdateMemOrdersSumm()
            Using xSqlCommand As New SqlClient.SqlCommand

                xSqlCommand.Connection = mBOS.Connection

                'Update Documents
                Dim xUpdCmd As String
                xUpdCmd = "UPDATE DOCUMENTS Set fSUMM = ROUND(fSUMM, 2)" _
                        & " WHERE fDOCTYPE = " & DocumentType.MemOrderDoc & " "

                xSqlCommand.CommandText = xUpdCmd
                xSqlCommand.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Recomputes unit cost on PARTIES from MTHI and on QWPARTIES from QWHI with the same
        ''' formula. It then rounds memorial order sums and seeds formula codes before recording
        ''' version 6030.
        ''' </summary>
        Private Function Convert6027To6030_VB() As Integer
            Dim xResult As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6030
            Using xSqlCommand As New SqlClient.SqlCommand
                With xSqlCommand
                    .Connection = mBOS.Connection()
                    ' Unit cost is fCOSTSUMM / fQTY rounded to 4 places, so 100 over 3 gives
                    ' 33.3333. The CASE yields 0 when fQTY is 0, which avoids a division by zero.
                    ' fCOSTVAT receives the same value and fVAT is set to 1. Parties are matched
                    ' on the global party base and row.
                    .CommandText = " UPDATE PARTIES Set PARTIES.fCOST = Case MTHI.fQTY When 0 Then 0 Else " _
                                 & "         ROUND(MTHI.fCOSTSUMM / MTHI.fQTY, " & 4 & ") End, " _
                                 & "                    PARTIES.fCOSTVAT = Case MTHI.fQTY When 0 Then 0 Else " _
                                 & "        ROUND(MTHI.fCOSTSUMM / MTHI.fQTY, " & 4 & ") End, " _
                                 & "        PARTIES.fVAT = 1 " _
                                 & " FROM PARTIES JOIN MTHI " _
                                 & "      On (PARTIES.fGLOBALPARTYBASE = MTHI.fPARTYBASE And PARTIES.fGLOBALPARTYROW = MTHI.fPARTYROW) "
                    .ExecuteNonQuery()
                    .CommandText = " UPDATE QWPARTIES Set QWPARTIES.fCOST = Case QWHI.fQTY When 0 Then 0 Else " _
                                 & "        ROUND(QWHI.fCOSTSUMM / QWHI.fQTY, " & 4 & ") End, " _
                                 & "             QWPARTIES.fCOSTVAT = Case QWHI.fQTY When 0 Then 0 Else " _
                                 & "        ROUND(QWHI.fCOSTSUMM / QWHI.fQTY, " & 4 & ") End, " _
                                 & "        QWPARTIES.fVAT = 1 " _
                                 & " FROM QWPARTIES JOIN QWHI " _
                                 & "      On (QWPARTIES.fGLOBALPARTYBASE = QWHI.fPARTYBASE And QWPARTIES.fGLOBALPARTYROW = QWHI.fPARTYROW) "
                    .ExecuteNonQuery()
                End With
            End Using
            ' Both helpers run after the cost updates and before DBVersion is set, so a failure in
            ' any of them leaves the version unrecorded.
            UpdateMemOrdersSumm()
            AddAdditional07FormulaCodes()
            mBOS.CoreParams().DBVersion = xResult
            Return xResult
        End Function

        ''' <summary>
        ''' Marks FAINVNUM rows with VAT type '1' for saved documents that have a debit entry on the
        ''' VAT account taken from Params. Nothing happens when that account is blank or whitespace.
        ''' </summary>
        Private Sub Change_FAINVNUM_VATTYPE()
            Dim VatAccount As String = mBOS.Params().DbVATAccount.Trim
            If Not String.IsNullOrWhiteSpace(VatAccount) Then
                Using xSqlCommand As New SqlClient.SqlCommand
                    With xSqlCommand
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        ' Only rows whose trimmed fVATTYPE is empty are touched, so values already
                        ' set are kept and a rerun finds nothing new. L2 limits the update to
                        ' documents with at least one Processed log entry, and L1 supplies the log
                        ' row whose op, comment and date are tested. The two CreateListCondition
                        ' calls add the conditions on L1.fOP and D.fDOCTYPE.
                        .CommandText = " UPDATE FAINVNUM " _
                                    & " Set fVATTYPE = '1'" _
                                    & "  FROM FAINVNUM AS F " _
                                    & "   INNER JOIN DOCUMENTS AS D " _
                                    & "       ON (F.fBASE = D.fISN) " _
                                    & "   INNER JOIN ENTRIES AS E " _
                                    & "       ON (D.fISN = E.fBASE) " _
                                    & "   INNER JOIN DOCUMENTSLOG AS L1 " _
                                    & "       ON (D.fISN = L1.fISN) " _
                                    & "   INNER JOIN (" _
                                    & "              SELECT DISTINCT fISN " _
                                    & "              FROM DOCUMENTSLOG " _
                                    & "              WHERE fOP = " & DocumentLogOp.Processed & ") AS L2 " _
                                    & "       ON (L1.fISN = L2.fISN) " _
                                    & " WHERE D.fDOCSTATE = " & DocumentState.Saved _
                                    & " " & "" _
                                    & StringExtension.CreateListCondition("- " & DocumentLogOp.Processed & " " & DocumentLogOp.MadeDraft, "L1.fOP", " ", True) _
                                    & " " & "" _
                                    & StringExtension.CreateListCondition("+ " & DocumentType.PayOrdDoc & " " & DocumentType.CashInDoc, "D.fDOCTYPE", " ", True) _
                                    & "   AND RTRIM(F.fVATTYPE) = ''" _
                                    & "   AND E.fDBCR = 1 AND E.fACC = @SyntAcc" _
                                    & "   AND ((L1.fCOMMENT like @DocLogComment AND NOT D.fPARTID = -1) OR D.fPARTID = -1)" _
                                    & "   AND YEAR(L1.fDATE) >= 2014 "
                        ' Wrapping the resource text in % makes LIKE a substring match anywhere in
                        ' the comment. A document with fPARTID -1 passes whatever its comment
                        ' says; any other document needs this text, and the log date must fall in
                        ' 2014 or later.
                        .Parameters.Add("@DocLogComment", SqlDbType.NVarChar, 255).Value = "%" & QuataVik.Core.Resources.VATTypes & "%"
                        .Parameters.Add("@SyntAcc", SqlDbType.NVarChar, 12).Value = VatAccount
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds WGDOCSLIST rows for WENTRIES entries that have none. All qualifying rows are
        ''' read into memory first. Each row is then sent to asp_addWGDocsList with a row number
        ''' that restarts for each operation ISN.
        ''' </summary>
        Private Function Convert6016To6017_VB() As Integer
            Dim xDBVLN As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6017

            Dim xWGDocsList As List(Of WGDocListRow)
            Dim xWGDocsListRow As WGDocListRow

            xWGDocsList = New List(Of WGDocListRow)

            'Read Errors
            Using xSqlCommand As New SqlClient.SqlCommand
                With xSqlCommand
                    .Connection = mBOS.Connection()
                    ' The LEFT JOIN with L.fISN IS NULL keeps only entries whose fOPISN has no
                    ' WGDOCSLIST row. Ordering by fOPISN and then fEMPLID keeps each operation's
                    ' rows together, which the renumbering loop below relies on.
                    .CommandText = " SELECT * FROM WENTRIES AS W LEFT JOIN WGDOCSLIST AS L ON W.fOPISN = L.fISN " _
                                 & " WHERE L.fISN is null AND  (W.fFHTYPE <> '9' OR " _
                                 & StringExtension.CreateListCondition("+971 ", "W.fFEEHOLD", " ", False) & ") " _
                                 & " ORDER BY W.fOPISN, W.fEMPLID "
                    ' The reader is fully drained and closed before any insert runs, because a
                    ' SqlConnection without multiple active result sets cannot execute another
                    ' command while a reader is open on it.
                    Using xDataReader As SqlClient.SqlDataReader = .ExecuteReader
                        With xDataReader

                            ' Ordinals are looked up once by column name, so the loop reads each
                            ' column by index.
                            Dim xNameOrd As Integer = .GetOrdinal("fDEPARTMENT")
                            Dim xEmplOrd As Integer = .GetOrdinal("fEMPLID")
                            Dim xDaysOrd As Integer = .GetOrdinal("fDAYS")
                            Dim xHoursOrd As Integer = .GetOrdinal("fHOURS")
                            Dim xSummOrd As Integer = .GetOrdinal("fSUMM")
                            Dim xSummROrd As Integer = .GetOrdinal("fSUMMR")

                            Dim xISNOrd As Integer = .GetOrdinal("fOPISN")

                            Do While .Read
                                xWGDocsListRow = New WGDocListRow

                                xWGDocsListRow.ISN = .GetGuid(xISNOrd)
                                xWGDocsListRow.Department = .GetString(xNameOrd)
                                xWGDocsListRow.EmplID = .GetInt32(xEmplOrd)
                                ' Days keep their fractional part, so 2.5 days stays 2.5. The Get
                                ' methods throw on NULL, so these columns must hold values.
                                xWGDocsListRow.Days = .GetDecimal(xDaysOrd)
                                xWGDocsListRow.Hours = .GetDecimal(xHoursOrd)
                                xWGDocsListRow.Summa = .GetDecimal(xSummOrd)
                                xWGDocsListRow.SummaR = .GetDecimal(xSummROrd)

                                xWGDocsList.Add(xWGDocsListRow)
                            Loop
                        End With
                    End Using
                End With
            End Using

            Dim xCurrGUID As Guid
            Dim xRowNum As Integer = 0

            ' With no rows, no procedure call is made, yet the version below is still recorded.
            If xWGDocsList.Count > 0 Then
                xCurrGUID = xWGDocsList(0).ISN
                For Each xWGDocsListRow In xWGDocsList
                    ' Row numbers count from 0 within each ISN, so ISNs A, A, B get RowNum 0, 1
                    ' and 0.
                    If xCurrGUID <> xWGDocsListRow.ISN Then
                        xCurrGUID = xWGDocsListRow.ISN
                        xRowNum = 0
                    End If
                    ' A new command is built for each row, so its parameter collection starts
                    ' empty every time.
                    Using xSqlCommand As New SqlClient.SqlCommand
                        With xSqlCommand
                            .Connection = mBOS.Connection()
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "asp_addWGDocsList"
                            With xSqlCommand
                                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = xWGDocsListRow.ISN
                                .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = xRowNum
                                .Parameters.Add("@EmplID", SqlDbType.Int).Value = xWGDocsListRow.EmplID
                                .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = xWGDocsListRow.Department
                                .Parameters.Add("@Days", SqlDbType.SmallMoney).Value = xWGDocsListRow.Days
                                .Parameters.Add("@Hours", SqlDbType.Money).Value = xWGDocsListRow.Hours
                                .Parameters.Add("@Summa", SqlDbType.Money).Value = xWGDocsListRow.Summa
                                .Parameters.Add("@SummaR", SqlDbType.Money).Value = xWGDocsListRow.SummaR
                                ' The increment comes after @RowNum has been assigned, so the
                                ' value sent is the number before the increment.
                                xRowNum += 1
                                .ExecuteNonQuery()
                            End With
                        End With
                    End Using
                Next
            End If
            ' Set only after every insert has succeeded, so a failing insert leaves DBVersion at
            ' its earlier value.
            mBOS.CoreParams().DBVersion = xDBVLN
            Return xDBVLN
        End Function

    End Class
End Namespace
