' Loads a journal of WG_PaymentsFromAccDoc documents dated within DateBegin and DateEnd, leaving
' out deleted ones, with the responsible employee's code and name, whether the document log
' records a bank export, and the settlement account from the document body. One command builder
' serves both the full list and, through MakeUpdatedSQLCommand, a single document looked up by
' ISN. BeforeFillRows caches ordinals that ProcessDataReaderRow then reads in select-list order,
' as sequential access demands.
Namespace Reports

    Public Class WgOperPaymentsFromAccDataProvider
        Inherits Core.UpdatableDataProviderBase(Of WgOperPaymentsFromAccJournalRow, BusinessObjectsServer)

        Private fISNOrdinal As Integer
        Private fDateOrdinal As Integer
        Private fOrderNumOrdinal As Integer
        Private fDocNumOrdinal As Integer
        Private fCurrOrdinal As Integer
        Private fSummOrdinal As Integer
        Private fEMPLIDRESPINOrdinal As Integer
        Private fEMPLCODEOrdinal As Integer
        Private EMPLNAMEOrdinal As Integer
        Private fCommentOrdinal As Integer
        Private fDocStateOrdinal As Integer
        Private fUserIdOrdinal As Integer
        Private fEntryStateOrdinal As Integer
        Private fChangeDateOrdinal As Integer
        Private fTSOrdinal As Integer
        Private fExportedToBankOrdinal As Integer
        Private fBODYOrdinal As Integer

        ''' <summary>
        ''' Inclusive bounds on fDATE, sent as smalldatetime, so both must be set before any query,
        ''' including the single-document refresh.
        ''' </summary>
        Public Property DateBegin As Date
        Public Property DateEnd As Date

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            Me.LockMode = Core.LockReplacmentMode.ReadUnCommitted
            End Sub

        ''' <summary>
        ''' With sequential access, columns must be read in increasing ordinal order;
        ''' ProcessDataReaderRow follows the select list exactly, with fBODY last, and reordering
        ''' either side makes the reader throw.
        ''' </summary>
        Protected Overrides ReadOnly Property CommandBehaviorFlag As System.Data.CommandBehavior
            Get
                Return CommandBehavior.SequentialAccess
                End Get
            End Property

        Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
            End Function

        ''' <summary>
        ''' Key must be a Guid, since it is cast directly to one.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As System.Data.SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
            End Function

        ''' <summary>
        ''' Without a Key, every matching document comes back ordered by date, order number and
        ''' document number; with a Key, an fISN condition is added, and because the date, type and
        ''' state filters still apply, a document dated outside the range or deleted returns no row.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlClient.SqlCommand
            Dim SQL As String
            Dim Cmd As New SqlClient.SqlCommand

            With Cmd
                .Connection = BOS.Connection()
                .CommandTimeout = BOS.ReportQueryTimeout


                ' fEXPORTEDTOBANK is 1 when DOCUMENTSLOG has any entry for the document with the
                ' ExportedToBank operation, else 0; enum values are embedded as byte numbers.
                SQL = " SELECT fISN, fDATE, fORDERNUM, fDOCNUM" & _
                      " , fCUR, fSUMM, fDOCSTATE, fCOMMENT" & _
                      " , D.fEMPLIDRESPIN, isnull(EMPL.fEMPLCODE,'') AS fEMPLCODE, isnull(EMPL.fCAPTION,'') AS EMPLNAME" & _
                      " , D.fCHANGEDATE, D.fUSERID, D.fTS" & _
                      " , fENTRYSTATE" & _
                      " , CASE WHEN EXISTS(SELECT * FROM DOCUMENTSLOG AS L  WITH(#Lock#) " & _
                      "                    WHERE D.fISN = L.fISN AND L.fOP = " & CByte(DocumentLogOp.ExportedToBank) & ") " & _
                      "   THEN 1 ELSE 0 END AS fEXPORTEDTOBANK" & _
                      ", D.fBODY " & _
                      " FROM DOCUMENTS AS D WITH(#Lock#) " & _
                      "   LEFT OUTER JOIN EMPLOYEES AS EMPL WITH(#Lock#) " & _
                      "                ON (EMPL.fEMPLID = D.fEMPLIDRESPIN) " & _
                      " WHERE fDATE BETWEEN @DateBegin AND @DateEnd " & _
                      "   AND fDOCTYPE = " & CByte(DocumentType.WG_PaymentsFromAccDoc) & _
                      "    AND NOT D.fDOCSTATE = " & CByte(DocumentState.Deleted) & " "

                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

                If Key Is Nothing Then
                    .CommandText = SQL & _
                                   " ORDER BY fDATE, fORDERNUM, fDOCNUM "
                Else
                    .CommandText = SQL & _
                                   " AND fISN = @ISN "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = CType(Key, Guid)
                    End If

                End With

            Return Cmd
            End Function

        Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
            With reader
                fISNOrdinal = .GetOrdinal("fISN")
                fDateOrdinal = .GetOrdinal("fDATE")
                fOrderNumOrdinal = .GetOrdinal("fORDERNUM")
                fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                fCurrOrdinal = .GetOrdinal("fCUR")
                fSummOrdinal = .GetOrdinal("fSUMM")
                fDocStateOrdinal = .GetOrdinal("fDOCSTATE")
                fCommentOrdinal = .GetOrdinal("fCOMMENT")
                fEMPLIDRESPINOrdinal = .GetOrdinal("fEMPLIDRESPIN")
                fEMPLCODEOrdinal = .GetOrdinal("fEMPLCODE")
                EMPLNAMEOrdinal = .GetOrdinal("EMPLNAME")
                fExportedToBankOrdinal = .GetOrdinal("fEXPORTEDTOBANK")
                fChangeDateOrdinal = .GetOrdinal("fCHANGEDATE")
                fUserIdOrdinal = .GetOrdinal("fUSERID")
                fTSOrdinal = .GetOrdinal("fTS")
                fEntryStateOrdinal = .GetOrdinal("fENTRYSTATE")
                fBODYOrdinal = .GetOrdinal("fBODY")
                End With
            End Sub


        Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
            Dim WorkRow As New WgOperPaymentsFromAccJournalRow
            Dim UsersRow As Core.Directories.UsersRow

            With WorkRow
                .ISN = reader.GetGuid(fISNOrdinal)
                .Date = reader.GetDateTime(fDateOrdinal)
                .OrderNum = reader.GetInt32(fOrderNumOrdinal)
                .DocNum = reader.GetString(fDocNumOrdinal)
                .CurrCode = reader.GetString(fCurrOrdinal)
                .Summ = reader.GetDecimal(fSummOrdinal)

                .fDocState = reader.GetByte(fDocStateOrdinal)
                .DocState = Core.DocumentStates.Decode(.fDocState)
                .Comment = reader.GetString(fCommentOrdinal)

                .EmplID = reader.GetInt32(fEMPLIDRESPINOrdinal)
                .EmplCode = reader.GetString(fEMPLCODEOrdinal)
                .EmplName = reader.GetString(EMPLNAMEOrdinal)
                .ChangeDate = reader.GetDateTime(fChangeDateOrdinal)
                ' fUSERID is read as a 16-bit value and resolved through the users cache; if the
                ' cache returns Nothing, UserName stays empty.
                UsersRow = BOS.Cache.Users.Item(reader.GetInt16(fUserIdOrdinal))
                .UserName = If(UsersRow Is Nothing, "", UsersRow.Name)
                ' Copies the 8 bytes of fTS into the row's TS array, which must already be at
                ' least 8 bytes long or GetBytes throws.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)

                .EntryState = reader.GetByte(fEntryStateOrdinal)
                .EntryExists = DecodeEntryState(.EntryState)

                ' The CASE expression yields an integer, so 1 maps to True and 0 to False.
                .ExportedToBank = (reader.GetInt32(fExportedToBankOrdinal) = 1)

                ' The body text is parsed and its Account entry becomes the settlement account.
                Dim body As New Core.DocumentBodyReader(Core.SettingsHelper.ColumnToString(reader, fBODYOrdinal))
                .SettlementAccount = body.GetString("Account")

                End With
            AddRow(WorkRow)
            End Sub

        End Class

End Namespace
