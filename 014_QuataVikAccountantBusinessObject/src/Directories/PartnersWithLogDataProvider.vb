' Loads partner directory rows together with who last changed each partner and when, through the
' updatable data provider base class. The full load and the single-partner reload both go through
' one SQL builder. That builder takes the latest Partner entry per item from DIRSLOG and joins it
' back to find that entry's user. ProcessDataReaderRow relies on the ordinal fields that
' BeforeFillRows caches from the reader, so BeforeFillRows must run on a reader before any of its
' rows are processed. The optional B2B supplier filter chosen in the constructor applies to the
' full load only.
Imports System.Data.SqlClient
Imports QuataVik.Core.MetaData
Imports QuataVik.Core
Imports QuataVik.Core.Directories

Namespace Directories

  Public Class PartnersWithLogDataProvider
    Inherits UpdatableDataProviderBase(Of PartnersRow, BusinessObjectsServer)

    ''' <summary>
    ''' Column positions cached by BeforeFillRows so that ProcessDataReaderRow can read each record
    ''' by index instead of looking names up for every row.
    ''' </summary>
    Private fPartIDOrdinal As Integer
    Private fPartCodeOrdinal As Integer
    Private fPartnerCaptionOrdinal As Integer
    Private fParnterFullCaptionOrdinal As Integer
    Private fTypeOrdinal As Integer
    Private fTypeCaptionOrdinal As Integer
    Private fSettlAccOrdinal As Integer
    Private fForeignOrdinal As Integer
    Private fTaxCodeOrdinal As Integer
    Private fVATPayerOrdinal As Integer
    Private fAddressOrdinal As Integer
    Private fBusinessAddressOrdinal As Integer
    Private fManagerFIOOrdinal As Integer
    Private fManagerPostOrdinal As Integer
    Private fChiefaccFIOOrdinal As Integer
    Private fChiefaccPostOrdinal As Integer
    Private fMainAIMOrdinal As Integer
    Private fPhoneOrdinal As Integer
    Private fEmailOrdinal As Integer
    Private fPartStateRegisterOrdinal As Integer
    Private fPassportOrdinal As Integer
    Private fFullCaptionOrdinal As Integer
    Private fContractOrdinal As Integer
    Private fContractDateOrdinal As Integer
    Private fChangeDateOrdinal As Integer
    Private fSaleDiscountPercentOrdinal As Integer
    Private fUserIdOrdinal As Integer
    Private fActorIDOrdinal As Integer
    Private fb2bStateOrdinal As Integer
    Private fb2bUserCountOrdinal As Integer
    Private fb2bProductCountOrdinal As Integer
    Private fBodyOrdinal As Integer
    ''' <summary>
    ''' When set, the full list is limited to partners with a positive fB2BPRODUCTCOUNT; reloads of
    ''' a single partner ignore it.
    ''' </summary>
    Private ShowOnlyB2BSupplierPartners As Boolean

    ''' <summary>
    ''' The schema is built over PartnersRow and extended with the XML columns of the Partner
    ''' extension definition stored in Body, and every row created later shares these extra columns.
    ''' </summary>
    Friend Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal onlyB2BSupplierPartners As Boolean = False)
      MyBase.New(BOS)
      ShowOnlyB2BSupplierPartners = onlyB2BSupplierPartners
      Schema = New ExtendableRowSchema(GetType(PartnersRow))
      Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Partner"), "Body")
    End Sub

    ''' <summary>
    ''' The full load and the keyed reload share one builder; passing no key selects every partner.
    ''' </summary>
    Protected Overloads Overrides Function MakeSQLCommand() As SqlCommand
      Return InnerMakeUpdatedSQLCommand()
    End Function

    Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlCommand
      Return InnerMakeUpdatedSQLCommand(Key)
    End Function

    ''' <summary>
    ''' Key, when given, must convert to an Integer partner ID, and it narrows both the MAXLOG
    ''' subquery and the outer select to that partner.
    ''' </summary>
    Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlCommand
      Dim Result As New SqlCommand
      With Result
        .Connection = BOS.Connection()
        ' Allows the command up to 3600 seconds, one hour, before it times out.
        .CommandTimeout = 3600
        ' MAXLOG gives each partner the time of its latest Partner entry in DIRSLOG; for example,
        ' entries for one partner at times T1 and T2, with T2 later, yield a single row carrying
        ' T2.
        .CommandText = " WITH MAXLOG AS "
        .CommandText = .CommandText & "    ( "
        .CommandText = .CommandText & "    SELECT MAX(fDATE) AS fMAXDATE, fITEMID "
        .CommandText = .CommandText & "    FROM DIRSLOG "
        ' The log ID is inlined as a numeric literal from the enum, and the @PartID filter here is
        ' added only when the matching parameter is added below, so both appear or neither does.
        .CommandText = .CommandText & "    WHERE fID = " & CByte(DirectoriesLogID.Partner) & If(Key IsNot Nothing, " AND fITEMID = @PartID ", "")
        .CommandText = .CommandText & "    GROUP BY fITEMID "
        .CommandText = .CommandText & "    ) "
        ' DISTINCT collapses repeated rows that arise when several log entries share a partner's
        ' latest time and carry the same user.
        .CommandText = .CommandText & " SELECT DISTINCT  "
        .CommandText = .CommandText & " fPARTID, fPARTCODE, P.fCAPTION, P.fFULLCAPTION, fSETTLACC, fMAINAIM, fPHONE, fEMAIL "
        ' The LEFT JOIN to PARTTYPE yields NULL for partners without a matching type, and IsNull
        ' turns that into an empty string that GetString can read.
        .CommandText = .CommandText & ", fTYPE, IsNull(PT.fCAPTION, '') AS fTYPECAPTION, fTAXCODE, fFOREIGN, fVATPAYER, fADDRESS, fBUSINESSADDRESS "
        .CommandText = .CommandText & ", fMANAGERFIO, fMANAGERPOST, fCHIEFACCFIO "
        .CommandText = .CommandText & ", fCHIEFACCPOST, fPARTSTATEREGISTER, fACTORID, fB2BSTATE, fB2BUSERCOUNT, fB2BPRODUCTCOUNT "
        .CommandText = .CommandText & " , fPASSPORT, fFULLCAPTION, fCONTRACT, fCONTRACTDATE, fSALEDISCOUNTPERCENT, IsNull(P.fBODY, '') AS fBODY "
        .CommandText = .CommandText & ", MAXLOG.fMAXDATE AS fCHANGEDATE, L.fUSERID "
        .CommandText = .CommandText & " FROM PARTNERS AS P "
        .CommandText = .CommandText & "   LEFT OUTER JOIN PARTTYPE AS PT "
        .CommandText = .CommandText & "                ON P.fTYPE = PT.fCODE "
        ' LOOP forces a nested-loop join to MAXLOG; partners with no log entries still appear,
        ' with a NULL change date and user.
        .CommandText = .CommandText & "  LEFT OUTER LOOP JOIN MAXLOG "
        .CommandText = .CommandText & "                ON P.fPARTID = MAXLOG.fITEMID "
        ' Joining DIRSLOG back on item, latest time and the Partner log ID picks the entry behind
        ' MAXLOG's time, which supplies fUSERID.
        .CommandText = .CommandText & "   LEFT OUTER JOIN DIRSLOG AS L "
        .CommandText = .CommandText & "                ON L.fITEMID = MAXLOG.fITEMID AND L.fDATE = MAXLOG.fMAXDATE AND L.fID = " & CByte(DirectoriesLogID.Partner) & " "
        If Key IsNot Nothing Then
          .CommandText = .CommandText & " WHERE fPARTID = @PartID "
          .Parameters.Add("@PartID", SqlDbType.Int).Value = CType(Key, Integer)
        Else
          ' The B2B filter and the ordering by partner code apply only to the full load.
          If ShowOnlyB2BSupplierPartners Then .CommandText = .CommandText & " WHERE fB2BPRODUCTCOUNT > 0 "
          .CommandText = .CommandText & " ORDER BY fPARTCODE "
        End If
      End With
      Return Result
    End Function

    ''' <summary>
    ''' Resolves every column position once per reader; GetOrdinal throws on a name that is not in
    ''' the SELECT list, so the names here must match the query.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(ByVal reader As SqlDataReader)
      With reader
        fPartIDOrdinal = .GetOrdinal("fPARTID")
        fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
        fPartnerCaptionOrdinal = .GetOrdinal("fCAPTION")
        fParnterFullCaptionOrdinal = .GetOrdinal("fFULLCAPTION")
        fSettlAccOrdinal = .GetOrdinal("fSETTLACC")
        fMainAIMOrdinal = .GetOrdinal("fMAINAIM")
        fPhoneOrdinal = .GetOrdinal("fPHONE")
        fEmailOrdinal = .GetOrdinal("fEMAIL")
        fTypeOrdinal = .GetOrdinal("fTYPE")
        fTypeCaptionOrdinal = .GetOrdinal("fTYPECAPTION")
        fForeignOrdinal = .GetOrdinal("fFOREIGN")
        fTaxCodeOrdinal = .GetOrdinal("fTAXCODE")
        fVATPayerOrdinal = .GetOrdinal("fVATPAYER")
        fAddressOrdinal = .GetOrdinal("fADDRESS")
        fBusinessAddressOrdinal = .GetOrdinal("fBUSINESSADDRESS")
        fManagerFIOOrdinal = .GetOrdinal("fMANAGERFIO")
        fManagerPostOrdinal = .GetOrdinal("fMANAGERPOST")
        fChiefaccFIOOrdinal = .GetOrdinal("fCHIEFACCFIO")
        fChiefaccPostOrdinal = .GetOrdinal("fCHIEFACCPOST")
        fPartStateRegisterOrdinal = .GetOrdinal("fPARTSTATEREGISTER")
        fPassportOrdinal = .GetOrdinal("fPASSPORT")
        fFullCaptionOrdinal = .GetOrdinal("fFULLCAPTION")
        fContractOrdinal = .GetOrdinal("fCONTRACT")
        fContractDateOrdinal = .GetOrdinal("fCONTRACTDATE")
        fChangeDateOrdinal = .GetOrdinal("fCHANGEDATE")
        fSaleDiscountPercentOrdinal = .GetOrdinal("fSALEDISCOUNTPERCENT")
        fUserIdOrdinal = .GetOrdinal("fUSERID")
        fActorIDOrdinal = .GetOrdinal("fACTORID")
        fb2bStateOrdinal = .GetOrdinal("fB2BSTATE")
        fb2bUserCountOrdinal = .GetOrdinal("fB2BUSERCOUNT")
        fb2bProductCountOrdinal = .GetOrdinal("fB2BPRODUCTCOUNT")
        fBodyOrdinal = .GetOrdinal("fBODY")
      End With
    End Sub

    ''' <summary>
    ''' Builds one PartnersRow from the current record and hands it to AddRow. Only the contract
    ''' date, user ID and change date are checked for NULL; the other columns are read directly, so
    ''' a NULL in any of them makes the typed getter throw.
    ''' </summary>
    Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)
      Dim row As New PartnersRow(Schema)
      With row
        .PartID = reader.GetInt32(fPartIDOrdinal)
        .PartCode = reader.GetString(fPartCodeOrdinal)
        .Caption = reader.GetString(fPartnerCaptionOrdinal)
        .PartnerFullCaption = reader.GetString(fParnterFullCaptionOrdinal)
        .SettlAcc = reader.GetString(fSettlAccOrdinal)
        .MainAIM = reader.GetString(fMainAIMOrdinal)
        .Phone = reader.GetString(fPhoneOrdinal)
        .Email = reader.GetString(fEmailOrdinal)
        .Type = reader.GetString(fTypeOrdinal)
        .TypeCaption = reader.GetString(fTypeCaptionOrdinal)
        .Foreign = reader.GetBoolean(fForeignOrdinal)
        .TaxCode = reader.GetString(fTaxCodeOrdinal)
        .VATPayer = reader.GetBoolean(fVATPayerOrdinal)
        .Address = reader.GetString(fAddressOrdinal)
        .BusinessAddress = reader.GetString(fBusinessAddressOrdinal)
        .ManagerFIO = reader.GetString(fManagerFIOOrdinal)
        .ManagerPost = reader.GetString(fManagerPostOrdinal)
        .ChiefaccFIO = reader.GetString(fChiefaccFIOOrdinal)
        .ChiefaccPost = reader.GetString(fChiefaccPostOrdinal)
        .PartStateRegister = reader.GetString(fPartStateRegisterOrdinal)
        .Passport = reader.GetString(fPassportOrdinal)
        .FullCaption = reader.GetString(fFullCaptionOrdinal)
        .Contract = reader.GetString(fContractOrdinal)
        .ActorID = reader.GetInt32(fActorIDOrdinal)
        If Not reader.IsDBNull(fContractDateOrdinal) Then
          .ContractDate = reader.GetDateTime(fContractDateOrdinal)
        End If
        If Not reader.IsDBNull(fUserIdOrdinal) Then
          ' fUSERID is read as a 16-bit integer and resolved through the cached user list. An
          ' unknown ID gives an empty user name, and a NULL ID leaves UserName unchanged.
          Dim User As UsersRow = BOS.Cache.Users.Item(reader.GetInt16(fUserIdOrdinal))
          .UserName = If(User Is Nothing, "", User.Name)
        End If
        If Not reader.IsDBNull(fChangeDateOrdinal) Then
          .ChangeDate = reader.GetDateTime(fChangeDateOrdinal)
        End If
        ' The typed getters need matching column types, for example a decimal for the discount and
        ' a single byte for the B2B state.
        .SaleDiscountPercent = reader.GetDecimal(fSaleDiscountPercentOrdinal)
        .Partnerb2bState = reader.GetByte(fb2bStateOrdinal)
        .b2bUserCount = reader.GetInt32(fb2bUserCountOrdinal)
        .b2bProductCount = reader.GetInt32(fb2bProductCountOrdinal)
        .Body = reader.GetString(fBodyOrdinal)
      End With
      AddRow(row)
    End Sub

  End Class

End Namespace
