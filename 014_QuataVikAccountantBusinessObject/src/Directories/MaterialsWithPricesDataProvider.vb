' Loads material directory records from SQL Server into MaterialsRowWithPrices objects, each
' carrying the latest wholesale and retail price. Both base overrides hand back the single query
' built by InnerMakeUpdatedSQLCommand. BeforeFillRows caches column positions from a reader, and
' ProcessDataReaderRow then turns each record into a row with those positions and passes it to
' AddRow. A constructor flag adds the last change date and user from the directories log; the
' query and both reader methods branch on that same flag. GetRowByCode runs these steps itself for
' a lookup by material code.
Imports QuataVik.Core
Imports System.Data.SqlClient
Namespace Directories
Public Class MaterialsWithPricesDataProvider
    Inherits UpdatableDataProviderBase(Of MaterialsRowWithPrices, BusinessObjectsServer)
    ''' <summary>
    ''' Column positions set by BeforeFillRows and used by ProcessDataReaderRow; they are valid only
    ''' for the reader they were taken from.
    ''' </summary>
    Private fMTIDOrdinal As Integer
    Private fMTCodeOrdinal As Integer
    Private fCaptionOrdinal As Integer
    Private fUnitOrdinal As Integer
    Private fGroupOrdinal As Integer
    Private fCPACodeOrdinal As Integer
    Private fAccOrdinal As Integer
    Private fPriceOrdinal As Integer
    Private fPriceRetailOrdinal As Integer
    Private fDescriptionOrdinal As Integer
    Private fBarCodeOrdinal As Integer
    Private fExternalCodeOrdinal As Integer
    Private fExpenseMethodOrdinal As Integer
    Private fFullCaptionOrdinal As Integer
    Private fChangeDateOrdinal As Integer
    Private fUserIdOrdinal As Integer
    Private fVATOrdinal As Integer
    Private fExportedB2BOrdinal As Integer
    Private fCoeffOrdinal As Integer
    Private fMinQtyOrdinal As Integer
    Private fMaxQtyOrdinal As Integer
    Private fEcoFeeRateOrdinal As Integer
    Private fBodyOrdinal As Integer
    Private fImageLenOrdinal As Integer
    Private fMTSaleIncomeAccOrdinal As Integer
    Private fMTRetailSaleIncomeAccOrdinal As Integer
    Private fMTSaleExpenseAccOrdinal As Integer
    ''' <summary>
    ''' Maps unit codes to brief names; it is reloaded from the cache each time a command is built
    ''' and fills UnitBrief on every row read afterwards.
    ''' </summary>
    Private QntUnits As New Dictionary(Of String, String)
    ''' <summary>
    ''' When True, the query also returns fCHANGEDATE and fUSERID, and both reader methods read
    ''' those two columns.
    ''' </summary>
    Private mIsAddLogsColumns As Boolean
    ''' <summary>
    ''' The schema is built from the MaterialsRow type and extended with the XML columns of the
    ''' "Product" document extension, which are held in the Body property.
    ''' </summary>
    Friend Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal IsAddLogsColumns As Boolean = False)
        MyBase.New(BOS)
        mIsAddLogsColumns = IsAddLogsColumns
        Schema = New QuataVik.Core.MetaData.ExtendableRowSchema(GetType(MaterialsRow))
        Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Product"), "Body", "")
    End Sub
    ''' <summary>
    ''' Full load: no key and no code, so the command returns every material ordered by fMTCODE.
    ''' </summary>
    Protected Overrides Function MakeSQLCommand() As SqlCommand
        Return InnerMakeUpdatedSQLCommand()
    End Function
    ''' <summary>
    ''' Key must be a boxed Integer, because the DirectCast in the inner builder fails for any other
    ''' type.
    ''' </summary>
    Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlCommand
        Return InnerMakeUpdatedSQLCommand(Key)
    End Function
    Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing, Optional Code As String = Nothing) As SqlCommand
        ' Refreshed here so that unit briefs match the cache at the time of this load.
        QntUnits.Clear()
        QntUnits = MyBase.BOS.Cache.QntUnits().GetCodeBriefDictionary
        Dim SqlCmd As New SqlCommand
        With SqlCmd
            .Connection = MyBase.BOS.Connection
            ' MAXLOG finds the latest log date per item for the material log id; @MTID is used
            ' here only when a key is given, and the parameter itself is added further down,
            ' before the command is returned.
            If mIsAddLogsColumns Then
                .CommandText = " WITH MAXLOG AS " &
                               "    ( " &
                               "    SELECT MAX(fDATE) AS fMAXDATE, fITEMID " &
                               "    FROM DIRSLOG " &
                               "    WHERE fID = " & CStr(CByte(DirectoriesLogID.Material)) &
                               If(Key IsNot Nothing, " AND fITEMID = @MTID ", "") & " " &
                               "   GROUP BY fITEMID " &
                               "    ) "
            End If
            ' The comma or WITH depends on whether MAXLOG already opened the WITH clause.
            ' MAXPRICES holds the latest price date per type and material. ISNULL turns a missing
            ' price into 0. With log columns on, DISTINCT removes rows that are identical in every
            ' column.
            .CommandText &= If(mIsAddLogsColumns, " , ", " WITH ") &
                                   "        MAXPRICES (fTYPE, fMTID, MaxDate)  AS (SELECT fTYPE, fMTID, max(fDATE) AS MaxDate " &
                                   "     FROM MTPRICELIST WHERE fTYPE IN (@Whole, @Retail) " &
                                   "     GROUP BY fTYPE, fMTID " &
                                   "     )  " &
                    "SELECT " & If(mIsAddLogsColumns, " DISTINCT ", " ") & " " &
                    " M.fMTID, M.fMTCODE, M.fCAPTION, M.fUNIT , M.fGROUP, M.fCPACODE, M.fACC, M.fVAT, M.fMINQTY, M.fMAXQTY, M.fEXPORTEDB2B " &
                    ", ISNULL(P1.fPRICE, 0) AS PRICE" &
                    ", ISNULL(P2.fPRICE, 0) AS PRICERETAIL " &
                    ", M.fDESCR, M.fBARCODE, M.fEXTERNALCODE, M.fEXPMETHOD, M.fFULLCAPTION, M.fCOEFF, M.fECOFEERATE " &
                    ", cast(DATALENGTH(fIMAGE) AS int) AS fIMAGELEN " &
                    ", M.fBODY " &
                    ", M.fINCOMEACC, M.fEXPENSEACC, M.fRETAILINCOMEACC " &
                    If(mIsAddLogsColumns, " , MAXLOG.fMAXDATE AS fCHANGEDATE, L.fUSERID ", "") & " " &
                    "FROM MATERIALS AS M "

            ' Keeps only the price rows whose date equals the latest date for their type and
            ' material; the same text is used twice, once for each price type.
            Dim subselectPrice As String = "  LEFT OUTER JOIN " &
                "    (SELECT P.fTYPE, P.fMTID, P.fPRICE " &
                "     FROM MTPRICELIST AS P " &
                "       INNER JOIN MAXPRICES AS MAXPR " &
                "               ON (P.fMTID = MAXPR.fMTID AND P.fDATE = MAXPR.MaxDate " &
                "               AND P.fTYPE = MAXPR.fTYPE) " &
                "     ) "
            ' P1 supplies the wholesale price (@Whole) and P2 the retail price (@Retail). Both are
            ' LEFT joins, so a material with no price rows is still returned.
            .CommandText &= subselectPrice & " AS P1 " &
                "       ON (M.fMTID = P1.fMTID AND P1.fTYPE = @Whole) " &
            subselectPrice & " AS P2 " &
                "       ON (M.fMTID = P2.fMTID AND P2.fTYPE = @Retail) "
            ' L is the log entry dated at MAXLOG's latest date for the item, and it supplies
            ' fUSERID; materials with no log entry get NULL date and user.
            If mIsAddLogsColumns Then
                .CommandText &= "   LEFT OUTER JOIN MAXLOG " &
                                "                ON (M.fMTID = MAXLOG.fITEMID)  " &
                                "  LEFT OUTER JOIN DIRSLOG AS L " &
                                "                ON (L.fITEMID = MAXLOG.fITEMID AND L.fDATE = MAXLOG.fMAXDATE " &
                                "                AND L.fID = " & CStr(CByte(DirectoriesLogID.Material)) & ") "

            End If

            ' Price type codes are passed as char(1) values, "1" for the wholesale join and "2"
            ' for the retail join.
            .Parameters.Add("@Whole", SqlDbType.Char, 1).Value = "1"
            .Parameters.Add("@Retail", SqlDbType.Char, 1).Value = "2"
            If Key IsNot Nothing Then
                ' The WHERE is appended after all joins, so it filters the joined result by
                ' material id.
                .CommandText &= " WHERE M.fMTID = @MTID "
                .Parameters.Add("@MTID", SqlDbType.Int).Value = DirectCast(Key, Integer)
            ElseIf Code IsNot Nothing Then
                .CommandText &= " WHERE M.fMTCODE = @MTCODE "
                ' The code parameter is NVarChar(20), so a longer code cannot match.
                .Parameters.Add("@MTCODE", SqlDbType.NVarChar, 20).Value = Code
            Else
                ' No filter means the full list, sorted by material code.
                .CommandText &= " ORDER BY M.fMTCODE "
            End If
        End With
        Return SqlCmd
    End Function

    ''' <summary>
    ''' Positions are looked up by column name, so they do not depend on the column order in the
    ''' SELECT. The log columns are looked up only when the flag is on, because GetOrdinal throws
    ''' for a name the reader lacks.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
        With reader
            fMTIDOrdinal = .GetOrdinal("fMTID")
            fMTCodeOrdinal = .GetOrdinal("fMTCODE")
            fCaptionOrdinal = .GetOrdinal("fCAPTION")
            fUnitOrdinal = .GetOrdinal("fUNIT")
            fGroupOrdinal = .GetOrdinal("fGROUP")
            fCPACodeOrdinal = .GetOrdinal("fCPACODE")
            fAccOrdinal = .GetOrdinal("fACC")
            fPriceOrdinal = .GetOrdinal("PRICE")
            fPriceRetailOrdinal = .GetOrdinal("PRICERETAIL")
            fDescriptionOrdinal = .GetOrdinal("fDESCR")
            fBarCodeOrdinal = .GetOrdinal("fBARCODE")
            fExternalCodeOrdinal = .GetOrdinal("fEXTERNALCODE")
            fExpenseMethodOrdinal = .GetOrdinal("fEXPMETHOD")
            fFullCaptionOrdinal = .GetOrdinal("fFULLCAPTION")
            If mIsAddLogsColumns Then
                fChangeDateOrdinal = .GetOrdinal("fCHANGEDATE")
                fUserIdOrdinal = .GetOrdinal("fUSERID")
            End If
            fVATOrdinal = .GetOrdinal("fVAT")
            fExportedB2BOrdinal = .GetOrdinal("fEXPORTEDB2B")
            fCoeffOrdinal = .GetOrdinal("fCOEFF")
            fMinQtyOrdinal = .GetOrdinal("fMINQTY")
            fMaxQtyOrdinal = .GetOrdinal("fMAXQTY")
            fEcoFeeRateOrdinal = .GetOrdinal("fECOFEERATE")
            fBodyOrdinal = .GetOrdinal("fBODY")
            fImageLenOrdinal = .GetOrdinal("fIMAGELEN")
            fMTSaleExpenseAccOrdinal = .GetOrdinal("fEXPENSEACC")
            fMTSaleIncomeAccOrdinal = .GetOrdinal("fINCOMEACC")
            fMTRetailSaleIncomeAccOrdinal = .GetOrdinal("fRETAILINCOMEACC")
        End With
    End Sub

    ''' <summary>
    ''' Every column read without an IsDBNull check must be non-null in the data, since the typed
    ''' Get calls throw on DBNull. Only user, change date, image length and body are checked.
    ''' </summary>
    Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)
        Dim A As New MaterialsRowWithPrices(Schema)
        With A
            .MTID = reader.GetInt32(fMTIDOrdinal)
            .MTCode = reader.GetString(fMTCodeOrdinal)
            .Caption = reader.GetString(fCaptionOrdinal)
            .Unit = reader.GetString(fUnitOrdinal)
            ' A unit code missing from the cache leaves UnitBrief as "".
            If QntUnits.ContainsKey(.Unit) Then .UnitBrief = QntUnits.Item(.Unit)
            .Group = reader.GetString(fGroupOrdinal)
            .CPACode = reader.GetString(fCPACodeOrdinal)
            .SyntAcc = reader.GetString(fAccOrdinal)
            .Price = reader.GetDecimal(fPriceOrdinal)
            .RetailPrice = reader.GetDecimal(fPriceRetailOrdinal)
            .Description = reader.GetString(fDescriptionOrdinal)
            .BarCode = reader.GetString(fBarCodeOrdinal)
            .ExternalCode = reader.GetString(fExternalCodeOrdinal)
            .ExpenseMethod = reader.GetString(fExpenseMethodOrdinal)
            .FullCaption = reader.GetString(fFullCaptionOrdinal)
            If mIsAddLogsColumns Then
                If Not reader.IsDBNull(fUserIdOrdinal) Then
                    ' The user id is read as Int16, so the column must be smallint. If the cache
                    ' returns no user, the name is set to "".
                    Dim us As QuataVik.Core.Directories.UsersRow = MyBase.BOS.Cache.Users(reader.GetInt16(fUserIdOrdinal))
                    .UserName = If(us Is Nothing, "", us.Name)
                End If
                If Not reader.IsDBNull(fChangeDateOrdinal) Then
                    .ChangeDate = reader.GetDateTime(fChangeDateOrdinal)
                End If
            End If
            ' Only the image length is read, so Image stays Nothing. ImageExists is True only for
            ' a non-null length above 0, so a NULL or empty image gives False.
            If Not reader.IsDBNull(fImageLenOrdinal) AndAlso reader.GetInt32(fImageLenOrdinal) > 0 Then
                .ImageExists = True
            Else
                .ImageExists = False
            End If
            .VAT = reader.GetBoolean(fVATOrdinal)
            .IsB2BPublished = reader.GetBoolean(fExportedB2BOrdinal)
            .Coeff = reader.GetDecimal(fCoeffOrdinal)
            .MinQty = reader.GetDecimal(fMinQtyOrdinal)
            .MaxQty = reader.GetDecimal(fMaxQtyOrdinal)
            .EcoFeeRate = reader.GetDecimal(fEcoFeeRateOrdinal)
            .MTSaleExpenseAcc = reader.GetString(fMTSaleExpenseAccOrdinal)
            .MTSaleIncomeAcc = reader.GetString(fMTSaleIncomeAccOrdinal)
            .MTRetailSaleIncomeAcc = reader.GetString(fMTRetailSaleIncomeAccOrdinal)

            ' A NULL body leaves Body as "".
            If Not reader.IsDBNull(fBodyOrdinal) Then
                .Body = reader.GetString(fBodyOrdinal)
            End If
        End With
        ' The row is added only after all its fields are set.
        MyBase.AddRow(A)
    End Sub
    ''' <summary>
    ''' Replaces Rows with a new list, so any rows loaded before are dropped. Only the first record
    ''' is read, and Nothing is returned when no material has this code. It uses the base class's
    ''' CommandBehaviorFlag.
    ''' </summary>
    Public Function GetRowByCode(ByVal Code As String) As MaterialsRowWithPrices
        Dim R As MaterialsRowWithPrices = Nothing
        MyBase.Rows = New List(Of MaterialsRowWithPrices)
        Using Cmd As SqlCommand = InnerMakeUpdatedSQLCommand(Nothing, Code)
            Using reader As SqlDataReader = Cmd.ExecuteReader(CommandBehaviorFlag)
                ' Must run before ProcessDataReaderRow, which reads the positions this call sets.
                BeforeFillRows(reader)
                If reader.Read Then
                    ProcessDataReaderRow(reader)
                    R = MyBase.Rows(0)
                End If
            End Using
        End Using
        Return R
    End Function
