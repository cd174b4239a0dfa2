' A report row extends an imported bank transaction with the currency of its bank account and
' readable text about the document matched to it. A provider loads these rows for a date range and
' an account selection. One query builder serves both the full load, which is ordered, and the
' reload of a single row by id. BeforeFillRows caches the column ordinals that
' ProcessDataReaderRow reads for each row, so it must run first against the same reader.
' AfterFillRows then calls a stored procedure for each matched row to fill the description and
' state texts. DateBegin, DateEnd and Account feed the query, so they must be set before any load.
Namespace InternetBank
    Public Class ImportedTransactionReportRow
        Inherits QuataVik.Accountant.BusinessObjects.InternetBank.ImportedTransaction
        Implements Core.IMatchedUpdateKey

        ''' <summary>
        ''' The texts start empty, so a row with no matched document, or whose match is cleared
        ''' during lookup, shows blank text rather than Nothing.
        ''' </summary>
        Public Sub New()
            MatchedDocDescription = ""
            MatchedDocState = ""
            MatchedDocEntryState = ""
        End Sub

        Public Property MatchedDocDescription() As String
            Get
                Return _MatchedDocDescription
            End Get
            Set(ByVal value As String)
                _MatchedDocDescription = value
            End Set
        End Property
        Private _MatchedDocDescription As String


        Public Property MatchedDocState() As String
            Get
                Return _MatchedDocState
            End Get
            Set(ByVal value As String)
                _MatchedDocState = value
            End Set
        End Property
        Private _MatchedDocState As String


        Public Property MatchedDocEntryState() As String
            Get
                Return _MatchedDocEntryState
            End Get
            Set(ByVal value As String)
                _MatchedDocEntryState = value
            End Set
        End Property
        Private _MatchedDocEntryState As String


        ''' <summary>
        ''' Holds the account's currency from the joined ACCOUNTSINBANK.fCURR column, not a column
        ''' of the transaction itself.
        ''' </summary>
        Public Property Curr() As String
            Get
                Return _Curr
            End Get
            Set(value As String)
                _Curr = value
            End Set
        End Property
        Private _Curr As String


        ''' <summary>
        ''' The key must be a boxed Integer transaction id, the same form MakeUpdatedSQLCommand
        ''' expects. Any other boxed type, such as a Long, makes DirectCast throw instead of
        ''' returning False.
        ''' </summary>
        Public Function Matched(ByVal key As Object) As Boolean Implements QuataVik.Core.IMatchedUpdateKey.Matched
            Return DirectCast(key, Integer) = Id
        End Function
    End Class


    Public Class ImportedTransactionsDataProvider
        Inherits Core.UpdatableDataProviderBase(Of ImportedTransactionReportRow, BusinessObjectsServer)

        ''' <summary>
        ''' Both dates are inclusive bounds of a BETWEEN and are sent as SmallDateTime. That type
        ''' rounds to the minute and only accepts dates from 1900 through 2079, so a date outside
        ''' that range fails when the command runs.
        ''' </summary>
        Public Property DateBegin() As Date
            Get
                Return _DateBegin
            End Get
            Set(ByVal value As Date)
                _DateBegin = value
            End Set
        End Property
        Private _DateBegin As Date

        Public Property DateEnd() As Date
            Get
                Return _DateEnd
            End Get
            Set(ByVal value As Date)
                _DateEnd = value
            End Set
        End Property
        Private _DateEnd As Date

        ''' <summary>
        ''' A selection string that SplitSelected breaks into a list before it becomes a condition
        ''' on T.fACCOUNT.
        ''' </summary>
        Public Property Account() As String
            Get
                Return _Account
            End Get
            Set(ByVal value As String)
                _Account = value
            End Set
        End Property
        Private _Account As String

        ''' <summary>
        ''' Column positions resolved once per reader, so each row is read by index instead of by
        ''' name.
        ''' </summary>
        Private fIdOrdinal As Integer
        Private fDateOrdinal As Integer
        Private fAccountOrdinal As Integer
        Private fDbCrOrdinal As Integer
        Private fSummOrdinal As Integer
        Private fCurSummOrdinal As Integer
        Private fCommentOrdinal As Integer
        Private fCorrAccountOrdinal As Integer
        Private fCorrNameOrdinal As Integer
        Private fDocNumOrdinal As Integer
        Private fBankDocIdOrdinal As Integer
        Private fDocIdOrdinal As Integer
        Private fMatchedOrdinal As Integer
        Private fTSOrdinal As Integer
        Private fCurrOrdinal As Integer

        ''' <summary>
        ''' The query text carries #Lock# placeholders as its table hints rather than a fixed hint,
        ''' alongside this lock mode.
        ''' </summary>
        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            Me.LockMode = Core.LockReplacmentMode.RepeatableRead
        End Sub

        ''' <summary>
        ''' The full load and the single-row refresh share one builder, so both return the same
        ''' columns in the same order, which the cached ordinals depend on.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function


        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlClient.SqlCommand
            Dim command As New SqlClient.SqlCommand
            With command
                .Connection = BOS.Connection
                .CommandTimeout = BOS.ReportQueryTimeout
                ' The INNER JOIN drops any transaction whose account has no ACCOUNTSINBANK row, so
                ' such transactions never appear in the report.
                .CommandText = " SELECT " & _
                               "  T.fID," & _
                               "T.fDATE," & _
                               "T.fACCOUNT," & _
                               "T.fDBCR," & _
                               " T.fSUMM ," & _
                               " T.fCURSUMM," & _
                               " T.fCOMMENT," & _
                               " T.fCORRACCOUNT," & _
                               " T.fCORRNAME ," & _
                               " T.fDOCNUM," & _
                               " T.fBANKDOCID," & _
                               " T.fDOCID," & _
                               " T.fMATCHED ," & _
                               " T.fTS," & _
                               " A.fCURR " & _
                               " FROM IBTRANSACTIONS AS T WITH(#Lock#) " & _
                               "   INNER JOIN ACCOUNTSINBANK AS A WITH(#Lock#) " & _
                               "           ON (T.fACCOUNT = A.fACCOUNT) " & _
                               " WHERE T.fDATE BETWEEN @DateBegin AND @DateEnd "
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

                ' The account filter is appended before the ORDER BY or id clause, because those
                ' must come last.
                .CommandText &= Core.StringExtension.CreateSQLListCondition(Core.StringExtension.SplitSelected(Account), "T.fACCOUNT", True, False)

                If Key Is Nothing Then
                    .CommandText &= " ORDER BY T.fDATE, T.fACCOUNT, T.fID "
                Else
                    .CommandText &= " AND T.fID = @ID "
                    .Parameters.Add("@ID", SqlDbType.Int).Value = DirectCast(Key, Integer)
                End If
            End With
            Return command
        End Function


        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            With reader
                fIdOrdinal = .GetOrdinal("fID")
                fDateOrdinal = .GetOrdinal("fDATE")
                fAccountOrdinal = .GetOrdinal("fACCOUNT")
                fDbCrOrdinal = .GetOrdinal("fDBCR")
                fSummOrdinal = .GetOrdinal("fSUMM")
                fCurSummOrdinal = .GetOrdinal("fCURSUMM")
                fCommentOrdinal = .GetOrdinal("fCOMMENT")
                fCorrAccountOrdinal = .GetOrdinal("fCORRACCOUNT")
                fCorrNameOrdinal = .GetOrdinal("fCORRNAME")
                fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                fBankDocIdOrdinal = .GetOrdinal("fBANKDOCID")
                fDocIdOrdinal = .GetOrdinal("fDOCID")
                fMatchedOrdinal = .GetOrdinal("fMATCHED")
                fTSOrdinal = reader.GetOrdinal("fTS")
                fCurrOrdinal = .GetOrdinal("fCURR")
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
            Dim r As New ImportedTransactionReportRow
            With r
                .Id = reader.GetInt32(fIdOrdinal)
                .Date = reader.GetDateTime(fDateOrdinal)
                .Account = reader.GetString(fAccountOrdinal)
                ' fDBCR chooses which side is filled, so the other side keeps its default. For
                ' example, fDBCR = 1 with fSUMM = 100 sets only CreditAmount to 100.
                If reader.GetBoolean(fDbCrOrdinal) Then
                    .CreditAmount = reader.GetDecimal(fSummOrdinal)
                    .CreditAmountCur = reader.GetDecimal(fCurSummOrdinal)
                Else
                    .DebitAmount = reader.GetDecimal(fSummOrdinal)
                    .DebitAmountCur = reader.GetDecimal(fCurSummOrdinal)
                End If
                ' GetString throws on DBNull, so these text columns must be non-null. Only fDOCID
                ' and fMATCHED are checked because they may be null.
                .Comment = reader.GetString(fCommentOrdinal)
                .CorrespondentAccount = reader.GetString(fCorrAccountOrdinal)
                .CorrespondentName = reader.GetString(fCorrNameOrdinal)
                .DocumentNumber = reader.GetString(fDocNumOrdinal)
                .BankDocID = reader.GetString(fBankDocIdOrdinal)
                If Not reader.IsDBNull(fDocIdOrdinal) Then
                    .DocumentID = reader.GetGuid(fDocIdOrdinal)
                End If
                If Not reader.IsDBNull(fMatchedOrdinal) Then
                    .MatchedDocument = reader.GetGuid(fMatchedOrdinal)
                End If
                ' GetBytes copies into the existing .TS array, so that array must already hold at
                ' least 8 bytes to receive the 8 raw bytes of fTS.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
                .Curr = reader.GetString(fCurrOrdinal)
            End With

            AddRow(r)
        End Sub

        Protected Overrides Sub AfterFillRows(ByVal callback As Core.RowProcessedCallback)
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "asp_getDocumentProp"

                With cmd
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier)
                    .Parameters.Add("@DocType", SqlDbType.TinyInt).Direction = ParameterDirection.Output
                    .Parameters.Add("@DocState", SqlDbType.TinyInt).Direction = ParameterDirection.Output
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Direction = ParameterDirection.Output
                    .Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Direction = ParameterDirection.Output
                    .Parameters.Add("@EntryState", SqlDbType.TinyInt).Direction = ParameterDirection.Output

                    For Each row As ImportedTransactionReportRow In Rows
                        If row.MatchedDocument.HasValue Then
                            .Parameters("@ISN").Value = row.MatchedDocument.Value
                            .ExecuteNonQuery()

                            ' A null document type means the procedure found no such document. The
                            ' match is then cleared, and the description and state texts stay
                            ' empty.
                            If IsDBNull(.Parameters("@DocType").Value) Then
                                row.MatchedDocument = Nothing
                            Else
                                Dim docTypeStr As String
                                ' A document type outside the five listed cases still produces a
                                ' description, with "?" in place of the type name.
                                Select Case CInt(.Parameters("@DocType").Value)
                                    Case DocumentType.MemOrderDoc
                                        docTypeStr = Resources.Resources.MemorialOrderVS
                                    Case DocumentType.PayOrdDoc
                                        docTypeStr = Core.Resources.PaymentOrderVS
                                    Case DocumentType.CashInDoc
                                        docTypeStr = Core.Resources.CashInputOrderVS
                                    Case DocumentType.CashOutDoc
                                        docTypeStr = Core.Resources.CashOutputOrderVS
                                    Case DocumentType.CurrencyConversionDoc
                                        docTypeStr = Resources.Resources.ConversionVS
                                    Case Else
                                        docTypeStr = "?"
                                End Select
                                ' Joins the type name, " N ", the trimmed number, a comma, the
                                ' short date label, two spaces and the formatted date. For
                                ' example, a returned number " 15 " appears as "15".
                                row.MatchedDocDescription = docTypeStr & " N " & .Parameters("@DocNum").Value.ToString.Trim() & _
                                                            ", " & Core.Resources.DateShort & "  " & CDate(.Parameters("@Date").Value).FormatDDMMYY()
                                ' A TinyInt output value comes back as a boxed Byte, which
                                ' DirectCast unboxes directly.
                                row.MatchedDocState = Core.DocumentStates.Decode(DirectCast(.Parameters("@DocState").Value, Byte))
                                row.MatchedDocEntryState = modDocs.DecodeEntryState(CByte(.Parameters("@EntryState").Value))
                            End If
                        End If
                    Next
                End With
            End Using
        End Sub

    End Class
End Namespace
