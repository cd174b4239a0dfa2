' Reads and changes the price list of either services or materials, chosen once by the constructor
' flag, through SQL Server. InnerMakeUpdatedSQLCommand builds a filtered SELECT that joins the
' price table to its item table, and it is used both for a full load and for re-reading one row by
' key. BeforeFillRows must run on a reader before ProcessDataReaderRow, because it caches the
' column ordinals that ProcessDataReaderRow uses to build each PriceListsRow. Add, Edit and Delete
' call stored procedures. Edit and Delete pass back the row's TS value and use the returned row
' count to detect a row changed by someone else.
Imports System.Data.SqlClient

Namespace Directories

  Public Class PriceListsDataProvider
    Inherits QuataVik.Core.UpdatableDataProviderBase(Of PriceListsRow, BusinessObjectsServer)


    ''' <summary>
    ''' Optional date bounds for the query. Null on either side leaves that side of the date range
    ''' open.
    ''' </summary>
    Public Property DateBegin As Date?
    Public Property DateEnd As Date?
    ''' <summary>
    ''' Item filter. -1 means all items, and any other value limits the query to that service or
    ''' material ID.
    ''' </summary>
    Public Property ServOrMTID As Integer = -1
    ''' <summary>
    ''' Type and currency filters. Null, empty or whitespace values add no condition.
    ''' </summary>
    Public Property Type As String = ""
    Public Property CurrCode As String = ""


    ''' <summary>
    ''' Column positions cached by BeforeFillRows so each row can be read by index rather than by
    ''' looking up the name again.
    ''' </summary>
    Dim fItemIDOrdinal As Integer
    Dim fItemCodeOrdinal As Integer
    Dim fDateOrdinal As Integer
    Dim fTypeOrdinal As Integer
    Dim fCurrCodeOrdinal As Integer
    Dim fCaptionOrdinal As Integer
    Dim fUnitOrdinal As Integer
    Dim fPriceOrdinal As Integer
    Dim fTSOrdinal As Integer
    Private IsServicePriceList As Boolean

    ''' <summary>
    ''' Maps a unit code to its brief name. It is reloaded from the cache each time a command is
    ''' built and read when rows are filled.
    ''' </summary>
    Private QntUnits As Dictionary(Of String, String)
    Private mDtpPriceListTypes As DirectoriesInner.PriceListTypesDataProvider

    ''' <summary>
    ''' The flag fixes which tables and procedures every later call uses: SERVPRICELIST/SERVICES for
    ''' services, MTPRICELIST/MATERIALS for materials. The price list types are loaded once here, so
    ''' every TypeCaption comes from this one load.
    ''' </summary>
    Friend Sub New(BOS As BusinessObjectsServer, ServicePriceList As Boolean, intServOrMTID As Integer)
      MyBase.New(BOS)

      IsServicePriceList = ServicePriceList
      ServOrMTID = intServOrMTID

      QntUnits = New Dictionary(Of String, String)()
      mDtpPriceListTypes = BOS.Data.GetPriceListTypesDataProviderInnerDir(False)
      mDtpPriceListTypes.Execute(Nothing)
    End Sub

    Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
      Return InnerMakeUpdatedSQLCommand()
    End Function

    Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As System.Data.SqlClient.SqlCommand
      Return InnerMakeUpdatedSQLCommand(Key)
    End Function

    Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As System.Data.SqlClient.SqlCommand
      QntUnits.Clear()

      QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary

      Dim WhereClause As String = ""
      Dim TableName As String
      Dim TableNameServOrMT As String
      TableName = If(IsServicePriceList, "SERVPRICELIST", "MTPRICELIST")
      ' The leading dot lets the same fragment qualify both tables: TableName gives
      ' SERVPRICELIST.fSERVID and "MTSERV" gives MTSERV.fSERVID.
      TableNameServOrMT = If(IsServicePriceList, ".fSERVID", ".fMTID")
      Dim command = New SqlCommand()
      With command
        .Connection = BOS.Connection

        ' Aliases the item ID as fITEMID and the item code as fCODE, so BeforeFillRows reads the
        ' same column names for both kinds of list.
        .CommandText = " SELECT " &
                       TableName & TableNameServOrMT & " AS fITEMID , " &
                       TableName & ".fDATE , " &
                       TableName & ".fTYPE , " &
                       TableName & ".fCUR , " &
                       TableName & ".fPRICE , " &
                       TableName & ".fTS , " &
                       "MTSERV.fCAPTION AS fCAPTION , " &
                       "MTSERV.fUNIT AS fUNIT " & If(IsServicePriceList, ", MTSERV.fSERVCODE ", ", MTSERV.fMTCODE ") & " AS fCODE " &
                       " FROM " & TableName & "        " &
                       "INNER JOIN " & If(IsServicePriceList, "SERVICES", "MATERIALS") & " AS MTSERV " &
                       "                ON (" & TableName & TableNameServOrMT & "  = MTSERV" & TableNameServOrMT & ") "

        If ServOrMTID <> -1 Then
          WhereClause &= If(WhereClause = "", " WHERE ", " AND ")
          WhereClause &= TableName & TableNameServOrMT & " = @ServOrMTID "
          .Parameters.Add("@ServOrMTID", SqlDbType.Int).Value = ServOrMTID
        End If

        If Not String.IsNullOrWhiteSpace(Type) Then
          WhereClause &= If(WhereClause = "", " WHERE ", " AND ")
          WhereClause &= TableName & ".fTYPE = @Type "
          .Parameters.Add("@Type", SqlDbType.[Char], 1).Value = Type
        End If

        If Not String.IsNullOrWhiteSpace(CurrCode) Then
          WhereClause &= If(WhereClause = "", " WHERE ", " AND ")
          WhereClause &= TableName & ".fCUR = @CurrCode "
          .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
        End If

        ' Both bounds give an inclusive BETWEEN. A single bound gives >= or <=.
        If DateBegin IsNot Nothing AndAlso DateEnd IsNot Nothing Then
          WhereClause &= If(WhereClause = "", " WHERE ", " AND ")
          WhereClause &= TableName & ".fDATE BETWEEN @DateBegin AND @DateEnd "
          .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
          .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
        ElseIf DateBegin IsNot Nothing Then
          WhereClause &= If(WhereClause = "", " WHERE ", " AND ")
          WhereClause &= TableName & ".fDATE >= @DateBegin "
          .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
        ElseIf DateEnd IsNot Nothing Then
          WhereClause &= If(WhereClause = "", " WHERE ", " AND ")
          WhereClause &= TableName & ".fDATE <= @DateEnd "
          .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
        End If

        ' A key narrows the result to one row by item, date, type and currency. These conditions
        ' are ANDed with any active filters, so a row that falls outside the current filters is
        ' not returned.
        If Key IsNot Nothing Then
          Dim PriceListEmployeeKey = DirectCast(Key, PriceListsRow.PriceListsRowKey)
          ' With no item filter, the item condition and the @ServOrMTID parameter are added here.
          ' Otherwise that condition and parameter already exist from the filter above, so only
          ' the parameter's value is replaced by the key's ItemID, which avoids adding the same
          ' name twice.
          If ServOrMTID = -1 Then
            WhereClause &= If(WhereClause = "", " WHERE ", " AND ")
            WhereClause &=
                "     " & TableName & TableNameServOrMT & " = @ServOrMTID " &
                " AND " & TableName & ".fDATE = @DateUpd " &
                " AND " & TableName & ".fTYPE = @TypeUpd " &
                " AND " & TableName & ".fCUR = @CurrCodeUpd "
            .Parameters.Add("@ServOrMTID", SqlDbType.Int).Value = PriceListEmployeeKey.ItemID
          Else
            WhereClause &= If(WhereClause = "", " WHERE ", " AND ")
            WhereClause &=
                "     " & TableName & ".fDATE = @DateUpd " &
                " AND " & TableName & ".fTYPE = @TypeUpd " &
                " AND " & TableName & ".fCUR = @CurrCodeUpd "
            .Parameters("@ServOrMTID").Value = PriceListEmployeeKey.ItemID
          End If
          .Parameters.Add("@DateUpd", SqlDbType.SmallDateTime).Value = PriceListEmployeeKey.Date
          .Parameters.Add("@TypeUpd", SqlDbType.[Char], 1).Value = PriceListEmployeeKey.Type
          .Parameters.Add("@CurrCodeUpd", SqlDbType.NChar, 3).Value = PriceListEmployeeKey.CurrCode
        End If

        .CommandText += WhereClause
        ' Rows come back ordered by date, then item code, type and currency.
        .CommandText += " ORDER BY " & TableName & ".fDATE " & If(IsServicePriceList, ", MTSERV.fSERVCODE ", ", MTSERV.fMTCODE ") & ", " & TableName & ".fTYPE , " & TableName & ".fCUR "
      End With

      Return command
    End Function

    ''' <summary>
    ''' Resolves the ordinals once per reader. The names must match the aliases in the SELECT built
    ''' above.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(reader As System.Data.SqlClient.SqlDataReader)
      With reader
        fItemIDOrdinal = .GetOrdinal("fITEMID")
        fItemCodeOrdinal = .GetOrdinal("fCODE")
        fDateOrdinal = .GetOrdinal("fDATE")
        fTypeOrdinal = .GetOrdinal("fTYPE")
        fCurrCodeOrdinal = .GetOrdinal("fCUR")
        fCaptionOrdinal = .GetOrdinal("fCAPTION")
        fUnitOrdinal = .GetOrdinal("fUNIT")
        fPriceOrdinal = .GetOrdinal("fPRICE")
        fTSOrdinal = .GetOrdinal("fTS")
      End With
    End Sub

    ''' <summary>
    ''' Builds one PriceListsRow from the current reader row and adds it. ItemID and ItemCode are
    ''' also copied into the service fields or the material fields, depending on the list kind.
    ''' </summary>
    Protected Overrides Sub ProcessDataReaderRow(reader As System.Data.SqlClient.SqlDataReader)
      Dim newRow As New PriceListsRow
      With newRow
        .ItemID = reader.GetInt32(fItemIDOrdinal)
        .ItemCode = reader.GetString(fItemCodeOrdinal)
        .Date = reader.GetDateTime(fDateOrdinal)

        .Type = reader.GetString(fTypeOrdinal)
        ' The caption comes from the price list types loaded in the constructor.
        .TypeCaption = mDtpPriceListTypes.GetValueByKey(.Type)
        .CurrCode = reader.GetString(fCurrCodeOrdinal)
        .Caption = reader.GetString(fCaptionOrdinal)
        .Unit = reader.GetString(fUnitOrdinal)

        ' A unit code missing from the dictionary leaves UnitBrief unset instead of failing.
        If QntUnits.ContainsKey(.Unit) Then
          .UnitBrief = QntUnits(.Unit)
        End If

        .Price = reader.GetDecimal(fPriceOrdinal)
        If IsServicePriceList Then
          .ServCode = .ItemCode
          .ServID = .ItemID
        Else
          .MTCode = .ItemCode
          .MTID = .ItemID
        End If

        ' Copies the row-version bytes into the row's existing TS array, up to its length. Edit
        ' and Delete send this value back as @TS.
        reader.GetBytes(fTSOrdinal, 0, .TS, 0, .TS.Length)
      End With

      AddRow(newRow)
    End Sub

    ''' <summary>
    ''' Inserts a price through the stored procedure for the list kind. ItemCode is used only in the
    ''' error message.
    ''' </summary>
    Public Sub Add(dDate As Date, intServOrMTID As Integer, Type As String, CurrCode As String, Price As Decimal, ItemCode As String)
      ' Type, currency and item code are passed through RemoveIllegalChars before use.
      Type = Core.SettingsHelper.RemoveIllegalChars(Type)
      CurrCode = Core.SettingsHelper.RemoveIllegalChars(CurrCode)
      ItemCode = Core.SettingsHelper.RemoveIllegalChars(ItemCode)


      Using command = New SqlCommand
        With command
          .Connection = BOS.Connection
          .CommandType = CommandType.StoredProcedure
          .CommandText = If(IsServicePriceList, "asp_addServPriceList", "asp_addMTPriceList")

          .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dDate

          If IsServicePriceList Then
            .Parameters.Add("@ServID", SqlDbType.Int).Value = intServOrMTID
          Else
            .Parameters.Add("@MTID", SqlDbType.Int).Value = intServOrMTID
          End If

          .Parameters.Add("@Type", SqlDbType.Char, 1).Value = Type
          .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
          .Parameters.Add("@Price", SqlDbType.Money).Value = Price

          .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

          .ExecuteNonQuery()

          ' Status 2 means a price already exists for that key and date. It is reported with the
          ' item code and the date formatted as DD.MM.YY.
          If CInt(.Parameters("@Status").Value) = 2 Then
            Throw New Core.ASException(String.Format(If(IsServicePriceList, Resources.Resources.ServPriceExistsByDate, Resources.Resources.MTPriceExistsByDate), ItemCode, dDate.FormatDDMMYY))
          End If
        End With
      End Using
    End Sub

    ''' <summary>
    ''' The Old values identify the existing row and the New values replace them. TS is the version
    ''' read by ProcessDataReaderRow.
    ''' </summary>
    Public Sub Edit(dDateOld As Date, dDateNew As Date, intServOrMTID As Integer, TypeOld As String, TypeNew As String, CurrCodeOld As String, CurrCodeNew As String, Price As Decimal, TS() As Byte, ItemCode As String)
      Using command = New SqlCommand
        With command
          .Connection = BOS.Connection
          .CommandType = CommandType.StoredProcedure
          .CommandText = If(IsServicePriceList, "asp_editServPriceList", "asp_editMTPriceList")

          .Parameters.Add("@DateOld", SqlDbType.SmallDateTime).Value = dDateOld
          .Parameters.Add("@DateNew", SqlDbType.SmallDateTime).Value = dDateNew


          If IsServicePriceList Then
            .Parameters.Add("@ServID", SqlDbType.Int).Value = intServOrMTID
          Else
            .Parameters.Add("@MTID", SqlDbType.Int).Value = intServOrMTID
          End If
          .Parameters.Add("@TypeOld", SqlDbType.Char, 1).Value = TypeOld
          .Parameters.Add("@TypeNew", SqlDbType.Char, 1).Value = TypeNew
          .Parameters.Add("@CurOld", SqlDbType.NChar, 3).Value = CurrCodeOld
          .Parameters.Add("@CurNew", SqlDbType.NChar, 3).Value = CurrCodeNew
          .Parameters.Add("@Price", SqlDbType.Money).Value = Price

          .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

          .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
          .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

          .ExecuteNonQuery()

          ' The duplicate-date status is checked first, so it is the error raised when both checks
          ' would fail.
          If CInt(.Parameters("@Status").Value) = 2 Then
            Throw New Core.ASException(String.Format(If(IsServicePriceList, Resources.Resources.ServPriceExistsByDate, Resources.Resources.MTPriceExistsByDate), ItemCode, dDateNew.FormatDDMMYY))
          End If

          ' A row count of 0 means no row matched the old key together with TS, so the row was
          ' changed or removed after it was read.
          If CInt(.Parameters("@RowCount").Value) = 0 Then
            Throw New Core.ASException(Core.Resources.RowChangedWhenEdited)
          End If
        End With
      End Using
    End Sub

    ''' <summary>
    ''' Deletes one price identified by date, item, type and currency. TS must be the value read
    ''' with the row.
    ''' </summary>
    Public Sub Delete(dDate As Date, intServOrMTID As Integer, Type As String, CurrCode As String, TS() As Byte)
      Using command = New SqlCommand
        With command
          .Connection = BOS.Connection
          .CommandType = CommandType.StoredProcedure
          .CommandText = If(IsServicePriceList, "asp_deleteServPriceList", "asp_deleteMTPriceList")

          .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dDate

          If IsServicePriceList Then
            .Parameters.Add("@ServID", SqlDbType.Int).Value = intServOrMTID
          Else
            .Parameters.Add("@MTID", SqlDbType.Int).Value = intServOrMTID
          End If
          .Parameters.Add("@Type", SqlDbType.Char, 1).Value = Type
          .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode

          .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

          .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

          .ExecuteNonQuery()

          ' A row count of 0 means nothing was deleted because the key and TS no longer matched a
          ' row.
          If CInt(.Parameters("@RowCount").Value) = 0 Then
            Throw New Core.ASException(Core.Resources.RowChangedWhenDeleted)
          End If
        End With
      End Using
    End Sub

  End Class

End Namespace