End Class


#Region "Rows"
''' <summary>
''' One material record. Its Matched method lets the base class find a row by its integer id, and it
''' exposes MTID, MTCode and IsB2BPublished through IB2BPublishMaterialInfo.
''' </summary>
Public Class MaterialsRow
    Inherits QuataVik.Core.ExtendableRow
    Implements QuataVik.Core.IMatchedUpdateKey
    Implements IB2BPublishMaterialInfo

    Public Sub New(ByVal schema As QuataVik.Core.MetaData.ExtendableRowSchema)
        MyBase.New(schema)
    End Sub

    Public Property MTID As Integer Implements IB2BPublishMaterialInfo.MTID
    Public Property MTCode As String = "" Implements IB2BPublishMaterialInfo.MTCode
    Public Property Caption As String = ""
    Public Property Unit As String = ""
    Public Property UnitBrief As String = ""
    Public Property Group As String = ""
    Public Property CPACode As String = ""
    Public Property SyntAcc As String = ""
    Public Property Description As String = ""
    Public Property BarCode As String = ""
    Public Property ExternalCode As String = ""
    Public Property ExpenseMethod As String = ""
    Public Property FullCaption As String = ""
    Public Property UserName As String = ""
    Public Property ChangeDate As Nullable(Of DateTime)
    Public Property VAT As Boolean
    Public Property IsB2BPublished As Boolean Implements IB2BPublishMaterialInfo.IsB2BPublished
    ''' <summary>
    ''' A new row starts with Coeff 1; rows loaded from the database take the stored value.
    ''' </summary>
    Public Property Coeff As Decimal = 1
    Public Property EcoFeeRate As Decimal = 0
    Public Property MinQty As Decimal = 0
    Public Property MaxQty As Decimal = 0
    Public Property Body As String = ""
    Public Property Image As Byte() = Nothing
    Public Property ImageExists As Boolean = False
    Public Property MTSaleIncomeAcc As String = String.Empty
    Public Property MTRetailSaleIncomeAcc As String = String.Empty
    Public Property MTSaleExpenseAcc As String = String.Empty

    ''' <summary>
    ''' CInt converts the key first, so a key that cannot be converted to Integer throws instead of
    ''' returning False.
    ''' </summary>
    Public Function Matched(ByVal key As Object) As Boolean Implements Core.IMatchedUpdateKey.Matched
        Return CInt(key) = MTID
    End Function

    ''' <summary>
    ''' Copies every field except UserName and ChangeDate. The Image array is shared rather than
    ''' copied. The result is always a plain MaterialsRow, so cloning a MaterialsRowWithPrices drops
    ''' both prices.
    ''' </summary>
    Public Function Clone() As MaterialsRow
        Return New MaterialsRow(Schema) With {
            .MTID = MTID,
            .MTCode = MTCode,
            .Caption = Caption,
            .Unit = Unit,
            .UnitBrief = UnitBrief,
            .Group = Group,
            .CPACode = CPACode,
            .SyntAcc = SyntAcc,
            .Description = Description,
            .BarCode = BarCode,
            .ExternalCode = ExternalCode,
            .ExpenseMethod = ExpenseMethod,
            .FullCaption = FullCaption,
            .VAT = VAT,
            .IsB2BPublished = IsB2BPublished,
            .Coeff = Coeff,
            .EcoFeeRate = EcoFeeRate,
            .MinQty = MinQty,
            .MaxQty = MaxQty,
            .Body = Body,
            .Image = Image,
            .ImageExists = ImageExists,
            .MTSaleExpenseAcc = MTSaleExpenseAcc,
            .MTSaleIncomeAcc = MTSaleIncomeAcc,
            .MTRetailSaleIncomeAcc = MTRetailSaleIncomeAcc}
    End Function

End Class
''' <summary>
''' Adds the wholesale price (PRICE) and retail price (PRICERETAIL) read by the provider; both are 0
''' when a material has no price of that type.
''' </summary>
Public Class MaterialsRowWithPrices
    Inherits MaterialsRow
    Public Property Price As Decimal
    Public Property RetailPrice As Decimal

    Public Sub New(ByVal schema As QuataVik.Core.MetaData.ExtendableRowSchema)
        MyBase.New(schema)
    End Sub

End Class
#End Region

End Namespace
