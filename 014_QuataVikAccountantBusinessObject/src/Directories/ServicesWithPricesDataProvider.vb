' Loads service directory rows with their latest Whole and Retail prices and can also add who last
' changed each service and when. ServicesRowWithPrices adds the two price fields to the service
' row. ServicesWithPricesDataProvider fills those rows through one SQL builder shared by the full
' load, the keyed reload and the lookup by code. Each build reloads the unit brief dictionary from
' the cache; BeforeFillRows then caches column ordinals, and ProcessDataReaderRow reads each
' record with them, so these steps must run in that order on the same reader. GetRowByCode drives
' that sequence itself for a single code.
Imports System.Data.SqlClient
Imports QuataVik.Core.MetaData
Imports QuataVik.Core
Imports QuataVik.Core.Directories

Namespace Directories

  Public Class ServicesRowWithPrices
    Inherits ServicesRow

    ''' <summary>
    ''' Filled from the latest SERVPRICELIST price of its type, or 0 when the service has no price
    ''' of that type.
    ''' </summary>
    Public Property Price As Decimal
    Public Property RetailPrice As Decimal
    Public Sub New(ByVal schema As ExtendableRowSchema)
      MyBase.New(schema)
    End Sub


  End Class


  Public Class ServicesWithPricesDataProvider
    Inherits UpdatableDataProviderBase(Of ServicesRowWithPrices, BusinessObjectsServer)

    Private fServIDOrdinal As Integer
    Private fServCodeOrdinal As Integer
    Private fCaptionOrdinal As Integer
    Private fUnitOrdinal As Integer
    Private fAccOrdinal As Integer
    Private fPriceOrdinal As Integer
    Private fPriceRetailOrdinal As Integer
    Private fFullCaptionOrdinal As Integer
    Private fChangeDateOrdinal As Integer
    Private fUserIdOrdinal As Integer
    Private fBarCodeOrdinal As Integer
    Private fVATOrdinal As Integer
    Private fExportedB2BOrdinal As Integer
    Private fBodyOrdinal As Integer

    ''' <summary>
    ''' Chosen at construction. When set, the query adds the MAXLOG subquery and the change date and
    ''' user columns, and the reader expects those columns.
    ''' </summary>
    Private mIsAddLogsColumns As Boolean
    ''' <summary>
    ''' Maps unit codes to brief unit names; it is reloaded from the cache each time a command is
    ''' built and is used to fill UnitBrief.
    ''' </summary>
    Private QntUnits As Dictionary(Of String, String)

    Friend Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal IsAddLogsColumns As Boolean = False)
      MyBase.New(BOS)
      mIsAddLogsColumns = IsAddLogsColumns
      QntUnits = New Dictionary(Of String, String)
      ' Extends the schema with the XML columns of the Service extension definition stored in
      ' Body.
      Schema = New ExtendableRowSchema(GetType(ServicesRow))
      Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Service"), "Body")
    End Sub

    Protected Overloads Overrides Function MakeSQLCommand() As SqlCommand
      Return InnerMakeUpdatedSQLCommand()
    End Function

    Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlCommand
      Return InnerMakeUpdatedSQLCommand(Key)
    End Function

    ''' <summary>
    ''' Key, an Integer service ID, takes priority over Code; with neither, the command returns
    ''' every service ordered by code.
    ''' </summary>
    Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing, Optional Code As String = Nothing) As SqlCommand
      QntUnits.Clear()
      QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary
      Dim Result As New SqlCommand
      Dim PriceSubQuery As String
      With Result
        .Connection = BOS.Connection()
        If mIsAddLogsColumns Then
          .CommandText = " WITH MAXLOG AS "
          .CommandText = .CommandText & "    ( "
          .CommandText = .CommandText & "    SELECT MAX(fDATE) AS fMAXDATE, fITEMID "
          .CommandText = .CommandText & "    FROM DIRSLOG "
          .CommandText = .CommandText & "    WHERE fID = " & CByte(DirectoriesLogID.Service) & If(Key IsNot Nothing, " AND fITEMID = @ServID ", "")
          .CommandText = .CommandText & "    GROUP BY fITEMID "
          .CommandText = .CommandText & "    ) "
        End If
        ' Joins the CTEs into one WITH clause. With logs, the text already starts with WITH
        ' MAXLOG, so MAXPRICES follows a comma; without logs, MAXPRICES opens the clause.
        .CommandText = .CommandText & If(mIsAddLogsColumns, " , ", " WITH ")
        .CommandText = .CommandText & "        MAXPRICES (fTYPE, fSERVID, MaxDate)  AS "
        ' MAXPRICES keeps the latest price date for each price type and service, limited to the
        ' two types bound to @Whole and @Retail.
        .CommandText = .CommandText & "(SELECT fTYPE, fSERVID, max(fDATE) as MaxDate "
        .CommandText = .CommandText & "     FROM SERVPRICELIST WHERE fTYPE IN (@Whole, @Retail) "
        .CommandText = .CommandText & "     GROUP BY fTYPE, fSERVID "
        .CommandText = .CommandText & "     ) "
        .CommandText = .CommandText & " SELECT " & If(mIsAddLogsColumns, " DISTINCT ", " ") & " "
        .CommandText = .CommandText & " S.fSERVID, S.fSERVCODE, S.fCAPTION, S.fUNIT, S.fCPACODE "
        .CommandText = .CommandText & ", S.fACC, S.fFULLCAPTION, S.fBARCODE, S.fVAT, S.fEXPORTEDB2B, S.fBODY "
        .CommandText = .CommandText & ", ISNULL(P1.fPRICE, 0) AS PRICE, ISNULL(P2.fPRICE, 0) AS PRICERETAIL "
        .CommandText = .CommandText & If(mIsAddLogsColumns, " , MAXLOG.fMAXDATE AS fCHANGEDATE, L.fUSERID ", "")
        .CommandText = .CommandText & " FROM SERVICES AS S "
        ' The subquery returns the price rows dated at that maximum and is joined twice, with P1
        ' restricted to the @Whole type and P2 to @Retail. ISNULL above turns a missing match into
        ' 0; for example, a service with only @Retail prices gets PRICE 0 and its latest retail
        ' price.
        PriceSubQuery = "  LEFT OUTER JOIN " &
                        "    (SELECT P.fTYPE, P.fSERVID, P.fPRICE " &
                        "     FROM SERVPRICELIST AS P " &
                        "       INNER JOIN MAXPRICES AS MAXPR " &
                        "               ON (P.fSERVID = MAXPR.fSERVID AND P.fDATE = MAXPR.MaxDate " &
                        "               AND P.fTYPE = MAXPR.fTYPE)" &
                        "      ) "
        .CommandText = .CommandText & PriceSubQuery & " AS P1        ON (S.fSERVID = P1.fSERVID AND P1.fTYPE = @Whole) " &
                       PriceSubQuery & " AS P2        ON (S.fSERVID = P2.fSERVID AND P2.fTYPE = @Retail) "
        If mIsAddLogsColumns Then
          .CommandText = .CommandText & "   LEFT OUTER JOIN MAXLOG "
          .CommandText = .CommandText & "                ON (S.fSERVID = MAXLOG.fITEMID) "
          .CommandText = .CommandText & "   LEFT OUTER JOIN DIRSLOG AS L "
          .CommandText = .CommandText & "                ON (L.fITEMID = MAXLOG.fITEMID AND L.fDATE = MAXLOG.fMAXDATE AND L.fID = " & CByte(DirectoriesLogID.Service) & ") "
        End If
        ' These two parameters are always added, because MAXPRICES and both price joins reference
        ' them.
        .Parameters.Add("@Whole", SqlDbType.Char, 1).Value = "1"
        .Parameters.Add("@Retail", SqlDbType.Char, 1).Value = "2"
        If Key IsNot Nothing Then
          .CommandText = .CommandText & " WHERE S.fSERVID = @ServID "
          .Parameters.Add("@ServID", SqlDbType.Int).Value = CType(Key, Integer)
        ElseIf Code IsNot Nothing Then
          .CommandText = .CommandText & " WHERE S.fSERVCODE = @SERVCODE "
          .Parameters.Add("@SERVCODE", SqlDbType.NVarChar, 20).Value = Code
        Else
          .CommandText = .CommandText & " ORDER BY S.fSERVCODE "
        End If

      End With
      Return Result
    End Function

    Protected Overrides Sub BeforeFillRows(ByVal reader As SqlDataReader)
      With reader
        fServIDOrdinal = .GetOrdinal("fSERVID")
        fServCodeOrdinal = .GetOrdinal("fSERVCODE")
        fCaptionOrdinal = .GetOrdinal("fCAPTION")
        fUnitOrdinal = .GetOrdinal("fUNIT")
        fAccOrdinal = .GetOrdinal("fACC")
        fPriceOrdinal = .GetOrdinal("PRICE")
        fPriceRetailOrdinal = .GetOrdinal("PRICERETAIL")
        fFullCaptionOrdinal = .GetOrdinal("fFULLCAPTION")
        fExportedB2BOrdinal = .GetOrdinal("fEXPORTEDB2B")
        ' The change date and user ordinals exist only in the log variant; otherwise these fields
        ' stay unset and are never read.
        If mIsAddLogsColumns Then
          fChangeDateOrdinal = .GetOrdinal("fCHANGEDATE")
          fUserIdOrdinal = .GetOrdinal("fUSERID")
        End If
        fBarCodeOrdinal = .GetOrdinal("fBARCODE")
        fVATOrdinal = .GetOrdinal("fVAT")
        fBodyOrdinal = .GetOrdinal("fBODY")
      End With
    End Sub

    Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)
      Dim row As New ServicesRowWithPrices(Schema)
      With row
        .ServID = reader.GetInt32(fServIDOrdinal)
        .ServCode = reader.GetString(fServCodeOrdinal)
        .Caption = reader.GetString(fCaptionOrdinal)
        .Unit = reader.GetString(fUnitOrdinal)
        ' A unit missing from the dictionary leaves UnitBrief at its empty default.
        If QntUnits.ContainsKey(.Unit) Then .UnitBrief = QntUnits(.Unit)
        .SyntAcc = reader.GetString(fAccOrdinal)
        .Price = reader.GetDecimal(fPriceOrdinal)
        .RetailPrice = reader.GetDecimal(fPriceRetailOrdinal)
        .FullCaption = reader.GetString(fFullCaptionOrdinal)
        .b2bPublished = reader.GetBoolean(fExportedB2BOrdinal)
        If mIsAddLogsColumns Then
          ' A NULL user ID keeps the empty default, and an ID absent from the cached user list
          ' also gives an empty name.
          If Not reader.IsDBNull(fUserIdOrdinal) Then
            Dim User As UsersRow = BOS.Cache.Users.Item(reader.GetInt16(fUserIdOrdinal))
            .UserName = If(User Is Nothing, "", User.Name)
          End If
          If Not reader.IsDBNull(fChangeDateOrdinal) Then
            .ChangeDate = reader.GetDateTime(fChangeDateOrdinal)
          End If
        End If
        .BarCode = reader.GetString(fBarCodeOrdinal)
        .VAT = reader.GetBoolean(fVATOrdinal)
        ' Body is the only column checked for NULL here, and a NULL leaves the row's empty default
        ' in place.
        If Not reader.IsDBNull(fBodyOrdinal) Then .Body = reader.GetString(fBodyOrdinal)
      End With
      AddRow(row)
    End Sub

    ''' <summary>
    ''' Replaces Rows with a new empty list, which drops rows loaded earlier, then reads only the
    ''' first matching record and takes the row that ProcessDataReaderRow adds from index 0. Returns
    ''' Nothing when no service has that code.
    ''' </summary>
    Function GetRowByCode(Code As String) As ServicesRowWithPrices
      Dim Result As ServicesRowWithPrices = Nothing
      Rows = New List(Of ServicesRowWithPrices)
      Using SqlCmd = InnerMakeUpdatedSQLCommand(Code:=Code)
        Using reader As SqlDataReader = SqlCmd.ExecuteReader(CommandBehaviorFlag)
          BeforeFillRows(reader)
          If reader.Read() Then
            ProcessDataReaderRow(reader)
            Result = Rows(0)
          End If
        End Using
      End Using
      Return Result
    End Function
  End Class

End Namespace
