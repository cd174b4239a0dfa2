' Builds the payment-order journal. It reads payment-order documents dated within a range,
' optionally for one partner, together with partner details, the changing user and whether a bank
' export was logged, and turns each database row into a PayOrdJournalRow. The base provider asks
' for a command, then calls BeforeFillRows once to cache column ordinals, then
' ProcessDataReaderRow for each row, which adds the finished row. Refreshing one document goes
' through MakeUpdatedSQLCommand with its ISN, and PayOrdJournalRow.Matched compares that key with
' existing rows.
Imports QuataVik.Core

Namespace Reports

    Public Class PayOrdJournalDataProvider
        Inherits QuataVik.Core.UpdatableDataProviderBase(Of PayOrdJournalRow, BusinessObjectsServer)

        Public Property DateBegin As DateTime
        Public Property DateEnd As DateTime
        Public Property PartnerID As Integer

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            Me.LockMode = LockReplacmentMode.RepeatableRead
        End Sub

        ''' <summary>
        ''' SequentialAccess requires columns to be read in increasing ordinal order.
        ''' ProcessDataReaderRow reads them in exactly the SELECT order, so reordering either the
        ''' column list or the reads makes the reader throw when an earlier column is requested.
        ''' </summary>
        Protected Overrides ReadOnly Property CommandBehaviorFlag() As System.Data.CommandBehavior
            Get
                Return CommandBehavior.SequentialAccess
            End Get
        End Property

        ''' <summary>
        ''' The full load and the single-document refresh share one query builder; with no key it
        ''' returns the whole filtered journal, sorted.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        ''' <summary>
        ''' Refresh path: Key is a Guid document ISN, and the command returns only rows with that
        ''' ISN that still pass the date, type, state and partner filters.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As System.Data.SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        ''' <summary>
        ''' Builds the query in stages: the fixed select and filters, then an optional partner
        ''' filter, then either the ORDER BY for a full load or the ISN condition for a refresh. The
        ''' appended clauses must follow the WHERE text because each starts with AND or ORDER BY.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlClient.SqlCommand

            Dim cmd As New SqlClient.SqlCommand

            With cmd
                .Connection = BOS.Connection()
                .CommandTimeout = BOS.ReportQueryTimeout
                ' Enum values are inlined as byte literals, and the #Lock# token is left in each
                ' WITH hint unresolved here. fEXPORTEDTOBANK is 1 when any DOCUMENTSLOG record for
                ' the document has the exported-to-bank operation, else 0. IsNull turns partner
                ' code and tax code missing from the left join into empty strings so GetString can
                ' read them.
                .CommandText = " SELECT fISN, fDATE, fORDERNUM, fDOCNUM , fCUR, fSUMM, fDOCSTATE, fCOMMENT, D.fUSERID , D.fPARTID, " & _
                                "IsNull(PART.fPARTCODE, '') AS fPARTCODE, fPARTNAME , IsNull(PART.fTAXCODE, '') AS fTAXCODE , D.fCHANGEDATE, D.fTS , fENTRYSTATE , " & _
                                "CASE WHEN EXISTS(SELECT * FROM DOCUMENTSLOG AS L  WITH(#Lock#)  " & _
                                                "   WHERE D.fISN = L.fISN AND L.fOP = " & CByte(DocumentLogOp.ExportedToBank) & ")  " & _
                                "   THEN 1 ELSE 0 END AS fEXPORTEDTOBANK, D.fBODY " & _
                                " FROM DOCUMENTS AS D WITH(#Lock#)  " & _
                                "  LEFT OUTER JOIN PARTNERS AS PART WITH(#Lock#)               " & _
                                "   ON (PART.fPARTID = D.fPARTID) " & _
                                " WHERE fDATE BETWEEN @DateBegin AND @DateEnd  " & _
                                "  AND fDOCTYPE = " & CByte(DocumentType.PayOrdDoc) & _
                                "  AND NOT D.fDOCSTATE = " & CByte(DocumentState.Deleted) & " "
                ' BETWEEN includes both bounds, so a document dated exactly DateEnd is listed; as
                ' SmallDateTime the bounds are kept only to the minute.
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

                ' Zero or a negative PartnerID adds no partner filter, so all partners are listed.
                If PartnerID > 0 Then
                    .CommandText += " AND D.fPARTID = @PartID "
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = PartnerID
                End If

                ' Example: a full load with PartnerID 5 ends "... AND D.fPARTID = @PartID ORDER BY
                ' fDATE, fORDERNUM, fDOCNUM", while a refresh ends "... AND fISN = @ISN" with no
                ' ordering.
                If Key Is Nothing Then
                    .CommandText += " ORDER BY fDATE, fORDERNUM, fDOCNUM "
                Else
                    .CommandText += " AND fISN = @ISN "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = CType(Key, Guid)
                End If
            End With

            Return cmd
        End Function

        ''' <summary>
        ''' Runs before rows are processed and caches each column's ordinal by name, so per-row
        ''' reads use positions; these names must match the aliases in the SELECT.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(reader As System.Data.SqlClient.SqlDataReader)
            With reader
                fISNOrdinal = .GetOrdinal("fISN")
                fDateOrdinal = .GetOrdinal("fDATE")
                fOrderNumOrdinal = .GetOrdinal("fORDERNUM")
                fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                fCurrOrdinal = .GetOrdinal("fCUR")
                fSummOrdinal = .GetOrdinal("fSUMM")
                fDocStateOrdinal = .GetOrdinal("fDOCSTATE")
                fCommentOrdinal = .GetOrdinal("fCOMMENT")
                fUserIdOrdinal = .GetOrdinal("fUSERID")
                fPartIDOrdinal = .GetOrdinal("fPARTID")
                fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                fPartNameOrdinal = .GetOrdinal("fPARTNAME")
                fPartTaxCodeOrdinal = .GetOrdinal("fTAXCODE")
                fChangeDateOrdinal = .GetOrdinal("fCHANGEDATE")
                fTSOrdinal = .GetOrdinal("fTS")
                fEntryStateOrdinal = .GetOrdinal("fENTRYSTATE")
                fExportedToBankOrdinal = .GetOrdinal("fEXPORTEDTOBANK")
                fBODYOrdinal = .GetOrdinal("fBODY")
            End With

        End Sub

        ''' <summary>
        ''' Maps one reader row to a PayOrdJournalRow and adds it, reading columns in the order
        ''' SequentialAccess demands.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(reader As System.Data.SqlClient.SqlDataReader)

            Dim row As New PayOrdJournalRow
            With row
                .ISN = reader.GetGuid(fISNOrdinal)
                .Date = reader.GetDateTime(fDateOrdinal)
                .OrderNum = reader.GetInt32(fOrderNumOrdinal)
                .DocNum = reader.GetString(fDocNumOrdinal)
                .CurrCode = reader.GetString(fCurrOrdinal)
                .Summ = reader.GetDecimal(fSummOrdinal)
                .fDocState = reader.GetByte(fDocStateOrdinal)
                ' DocState holds the text DocumentStates.Decode gives for the raw byte kept in
                ' fDocState.
                .DocState = DocumentStates.Decode(.fDocState)
                .PaymentAim = reader.GetString(fCommentOrdinal)
                ' fUSERID is read as a 16-bit value and looked up in the cached users; when the
                ' lookup gives Nothing the name stays empty.
                Dim uname As QuataVik.Core.Directories.UsersRow = BOS.Cache.Users(reader.GetInt16(fUserIdOrdinal))
                .UserName = If(uname Is Nothing, "", uname.Name)
                .PartID = reader.GetInt32(fPartIDOrdinal)
                .PartCode = reader.GetString(fPartCodeOrdinal)
                .Receiver = reader.GetString(fPartNameOrdinal)
                .PartTaxCode = reader.GetString(fPartTaxCodeOrdinal)
                .ChangeDate = reader.GetDateTime(fChangeDateOrdinal)
                ' Copies 8 bytes of fTS into the row's preallocated 8-element TS array.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
                .EntryState = CType(reader.GetByte(fEntryStateOrdinal), EntryStates)
                .EntryExists = DecodeEntryState(CByte(.EntryState))
                ' The CASE expression yields an int, so it is read with GetInt32 and only 1
                ' becomes True.
                .ExportedToBank = reader.GetInt32(fExportedToBankOrdinal) = 1

                ' fBODY is the last column and is read last; its text is parsed and only PayerAcc
                ' and ReceiverAcc are taken from it.
                Dim bodyReader = New DocumentBodyReader(SettingsHelper.ColumnToString(reader, fBODYOrdinal))
                .PayerAcc = bodyReader.GetString("PayerAcc")
                .ReceiverAcc = bodyReader.GetString("ReceiverAcc")
            End With

            AddRow(row)
        End Sub

#Region "Declarations of ordinals"
        ''' <summary>
        ''' Filled by BeforeFillRows and reused for every row of the same reader.
        ''' </summary>
        Private fISNOrdinal As Integer
        Private fDateOrdinal As Integer
        Private fOrderNumOrdinal As Integer
        Private fDocNumOrdinal As Integer
        Private fCurrOrdinal As Integer
        Private fSummOrdinal As Integer
        Private fPartIDOrdinal As Integer
        Private fPartCodeOrdinal As Integer
        Private fPartNameOrdinal As Integer
        Private fPartTaxCodeOrdinal As Integer
        Private fCommentOrdinal As Integer
        Private fDocStateOrdinal As Integer
        Private fUserIdOrdinal As Integer
        Private fEntryStateOrdinal As Integer
        Private fChangeDateOrdinal As Integer
        Private fTSOrdinal As Integer
        Private fExportedToBankOrdinal As Integer
        Private fBODYOrdinal As Integer
