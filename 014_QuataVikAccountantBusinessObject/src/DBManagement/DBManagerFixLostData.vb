' Rewrites stored data in the accounting database over the shared mBOS.Connection, through one-off
' repair routines. They replace three quote-like characters in text columns, build memorial order
' documents from salary entries, append a calculation date to payment and synthetic-entry document
' bodies, and realign VAT sums in SALES and then MTHI. Each routine builds its own SqlCommand
' objects on that connection. Only the salary routine opens mBOS transactions and rebuilds caches,
' once per document. The class also declares two row holder classes, the database version log
' numbers and a progress event delegate.
Imports QuataVik.Core

Namespace DBManagement
Partial Public Class DBManager
    Inherits QuataVik.Core.DBManagement.DBManagerBase

#Region "Properties and Fields"


#End Region

#Region "Methods"

    ''' <summary>
    ''' Replaces NCHAR(1369), NCHAR(1370) and NCHAR(8220) with a straight double quote, NCHAR(34),
    ''' in every non-computed nchar or nvarchar column of every user table. Constraint checking is
    ''' switched off for all tables before the updates and switched back on in Finally.
    ''' </summary>
    Private Sub ChangeSymbols()

        ' The whole column list is read into memory and the reader is closed before any UPDATE
        ' runs, which leaves the connection free for the update statements.
        Dim _ColumnList As New List(Of QuataVik.Core.DBManagement.TableColumPair)
        Using Cmd As New SqlClient.SqlCommand
            With Cmd
                .Connection = mBOS.Connection
                ' Allows each statement up to 3600 seconds, one hour, because each UPDATE rewrites
                ' every row of a text column.
                .CommandTimeout = 3600
                ' OFF ΄Ó CONSTRAINT-»πΩ ÷ÕËØ·Ø√ÌáÛØ·
                .CommandText = "EXEC [sys].[sp_MSforeachtable] 'ALTER TABLE ? NOCHECK CONSTRAINT ALL'"
                ' ALTER TABLE ... NOCHECK CONSTRAINT ALL turns off foreign key and check
                ' constraints on every table, so the column rewrites are not rejected by them.
                .ExecuteNonQuery()
                ' Reads the catalog views of mBOS.DatabaseName, with any ']' in the name doubled
                ' so the bracketed identifier stays valid. The filter on P.name keeps one row per
                ' column even though the types join is on system_type_id. Table names come back as
                ' schema.table with QUOTENAME, for example [dbo].[ENTRIES].
                .CommandText = "SELECT QUOTENAME(S.name) + N'.' + QUOTENAME(T.name) AS fTABLENAME, C.name AS fCOLUMNNAME " & _
                                    "FROM [" & Replace(mBOS.DatabaseName, "]", "]]") & "].sys.objects AS T " & _
                                    "INNER JOIN [" & Replace(mBOS.DatabaseName, "]", "]]") & "].sys.columns AS C " & _
                                    "  ON T.object_id = C.object_id " & _
                                    "INNER JOIN [" & Replace(mBOS.DatabaseName, "]", "]]") & "].sys.types AS P " & _
                                    "  ON C.system_type_id = P.system_type_id " & _
                                    "INNER JOIN [" & Replace(mBOS.DatabaseName, "]", "]]") & "].sys.schemas AS S " & _
                                    "  ON T.schema_id = S.schema_id " & _
                                    "WHERE T.type = 'U' " & _
                                    "AND C.is_computed = 0 " & _
                                    "AND P.name IN ('nchar', 'nvarchar') " & _
                                    "ORDER BY T.name "
                Using _Reader As SqlClient.SqlDataReader = .ExecuteReader()
                    With _Reader
                        ' Column ordinals are looked up once, before the loop, and reused for
                        ' every row.
                        Dim _fTABLENAME As Integer = .GetOrdinal("fTABLENAME")
                        Dim _fCOLUMNNAME As Integer = .GetOrdinal("fCOLUMNNAME")
                        While _Reader.Read()
                            _ColumnList.Add(New QuataVik.Core.DBManagement.TableColumPair(.GetString(_fTABLENAME), .GetString(_fCOLUMNNAME)))
                        End While
                    End With
                End Using
                ' The Try begins only after the list is gathered, so the Finally that re-enables
                ' constraints covers the updates alone.
                Try
                    ' A column name has its ']' doubled before it is wrapped in brackets, so a]b
                    ' becomes [a]]b].
                    For Each _TableColum As QuataVik.Core.DBManagement.TableColumPair In _ColumnList
                        ' Table names arrive schema-qualified and quoted from the query above. Every
                        ' row of the column is written, even rows where nothing matches. All three
                        ' replacements yield NCHAR(34), so their nesting order does not change the
                        ' result.
                        .CommandText = "UPDATE " & _TableColum.Table & " SET [" & Replace(_TableColum.Column, "]", "]]") & "] = " & _
                                "REPLACE(REPLACE(REPLACE(" & _
                                            "[" & Replace(_TableColum.Column, "]", "]]") & "], " & _
                                            "NCHAR(1369), " & _
                                            "NCHAR(34)), " & _
                                    "NCHAR(1370), " & _
                                    "NCHAR(34)), " & _
                            "NCHAR(8220), " & _
                            "NCHAR(34)) "
                        ' No transaction is opened here. If one UPDATE fails, the columns already
                        ' processed keep their changes and the loop stops.
                        .ExecuteNonQuery()
                    Next
                Finally
                    ' ON ΄Ó CONSTRAINT-»πΩ ÷ÕËØ·Ø√ÌáÛØ·
                    .CommandText = "EXEC [sys].[sp_MSforeachtable] 'ALTER TABLE ? CHECK CONSTRAINT ALL'"
                    ' CHECK CONSTRAINT ALL without WITH CHECK turns the checks back on without
                    ' re-validating rows already stored. This line runs in Finally, so it is reached
                    ' even when an UPDATE above fails.
                    .ExecuteNonQuery()
                End Try
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Builds one MemOrder per run of adjacent salary entries (fOP 'S', fDBCR 1) that share an
    ''' fBASE, and stores each in its own transaction. Afterwards the 'S' entries of each stored
    ''' document are marked 'M'; those of a document whose Store failed stay 'S'.
    ''' TotalCount receives the number of documents built, including any whose Store later failed.
    ''' </summary>
    Friend Sub CreateMemOrdDocumentsForSalaryEntries(ByRef TotalCount As Integer)
        ' NewBase holds the fBASE of the run being collected, and Guid.Empty means no run is open
        ' yet. UserID, CurDate, CurDocNum and CurComment end up holding the values of the run's
        ' last row. CurSumm adds up the run's fSUMM.
        Dim CurBase As Guid, NewBase As Guid = Guid.Empty, UserID As Int16
        Dim CurDate As Date, CurDocNum As String = "", CurComment As String = "", CurSumm As Decimal = 0
        ' The period setting is read once, and each document's cache build inside the loop below
        ' reuses it.
        Dim _defDateCalcPeriodIsFirstDay As Boolean = mBOS.Params.DefDateCalcPeriodIsFirstDay
        Dim _documentList As New List(Of Document)
        Using Cmd As New SqlClient.SqlCommand()
            With Cmd
                .Connection = mBOS.Connection
                .CommandTimeout = 3600
                ' Rows are grouped only when they are adjacent in fDATE, fBASE, fTRANS order. Rows
                ' (d1, A), (d1, B), (d2, A) therefore give three documents, two of them for base
                ' A.
                .CommandText = " SELECT  " & _
                               "   fDATE, fDOCNUM, fCOMMENT " & _
                               "  , fSUMM, fBASE, fUSERID " & _
                               " FROM ENTRIES " & _
                               " WHERE fOP = 'S' " & _
                               "   AND fDBCR = 1 " & _
                               " ORDER BY fDATE, fBASE, fTRANS "
                Using Rdr As SqlClient.SqlDataReader = .ExecuteReader()
                    With Rdr
                        Dim OrdDateCol As Integer = .GetOrdinal("fDATE")
                        Dim OrdDocNumCol As Integer = .GetOrdinal("fDOCNUM")
                        Dim OrdCommentCol As Integer = .GetOrdinal("fCOMMENT")
                        Dim OrdSummCol As Integer = .GetOrdinal("fSUMM")
                        Dim OrdBaseCol As Integer = .GetOrdinal("fBASE")
                        Dim OrdUserIDCol As Integer = .GetOrdinal("fUSERID")

                        While Rdr.Read()
                            CurBase = .GetGuid(OrdBaseCol)
                            ' A change of fBASE closes the previous run. For rows A 100, A 50, B
                            ' 30, reaching B builds document A with 150 and resets the sum, and
                            ' B's 30 is flushed after the loop. The first row never flushes,
                            ' because NewBase is still Guid.Empty.
                            If NewBase <> CurBase Then
                                ' Rows whose fBASE is Guid.Empty are never flushed. Their sum is
                                ' reset when the next base starts.
                                If NewBase <> Guid.Empty Then
                                    _documentList.Add(CreateMemOrdDocument(NewBase, UserID, CurDate, CurDocNum, CurComment, CurSumm))
                                End If
                                CurSumm = 0
                                NewBase = Guid.Empty
                            End If
                            NewBase = CurBase
                            ' The header fields are overwritten on every row, so each document
                            ' takes them from the last row of its run. fDOCNUM and fCOMMENT must
                            ' not be NULL, since GetString throws on a database NULL.
                            UserID = .GetInt16(OrdUserIDCol)
                            CurDate = .GetDateTime(OrdDateCol)
                            CurDocNum = .GetString(OrdDocNumCol)
                            CurComment = .GetString(OrdCommentCol)
                            ' The amount accumulates across the run, which gives the document
                            ' total.
                            CurSumm += .GetDecimal(OrdSummCol)

                        End While
                        ' Flushes the final run. If the query returned no rows, NewBase is still
                        ' Guid.Empty and the list stays empty.
                        If NewBase <> Guid.Empty Then
                            _documentList.Add(CreateMemOrdDocument(NewBase, UserID, CurDate, CurDocNum, CurComment, CurSumm))
                        End If

                    End With
                End Using
            End With
        End Using  ' Cmd

        ' The count is taken before any Store call, so it includes documents whose Store later
        ' fails.
        TotalCount = _documentList.Count
        If TotalCount <> 0 Then

            ' Each document is stored in its own transaction. A failure rolls back only that
            ' document, and the loop goes on to the next one.
            For Each _document As Document In _documentList
                Try
                    mBOS.BeginTrans()
                    '                            ¬ ÆÆ Øª√‹», ∂˘ÌÙ·, ≈„Û¿⁄Æ˜ Æ·Œ∫Øª≈ TransactionΩÆ, ≈·Ì≈ÍË∂‹Ø ÍÀÛÈÆ˘·ÙÍËÌáÛÆ ÈÌÛ˜, ≈Øª‹·Ø ‡Êﬂ Ù˘ËÂÊÆÌ˙ŒÊÌÏ∂È''
                    mBOS.Cache.AccCorrs.KeepCache = True
                    ' Inside each transaction, before Store, the custom account cache for 201 and
                    ' 211 and the asset cache are rebuilt with the period setting read at the
                    ' start.
                    mBOS.Cache.Accounts.CreateCustomCache(New List(Of String) From {"201", "211"}, _defDateCalcPeriodIsFirstDay)
                    mBOS.Cache.Assets.CreateFASAMSCustomCache(_defDateCalcPeriodIsFirstDay)

                    '-------------------------------------------------------------------------------------
                    Dim _error As New StoreRequest()
                    ' The StoreRequest is not inspected afterwards, so only an exception leads to
                    ' a rollback.
                    _document.Store(_error)
                    mBOS.CommitTrans()
                    '                    ≈∞ÎÒÊÈÆÙÔÆÌ˙∂È...  ˘¬¬...   ,´  ∆ª¿⁄Æ˜ Æ·Œ∫Øª≈ Transaction... ”ÌÚ‹âıÎ Æ ÔÍÙÍËÌáÛ ∆ª–ÙÍ·√‹..
                Catch ex As Exception
                    ' The exception is swallowed. The caller learns nothing of the failure beyond
                    ' TotalCount.
                    mBOS.RollBackTrans()
                End Try
            Next

            Using cmd1 As New SqlClient.SqlCommand()
                cmd1.Connection = mBOS.Connection
                With cmd1
                    '-------------------------------------------------------------------------------------
                    '´  “SALDO-»πΩ ÈÆŒ˜Ï∫°Èˆ Œ⁄Ù‚‹ó‹Æ˜ „ÛÏÆ˜˜Ï∂Ë...
                    .CommandText = " UPDATE ENTRIES  " & _
                                    "SET fOP = 'M' " & _
                                    If(mBOS.UpgradeMode, ", fSYSTEMGENERATE = 0 ", "") & _
                                    " WHERE fOP = 'S' " & _
                                    "   AND fBASE IN (SELECT fISN FROM DOCUMENTS WHERE fDOCTYPE = " & CByte(DocumentType.MemOrderDoc) & ") "
                    ' Marks as 'M' every remaining 'S' entry whose fBASE matches the fISN of any
                    ' MemOrder document, not only those stored above. CreateMemOrdDocument passes
                    ' each run's fBASE as OverWriteISN_OnlyForConvert. An entry whose document
                    ' failed to store has no match and stays 'S'. In UpgradeMode the same
                    ' statement also sets fSYSTEMGENERATE to 0.
                    .ExecuteNonQuery()
                    '-------------------------------------------------------------------------------------
                End With
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Builds an unsaved MemOrder from one run's values. The comment is the Salary resource text, a
    ''' space and the entry comment, for example the Salary text followed by " March". The ISN and
    ''' user overrides carry the run's fBASE and fUSERID into the stored document.
    ''' </summary>
    Private Function CreateMemOrdDocument(ByVal BaseISN As Guid, ByVal UserID As Int16, ByVal DocDate As Date, ByVal DocNum As String, ByVal DocComment As String, ByVal DocSumm As Decimal) As MemOrder
        Dim _Document As New MemOrder(mBOS)
        With _Document
            .DocDate = DocDate
            .DocNum = DocNum
            .Comment = Resources.Resources.Salary & " " & DocComment
            .Summ = DocSumm
            .OverWriteISN_OnlyForConvert = BaseISN
            .OverWriteUserID_OnlyForConvert = UserID
        End With
        Return _Document
    End Function

    ''' <summary>
    ''' For each document of the chosen types, takes fDATE from one linked WENTRIES row, moves it to
    ''' the first of its month and appends a CALCDATE line to the document's fBODY. With
    ''' IsSyntEntriesDoc the documents are of type WG_SyntEntriesDoc and are linked through fBASE.
    ''' Otherwise they are the two payment types, linked through fOPISN.
    ''' </summary>
    Private Sub AddCalcDateToPaymentAndSyntEntriesDocs(Optional ByVal IsSyntEntriesDoc As Boolean = False)

        Dim DocumentList As New List(Of Guid)()
        Using cmd As New SqlClient.SqlCommand()
            With cmd
                .Connection = mBOS.Connection
                .CommandText = "SELECT fISN FROM DOCUMENTS WHERE "
                If IsSyntEntriesDoc Then
                    .CommandText &= " fDOCTYPE = " & CByte(DocumentType.WG_SyntEntriesDoc)
                Else
                    ' The two payment type codes are passed to CreateListCondition as a
                    ' '+'-prefixed, space-separated list that targets fDOCTYPE.
                    .CommandText &= ("+ " & CByte(DocumentType.WG_PaymentDoc) & " " & _
                                    CByte(DocumentType.WG_PaymentsFromAccDoc)).CreateListCondition("fDOCTYPE", " ", False)
                End If
                Using Rdr As SqlClient.SqlDataReader = .ExecuteReader()
                    With Rdr
                        While .Read()
                            DocumentList.Add(.GetGuid(.GetOrdinal("fISN")))
                        End While
                    End With
                End Using
            End With
        End Using  ' Cmd
        ' CalcDate is reset for each document, so a document with no WENTRIES rows never receives
        ' the previous document's date.
        Dim CalcDate As Nullable(Of Date)
        For Each rowDoc As Guid In DocumentList
            CalcDate = Nothing
            Using Cmd1 As New SqlClient.SqlCommand()
                With Cmd1
                    .Connection = mBOS.Connection
                    If IsSyntEntriesDoc Then
                        ' TOP(1) without ORDER BY takes the date of whichever linked row the
                        ' server returns first.
                        .CommandText = " SELECT TOP(1) fDATE FROM WENTRIES WHERE fBASE = @ISN "
                    Else
                        .CommandText = " SELECT TOP(1) fDATE FROM WENTRIES WHERE fOPISN = @ISN "
                    End If
                    ' The same @ISN parameter is reused by the UPDATE below.
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = rowDoc
                    Using Rdr1 As SqlClient.SqlDataReader = .ExecuteReader()
                        With Rdr1
                            If .Read() Then
                                CalcDate = .GetDateTime(.GetOrdinal("fDATE"))
                            End If
                        End With
                    End Using
                    If Not IsNothing(CalcDate) Then
                        ' Keeps the year and month and sets the day to 1, so the 17th of a month
                        ' becomes the 1st of that month.
                        CalcDate = DateSerial(Year(CalcDate.Value), Month(CalcDate.Value), 1)
                        ' The date is written as CALCDATE: followed by the FormatYYYYMMDD text,
                        ' between CRLFs, after the existing fBODY text. The reader is already
                        ' closed, so the same command can run the update.
                        .CommandText = " UPDATE DOCUMENTS SET fBODY = fBODY + '" & vbCrLf & "CALCDATE:" & CalcDate.FormatYYYYMMDD & vbCrLf & "' WHERE fISN = @ISN"
                        Cmd1.ExecuteNonQuery()
                    End If
                End With
            End Using
        Next
    End Sub

    ''' <summary>
    ''' ΩÀËÚ·˜˙‹Í  Updateﬂˇ»
    ''' </summary>
    ''' <remarks>
    ''' åÛÀ »„∑‚‹„ Œ˜»Í¿˜ Ù·˙ VAT Øª√‹·˜ ÍË¿ıÚÍÛÆ ∂˘‚˙ÙÆÆ. Ù Update< ØÛÀ¿⁄ÍÀ √‹ Æ«„˜∫È ıΩÆΩÆ¿⁄Ù»Ë VAT,- VATIncludedÆ ·‹Ù‹„Û·˜…‚·
    ''' åÛ¿È Update ı∂ØÌË‚˙ÀÁÙÆ˙'
    ''' </remarks>
    Friend Sub UpdateVATSummInSALESAndMTHI()
        ' Both parameters take the same configured rate. The invoice formula and the return
        ' formula read it under different names.
        Dim VAT As Decimal = mBOS.Params.VAT
        Dim VATIncluded As Decimal = VAT
        Using cmd As New SqlClient.SqlCommand()
            With cmd
                .Connection = mBOS.Connection
                .CommandTimeout = 3600
                ' Pass 1 recomputes fVATSUMM for each SALES row that belongs to an invoice or
                ' return list row flagged fVAT = 1, for the listed document types and fVATTYPE
                ' values 1, 2 and 5. Invoices and retail invoices add VAT on top, fSUMM × VAT /
                ' 100. Returns extract it from an inclusive amount, fSUMM × VAT / (100 − VAT). At
                ' VAT 20 and fSUMM 100, an invoice row gets 20.00 and a return row gets 100 × 20 /
                ' 80 = 25.00.
                .CommandText = " WITH LIST AS ( " & _
                                "     SELECT fISN, fROWID FROM MTINVOICELIST WHERE fVAT = 1 " & _
                                "     UNION ALL " & _
                                "     SELECT fISN, fROWID FROM MTRETFROMCUSTLIST WHERE fVAT = 1 " & _
                                " ) " & _
                                " UPDATE SALES " & _
                                " SET SALES.fVATSUMM = " & _
                                "     CASE " & _
                                "         WHEN " & ("+ " & CByte(DocumentType.MTInvoiceDoc) & " " & _
                                                            CByte(DocumentType.MTInvoiceRetailDoc)).CreateListCondition("DOC.fDOCTYPE", " ", False) & _
                                "             THEN ROUND(SALES.fSUMM * @VAT / 100, 2)" & _
                                "         ELSE ROUND(SALES.fSUMM * @VATIncluded / (100 - @VATIncluded), 2) " & _
                                "     END " & _
                                " FROM DOCUMENTS AS DOC " & _
                                " INNER JOIN LIST " & _
                                "         ON DOC.fISN = LIST.fISN " & _
                                " INNER JOIN SALES " & _
                                "         ON (LIST.fISN = SALES.fBASE AND LIST.fROWID = SALES.fROWID) " & _
                                " WHERE " & ("+ " & CByte(DocumentType.MTInvoiceDoc) & " " & _
                                         CByte(DocumentType.MTReturnFromCustomerDoc) & " " & _
                                         CByte(DocumentType.MTInvoiceRetailDoc)).CreateListCondition("DOC.fDOCTYPE", " ", False) & _
                                 " " & "+ 1 2 5".CreateListCondition("DOC.fVATTYPE", " ", True)

                ' smallmoney keeps four decimal places, which is enough for a percentage rate.
                .Parameters.Add("@VAT", SqlDbType.SmallMoney).Value = VAT
                .Parameters.Add("@VATIncluded", SqlDbType.SmallMoney).Value = VATIncluded
                .ExecuteNonQuery()

                ' Pass 2 corrects rounding drift for each (fBASE, fROWID) group. Rounding every
                ' SALES transaction separately can give a total that differs from the rounded
                ' group sum. The difference is added to the group's highest-fTRANS row. For three
                ' rows of 33.33 at VAT 20, each row is 6.67, so the sum is 20.01, while 99.99 ×
                ' 0.2 rounds to 20.00. The last row therefore gets −0.01. The HAVING clause keeps
                ' only groups that differ.
                .CommandText = " WITH LIST AS ( " & _
                                "     SELECT fISN, fROWID FROM MTINVOICELIST WHERE fVAT = 1 " & _
                                "     UNION ALL " & _
                                "     SELECT fISN, fROWID FROM MTRETFROMCUSTLIST WHERE fVAT = 1 " & _
                                " ), S_VAR AS ( " & _
                                "     SELECT S.fBASE, S.fROWID, MAX(S.fTRANS) AS fMAXTRANS " & _
                                "     , (CASE " & _
                                "            WHEN " & ("+ " & CByte(DocumentType.MTInvoiceDoc) & " " & _
                                                           CByte(DocumentType.MTInvoiceRetailDoc)).CreateListCondition("D.fDOCTYPE", " ", False) & _
                                "                THEN ROUND(SUM(S.fSUMM) * @VAT / 100, 2) - SUM(S.fVATSUMM) " & _
                                "            ELSE ROUND(SUM(S.fSUMM) * @VATIncluded / (100 - @VATIncluded), 2) - SUM(S.fVATSUMM) " & _
                                "        END) AS fVATVARIANCE " & _
                                "     FROM DOCUMENTS AS D " & _
                                "     INNER JOIN LIST " & _
                                "             ON LIST.fISN = D.fISN " & _
                                "     INNER JOIN SALES AS S " & _
                                "             ON (LIST.fISN = S.fBASE AND LIST.fROWID = S.fROWID) " & _
                                "     WHERE " & ("+ " & CByte(DocumentType.MTInvoiceDoc) & " " & _
                                            CByte(DocumentType.MTReturnFromCustomerDoc) & " " & _
                                            CByte(DocumentType.MTInvoiceRetailDoc)).CreateListCondition("D.fDOCTYPE", " ", False) & _
                                    " " & "+ 1 2 5".CreateListCondition("D.fVATTYPE", " ", True) & _
                                "      GROUP BY D.fDOCTYPE, S.fBASE, S.fROWID " & _
                                "     HAVING ( " & ("+ " & CByte(DocumentType.MTInvoiceDoc) & " " & _
                                                           CByte(DocumentType.MTInvoiceRetailDoc)).CreateListCondition("D.fDOCTYPE", " ", False) & " AND " & _
                                "             SUM(S.fVATSUMM) <> ROUND(SUM(S.fSUMM) * @VAT / 100, 2)) OR " & _
                                "            (D.fDOCTYPE = " & CByte(DocumentType.MTReturnFromCustomerDoc) & " AND " & _
                                "             SUM(S.fVATSUMM) <> ROUND(SUM(S.fSUMM) * @VATIncluded / (100 - @VATIncluded), 2)) " & _
                                " ) " & _
                                " UPDATE SALES " & _
                                " SET SALES.fVATSUMM = SALES.fVATSUMM + S_VAR.fVATVARIANCE " & _
                                " FROM SALES " & _
                                " INNER JOIN S_VAR " & _
                                "         ON (SALES.fBASE = S_VAR.fBASE AND SALES.fROWID = S_VAR.fROWID AND SALES.fTRANS = S_VAR.fMAXTRANS) "
                .ExecuteNonQuery()

                ' Pass 3 aligns each dt_RegInvoiceFromCustomer or dt_SaleOrder document with its
                ' header. SUMMVAT × CUREXCHNG / COURSECOUNT from fBODY, rounded to 2 places, is
                ' compared with the absolute sum of the document's fVATSUMM. The difference is
                ' added to the highest-fTRANS row of the highest fROWID, and for dt_SaleOrder the target is
                ' negative. SUMMVAT 10, CUREXCHNG 480 and COURSECOUNT 1 give a target of 4800.
                .CommandText = " WITH LIST AS ( " & _
                                "     SELECT fISN, fROWID FROM MTINVOICELIST WHERE fVAT = 1 " & _
                                "     UNION ALL " & _
                                "     SELECT fISN, fROWID FROM MTRETFROMCUSTLIST WHERE fVAT = 1 " & _
                                " ), S_VAR AS ( " & _
                                "     SELECT S.fBASE, MAX(S.fROWID) AS fMAXROWID " & _
                                "     , (CASE " & _
                                "            WHEN D.fDOCTYPE = " & CByte(DocumentType.MTInvoiceDoc) & _
                                "                 THEN ROUND(CAST(dbo.asf_GetRekvValue(D.fBODY, 'SUMMVAT') AS money) * " & _
                                "                     CAST(dbo.asf_GetRekvValue(D.fBODY, 'CUREXCHNG') AS smallmoney) / " & _
                                "                     CAST(dbo.asf_GetRekvValue(D.fBODY, 'COURSECOUNT') AS smallmoney), 2) - SUM(S.fVATSUMM) " & _
                                "                ELSE -ROUND(CAST(dbo.asf_GetRekvValue(D.fBODY, 'SUMMVAT') AS money) * " & _
                                "                      CAST(dbo.asf_GetRekvValue(D.fBODY, 'CUREXCHNG') AS smallmoney) / " & _
                                "                      CAST(dbo.asf_GetRekvValue(D.fBODY, 'COURSECOUNT') AS smallmoney), 2) - SUM(S.fVATSUMM) " & _
                                "            END) AS fVATVARIANCE " & _
                                "     FROM DOCUMENTS AS D " & _
                                "     INNER JOIN LIST " & _
                                "             ON LIST.fISN = D.fISN " & _
                                "     INNER JOIN SALES AS S " & _
                                "             ON (LIST.fISN = S.fBASE AND LIST.fROWID = S.fROWID) " & _
                                "     WHERE " & ("+ " & CByte(DocumentType.MTInvoiceDoc) & " " & _
                                            CByte(DocumentType.MTInvoiceRetailDoc)).CreateListCondition("D.fDOCTYPE", " ", False) & _
                                    " " & "+ 1 2".CreateListCondition("D.fVATTYPE", " ", True) & _
                                "      GROUP BY D.fDOCTYPE, S.fBASE, D.fBODY " & _
                                "     HAVING ABS(SUM(S.fVATSUMM)) <> ROUND(CAST(dbo.asf_GetRekvValue(D.fBODY, 'SUMMVAT') AS money) * " & _
                                "                                    CAST(dbo.asf_GetRekvValue(D.fBODY, 'CUREXCHNG') AS smallmoney) / " & _
                                "                                    CAST(dbo.asf_GetRekvValue(D.fBODY, 'COURSECOUNT') AS smallmoney), 2) " & _
                                " ) " & _
                                " UPDATE SALES " & _
                                " SET SALES.fVATSUMM = SALES.fVATSUMM + S_VAR.fVATVARIANCE " & _
                                " FROM SALES " & _
                                " INNER JOIN S_VAR " & _
                                "         ON (SALES.fBASE = S_VAR.fBASE AND SALES.fROWID = S_VAR.fMAXROWID " & _
                                "             AND SALES.fTRANS = (SELECT MAX(X.fTRANS) FROM SALES AS X " & _
                                "                                 WHERE X.fBASE = S_VAR.fBASE AND X.fROWID = S_VAR.fMAXROWID)) "

                ' The parameters are cleared because pass 3 and the MTHI update use none.
                .Parameters.Clear()
                ' Unlike passes 1 and 2, pass 3 covers only invoices and retail invoices with
                ' fVATTYPE 1 or 2. Its WHEN matches only MTInvoiceDoc, so retail invoices fall to
                ' the ELSE branch and take the negated target.
                .ExecuteNonQuery()

                .CommandText = " UPDATE MTHI " & _
                                " SET MTHI.fVATSUMM = ABS(S.fVATSUMM) " & _
                                " FROM SALES AS S " & _
                                " INNER JOIN MTHI " & _
                                "         ON (S.fBASE = MTHI.fBASE AND S.fROWID = MTHI.fROWID AND " & _
                                "             S.fPARTYBASE = MTHI.fPARTYBASE AND S.fPARTYROW = MTHI.fPARTYROW) " & _
                                " WHERE S.fVATSUMM <> 0 "
                ' Copies the corrected VAT into MTHI rows matched on base, row, party base and
                ' party row. ABS stores a positive amount where SALES holds a negative one, as
                ' pass 3 leaves for retail invoices. SALES rows whose VAT is 0 are skipped, so
                ' their MTHI rows keep their previous value.
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' A plain property holder for one row: an ISN, department, employee ID, day, hour and amount
    ''' values, and a row number. Department starts as an empty string instead of Nothing.
    ''' </summary>
    Private Class WGDocListRow
        Public Property ISN As Guid
        Public Property Department As String = ""
        Public Property EmplID As Integer
        Public Property Days As Decimal
        Public Property Hours As Decimal
        Public Property Summa As Decimal
        Public Property SummaR As Decimal
        Public Property RowNum As Short
    End Class
    ''' <summary>
    ''' Pairs a document ISN with an AvgCoeff value.
    ''' </summary>
    Private Class VacCompDoc
        Public Property ISN As Guid
        Public Property AvgCoeff As Decimal
    End Class

    ''' <summary>
    ''' The values rise strictly from top to bottom. The 6.0 group runs 601 to 609 and then 6010 to
    ''' 6048, so 609 still sorts before 6010, and later groups start at 6101, 6201 and 7001. A new
    ''' entry needs a value above the last one to keep that order.
    ''' </summary>
    Public Enum DBVersionLogNumbers
        ' Version 6.0
        DBV_601 = 601
        DBV_602 = 602
        DBV_603 = 603
        DBV_604 = 604
        DBV_605 = 605
        DBV_606 = 606
        DBV_607 = 607
        DBV_608 = 608
        DBV_609 = 609
        DBV_6010 = 6010
        DBV_6011 = 6011
        DBV_6012 = 6012
        DBV_6013 = 6013
        DBV_6014 = 6014
        DBV_6015 = 6015
        DBV_6016 = 6016
        DBV_6017 = 6017
        DBV_6018 = 6018
        DBV_6019 = 6019
        DBV_6020 = 6020
        DBV_6021 = 6021
        DBV_6022 = 6022
        DBV_6023 = 6023
        DBV_6024 = 6024
        DBV_6030 = 6030
        DBV_6040 = 6040
        DBV_6041 = 6041
        DBV_6042 = 6042
        DBV_6043 = 6043
        DBV_6044 = 6044
        DBV_6045 = 6045
        DBV_6046 = 6046
        DBV_6047 = 6047
        DBV_6048 = 6048
        ' Version 6.1
        DBV_6101 = 6101
        DBV_6102 = 6102
        DBV_6103 = 6103
        DBV_6104 = 6104
        DBV_6105 = 6105
        DBV_6106 = 6106
        DBV_6107 = 6107
        DBV_6108 = 6108
        DBV_6109 = 6109
        DBV_6110 = 6110
        DBV_6111 = 6111
        DBV_6112 = 6112
        DBV_6113 = 6113
        DBV_6114 = 6114
        ' Version 6.2
        DBV_6201 = 6201
        DBV_6202 = 6202
        DBV_6203 = 6203
        DBV_6204 = 6204
        DBV_6205 = 6205
        DBV_6206 = 6206
        DBV_6207 = 6207
        DBV_6208 = 6208
        DBV_6209 = 6209
        DBV_6210 = 6210
        DBV_6211 = 6211
        DBV_6212 = 6212
        ' Version 7.0
        DBV_7001 = 7001
        DBV_7002 = 7002
        DBV_7003 = 7003
        DBV_7004 = 7004
        DBV_7006 = 7006
        DBV_7007 = 7007
        DBV_7008 = 7008
        DBV_7009 = 7009
        DBV_7010 = 7010
        DBV_7011 = 7011
        DBV_7012 = 7012
        DBV_7013 = 7013
        DBV_7014 = 7014
        DBV_7015 = 7015
        DBV_7016 = 7016
    End Enum

    ''' <summary>
    ''' The signature for progress notifications, which carry a message string and a tag string.
    ''' </summary>
    Public Delegate Sub ConvertProgressEventHandler(ByVal msg As String, ByVal tag As String)

End Class
End Namespace
