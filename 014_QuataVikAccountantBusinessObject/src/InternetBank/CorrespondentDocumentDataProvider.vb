' Loads documents dated within a range into CorrespondentDocumentRow objects, optionally narrowed
' by document type and partner. The constructor caches the document types that the
' "IBCORRECPONDENT" lookup returns. MakeSQLCommand builds the query from the filter properties and
' falls back to that cached list when no type is given. BeforeFillRows resolves the column
' ordinals once per reader, and ProcessDataReaderRow depends on them to fill each row.
Imports QuataVik.Core
Imports System.Data.SqlClient
Imports System.Text
Namespace InternetBank

  Public Class CorrespondentDocumentDataProvider
    Inherits DataProviderBase(Of CorrespondentDocumentRow, BusinessObjectsServer)


    Public Property DateBegin As DateTime
    Public Property DateEnd As DateTime
    ''' <summary>
    ''' An empty or whitespace value means the cached type list is used; otherwise this holds a
    ''' comma-separated list of type codes.
    ''' </summary>
    Public Property DocType As String = ""
    ''' <summary>
    ''' Zero or a negative value means no partner filter.
    ''' </summary>
    Public Property PartnerID As Integer

    Private AvailableDocumentTypesList As List(Of DocumentType) = New List(Of DocumentType)


    Friend Sub New(ByVal BOS As BusinessObjectsServer)
      MyBase.New(BOS)
      LockMode = LockReplacmentMode.ReadCommitted


      ' The list is read once for each provider instance, so type changes made later are not seen
      ' by this instance.
      For Each docTypeRow In BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "IBCORRECPONDENT", False, False).Execute(Nothing)
        AvailableDocumentTypesList.Add(docTypeRow.fType)
      Next


    End Sub
    Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
      Dim cmd = New SqlCommand
      With cmd
        .Connection = BOS.Connection
        .CommandTimeout = BOS.ReportQueryTimeout
        ' The LEFT JOIN keeps documents that have no matching partner, and their partner code is
        ' coalesced to an empty string.
        .CommandText = " SELECT D.fISN, D.fDATE, D.fDOCNUM, D.fDOCTYPE , D.fSUMM, D.fDOCSTATE, D.fCOMMENT , D.fPARTID, IsNull(PART.fPARTCODE, '') AS fPARTCODE, fPARTNAME " &
          " FROM DOCUMENTS AS D WITH(#Lock#)  " &
          "  LEFT OUTER JOIN PARTNERS AS PART WITH(#Lock#)               " &
          "   ON (PART.fPARTID = D.fPARTID) "
        ' BETWEEN includes both ends. SmallDateTime parameters keep only minute precision.
        .CommandText &= " WHERE D.fDATE BETWEEN @DateBegin AND @DateEnd "
        .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
        .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

        ' With cached types 3 and 7, op becomes "+ 3 7" and is split on spaces. If the cached list
        ' is empty, no type condition is added and every type in the range is returned.
        If String.IsNullOrWhiteSpace(DocType) Then
            If AvailableDocumentTypesList.Count <> 0 Then
                Dim op As String = "+"
                For Each availableType In AvailableDocumentTypesList
                    op &= " " & CStr(CByte(availableType))
                Next
                .CommandText &= op.CreateListCondition("D.fDOCTYPE", " ", True) & " "
            End If
        Else
            ' For example, DocType "3,7" is passed as "+ 3,7" and split on commas.
            .CommandText &= ("+ " & DocType).CreateListCondition("D.fDOCTYPE", ",", True) & " "
        End If

        If PartnerID > 0 Then
          .CommandText &= " AND D.fPARTID = @PartID "
          .Parameters.Add("@PartID", SqlDbType.Int).Value = PartnerID
        End If
      End With
      Return cmd
    End Function
    Private fISNOrdinal As Integer

    Private fDateOrdinal As Integer
    Private fDocNumOrdinal As Integer
    Private fDocTypeOrdinal As Integer
    Private fSummOrdinal As Integer
    Private fPartIDOrdinal As Integer
    Private fPartCodeOrdinal As Integer
    Private fPartNameOrdinal As Integer
    Private fCommentOrdinal As Integer
    Private fDocStateOrdinal As Integer

    ''' <summary>
    ''' Looks up the ordinals once per reader so that each row is read by index instead of by name.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
      With reader
        fISNOrdinal = .GetOrdinal("fISN")
        fDateOrdinal = .GetOrdinal("fDATE")
        fDocNumOrdinal = .GetOrdinal("fDOCNUM")
        fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
        fSummOrdinal = .GetOrdinal("fSUMM")
        fDocStateOrdinal = .GetOrdinal("fDOCSTATE")
        fCommentOrdinal = .GetOrdinal("fCOMMENT")
        fPartIDOrdinal = .GetOrdinal("fPARTID")
        fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
        fPartNameOrdinal = .GetOrdinal("fPARTNAME")
      End With
    End Sub

    ''' <summary>
    ''' Only fPARTCODE is coalesced to an empty string in the query, and a NULL fPARTNAME is read as
    ''' an empty string. The other columns are read without NULL checks, and fDOCTYPE and fDOCSTATE
    ''' are read as bytes.
    ''' </summary>
    Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
      Dim row = New CorrespondentDocumentRow
      row.ISN = reader.GetGuid(fISNOrdinal)
      row.Date = reader.GetDateTime(fDateOrdinal)
      row.DocNum = reader.GetString(fDocNumOrdinal)
      ' fDocType keeps the raw byte code, and DocType holds the value that modDocs.DecodeDocType
      ' derives from it.
      row.fDocType = CType(reader.GetByte(fDocTypeOrdinal), DocumentType)
      row.DocType = modDocs.DecodeDocType(row.fDocType, False)
      row.Summ = reader.GetDecimal(fSummOrdinal)
      row.fDocState = reader.GetByte(fDocStateOrdinal)
      row.DocState = DocumentStates.Decode(row.fDocState)
      row.Comment = reader.GetString(fCommentOrdinal)
      row.PartID = reader.GetInt32(fPartIDOrdinal)
      row.PartCode = reader.GetString(fPartCodeOrdinal)
      row.PartName = If(reader.IsDBNull(fPartNameOrdinal), "", reader.GetString(fPartNameOrdinal))
      MyBase.AddRow(row)
    End Sub
  End Class
End Namespace