#End Region

    End Class

    ''' <summary>
    ''' One journal line; string properties start as empty strings, so unset values are not Nothing.
    ''' </summary>
    Public Class PayOrdJournalRow
        Implements QuataVik.Core.IMatchedUpdateKey

        Public Property ISN As Guid
        Public Property [Date] As Date
        Public Property OrderNum As Integer
        Public Property DocNum As String = ""
        Public Property PayerAcc As String = ""
        Public Property ReceiverAcc As String = ""
        Public Property Receiver As String = ""
        Public Property PaymentAim As String = ""
        Public Property CurrCode As String = ""
        Public Property Summ As Decimal
        Public Property ExportedToBank As Boolean = False

        Public Property PartID As Integer
        Public Property PartCode As String = ""
        Public Property PartTaxCode As String = ""

        Public Property fDocState As Byte
        Public Property DocState As String = ""
        Public Property UserName As String = ""
        Public Property ChangeDate As Date
        Public Property EntryState As EntryStates
        Public Property EntryExists As String

        ''' <summary>
        ''' Eight bytes, matching the count copied from fTS in ProcessDataReaderRow.
        ''' </summary>
        Public TS(7) As Byte


        ''' <summary>
        ''' Identifies this row for a refresh by comparing the key, unboxed as a Guid, with ISN.
        ''' </summary>
        Public Function Matched(key As Object) As Boolean Implements Core.IMatchedUpdateKey.Matched
            Return DirectCast(key, Guid) = ISN
        End Function

    End Class

End Namespace
