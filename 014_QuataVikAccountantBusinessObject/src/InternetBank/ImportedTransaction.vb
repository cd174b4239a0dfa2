' Represents one row of the IBTRANSACTIONS table and provides shared SQL helpers to read, delete,
' insert and re-match such rows through the server object's connection. Rows are selected by
' account and an inclusive date range, or by the integer fID that LoadList puts into Id. A single
' bit column, fDBCR, records whether a row is a debit or a credit. InsertTransaction sets it from
' which amounts are nonzero, and LoadList uses it to fill either the debit pair or the credit
' pair. Guid.Empty on the way in is stored as NULL, and NULL comes back out as Nothing in the
' nullable DocumentID and MatchedDocument properties.
Imports QuataVik.Core
Namespace InternetBank
    Public Class ImportedTransaction
        Public Property Id As Integer
        Public Property [Date] As Date
        Public Property Account As String
        Public Property DebitAmountCur As Decimal
        Public Property DebitAmount As Decimal
        Public Property CreditAmountCur As Decimal
        Public Property CreditAmount As Decimal
        Public Property Comment As String
        Public Property CorrespondentAccount As String
        Public Property CorrespondentName As String
        Public Property DocumentNumber As String
        Public Property BankDocID As String
        Public Property DocumentID As Guid?
        Public Property MatchedDocument As Guid?

        ''' <summary>
        ''' Eight bytes (upper bound 7) that LoadList fills from the fTS column for each row.
        ''' </summary>
        Public TS(7) As Byte

        ''' <summary>
        ''' Returns every row for the account whose date lies in the range, with both ends included,
        ''' or an empty list when none match. The dates are sent as SmallDateTime, which holds
        ''' values only to the minute.
        ''' </summary>
        Friend Shared Function LoadList(BOS As BusinessObjectsServer,
                                        Account As String, DateBegin As Date, DateEnd As Date) As List(Of ImportedTransaction)
            Dim list As New List(Of ImportedTransaction)
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection()
                cmd.CommandText =
                    " SELECT   fID, fDATE, fDBCR, fSUMM, fCURSUMM " _
                    & ", fCOMMENT, fCORRACCOUNT, fCORRNAME, fDOCNUM " _
                    & ", fBANKDOCID, fDOCID, fMATCHED, fTS " _
                    & " FROM IBTRANSACTIONS " _
                    & " WHERE fACCOUNT = @ACCOUNT" _
                    & " AND fDATE BETWEEN @DateBegin AND @DateEnd "
                cmd.Parameters.Add("@ACCOUNT", SqlDbType.NVarChar, 22).Value = Account
                cmd.Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                cmd.Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

                Dim IDOrd, DateOrd, DbCrOrd, SummOrd, CurrSumOrd As Integer
                Dim CommentOrd, CorrAccountOrd, CorrNameOrd, DocNumOrd As Integer
                Dim BankDocIDOrd, DocIDOrd, MatchedOrd, TSOrd As Integer
                Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    ' Column ordinals are looked up once, on the first row, and reused for every
                    ' later row.
                    Dim FirstTime As Boolean = True
                    While rdr.Read()
                        If FirstTime Then
                            IDOrd = rdr.GetOrdinal("fID")
                            DateOrd = rdr.GetOrdinal("fDATE")
                            DbCrOrd = rdr.GetOrdinal("fDBCR")
                            SummOrd = rdr.GetOrdinal("fSUMM")
                            CurrSumOrd = rdr.GetOrdinal("fCURSUMM")
                            CommentOrd = rdr.GetOrdinal("fCOMMENT")
                            CorrAccountOrd = rdr.GetOrdinal("fCORRACCOUNT")
                            CorrNameOrd = rdr.GetOrdinal("fCORRNAME")
                            DocNumOrd = rdr.GetOrdinal("fDOCNUM")
                            BankDocIDOrd = rdr.GetOrdinal("fBANKDOCID")
                            DocIDOrd = rdr.GetOrdinal("fDOCID")
                            MatchedOrd = rdr.GetOrdinal("fMATCHED")
                            TSOrd = rdr.GetOrdinal("fTS")
                            FirstTime = False
                        End If

                        Dim tr As New ImportedTransaction
                        With tr
                            .Id = rdr.GetInt32(IDOrd)
                            .Date = rdr.GetDateTime(DateOrd)
                            ' Account is taken from the argument and not read back from the row.
                            .Account = Account
                            ' A true fDBCR fills only the debit pair, and the credit pair stays 0,
                            ' and the reverse for false. For example, fDBCR 1, fSUMM 500 and
                            ' fCURSUMM 1.3 give DebitAmount 500, DebitAmountCur 1.3 and both
                            ' credit amounts 0.
                            If rdr.GetBoolean(DbCrOrd) Then
                                .DebitAmount = rdr.GetDecimal(SummOrd)
                                .DebitAmountCur = rdr.GetDecimal(CurrSumOrd)
                            Else
                                .CreditAmount = rdr.GetDecimal(SummOrd)
                                .CreditAmountCur = rdr.GetDecimal(CurrSumOrd)
                            End If
                            ' GetString throws on a NULL value, so comment, correspondent,
                            ' document number and bank document ID must be non-null in every
                            ' selected row.
                            .Comment = rdr.GetString(CommentOrd)
                            .CorrespondentAccount = rdr.GetString(CorrAccountOrd)
                            .CorrespondentName = rdr.GetString(CorrNameOrd)
                            .DocumentNumber = rdr.GetString(DocNumOrd)
                            .BankDocID = rdr.GetString(BankDocIDOrd)
                            ' The two GUID columns may be NULL, and then the nullable properties
                            ' stay Nothing.
                            If Not rdr.IsDBNull(DocIDOrd) Then
                                .DocumentID = rdr.GetGuid(DocIDOrd)
                            End If
                            If Not rdr.IsDBNull(MatchedOrd) Then
                                .MatchedDocument = rdr.GetGuid(MatchedOrd)
                            End If
                            ' Copies up to eight bytes of fTS into TS, starting at offset 0.
                            rdr.GetBytes(TSOrd, 0, .TS, 0, 8)
                        End With
                        list.Add(tr)
                    End While
                End Using
            End Using
            Return list
        End Function

        ''' <summary>
        ''' Removes every row that LoadList would return for the same account and inclusive date
        ''' range.
        ''' </summary>
        Friend Shared Sub DeleteList(BOS As BusinessObjectsServer,
                                     Account As String, DateBegin As Date, DateEnd As Date)

            Using Cmd As New SqlClient.SqlCommand
                Cmd.Connection = BOS.Connection()
                Cmd.CommandText =
                    " DELETE FROM IBTRANSACTIONS " _
                    & " WHERE fACCOUNT = @ACCOUNT " _
                    & "   AND fDATE BETWEEN @DateBegin AND @DateEnd "
                With Cmd.Parameters
                    .Add("@ACCOUNT", SqlDbType.NVarChar, 22).Value = Account
                    .Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
                End With
                Cmd.ExecuteNonQuery()
            End Using

        End Sub

        ''' <summary>
        ''' Removes the row with this fID. An ID with no matching row changes nothing.
        ''' </summary>
        Friend Shared Sub Delete(BOS As BusinessObjectsServer, ID As Integer)

            Using Cmd As New SqlClient.SqlCommand
                Cmd.Connection = BOS.Connection()
                Cmd.CommandText =
                    " DELETE FROM IBTRANSACTIONS WHERE fID = @ID "
                With Cmd.Parameters
                    .Add("@ID", SqlDbType.Int).Value = ID
                End With
                Cmd.ExecuteNonQuery()
            End Using

        End Sub

        ''' <summary>
        ''' Stores one bank transaction for the account, and fID and fTS are not supplied in the
        ''' insert. A Guid.Empty matchedISN leaves the row unmatched.
        ''' </summary>
        Friend Shared Sub InsertTransaction(BOS As BusinessObjectsServer, Account As String, transaction As AccountTransactionResponse, matchedISN As Guid)
            Using Cmd As New SqlClient.SqlCommand

                With Cmd
                    .Connection = BOS.Connection()
                    .CommandText =
                        "INSERT INTO IBTRANSACTIONS(fDATE, fACCOUNT, fDBCR " _
                        & "                         , fSUMM, fCURSUMM, fCOMMENT " _
                        & "                         , fCORRACCOUNT, fCORRNAME, fDOCNUM " _
                        & "                         , fBANKDOCID, fDOCID, fMATCHED) " _
                        & "                    VALUES(@DATE, @ACCOUNT, @DBCR " _
                        & "                         , @SUMM, @CURSUMM, @COMMENT " _
                        & "                         , @CORRACCOUNT, @CORRNAME, @DOCNUM " _
                        & "                         , @BANKDOCID, @DOCID, @MATCHED) "
                    With .Parameters
                        .Add("@DATE", SqlDbType.SmallDateTime).Value = transaction.OperationDate
                        .Add("@ACCOUNT", SqlDbType.NVarChar, 22).Value = Account
                        ' A nonzero debit amount in either field makes the row a debit. fSUMM
                        ' takes the AMD amount and fCURSUMM the other amount. For example, both
                        ' debit amounts 0 with CreditAmountAMD 2000 store fDBCR False and fSUMM
                        ' 2000.
                        If transaction.DebitAmount <> 0 OrElse transaction.DebitAmountAMD <> 0 Then
                            .Add("@DBCR", SqlDbType.Bit).Value = True
                            .Add("@SUMM", SqlDbType.Money).Value = transaction.DebitAmountAMD
                            .Add("@CURSUMM", SqlDbType.Money).Value = transaction.DebitAmount
                        Else
                            .Add("@DBCR", SqlDbType.Bit).Value = False
                            .Add("@SUMM", SqlDbType.Money).Value = transaction.CreditAmountAMD
                            .Add("@CURSUMM", SqlDbType.Money).Value = transaction.CreditAmount
                        End If
                        .Add("@COMMENT", SqlDbType.NVarChar, 140).Value = transaction.Comment
                        .Add("@CORRACCOUNT", SqlDbType.NVarChar, 22).Value = transaction.CorrespondentAccount
                        .Add("@CORRNAME", SqlDbType.NVarChar, 140).Value = transaction.CorrespondentName
                        .Add("@DOCNUM", SqlDbType.NVarChar, 6).Value = transaction.DocumentNumber
                        .Add("@BANKDOCID", SqlDbType.NVarChar, 20).Value = transaction.TransactionID
                        ' Guid.Empty is stored as NULL, so LoadList reads it back as Nothing
                        ' instead of an empty GUID.
                        If transaction.DocumentID = Guid.Empty Then
                            .Add("@DOCID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                        Else
                            .Add("@DOCID", SqlDbType.UniqueIdentifier).Value = transaction.DocumentID
                        End If
                        If matchedISN = Guid.Empty Then
                            .Add("@MATCHED", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                        Else
                            .Add("@MATCHED", SqlDbType.UniqueIdentifier).Value = matchedISN
                        End If
                    End With
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Sets or clears the matched document on one row by fID, and this one is Public, unlike
        ''' the other helpers. A Guid.Empty ISN writes NULL, which removes the match.
        ''' </summary>
        Public Shared Sub UpdateMatched(BOS As BusinessObjectsServer, ID As Integer, ISN As Guid)
            Using Cmd As New SqlClient.SqlCommand

                With Cmd
                    .Connection = BOS.Connection()
                    .CommandText =
                        " UPDATE IBTRANSACTIONS SET fMATCHED = @MATCHED WHERE fID = @ID "
                    With .Parameters
                        .Add("@ID", SqlDbType.Int).Value = ID
                        .Add("@MATCHED", SqlDbType.UniqueIdentifier).Value = IIf(ISN = Guid.Empty, DBNull.Value, ISN)
                    End With
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub


    End Class
End Namespace
