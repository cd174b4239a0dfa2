' Stores and queries bank statement lines in the BANKTRANSACTIONS table through ADO.NET commands
' on the connection held by a BusinessObjectsServer. BankTransaction is both the row object and
' the home of the shared query methods: Insert writes one row, LoadList rebuilds objects for an
' account, currency and date range, the Exists variants answer yes/no checks, the Delete overloads
' remove rows by range or by fID, and UpdateMatched sets or clears the link to a local document.
' Rows whose fTRANSACTIONID is empty are what the ImportedFromFile options select, so the checks
' and deletes can be narrowed to those rows alone. AccountStatementBase only carries statement
' selection values and none of the methods here read it.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports QuataVik.Core.CommonConstants

Namespace BankTransactions


''' <summary>
''' Plain holder for statement selection values with no validation, so an empty account or a
''' DateFrom later than DateTo is kept as given.
''' </summary>
Public Class AccountStatementBase

    ''' <summary>
    ''' The two members have explicit values starting at 1, so a default-initialized _StatementType
    ''' holds 0, which matches neither member.
    ''' </summary>
    Public Enum StatementTypes
        HSBC = 1
        Treasury = 2
    End Enum
    Private _Account As String
    Private _Currency As String
    Private _DateFrom As Date
    Private _DateTo As Date
    Private _StatementType As StatementTypes

    Public Property Account() As String
        Get
            Return _Account
        End Get
        Set(ByVal value As String)
            _Account = value
        End Set
    End Property

    Public Property Currency() As String
        Get
            Return _Currency
        End Get
        Set(ByVal value As String)
            _Currency = value
        End Set
    End Property

    Public Property DateFrom() As Date
        Get
            Return _DateFrom
        End Get
        Set(ByVal value As Date)
            _DateFrom = value
        End Set
    End Property

    Public Property DateTo() As Date
        Get
            Return _DateTo
        End Get
        Set(ByVal value As Date)
            _DateTo = value
        End Set
    End Property

    Public Property StatementType() As StatementTypes
        Get
            Return _StatementType
        End Get
        Set(ByVal value As StatementTypes)
            _StatementType = value
        End Set
    End Property

End Class



Public Class BankTransaction


