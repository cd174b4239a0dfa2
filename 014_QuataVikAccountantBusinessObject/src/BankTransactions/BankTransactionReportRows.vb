' Loads bank transactions for a date range, optionally narrowed by currency and a set of accounts,
' and adds a readable description and state texts to each row linked to an accounting document.
' BankTransactionsDataProvider builds one SQL query that serves both the full list and a
' single-row refresh by Id. BeforeFillRows caches column ordinals, ProcessDataReaderRow turns each
' reader row into a BankTransactionReportRow, and AfterFillRows then calls a stored procedure once
' for each linked row. BankTransactionReportRow answers whether a refresh key equals its Id.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Resources

Namespace BankTransactions
Public Class BankTransactionReportRow
    Inherits BankTransaction
    Implements IMatchedUpdateKey

    ''' <summary>
    ''' These are filled only by AfterFillRows, and only when the linked document is still found.
    ''' Otherwise they stay empty strings.
    ''' </summary>
    Public Property MatchedDocDescription() As String = ""
    Public Property MatchedDocState() As String = ""
    Public Property MatchedDocEntryState() As String = ""

    ''' <summary>
    ''' Comes from the bank table joined in the query. It is empty when the correspondent bank code
    ''' has no entry there, because the query turns a missing caption into ''.
    ''' </summary>
    Public Property CorrespondentBankName As String = ""

    ''' <summary>
    ''' The key must be a boxed Integer. A key of another type, such as a Long, makes DirectCast
    ''' throw InvalidCastException instead of returning False.
    ''' </summary>
    Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
        Return DirectCast(key, Integer) = Id
    End Function
End Class

