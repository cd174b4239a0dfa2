' Loads the parts of each composite item from MTCOMPLECTS and writes changes to them through
' stored procedures. It also lists the distinct destination items that have parts.
' MTComplectsPartsDataProvider builds one SELECT for both the full list and a single-row refresh.
' BeforeFillRows caches column positions, which ProcessDataReaderRow then uses to fill one
' MTComplectsPartsRow per record, resolving a type caption and a unit brief on the way. Add, Edit
' and Delete report problems through the procedures' @Status and @RowCount outputs, which become
' ASException. ComplectsDataProvider follows the same load pattern, and each row class supplies
' Matched so its own key can locate it.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.DirectoriesOuter
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Resources

Namespace Directories
#Region " Материальный актив, состоящий из других "  ' Таблица MtComplects

    ''' <summary>
    ''' Part rows for one destination item, or for all destinations when constructed with -1. The TS
    ''' stored in each row is what Edit and Delete later send back to the database.
    ''' </summary>
    Public Class MTComplectsPartsDataProvider
        Inherits UpdatableDataProviderBase(Of MTComplectsPartsRow, BusinessObjectsServer)

        ''' <summary>
        ''' Column positions are set by BeforeFillRows and read for every record in
        ''' ProcessDataReaderRow, so BeforeFillRows must run on a reader before any of its rows are
        ''' processed.
        ''' </summary>
        Dim fMTDestIDOrdinal As Integer
        Dim fMTDestCodeOrdinal As Integer
        Dim fMTDestCaptionOrdinal As Integer
        Dim fTypeOrdinal As Integer
        Dim fMTSourceIDOrdinal As Integer
        Dim fMTSourceCodeOrdinal As Integer
        Dim fMTSourceCaptionOrdinal As Integer
        Dim fMTSourceUnitOrdinal As Integer
        Dim fQTYOrdinal As Integer
        Dim fComplectQTYOrdinal As Integer
        Dim fSummPartOrdinal As Integer
        Dim fTSOrdinal As Integer

        ''' <summary>
        ''' The value -1 turns off the destination filter, so the query returns the parts of every
        ''' destination.
        ''' </summary>
        Private ReadOnly _mtDestID As Integer
        ReadOnly _dtpComplectPartTypes As ComplectPartTypesDataProvider

        Friend Sub New(ByVal intBOS As BusinessObjectsServer,
                       ByVal mtDestID As Integer)
            MyBase.New(intBOS)
            Me._mtDestID = mtDestID
            ' The type directory is executed once here so that every row read later can turn its
            ' fTYPE code into a caption without another query.
            _dtpComplectPartTypes = intBOS.Data.GetComplectPartTypesDataProviderInnerDir
            _dtpComplectPartTypes.Execute()
        End Sub

        ''' <summary>
        ''' Maps a unit code to its brief text. It is replaced each time a command is built, so
        ''' briefs reflect the cache as it was at load time.
        ''' </summary>
        Private _qntUnits As New Dictionary(Of String, String)

        ''' <summary>
        ''' The full load and the single-row refresh share one builder. Without a key, only the
        ''' optional destination filter applies.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(ByVal key As Object) As SqlCommand
            Return InnerMakeUpdatedSQLCommand(key)
        End Function

        ''' <summary>
        ''' Clauses are appended in a fixed order: optional WHERE on the destination, then the key
        ''' conditions, then ORDER BY last. The key branch must know whether a WHERE already exists.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional key As Object = Nothing) As SqlCommand
            _qntUnits.Clear()
            _qntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary()

            Dim cmdMTComplects = New SqlCommand
            With cmdMTComplects
                .Connection = BOS.Connection
                ' The CASE expressions take code, caption and unit from MATERIALS when fTYPE is
                ' '1' and from SERVICES for any other type. IsNull turns an unmatched left join
                ' into an empty string, so the GetString calls in ProcessDataReaderRow never see
                ' DBNull for these columns.
                .CommandText =
                    " SELECT fMTDESTID, MT.fMTCODE As fMTDESTCODE, MT.fCAPTION As fMTDESTCAPTION ," &
                    " fTYPE, fMTSOURCEID , " &
                    "CASE fTYPE WHEN '1'" &
                    "     THEN IsNull(MATSOURCE.fMTCODE   , '')" &
                    "     ELSE IsNull(SERVSOURCE.fSERVCODE, '')" &
                    "   END AS fMTSOURCECODE ," &
                    " CASE fTYPE WHEN '1'" &
                    "     THEN IsNull(MATSOURCE.fCAPTION , '')" &
                    "     ELSE IsNull(SERVSOURCE.fCAPTION, '')" &
                    "   END AS fMTSOURCECAPTION ," &
                    " CASE fTYPE WHEN '1'" &
                    "     THEN IsNull(MATSOURCE.fUNIT , '')" &
                    "     ELSE IsNull(SERVSOURCE.fUNIT, '')" &
                    "   END AS fMTSOURCEUNIT ," &
                    " fQTY, fCOMPLECTQTY, fSUMMPART, MTCOMPLECTS.fTS" &
                    "  FROM MTCOMPLECTS" &
                    "         INNER JOIN MATERIALS AS MT" &
                    "                 ON (MTCOMPLECTS.fMTDESTID   = MT.fMTID)" &
                    "    LEFT OUTER JOIN MATERIALS AS MATSOURCE" &
                    "                 ON (MTCOMPLECTS.fMTSOURCEID = MATSOURCE.fMTID)" &
                    "    LEFT OUTER JOIN SERVICES  AS SERVSOURCE" &
                    "                 ON (MTCOMPLECTS.fMTSOURCEID = SERVSOURCE.fSERVID) "
                ' This filter is added before the key conditions, so the key branch below can
                ' simply extend it with AND.
                If _mtDestID <> -1 Then
                    .CommandText = .CommandText +
                                   " WHERE fMTDESTID = @MTDestID "
                    .Parameters.Add("@MTDestID", SqlDbType.Int).Value = Me._mtDestID
                End If
                ' Example: with _mtDestID = 5 and key (5, "1", 12), the text becomes "WHERE
                ' fMTDESTID = @MTDestID AND fTYPE = @Type AND fMTSOURCEID = @MTSourceID". With
                ' _mtDestID = -1, the WHERE and the @MTDestID parameter are both introduced here.
                If Not key Is Nothing Then
                    Dim aKey As MTComplectsPartsRow.MTComplectsPartsRowKey
                    ' A key of any other type throws an InvalidCastException here.
                    aKey = CType(key, MTComplectsPartsRow.MTComplectsPartsRowKey)
                    If _mtDestID = -1 Then
                        .CommandText = .CommandText +
                                       " WHERE fMTDESTID = @MTDestID " & _
                                       " AND fTYPE = @Type AND fMTSOURCEID = @MTSourceID "
                        .Parameters.Add("@MTDestID", SqlDbType.Int).Value = aKey.MTDestID
                    Else
                        .CommandText = .CommandText +
                                       " AND fTYPE = @Type AND fMTSOURCEID = @MTSourceID "
                        ' The parameter already exists from the filter above, and adding it a
                        ' second time would duplicate its name. Its value is overwritten with the
                        ' key's destination, which then takes precedence over the constructor's
                        ' id.
                        .Parameters("@MTDestID").Value = aKey.MTDestID
                    End If
                    .Parameters.Add("@Type", SqlDbType.Char, 1).Value = aKey.Type
                    .Parameters.Add("@MTSourceID", SqlDbType.Int).Value = aKey.MTSourceID
                End If
                ' The sort uses the computed aliases, so code order follows MATERIALS or SERVICES
                ' codes according to each row's type. It must stay the final clause.
                .CommandText = .CommandText +
                               " ORDER BY fMTDESTCODE, fTYPE, fMTSOURCECODE "
            End With

            Return cmdMTComplects
        End Function

        ''' <summary>
        ''' Ordinals are looked up by column alias, so any renamed alias in the SELECT must be
        ''' renamed here as well.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlDataReader)
            With reader
                fMTDestIDOrdinal = .GetOrdinal("fMTDESTID")
                fMTDestCodeOrdinal = .GetOrdinal("fMTDESTCODE")
                fMTDestCaptionOrdinal = .GetOrdinal("fMTDESTCAPTION")
                fMTSourceIDOrdinal = .GetOrdinal("fMTSOURCEID")
                fMTSourceCodeOrdinal = .GetOrdinal("fMTSOURCECODE")
                fMTSourceCaptionOrdinal = .GetOrdinal("fMTSOURCECAPTION")
                fMTSourceUnitOrdinal = .GetOrdinal("fMTSOURCEUNIT")
                fQTYOrdinal = .GetOrdinal("fQTY")
                fComplectQTYOrdinal = .GetOrdinal("fCOMPLECTQTY")
                fSummPartOrdinal = .GetOrdinal("fSUMMPART")
                fTypeOrdinal = .GetOrdinal("fTYPE")
                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        ''' <summary>
        ''' Builds one part row from the current record and hands it to AddRow.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)
            Dim aRow As New MTComplectsPartsRow
            With aRow
                .MTDestID = reader.GetInt32(fMTDestIDOrdinal)
                .MTDest = reader.GetString(fMTDestCodeOrdinal)
                .MTDestCaption = reader.GetString(fMTDestCaptionOrdinal)
                .Type = reader.GetString(fTypeOrdinal)
                ' The caption comes from the type directory loaded in the constructor.
                .TypeCaption = _dtpComplectPartTypes.GetValueByKey(.Type)
                .MTSourceID = reader.GetInt32(fMTSourceIDOrdinal)
                .MTSource = reader.GetString(fMTSourceCodeOrdinal)
                .MTSourceCaption = reader.GetString(fMTSourceCaptionOrdinal)
                .Unit = reader.GetString(fMTSourceUnitOrdinal)
                ' When the unit is missing from the dictionary, including the empty unit produced
                ' by an unmatched join, UnitBrief stays at its default of "".
                If _qntUnits.ContainsKey(.Unit) Then
                    .UnitBrief = _qntUnits(.Unit)
                End If
                .QTY = reader.GetDecimal(fQTYOrdinal)
                .ComplectQTY = reader.GetDecimal(fComplectQTYOrdinal)
                .SummPart = reader.GetDecimal(fSummPartOrdinal)
                ' Copies the 8 bytes of fTS into the TS array the row preallocates. That array
                ' must be at least 8 bytes long.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With
            Me.AddRow(aRow)
        End Sub

        Public Sub Add(ByVal intMTDestID As Integer,
                       ByVal type As String,
                       ByVal intMTSourceID As Integer,
                       ByVal qty As Decimal,
                       ByVal complectQTY As Decimal,
                       ByVal summPart As Decimal,
                       ByVal strMTDestCode As String,
                       ByVal strMTSourceCode As String)

            ' Only type is sent to the database after cleaning. The codes are cleaned just for the
            ' message text.
            type = SettingsHelper.RemoveIllegalChars(type)
            strMTDestCode = SettingsHelper.RemoveIllegalChars(strMTDestCode)
            strMTSourceCode = SettingsHelper.RemoveIllegalChars(strMTSourceCode)
            Using cmdAddMTComplectsPart As New SqlCommand()
                cmdAddMTComplectsPart.Connection = BOS.Connection
                cmdAddMTComplectsPart.CommandType = CommandType.StoredProcedure
                cmdAddMTComplectsPart.CommandText = "asp_addMTComplects"

                With cmdAddMTComplectsPart
                    .Parameters.Add("@MTDestID", SqlDbType.Int).Value = intMTDestID
                    .Parameters.Add("@Type", SqlDbType.Char, 1).Value = type
                    .Parameters.Add("@MTSourceID", SqlDbType.Int).Value = intMTSourceID
                    .Parameters.Add("@QTY", SqlDbType.Money).Value = qty
                    .Parameters.Add("@ComplectQTY", SqlDbType.Money).Value = complectQTY
                    .Parameters.Add("@SummPart", SqlDbType.Money).Value = summPart
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    ' The message depends on the requested type: "1" selects the material wording
                    ' and anything else the service wording. Each message is formatted with the
                    ' source code first, then the destination code.
                    If CInt(.Parameters("@Status").Value) = 2 Then ' элемент в комплекте уже присутствует
                        Throw New ASException(
                            String.Format(If(type = "1", Resources.Resources.MaterialIsComplectPart, Resources.Resources.ServiceIsComplectPart),
                                          strMTSourceCode, strMTDestCode))
                    End If
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Replaces the part identified by the old type and old source id with the new type, source
        ''' and quantities through asp_editMTComplects. The TS read at load time is passed so the
        ''' procedure can match the row as it was loaded.
        ''' </summary>
        Public Sub Edit(ByVal intMTDestID As Integer,
                        ByVal typeOld As String, ByVal typeNew As String,
                        ByVal intMTSourceOldID As Integer, ByVal intMTSourceNewID As Integer,
                        ByVal qty As Decimal,
                        ByVal complectQTY As Decimal,
                        ByVal summPart As Decimal,
                        ByVal ts As Byte(), ByVal strMTDestCode As String, ByVal strMTSourceCode As String)

            Using cmdEditMTComplectsPart As New SqlCommand
                cmdEditMTComplectsPart.Connection = BOS.Connection
                cmdEditMTComplectsPart.CommandType = CommandType.StoredProcedure
                cmdEditMTComplectsPart.CommandText = "asp_editMTComplects"
                With cmdEditMTComplectsPart
                    .Parameters.Add("@MTDestID", SqlDbType.Int).Value = intMTDestID
                    .Parameters.Add("@TypeOld", SqlDbType.Char, 1).Value = typeOld
                    .Parameters.Add("@TypeNew", SqlDbType.Char, 1).Value = typeNew
                    .Parameters.Add("@MTSourceOldID", SqlDbType.Int).Value = intMTSourceOldID
                    .Parameters.Add("@MTSourceNewID", SqlDbType.Int).Value = intMTSourceNewID
                    .Parameters.Add("@QTY", SqlDbType.Money).Value = qty
                    .Parameters.Add("@ComplectQTY", SqlDbType.Money).Value = complectQTY
                    .Parameters.Add("@SummPart", SqlDbType.Money).Value = summPart
                    ' Callers pass the TS held by the MTComplectsPartsRow being edited.
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = ts
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    ' The duplicate check comes first. Only when @Status is not 2 does a @RowCount
                    ' of 0 mean the row was not updated, which is reported as changed since it was
                    ' read.
                    If CInt(.Parameters("@Status").Value) = 2 Then  ' элемент в комплекте уже присутствует
                        Throw New ASException(
                            String.Format(If(typeNew = "1", Resources.Resources.MaterialIsComplectPart, Resources.Resources.ServiceIsComplectPart),
                                          strMTSourceCode, strMTDestCode))
                    ElseIf CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenEdited)
                    End If
                End With
            End Using
        End Sub

        Public Sub Delete(ByVal intMTDestID As Integer, ByVal type As String, ByVal intMTSourceID As Integer, ByVal ts As Byte())

            Using cmdDeleteMTComplectsPart As New SqlCommand
                cmdDeleteMTComplectsPart.Connection = BOS.Connection
                cmdDeleteMTComplectsPart.CommandType = CommandType.StoredProcedure
                cmdDeleteMTComplectsPart.CommandText = "asp_deleteMTComplects"

                With cmdDeleteMTComplectsPart
                    .Parameters.Add("@MTDestID", SqlDbType.Int).Value = intMTDestID
                    .Parameters.Add("@Type", SqlDbType.Char, 1).Value = type
                    .Parameters.Add("@MTSourceID", SqlDbType.Int).Value = intMTSourceID
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = ts
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                    End If
                End With

            End Using
        End Sub

    End Class ' MTComplectsPartsDataProvider

    ''' <summary>
    ''' A row is identified by the triple of destination id, type and source id. The same triple is
    ''' carried by MTComplectsPartsRowKey.
    ''' </summary>
    Public Class MTComplectsPartsRow
        Implements IMatchedUpdateKey

        Public Property MTDestID As Integer
        Public Property MTDest As String = ""
        Public Property MTDestCaption As String = ""
        Public Property Type As String = ""
        Public Property TypeCaption As String = ""
        Public Property MTSourceID As Integer
        Public Property MTSource As String = ""
        Public Property MTSourceCaption As String = ""
        Public Property QTY As Decimal
        Public Property Unit As String = ""
        Public Property UnitBrief As String = ""
        Public Property ComplectQTY As Decimal
        Public Property SummPart As Decimal

        Public TS As Byte() = New Byte(7) {}

        ''' <summary>
        ''' The key that MakeUpdatedSQLCommand and Matched cast to. All three parts must be set for
        ''' a refresh to locate a single row.
        ''' </summary>
        Public Class MTComplectsPartsRowKey
            Public Property MTDestID As Integer
            Public Property Type As String
            Public Property MTSourceID As Integer
        End Class

        ''' <summary>
        ''' Every part of the key must be equal for a match. A key of any other type throws on the
        ''' cast instead of returning False.
        ''' </summary>
        Public Function Matched(ByVal Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Dim aKey As MTComplectsPartsRowKey = CType(Key, MTComplectsPartsRowKey)
            Return aKey.MTDestID = Me.MTDestID AndAlso aKey.Type = Me.Type AndAlso aKey.MTSourceID = Me.MTSourceID
        End Function

    End Class

#End Region

#Region " Сборы с элементами, подключенными к нескольким предприятиям "

    ''' <summary>
    ''' Lists each destination item that has at least one part, optionally narrowed to one item
    ''' code. Rows are looked up by code through ComplectsRow.Matched.
    ''' </summary>
    Public Class ComplectsDataProvider
        Inherits DataProviderBase(Of ComplectsRow, BusinessObjectsServer)
        Private fMTIDOrdinal As Integer, _
                fMTCodeOrdinal As Integer, _
                fCaptionOrdinal As Integer, _
                fUnitOrdinal As Integer, _
                fDescriptionOrdinal As Integer

        Private _qntUnits As New Dictionary(Of String, String)

        ''' <summary>
        ''' An empty or whitespace-only code disables the filter; for example, "  " lists every
        ''' destination.
        ''' </summary>
        Private _complectCode As String
        Public Sub New(ByVal bos As BusinessObjectsServer, Optional complectCode As String = "")
            MyBase.New(bos)
            Me._complectCode = complectCode
        End Sub
        ''' <summary>
        ''' Like the parts provider, this refreshes the unit brief dictionary before every command.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlCommand
            _qntUnits.Clear()
            _qntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary()

            Dim cmdComplects As New SqlCommand
            With cmdComplects
                .Connection = BOS.Connection()
                Dim filterText = String.Empty
                If Not String.IsNullOrWhiteSpace(_complectCode) Then
                    filterText = " WHERE M.fMTCODE = @MTCode "
                    .Parameters.Add("@MTCode", SqlDbType.NVarChar, 20).Value = _complectCode
                End If
                ' DISTINCT is needed because a destination joins once for each of its parts;
                ' without it, a destination with three parts would appear three times.
                .CommandText = " SELECT DISTINCT M.fMTID, M.fMTCODE, M.fCAPTION, M.fUNIT, M.fDESCR " & _
                                " FROM MTCOMPLECTS C " & _
                                "      INNER JOIN MATERIALS M " & _
                                "              ON (C.fMTDESTID = M.fMTID) " & filterText & _
                                " ORDER BY M.fMTCODE "
            End With

            Return cmdComplects
        End Function

        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlDataReader)
            With reader
                fMTIDOrdinal = .GetOrdinal("fMTID")
                fMTCodeOrdinal = .GetOrdinal("fMTCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fUnitOrdinal = .GetOrdinal("fUNIT")
                fDescriptionOrdinal = .GetOrdinal("fDESCR")
            End With
        End Sub

        ''' <summary>
        ''' fill one row per record.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)
            Dim aRow As New ComplectsRow
            With aRow
                .MTID = reader.GetInt32(fMTIDOrdinal)
                .MTCode = reader.GetString(fMTCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .Unit = reader.GetString(fUnitOrdinal)
                ' Units missing from the dictionary leave UnitBrief as "".
                If _qntUnits.ContainsKey(.Unit) Then
                    .UnitBrief = _qntUnits(.Unit)
                End If
                .Description = reader.GetString(fDescriptionOrdinal)
            End With
            Me.AddRow(aRow)
        End Sub

    End Class

    Public Class ComplectsRow
        Implements IMatchedUpdateKey

        Public Property MTID As Integer
        Public Property MTCode As String = ""
        Public Property Caption As String = ""
        Public Property Unit As String = ""
        Public Property UnitBrief As String = ""
        Public Property Description As String = ""

        Public TS As Byte() = New Byte(7) {}

        ''' <summary>
        ''' The key is converted with CStr and compared to MTCode, so a lookup must pass the item
        ''' code rather than fMTID.
        ''' </summary>
        Public Function Matched(ByVal Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Dim aKey As String = CStr(Key)
            Return aKey = MTCode
        End Function

    End Class

#End Region

End Namespace
'Namespace QuataVik.Accountant.BusinessObjects.Directories