#Region " Properties "

    ''' <summary>
    ''' Eight-byte buffer (upper bound 7) that LoadList fills from fTS; Insert never writes it, so
    ''' for a new object it keeps whatever the caller put there.
    ''' </summary>
    Public TS(7) As Byte

    ' Will be used when we save bank transaction + local doc
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property
    ''' <summary>
    ''' -1 marks an object not read from the table; LoadList replaces it with fID, and Insert
    ''' ignores it because fID is not in its column list.
    ''' </summary>
    Private _Id As Integer = -1

    Public Property Account() As String
        Get
            Return _Account
        End Get
        Set(ByVal value As String)
            _Account = value
        End Set
    End Property
    Private _Account As String = ""
    Public Property [Date]() As Date
        Get
            Return _Date
        End Get
        Set(ByVal value As Date)
            _Date = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to Date.MinValue, which lies outside the SmallDateTime range used by Insert, so it
    ''' must be set before inserting or the parameter conversion fails.
    ''' </summary>
    Private _Date As Date
    Public Property PaidIn() As Decimal
        Get
            Return _PaidIn
        End Get
        Set(ByVal value As Decimal)
            _PaidIn = value
        End Set
    End Property
    ''' <summary>
    ''' Only one of PaidIn and PaidOut is meant to hold the amount: LoadList sets one of them from
    ''' the fDIRECTION bit, and Insert stores PaidIn whenever it is nonzero.
    ''' </summary>
    Private _PaidIn As Decimal
    Public Property PaidOut() As Decimal
        Get
            Return _PaidOut
        End Get
        Set(ByVal value As Decimal)
            _PaidOut = value
        End Set
    End Property
    Private _PaidOut As Decimal

    ''' <summary>
    ''' LoadList does not fill Curr, so loaded transactions keep the empty default even though the
    ''' query filters by currency.
    ''' </summary>
    Public Property Curr() As String
        Get
            Return _Curr
        End Get
        Set(ByVal value As String)
            _Curr = value
        End Set
    End Property
    Private _Curr As String = ""

    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(ByVal value As String)
            _Comment = value
        End Set
    End Property
    Private _Comment As String = ""

    Public Property AdditionalInfo() As String
        Get
            Return _AdditionalInfo
        End Get
        Set(ByVal value As String)
            _AdditionalInfo = value
        End Set
    End Property
    Private _AdditionalInfo As String = ""

    Public Property CorrespondentAccount() As String
        Get
            Return _CorrespondentAccount
        End Get
        Set(ByVal value As String)
            _CorrespondentAccount = value
        End Set
    End Property
    Private _CorrespondentAccount As String = ""

    Public Property CorrespondentName() As String
        Get
            Return _CorrespondentName
        End Get
        Set(ByVal value As String)
            _CorrespondentName = value
        End Set
    End Property
    Private _CorrespondentName As String = ""

    Public Property CorrespondentTaxCode() As String
        Get
            Return _CorrespondentTaxCode
        End Get
        Set(ByVal value As String)
            _CorrespondentTaxCode = value
        End Set
    End Property
    Private _CorrespondentTaxCode As String = ""

    Public Property CorrespondentBank() As String
        Get
            Return _CorrespondentBank
        End Get
        Set(ByVal value As String)
            _CorrespondentBank = value
        End Set
    End Property
    Private _CorrespondentBank As String = ""

    Public Property DocumentDate() As Date
        Get
            Return _DocumentDate
        End Get
        Set(ByVal value As Date)
            _DocumentDate = value
        End Set
    End Property
    ''' <summary>
    ''' Same SmallDateTime rule as _Date: Insert sends it unconditionally, so the default
    ''' Date.MinValue must be replaced first.
    ''' </summary>
    Private _DocumentDate As Date

    Public Property OpCode() As String
        Get
            Return _OpCode
        End Get
        Set(ByVal value As String)
            _OpCode = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other string fields this one has no initializer and starts as Nothing.
    ''' </summary>
    Private _OpCode As String

    Public Property DocumentNumber() As String
        Get
            Return _DocumentNumber
        End Get
        Set(ByVal value As String)
            _DocumentNumber = value
        End Set
    End Property
    Private _DocumentNumber As String = ""

    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
    Private _TransactionID As String = ""

    Public Property MatchedDocument() As Guid?
        Get
            Return _MatchedDocument
        End Get
        Set(ByVal value As Guid?)
            _MatchedDocument = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing means unmatched; LoadList, Insert and UpdateMatched all map it to and from a NULL
    ''' fMATCHED.
    ''' </summary>
    Private _MatchedDocument As Guid?

#End Region

#Region " Queries "


    ''' <summary>
    ''' Returns every row for the account and currency whose fDATE lies between DateBegin and
    ''' DateEnd, both ends included by BETWEEN, in server order since there is no ORDER BY; no rows
    ''' gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function LoadList(ByVal BOS As BusinessObjectsServer, Account As String, Curr As String, DateBegin As Date, DateEnd As Date) As List(Of BankTransaction)
        Dim ordinalStatement As Integer
        Dim ordinalDate As Integer
        Dim ordinalDirection As Integer
        Dim ordinalAmount As Integer
        Dim ordinalComment As Integer
        Dim ordinalDocNum As Integer
        Dim ordinalTransactionID As Integer
        Dim ordinalMatched As Integer
        Dim ordinalTS As Integer
        Dim result As New List(Of BankTransaction)
        Using cmm As New SqlCommand
            cmm.Connection = BOS.Connection
            cmm.CommandText = " SELECT   fID, fDATE, fDIRECTION, fCORRACCOUNT, fAMOUNT , fCOMMENT, fTRANSACTIONID, fMATCHED, fTS " & _
                              " FROM BANKTRANSACTIONS " & _
                              " WHERE fACCOUNT = @Account AND fCUR = @Cur AND fDATE BETWEEN @DateBegin AND @DateEnd "

            cmm.Parameters.Add("@Account", SqlDbType.NVarChar, 22).Value = Account
            cmm.Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = Curr
            cmm.Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
            cmm.Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
            Using rdr As SqlDataReader = cmm.ExecuteReader
                Dim first As Boolean = True
                Do While rdr.Read
                    ' Column ordinals are looked up once, on the first row, and reused for all
                    ' later rows; the names must match the SELECT list.
                    If first Then
                        ordinalStatement = rdr.GetOrdinal("fID")
                        ordinalDate = rdr.GetOrdinal("fDATE")
                        ordinalDirection = rdr.GetOrdinal("fDIRECTION")
                        ordinalAmount = rdr.GetOrdinal("fAMOUNT")
                        ' ordinalDocNum points at fCORRACCOUNT and feeds CorrespondentAccount
                        ' below, not DocumentNumber.
                        ordinalDocNum = rdr.GetOrdinal("fCORRACCOUNT")
                        ordinalComment = rdr.GetOrdinal("fCOMMENT")
                        ordinalTransactionID = rdr.GetOrdinal("fTRANSACTIONID")
                        ordinalMatched = rdr.GetOrdinal("fMATCHED")
                        ordinalTS = rdr.GetOrdinal("fTS")
                        first = False
                    End If
                    Dim transaction As New BankTransaction
                    With transaction
                        ' fID, fCORRACCOUNT, fCOMMENT and fTRANSACTIONID are read with typed
                        ' getters that throw on NULL, so only fMATCHED may be NULL in a row this
                        ' method can load.
                        .Id = rdr.GetInt32(ordinalStatement)
                        .Date = rdr.GetDateTime(ordinalDate)
                        ' Account comes from the argument, not the row; columns outside the SELECT
                        ' list, such as the correspondent name, tax code, bank, document fields
                        ' and AdditionalInfo, stay at their defaults.
                        .Account = Account
                        ' fDIRECTION true means money in: a row with direction 1 and amount 250.00
                        ' gives PaidIn 250.00 and PaidOut 0.
                        If rdr.GetBoolean(ordinalDirection) Then
                            .PaidIn = rdr.GetDecimal(ordinalAmount)
                        Else
                            .PaidOut = rdr.GetDecimal(ordinalAmount)
                        End If
                        .CorrespondentAccount = rdr.GetString(ordinalDocNum)
                        .Comment = rdr.GetString(ordinalComment)
                        .TransactionID = rdr.GetString(ordinalTransactionID)
                        If Not rdr.IsDBNull(ordinalMatched) Then
                            .MatchedDocument = New Guid?(rdr.GetGuid(ordinalMatched))
                        End If
                        ' Copies up to 8 bytes of fTS into TS starting at offset 0 of both.
                        rdr.GetBytes(ordinalTS, 0, .TS, 0, 8)
                    End With
                    result.Add(transaction)
                Loop
            End Using
        End Using
        Return result
    End Function
    ''' <summary>
    ''' The server answers 1 or 0 through IF EXISTS, so no rows are sent back; with ImportedFromFile
    ''' only rows whose fTRANSACTIONID is empty count.
    ''' </summary>
    Public Shared Function Exists(ByVal BOS As BusinessObjectsServer, ByVal Account As String, _
                                    ByVal Curr As String, _
                                    ByVal DateBegin As Date, _
                                    ByVal DateEnd As Date, _
                                    Optional ImportedFromFile As Boolean = False) As Boolean
        Exists = False
        Using cmm As New SqlCommand
            With cmm
                .Connection = BOS.Connection
                .CommandText = " IF EXISTS(SELECT * FROM BANKTRANSACTIONS " & _
                    " WHERE fACCOUNT = @ACCOUNT AND fCUR = @CUR " & _
                    "   AND fDATE BETWEEN @DateBegin AND @DateEnd "
                ' The extra filter must be appended before the closing parenthesis added on the
                ' next step, so the order of these appends matters.
                If ImportedFromFile Then
                    .CommandText += "AND fTRANSACTIONID = '' "
                End If
                .CommandText += " ) SELECT 1 ELSE SELECT 0 "

                .Parameters.Add("@ACCOUNT", SqlDbType.NVarChar, 22).Value = Account
                .Parameters.Add("@CUR", System.Data.SqlDbType.NChar, 3).Value = Curr
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

                Exists = CInt(.ExecuteScalar()) = 1
            End With
        End Using
    End Function
    ''' <summary>
    ''' Same check as Exists with ImportedFromFile set, but across all accounts and currencies in
    ''' the date range.
    ''' </summary>
    Public Shared Function ExistsImportedFromFileByPeriod(ByVal BOS As BusinessObjectsServer, _
                                    ByVal DateBegin As Date, _
                                    ByVal DateEnd As Date) As Boolean
        ExistsImportedFromFileByPeriod = False
        Using cmm As New SqlCommand
            With cmm
                .Connection = BOS.Connection
                .CommandText = " IF EXISTS(SELECT * FROM BANKTRANSACTIONS " & _
                    " WHERE fDATE BETWEEN @DateBegin AND @DateEnd " & _
                    "AND fTRANSACTIONID = ''  ) SELECT 1 ELSE SELECT 0 "

                With .Parameters
                    .Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
                End With

                ExistsImportedFromFileByPeriod = CInt(.ExecuteScalar()) = 1
            End With
        End Using
    End Function

    Public Shared Function ExistsByTransactionID(ByVal BOS As BusinessObjectsServer, _
                                                 ByVal TransactionID As String) As Boolean
        ExistsByTransactionID = False
        Using cmm As New SqlCommand
            With cmm
                .Connection = BOS.Connection
                .CommandText = " IF EXISTS(SELECT * FROM BANKTRANSACTIONS " & _
                    " WHERE fTRANSACTIONID = @fTRANSACTIONID) " & _
                    " SELECT 1 ELSE SELECT 0 "

                ' The value is trimmed as Insert trims it on write, so leading or trailing spaces
                ' on either side do not prevent a match.
                .Parameters.Add("@fTRANSACTIONID", SqlDbType.NVarChar, 20).Value = TransactionID.Trim
                ExistsByTransactionID = CInt(.ExecuteScalar()) = 1
            End With
        End Using
    End Function
    ''' <summary>
    ''' When Account is blank or Nothing, the account and currency filter is left out and Curr is
    ''' ignored, so every row in the date range is deleted; the WHERE text stays valid because the
    ''' optional part ends in AND and the date condition always follows it.
    ''' </summary>
    Public Shared Sub Delete(ByVal BOS As BusinessObjectsServer, Account As String, Curr As String, DateBegin As Date, DateEnd As Date, Optional ImportedFromFile As Boolean = False)
        Using Cmm As New SqlCommand
            With Cmm
                .Connection = BOS.Connection
                .CommandText = " DELETE FROM BANKTRANSACTIONS WHERE "
                If Not String.IsNullOrWhiteSpace(Account) Then
                    .CommandText += " fACCOUNT = @ACCOUNT AND fCUR = @CUR AND "
                    .Parameters.Add("@ACCOUNT", SqlDbType.NVarChar, 22).Value = Account
                    .Parameters.Add("@CUR", System.Data.SqlDbType.NChar, 3).Value = Curr
                End If
                .CommandText += " fDATE BETWEEN @DateBegin AND @DateEnd "
                ' With ImportedFromFile only rows with an empty fTRANSACTIONID are deleted, and
                ' rows that carry a transaction ID are kept.
                If ImportedFromFile Then
                    .CommandText &= " AND fTRANSACTIONID = '' "
                End If
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
                .ExecuteNonQuery()
            End With
        End Using
    End Sub
    ' We need in delete in case we did mistake in some field and didnt match
    ' That mean we created new local document and now we have to mark bank transaction as unmatched
    Friend Shared Sub Delete(ByVal BOS As BusinessObjectsServer, ByVal ID As Integer)
        Using Cmm As New SqlCommand
            With Cmm
                .Connection = BOS.Connection
                ' The affected-row count from ExecuteNonQuery is ignored, so an ID with no row
                ' passes without error.
                .CommandText = " DELETE FROM BANKTRANSACTIONS WHERE fID = @ID "
                .Parameters.Add("@ID", SqlDbType.Int).Value = ID
                .ExecuteNonQuery()
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Writes one row from the object's properties; fID and fTS are not in the column list, so Id
    ''' and TS on the object are neither used nor refreshed after the insert.
    ''' </summary>
    Friend Shared Sub Insert(ByVal BOS As BusinessObjectsServer, ByVal transaction As BankTransaction)
        Using cmm As New SqlCommand

            With cmm
                .Connection = BOS.Connection
                .CommandText = "INSERT INTO BANKTRANSACTIONS(fDATE, fACCOUNT, fDIRECTION " & _
                           ", fAMOUNT, fCUR, fCOMMENT, fADDITIONALINFO " & _
                           ", fCORRACCOUNT, fCORRNAME, fCORRTAXCODE, fCORRBANK " & _
                           ", fDOCNUM, fDOCDATE, fOPCODE, fTRANSACTIONID, fMATCHED) " & _
                      "VALUES(@DATE, @ACCOUNT, @DIRECTION " & _
                           ", @AMOUNT, @CUR, @COMMENT, @ADDITIONALINFO " & _
                           ", @CORRACCOUNT, @CORRNAME, @CORRTAXCODE, @CORRBANK " & _
                           ", @DOCNUM, @DOCDATE, @OPCODE, @TRANSACTIONID, @MATCHED) "

                .Parameters.Add("@DATE", SqlDbType.SmallDateTime).Value = transaction.Date
                .Parameters.Add("@ACCOUNT", SqlDbType.NVarChar, 22).Value = transaction.Account
                .Parameters.Add("@CUR", System.Data.SqlDbType.NChar, 3).Value = transaction.Curr
                ' Direction is chosen by PaidIn alone: PaidIn 0 and PaidOut 150 gives direction
                ' False with amount 150, while PaidIn 100 and PaidOut 150 gives True with 100 and
                ' the 150 is not stored.
                If transaction.PaidIn <> 0 Then
                    .Parameters.Add("@DIRECTION", SqlDbType.Bit).Value = True
                    .Parameters.Add("@AMOUNT", SqlDbType.Money).Value = transaction.PaidIn
                Else
                    .Parameters.Add("@DIRECTION", SqlDbType.Bit).Value = False
                    .Parameters.Add("@AMOUNT", SqlDbType.Money).Value = transaction.PaidOut
                End If

                ' Text values are cut with Left to the parameter lengths, so overlong input is
                ' truncated rather than rejected; a 200-character comment stores its first 140.
                .Parameters.Add("@COMMENT", SqlDbType.NVarChar, 140).Value = Left(transaction.Comment, 140)
                .Parameters.Add("@ADDITIONALINFO", SqlDbType.NVarChar, 140).Value = Left(transaction.AdditionalInfo, 140)
                .Parameters.Add("@CORRACCOUNT", SqlDbType.NVarChar, 22).Value = Left(transaction.CorrespondentAccount, 22)
                .Parameters.Add("@CORRNAME", SqlDbType.NVarChar, 140).Value = Left(transaction.CorrespondentName, 140)
                .Parameters.Add("@CORRTAXCODE", SqlDbType.NVarChar, 20).Value = Left(transaction.CorrespondentTaxCode, 20)
                ' LenBank comes from the imported CommonConstants and sets both the NChar size and
                ' the cut length.
                .Parameters.Add("@CORRBANK", SqlDbType.NChar, LenBank).Value = Left(transaction.CorrespondentBank, LenBank)
                .Parameters.Add("@DOCNUM", SqlDbType.NVarChar, 20).Value = Left(transaction.DocumentNumber, 20)
                .Parameters.Add("@DOCDATE", SqlDbType.SmallDateTime).Value = transaction.DocumentDate
                .Parameters.Add("@OPCODE", SqlDbType.NVarChar, 5).Value = Left(transaction.OpCode, 5)
                ' Trimmed to match ExistsByTransactionID's trimmed lookup; an empty value is what
                ' the ImportedFromFile filters select.
                .Parameters.Add("@TRANSACTIONID", SqlDbType.NVarChar, 20).Value = transaction.TransactionID.Trim
                If transaction.MatchedDocument.HasValue Then
                    .Parameters.Add("@MATCHED", SqlDbType.UniqueIdentifier).Value = transaction.MatchedDocument.Value
                Else
                    .Parameters.Add("@MATCHED", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                End If
                .ExecuteNonQuery()
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Sets or clears the match for one row: Guid.Empty is stored as NULL and unmatches the
    ''' transaction, while any other value links it.
    ''' </summary>
    Public Shared Sub UpdateMatched(ByVal BOS As BusinessObjectsServer, ID As Integer, ISN As Guid)
        Using Cmm As New SqlCommand
            With Cmm
                .Connection = BOS.Connection
                .CommandText = " UPDATE BANKTRANSACTIONS SET fMATCHED = @MATCHED WHERE fID = @ID "
                .Parameters.Add("@ID", SqlDbType.Int).Value = ID
                ' IIf evaluates both branches and returns Object, which Value accepts for either
                ' DBNull or the Guid.
                .Parameters.Add("@MATCHED", SqlDbType.UniqueIdentifier).Value = IIf(ISN = Guid.Empty, DBNull.Value, ISN)
                .ExecuteNonQuery()
            End With
        End Using
    End Sub



#End Region

End Class

End Namespace