Public Class BankTransactionsDataProvider
    Inherits UpdatableDataProviderBase(Of BankTransactionReportRow, BusinessObjectsServer)

    ''' <summary>
    ''' Friend, so only this assembly creates the provider. BOS supplies the connection and query
    ''' timeout used by every command built below.
    ''' </summary>
    Friend Sub New(BOS As BusinessObjectsServer)
        MyBase.New(BOS)
        LockMode = LockReplacmentMode.ReadUnCommitted
    End Sub

    ''' <summary>
    ''' All four filters are read when a command is built, so they must be set before loading. A
    ''' later change affects only the next load or refresh.
    ''' </summary>
    Public Property DateBegin As Date
    Public Property DateEnd As Date
    Public Property Account As String
    Public Property Curr As String

    ''' <summary>
    ''' The full load uses the shared builder with no key, which yields every matching row in a
    ''' fixed order.
    ''' </summary>
    Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
        Return InnerMakeUpdatedSQLCommand
    End Function

    ''' <summary>
    ''' A single-row refresh keeps the date, currency and account filters and adds an Id condition.
    ''' A row that no longer fits those filters therefore comes back empty.
    ''' </summary>
    Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As SqlClient.SqlCommand
        Return InnerMakeUpdatedSQLCommand(Key)
    End Function

    Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlClient.SqlCommand
        Dim Comm As New SqlClient.SqlCommand
        With Comm
            .Connection = BOS.Connection
            .CommandTimeout = BOS.ReportQueryTimeout
            ' LEFT OUTER JOIN keeps transactions whose bank code has no match in the bank table.
            ' IsNull then gives '' for fCORRBANKNAME, so the reader never sees NULL in that
            ' column.
            .CommandText = " SELECT   T.fID," &
                                      "T.fDATE," &
                                      "T.fACCOUNT," &
                                      "T.fDIRECTION," &
                                      " T.fAMOUNT ," &
                                      " T.fCUR," &
                                      " T.fCOMMENT," &
                                      " T.fADDITIONALINFO ," &
                                      " T.fCORRACCOUNT," &
                                      " T.fCORRNAME," &
                                      " T.fCORRTAXCODE," &
                                      " T.fCORRBANK ," &
                                      " T.fDOCNUM," &
                                      " T.fDOCDATE," &
                                      " T.fOPCODE," &
                                      " T.fMATCHED ," &
                                      " T.fTS, " &
                                      "IsNull(B.fCAPTION, '') as fCORRBANKNAME " &
                           " FROM BANKTRANSACTIONS AS T WITH(#Lock#)  " &
                           "  LEFT OUTER JOIN BANKAM AS B WITH(#Lock#) " &
                                 "                ON (T.fCORRBANK = B.fCODE) " &
                           " WHERE T.fDATE BETWEEN @DateBegin AND @DateEnd "

            ' BETWEEN is inclusive, so rows dated exactly DateBegin or DateEnd are included.
            .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
            .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
            ' A blank or Nothing currency means no currency filter. Otherwise the value is matched
            ' as a 3-character NChar.
            If Not String.IsNullOrWhiteSpace(Curr) Then
                .CommandText &= " AND T.fCUR = @CUR "
                .Parameters.Add("@CUR", SqlDbType.NChar, 3).Value = Curr
            End If

            ' The account condition is built from the selected items in Account and appended after
            ' the currency filter. Because it comes before the ORDER BY or Id clause, the WHERE
            ' stays valid.
            .CommandText &= Account.SplitSelected.CreateSQLListCondition("T.fACCOUNT", True, False)

            ' Without a key the rows are sorted by date, account, currency and Id. With a key at
            ' most one row matches, so no ORDER BY is added.
            If Key Is Nothing Then
                .CommandText &= " ORDER BY T.fDATE, T.fACCOUNT, T.fCUR, T.fID "
            Else
                .CommandText &= " AND T.fID = @ID "
                ' Like Matched, this requires a boxed Integer key.
                .Parameters.Add("@ID", SqlDbType.Int).Value = DirectCast(Key, Integer)
            End If
        End With
        Return Comm
    End Function

    ''' <summary>
    ''' These positions are cached once per read by BeforeFillRows, so each row is read by ordinal
    ''' rather than by name lookup. ProcessDataReaderRow depends on them being set first.
    ''' </summary>
    Private fIdOrdinal As Integer
    Private fDateOrdinal As Integer
    Private fAccountOrdinal As Integer
    Private fDirectionOrdinal As Integer 'boolean : 1 - если дебит источника = кредит приемника ... - PaidIn , 0 - наоборот - PaidOut
    Private fAmountOrdinal As Integer
    Private fCurrOrdinal As Integer
    Private fCommentOrdinal As Integer
    Private fAdditionalInfoOrdinal As Integer
    Private fCorrAccountOrdinal As Integer
    Private fCorrNameOrdinal As Integer
    Private fCorrTaxCodeOrdinal As Integer
    Private fCorrBankOrdinal As Integer
    Private fDocNumOrdinal As Integer
    Private fDocDateOrdinal As Integer
    Private fOpCodeOrdinal As Integer
    Private fMatchedOrdinal As Integer
    Private fTSOrdinal As Integer
    Private fCorrBankNameOrdinal As Integer
    Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
        With reader
            fIdOrdinal = .GetOrdinal("fID")
            fDateOrdinal = .GetOrdinal("fDATE")
            fAccountOrdinal = .GetOrdinal("fACCOUNT")
            fDirectionOrdinal = .GetOrdinal("fDIRECTION")
            fAmountOrdinal = .GetOrdinal("fAMOUNT")
            fCurrOrdinal = .GetOrdinal("fCUR")
            fCommentOrdinal = .GetOrdinal("fCOMMENT")
            fAdditionalInfoOrdinal = .GetOrdinal("fADDITIONALINFO")
            fCorrAccountOrdinal = .GetOrdinal("fCORRACCOUNT")
            fCorrNameOrdinal = .GetOrdinal("fCORRNAME")
            fCorrTaxCodeOrdinal = .GetOrdinal("fCORRTAXCODE")
            fCorrBankOrdinal = .GetOrdinal("fCORRBANK")
            fDocNumOrdinal = .GetOrdinal("fDOCNUM")
            fDocDateOrdinal = .GetOrdinal("fDOCDATE")
            fOpCodeOrdinal = .GetOrdinal("fOPCODE")
            fMatchedOrdinal = .GetOrdinal("fMATCHED")
            fTSOrdinal = reader.GetOrdinal("fTS")
            fCorrBankNameOrdinal = reader.GetOrdinal("fCORRBANKNAME")
        End With
    End Sub

    Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
        Dim R As New BankTransactionReportRow
        With R
            .Id = reader.GetInt32(fIdOrdinal)
            .Date = reader.GetDateTime(fDateOrdinal)
            .Account = reader.GetString(fAccountOrdinal)
            ' True puts the amount into PaidIn and false into PaidOut, leaving the other side at
            ' its default. For example, direction 0 with amount 250.00 gives PaidOut = 250.00.
            If reader.GetBoolean(fDirectionOrdinal) Then
                .PaidIn = reader.GetDecimal(fAmountOrdinal)
            Else
                .PaidOut = reader.GetDecimal(fAmountOrdinal)
            End If
            .Curr = reader.GetString(fCurrOrdinal)
            .Comment = reader.GetString(fCommentOrdinal)
            .AdditionalInfo = reader.GetString(fAdditionalInfoOrdinal)
            .CorrespondentAccount = reader.GetString(fCorrAccountOrdinal)
            .CorrespondentName = reader.GetString(fCorrNameOrdinal)
            .CorrespondentTaxCode = reader.GetString(fCorrTaxCodeOrdinal)
            .CorrespondentBank = reader.GetString(fCorrBankOrdinal)
            .CorrespondentBankName = reader.GetString(fCorrBankNameOrdinal)
            .DocumentNumber = reader.GetString(fDocNumOrdinal)
            .DocumentDate = reader.GetDateTime(fDocDateOrdinal)
            .OpCode = reader.GetString(fOpCodeOrdinal)
            ' A NULL fMATCHED leaves MatchedDocument unset, which makes AfterFillRows skip the
            ' row.
            If Not reader.IsDBNull(fMatchedOrdinal) Then .MatchedDocument = reader.GetGuid(fMatchedOrdinal)
            ' Copies 8 bytes of fTS into the existing TS array, so TS must already be allocated
            ' with at least 8 bytes.
            reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
        End With
        AddRow(R)
    End Sub

    Protected Overrides Sub AfterFillRows(callback As RowProcessedCallback)
        ' The stored-procedure command and its parameters are created once and reused for every
        ' row. Only @ISN changes between calls, and the output parameters are read back after each
        ' ExecuteNonQuery.
        Using DocPropComm As New SqlClient.SqlCommand
            With DocPropComm
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getDocumentProp"
                With .Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier)
                    .Add("@DocType", SqlDbType.TinyInt).Direction = ParameterDirection.Output
                    .Add("@DocState", SqlDbType.TinyInt).Direction = ParameterDirection.Output
                    .Add("@Date", SqlDbType.SmallDateTime).Direction = ParameterDirection.Output
                    .Add("@DocNum", SqlDbType.NVarChar, 13).Direction = ParameterDirection.Output
                    .Add("@EntryState", SqlDbType.TinyInt).Direction = ParameterDirection.Output
                End With
            End With
            ' Runs after all rows are loaded. Each linked row costs one round trip to the
            ' database.
            For Each R In Rows
                If R.MatchedDocument IsNot Nothing Then
                    With DocPropComm
                        .Parameters("@ISN").Value = R.MatchedDocument.Value
                        .ExecuteNonQuery()
                        ' A NULL document type means the procedure found no document, so the link
                        ' is cleared and the description fields stay empty.
                        If IsDBNull(.Parameters("@DocType").Value) Then
                            R.MatchedDocument = Nothing
                        Else
                            Dim DocType As String
                            ' Type codes not listed here show as "?" instead of failing.
                            Select Case CType(.Parameters("@DocType").Value, Byte)
                                Case 1 : DocType = Resources.MemorialOrderVS
                                Case 2 : DocType = Core.Resources.PaymentOrderVS
                                Case 3 : DocType = Core.Resources.CashInputOrderVS
                                Case 4 : DocType = Core.Resources.CashOutputOrderVS
                                Case 9 : DocType = Resources.ConversionVS
                                Case 58 : DocType = Resources.PaymentsFromAccVS
                                Case Else : DocType = "?"
                            End Select
                            ' For example, type 2 with @DocNum " 15 " gives the payment order
                            ' label, then " N 15, ", the short-date label, two spaces and the date
                            ' in FormatDDMMYY form. The document number is trimmed before use.
                            R.MatchedDocDescription = DocType & " N " & .Parameters("@DocNum").Value.ToString.Trim & ", " & Core.Resources.DateShort & "  " & CType(.Parameters("@Date").Value, Date).FormatDDMMYY
                            R.MatchedDocState = DocumentStates.Decode(CType(.Parameters("@DocState").Value, Byte))
                            R.MatchedDocEntryState = DecodeEntryState(CType(.Parameters("@EntryState").Value, Byte))
                        End If
                    End With
                End If
            Next
        End Using
    End Sub
End Class
End Namespace
