' Builds a report of document log entries joined to their documents, narrowed by optional filter
' properties that are set before loading. The full load and the single-document refresh both go
' through InnerMakeUpdatedSQLCommand and differ only in whether a key is passed. BeforeFillRows
' looks up column ordinals once per reader into fields. ProcessDataReaderRow then reads each row
' by those ordinals into a DocLogsRow, so BeforeFillRows must run first. Filters are read when the
' command is built, so changing them affects only later loads.
#Region "Imports"
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports DevExpress.ComponentModel
Imports System.Data.SqlClient
#End Region


Namespace Reports
  Public Class DocLogsDataProvider
    Inherits UpdatableDataProviderBase(Of DocLogsRow, BusinessObjectsServer)


#Region "Filter properties"
        ''' <summary>
        ''' Document-date bounds compare against D.fDATE and are both inclusive. An unset value
        ''' drops that condition.
        ''' </summary>
        Public Property DocStartDate() As System.Nullable(Of DateTime)
        Public Property DocEndDate() As System.Nullable(Of DateTime)
        ''' <summary>
        ''' Operation-date bounds compare against DL.fDATE. The end bound becomes an exclusive limit
        ''' one day later when the command is built.
        ''' </summary>
        Public Property OpStartDate() As System.Nullable(Of DateTime)
        Public Property OpEndDate() As System.Nullable(Of DateTime)
        ''' <summary>
        ''' Blank or whitespace-only text applies no document-type condition.
        ''' </summary>
        Public Property DocType As String = ""
        ''' <summary>
        ''' A value of -1 means no user condition; any other value filters on DL.fUSERID.
        ''' </summary>
        Public Property UserId As Short = -1
#End Region
#Region "Contructor"
        Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub
#End Region

#Region "MakeSQLCommand"
        Protected Overloads Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function
#End Region


    #Region "MakeUpdatedSQLCommand"
  ''' <summary>
  ''' Key must be a document Guid, or CType throws. The key condition is added after all the
  ''' filters, so a document that no longer matches them returns no rows. A document with several
  ''' log entries returns one row for each entry.
  ''' </summary>
  Protected Overloads Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As System.Data.SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function
#End Region
#Region "InnerMakeUpdatedSQLCommand"
        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As System.Data.SqlClient.SqlCommand
            Dim SQLCmd As New SqlCommand
            With SQLCmd
        .Connection = BOS.Connection
        .CommandTimeout = BOS.ReportQueryTimeout
        ' WHERE 1 = 1 lets every later condition start with AND, whichever filters are set. IsNull
        ' turns both comment columns into empty strings so GetString can read them. The aliases
        ' fDOCDATE and fDOCCOMMENT keep these columns distinct from the log's own fDATE and
        ' fCOMMENT.
        .CommandText = " SELECT DL.fISN, " & _
                       "        DL.fDATE, " & _
                       "        DL.fUSERID, " & _
                       "        DL.fSTATE, " & _
                       "        DL.fOP, " & _
                       "        DL.fCOMPNAME ," & _
                       "        IsNull(DL.fCOMMENT, '') AS fCOMMENT ," & _
                       "        D.fDATE AS fDOCDATE, " & _
                       "        D.fORDERNUM , " & _
                       "        D.fDOCNUM, " & _
                       "        D.fDOCTYPE, " & _
                       "        D.fCUR, " & _
                       "        D.fSUMM ," & _
                       "        IsNull(D.fCOMMENT, '') AS fDOCCOMMENT " & _
                       " FROM   DOCUMENTSLOG AS DL WITH(nolock) " & _
                       "   INNER JOIN DOCUMENTS AS D WITH(nolock) ON (DL.fISN = D.fISN) " & _
                       " WHERE 1 = 1 "

        If DocStartDate.HasValue Then
          .CommandText &= " AND D.fDATE >= @DocStartDate "
          .Parameters.Add("@DocStartDate", SqlDbType.SmallDateTime).Value = DocStartDate.Value
        End If
        If DocEndDate.HasValue Then
          .CommandText &= " AND D.fDATE <= @DocEndDate "
          .Parameters.Add("@DocEndDate", SqlDbType.SmallDateTime).Value = DocEndDate.Value
        End If
        If OpStartDate.HasValue Then
          .CommandText &= " AND DL.fDATE >= @OpStartDate "
          .Parameters.Add("@OpStartDate", SqlDbType.DateTime).Value = OpStartDate.Value
        End If
        If OpEndDate.HasValue Then
          .CommandText &= " AND DL.fDATE < @OpEndDate "
          ' Adding one day turns the end into an exclusive limit. An end of 00:00 on day N becomes
          ' fDATE < 00:00 on day N+1, so all of day N is kept.
          .Parameters.Add("@OpEndDate", SqlDbType.DateTime).Value = OpEndDate.Value.AddDays(1)
        End If
        If Not String.IsNullOrWhiteSpace(DocType) Then
          ' The type text gets a "+ " prefix and is passed with a comma separator to
          ' StringExtension.CreateListCondition for column D.fDOCTYPE. Its result is appended
          ' as-is.
          .CommandText &= StringExtension.CreateListCondition("+ " & DocType, "D.fDOCTYPE", ",", True) & " "
        End If
        If UserId <> -1 Then
          .CommandText &= " AND DL.fUSERID = @UserID "
          .Parameters.Add("@UserID", SqlDbType.SmallInt).Value = UserId
        End If
        ' Without a key the full result is sorted; with a key only that document's rows are
        ' selected, unsorted.
        If Key Is Nothing Then
          .CommandText &= " ORDER BY DL.fDATE, fDOCDATE, D.fORDERNUM, D.fDOCTYPE, D.fDOCNUM"
        Else
          .CommandText &= " AND D.fISN = @ISN "
          .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = CType(Key, Guid)
        End If
            End With
            Return SQLCmd
    End Function
#End Region

#Region "BeforeFillRows"
    ''' <summary>
    ''' Column ordinals are set by BeforeFillRows and read by ProcessDataReaderRow for every row.
    ''' </summary>
    Dim fDateOrdinal As Integer
        Dim fUserIDOrdinal As Integer
        Dim fStateOrdinal As Integer
        Dim fCommentOrdinal As Integer
        Dim fOpOrdinal As Integer
        Dim fCompNameOrdinal As Integer
        Dim fISNOrdinal As Integer
        Dim fDocDateOrdinal As Integer
        Dim fOrderNumOrdinal As Integer
        Dim fDocNumOrdinal As Integer
        Dim fDocTypeOrdinal As Integer
        Dim fCurrOrdinal As Integer
        Dim fSummOrdinal As Integer
        Dim fDocCommentOrdinal As Integer

    ''' <summary>
    ''' GetOrdinal throws when a name is missing, so these names must match the SELECT list and its
    ''' aliases exactly.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
      With reader
        fDateOrdinal = .GetOrdinal("fDATE")
        fUserIDOrdinal = .GetOrdinal("fUSERID")
        fStateOrdinal = .GetOrdinal("fSTATE")
        fCommentOrdinal = .GetOrdinal("fCOMMENT")
        fOpOrdinal = .GetOrdinal("fOP")
        fCompNameOrdinal = .GetOrdinal("fCOMPNAME")
        fISNOrdinal = .GetOrdinal("fISN")
        fDocDateOrdinal = .GetOrdinal("fDOCDATE")
        fOrderNumOrdinal = .GetOrdinal("fORDERNUM")
        fDocNumOrdinal = .GetOrdinal("fDOCNUM")
        fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
        fCurrOrdinal = .GetOrdinal("fCUR")
        fSummOrdinal = .GetOrdinal("fSUMM")
        fDocCommentOrdinal = .GetOrdinal("fDOCCOMMENT")
      End With
    End Sub


#End Region
#Region "ProcessDataReaderRow"

    ''' <summary>
    ''' Each typed getter must match the column's SQL type, such as GetInt16 for fUSERID and GetByte
    ''' for fSTATE, fOP and fDOCTYPE. A NULL in any column not wrapped in IsNull makes its getter
    ''' throw.
    ''' </summary>
    Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
      Dim NewRow As New DocLogsRow
      With NewRow
        .Date = reader.GetDateTime(fDateOrdinal)
        .UserID = reader.GetInt16(fUserIDOrdinal)
                ' When the cache lookup gives Nothing for a user ID, the row gets an empty name
                ' rather than failing.
                Dim user = BOS.Cache.Users(.UserID)
                .UserName = If(user Is Nothing, "", user.Name)
        .State = reader.GetByte(fStateOrdinal)
        .StateName = Core.DocumentStates.Decode(.State)
        .Op = CType(reader.GetByte(fOpOrdinal), DocumentLogOp)
        .OpName = DocumentUtils.DecodeDocLog(.Op)
        .Comment = reader.GetString(fCommentOrdinal)
        .CompName = reader.GetString(fCompNameOrdinal)
        .ISN = reader.GetGuid(fISNOrdinal)
        .DocDate = reader.GetDateTime(fDocDateOrdinal)
        .OrderNum = reader.GetInt32(fOrderNumOrdinal)
        .DocNum = reader.GetString(fDocNumOrdinal)
        .fDocType = CType(reader.GetByte(fDocTypeOrdinal), DocumentType)
        .DocType = DecodeDocType(.fDocType, False)
        .Summ = reader.GetDecimal(fSummOrdinal)
        .CurrCode = reader.GetString(fCurrOrdinal)
        .DocComment = reader.GetString(fDocCommentOrdinal)
      End With
      AddRow(NewRow)
    End Sub

#End Region

  End Class

End Namespace
