' Reads fixed-asset inventory numbers from FAINVNUM in one of two shapes, chosen when the provider
' is built. In short mode only six identifying columns are selected and filled. In full mode every
' FAINVNUM column is joined with the purchase document, its 'PUR' operation, the posted or draft
' move lists, the partner and the employee, and the extra row properties are filled.
' InnerMakeUpdatedSQLCommand builds the query for the whole table, for one InvNumID key, or for
' one inventory code; BeforeFillRows caches ordinals that ProcessDataReaderRow relies on, and
' GetRowByCode runs that sequence itself for a single code. Matched compares a row with an Integer
' InvNumID key.
Imports QuataVik.Core

Namespace Directories
#Region " FAInvNumsRow class "
''' <summary>
''' This class represents a row of FAINVNUM table
''' </summary>
Public Class FAInvNumsRow
    Implements IMatchedUpdateKey

#Region " Properties "
    ''' <summary>
    ''' Код внеоборотной ценности
    ''' </summary>
    Public Property InvNumID As Integer

    ''' <summary>
    ''' Инвентарный номер внеоборотной ценности
    ''' </summary>
    Public Property InvNumCode As String = ""

    ''' <summary>
    ''' Код карточки
    ''' </summary>
    Public Property Card As String = ""

    ''' <summary>
    ''' Наименование
    ''' </summary>
    Property Caption As String = ""

    ''' <summary>
    ''' Тип
    ''' </summary>
    Property Type As String = ""

    ''' <summary>
    ''' Группа
    ''' </summary>
    Property [Group] As String = ""

    ''' <summary>
    ''' Тип приобретения
    ''' </summary>
    Property fDocType As DocumentType

    ''' <summary>
    ''' Тип приобретения
    ''' </summary>
    Property PurchasingType As String = ""

    ''' <summary>
    ''' Код поставщика
    ''' </summary>
    Public Property PartID As Integer

    ''' <summary>
    ''' Код контрагента
    ''' </summary>
    Public Property PartCode As String = ""

    ''' <summary>
    ''' Счет поставщика
    ''' </summary>
    Public Property PartAcc As String = ""

    ''' <summary>
    ''' Подразделение
    ''' </summary>
    Property Department As String = ""

    ''' <summary>
    ''' Код ответственного, принявшего
    ''' </summary>
    Public Property EmplID As Integer

    ''' <summary>
    ''' Код и ФИО ответственного, принявшего
    ''' </summary>
    Public Property EmplCode As String = ""

    ''' <summary>
    ''' Дата принятия
    ''' </summary>
    Property DateIn As Date

    ''' <summary>
    ''' Номер накладной
    ''' </summary>
    Property DocNum As String = ""

    ''' <summary>
    ''' Изготовитель
    ''' </summary>
    Property Maker As String = ""

    ''' <summary>
    ''' Год выпуска
    ''' </summary>
    Property MakeYear As Short

    ''' <summary>
    ''' Заводской номер
    ''' </summary>
    Property SerialNum As String = ""

    ''' <summary>
    ''' Паспорт
    ''' </summary>
    Property Passport As String = ""

    ''' <summary>
    ''' Марка/Модель
    ''' </summary>
    Property Brand As String = ""

    ''' <summary>
    ''' Назначение
    ''' </summary>
    Property Descr As String = ""

    ''' <summary>
    ''' Счет баланса
    ''' </summary>
    Property BalAcc As String = ""

    ''' <summary>
    ''' Счет износа
    ''' </summary>
    Property DepAcc As String = ""

    ''' <summary>
    ''' Счет расходов
    ''' </summary>
    Property ExpAcc As String = ""

    ''' <summary>
    ''' Дата выбытия
    ''' </summary>
    Property ExpDate As Date?

    ''' <summary>
    ''' Состояние документа
    ''' </summary>
    Public Property fDocState As Byte

    ''' <summary>
    ''' Состояние документа
    ''' </summary>
    Public Property DocState As String = ""


    ''' <summary>
    ''' Полный код (первая строка - номенклатурный номер, вторая строка - наименование, третья строка - инвентарный номер)
    ''' </summary>
    Public Property FullCaption As String = ""


    ''' <summary>
    ''' Основание для переоценки
    ''' </summary>
    Public Property Base As Guid

#End Region

    ''' <summary>
    ''' The key must be a boxed Integer holding an InvNumID; DirectCast throws InvalidCastException
    ''' for any other type, including a Long.
    ''' </summary>
    Public Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
        Return DirectCast(key, Integer) = InvNumID
    End Function
End Class
#End Region

#Region " FAInvNumsDataProvider class "
''' <summary>
''' This class represents data provider for FAINVNUM table
''' </summary>
Public Class FAInvNumsDataProvider
    Inherits UpdatableDataProviderBase(Of FAInvNumsRow, BusinessObjectsServer)

#Region " Class's fields and constructors "

    ''' <summary>
    ''' Column positions cached by BeforeFillRows; in short mode the full-mode ones keep their
    ''' previous or default values and are not read.
    ''' </summary>
    Private fInvNumIDOrdinal As Integer
    Private fInvNumCodeOrdinal As Integer
    Private fCardOrdinal As Integer
    Private fCaptionOrdinal As Integer
    Private fTypeOrdinal As Integer
    Private fGroupOrdinal As Integer
    Private fDocTypeOrdinal As Integer
    Private fPartIDOrdinal As Integer
    Private fPartCodeOrdinal As Integer
    Private fPartAccOrdinal As Integer
    Private fDepartmentOrdinal As Integer
    Private fEmplIDRespInOrdinal As Integer
    Private fEmplCodeOrdinal As Integer
    Private fDateInOrdinal As Integer
    Private fDocNumOrdinal As Integer
    Private fMakerOrdinal As Integer
    Private fMakeYearOrdinal As Integer
    Private fSerialNumOrdinal As Integer
    Private fPassportOrdinal As Integer
    Private fBrandOrdinal As Integer
    Private fDescrOrdinal As Integer
    Private fBalAccOrdinal As Integer
    Private fDepAccOrdinal As Integer
    Private fExpAccOrdinal As Integer
    Private fExpDateOrdinal As Integer
    Private fDocStateOrdinal As Integer
    Private fFullCaptionOrdinal As Integer
    Private fBaseOrdinal As Integer

    ''' <summary>
    ''' Set by the constructor, this decides the SELECT list, the joins, which ordinals are looked
    ''' up and which row properties are filled, so all three methods must agree on it.
    ''' </summary>
    Private mShortMode As Boolean

    ''' <summary>
    ''' Creates data provider and initializes it with BusinessObjectsServer object
    ''' </summary>
    ''' <param name="BOS">BusinessObjectsServer object to initialize with</param>
    Friend Sub New(BOS As BusinessObjectsServer, ShortMode As Boolean)
        ' ShortMode cannot change afterwards, so one provider always returns one shape of row.
        MyBase.New(BOS)
        mShortMode = ShortMode
    End Sub

#End Region

    ''' <summary>
    ''' Makes SQL command
    ''' </summary>
    ''' <returns>Created SQL Command</returns>
    Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
        ' Unfiltered command: the whole table, sorted by inventory code.
        Return InnerMakeUpdatedSQLCommand()
    End Function

    ''' <summary>
    ''' Makes SQL command with specified primary key
    ''' </summary>
    ''' <param name="Key">Parameters specifies row with which key to create command</param>
    ''' <returns>Created SQL Command</returns>
    Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As SqlClient.SqlCommand
        ' Key must be a boxed Integer InvNumID; the code filter is reachable only from
        ' GetRowByCode, not from here.
        Return InnerMakeUpdatedSQLCommand(Key)
    End Function

    Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing,
                                Optional InvNumCode As String = Nothing) As SqlClient.SqlCommand
        ' INV.* is kept in full mode, and columns read later, such as fPARTACC, fDATEIN, fMAKER,
        ' fSERIALNUM, fEXPDATE, fFULLCAPTION and fBASE, come only from it; narrowing it would make
        ' GetOrdinal throw.
        Dim IIFs = " INV.* "
        Dim cmd = New SqlClient.SqlCommand
        With cmd
            .Connection = BOS.Connection

            If mShortMode Then
                ' Short mode replaces the list with exactly the six columns that BeforeFillRows
                ' needs in that mode.
                IIFs = "  INV.fINVNUMID, INV.fINVNUMCODE , INV.fCARD, INV.fCAPTION, INV.fTYPE, INV.fGROUP "
            Else
                ' For a document whose D.fDOCSTATE is 2, the accounts come from FAMOVELIST, and
                ' otherwise from FADRAFTMOVELIST; IsNull turns a missing match into '' so that
                ' GetString does not meet DBNull.
                IIFs += ", D.fPARTID, D.fEMPLIDRESPIN, D.fDOCNUM, D.fCOMMENT, D.fDOCSTATE, D.fDOCTYPE " &
                ", IsNull(PART.fPARTCODE, '')  AS fPARTCODE " &
                ", IsNull(EMPL.fEMPLCODE, '')  AS fEMPLCODE " &
                ", OPER.fDEPARTIN AS fDEPARTMENT " &
                ", (CASE WHEN D.fDOCSTATE = 2" &
                "        THEN IsNull(MOVE.fBALACC, '')         ELSE IsNull(DRAFT.fBALACC, '')    END) AS fBALACC " &
                ", (CASE WHEN D.fDOCSTATE = 2" &
                "        THEN IsNull(MOVE.fDEPACC, '')         ELSE IsNull(DRAFT.fDEPACC, '')    END) AS fDEPACC " &
                ", (CASE WHEN D.fDOCSTATE = 2" &
                "        THEN IsNull(MOVE.fEXPACC, '')         ELSE IsNull(DRAFT.fEXPACC, '')    END) AS fEXPACC "
            End If

            .CommandText =
                " SELECT " & IIFs & " FROM FAINVNUM AS INV "

            ' The inner joins drop any inventory number whose fBASE has no document, or whose
            ' document has no 'PUR' operation, so full mode can return fewer rows than short mode;
            ' the outer joins keep rows that lack partner, employee or move entries.
            If Not mShortMode Then
                .CommandText +=
                "        INNER JOIN DOCUMENTS AS D " &
                "                ON (INV.fBASE = D.fISN) " &
                "        INNER JOIN FAOPERATIONS AS OPER " &
                "                ON (OPER.fISN = D.fISN AND OPER.fOP = 'PUR') " &
                "   LEFT OUTER JOIN FAMOVELIST AS MOVE " &
                "                ON (OPER.fOPID = MOVE.fOPID) " &
                "   LEFT OUTER JOIN FADRAFTMOVELIST AS DRAFT " &
                "                ON (OPER.fOPID = DRAFT.fOPID) " &
                "   LEFT OUTER JOIN PARTNERS AS PART " &
                "                ON (PART.fPARTID = D.fPARTID) " &
                "   LEFT OUTER JOIN EMPLOYEES AS EMPL " &
                "                ON (EMPL.fEMPLID = D.fEMPLIDRESPIN) "
            End If

            ' Only one filter is applied, and Key takes precedence over InvNumCode; the filtered
            ' queries carry no ORDER BY, while the unfiltered one sorts by inventory code.
            If Key IsNot Nothing Then
                .CommandText += " WHERE INV.fINVNUMID = @InvNumID "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = DirectCast(Key, Integer)
            ElseIf InvNumCode IsNot Nothing Then
                .CommandText += " WHERE INV.fINVNUMCODE = @InvNumCode "
                .Parameters.Add("@InvNumCode", SqlDbType.NVarChar, 12).Value = InvNumCode
            Else
                .CommandText += " ORDER BY INV.fINVNUMCODE "
            End If
        End With

        Return cmd
    End Function

    ''' <summary>
    ''' Retrieves data from data reader before filling rows
    ''' </summary>
    ''' <param name="reader">Data reader to retrieve data from</param>
    Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
        With reader
            ' Must be called with the same reader before ProcessDataReaderRow; GetOrdinal throws
            ' IndexOutOfRangeException when a named column is missing from the result.
            fInvNumIDOrdinal = .GetOrdinal("fINVNUMID")
            fInvNumCodeOrdinal = .GetOrdinal("fINVNUMCODE")
            fCardOrdinal = .GetOrdinal("fCARD")
            fCaptionOrdinal = .GetOrdinal("fCAPTION")
            fTypeOrdinal = .GetOrdinal("fTYPE")
            fGroupOrdinal = .GetOrdinal("fGROUP")

            If Not mShortMode Then
                fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
                fPartIDOrdinal = .GetOrdinal("fPARTID")
                fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                fPartAccOrdinal = .GetOrdinal("fPARTACC")
                fDepartmentOrdinal = .GetOrdinal("fDEPARTMENT")
                fEmplIDRespInOrdinal = .GetOrdinal("fEMPLIDRESPIN")
                fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
                fDateInOrdinal = .GetOrdinal("fDATEIN")
                fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                fMakerOrdinal = .GetOrdinal("fMAKER")
                fMakeYearOrdinal = .GetOrdinal("fMAKEYEAR")
                fSerialNumOrdinal = .GetOrdinal("fSERIALNUM")
                fPassportOrdinal = .GetOrdinal("fPASSPORT")
                fBrandOrdinal = .GetOrdinal("fBRAND")
                ' Descr is read from fCOMMENT, which the full SELECT lists from DOCUMENTS as
                ' D.fCOMMENT.
                fDescrOrdinal = .GetOrdinal("fCOMMENT")
                fBalAccOrdinal = .GetOrdinal("fBALACC")
                fDepAccOrdinal = .GetOrdinal("fDEPACC")
                fExpAccOrdinal = .GetOrdinal("fEXPACC")
                fExpDateOrdinal = .GetOrdinal("fEXPDATE")
                fDocStateOrdinal = .GetOrdinal("fDOCSTATE")
                fFullCaptionOrdinal = .GetOrdinal("fFULLCAPTION")

                fBaseOrdinal = .GetOrdinal("fBASE")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills one row from reader
    ''' </summary>
    ''' <param name="reader">Data reader to get row from</param>
    Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
        Dim row = New FAInvNumsRow
        With row
            ' Identity columns are read in both modes, and a NULL in any of them makes the typed
            ' getter throw SqlNullValueException.
            .InvNumID = reader.GetInt32(fInvNumIDOrdinal)
            .InvNumCode = reader.GetString(fInvNumCodeOrdinal)
            .Card = reader.GetString(fCardOrdinal)
            .Caption = reader.GetString(fCaptionOrdinal)
            .Type = reader.GetString(fTypeOrdinal)
            .Group = reader.GetString(fGroupOrdinal)

            If Not mShortMode Then
                ' The document type byte is stored as fDocType and turned into the PurchasingType
                ' text by modDocs.DecodeDocType.
                .fDocType = reader.GetByte(fDocTypeOrdinal)
                .PurchasingType = modDocs.DecodeDocType(.fDocType, False)
                .PartID = reader.GetInt32(fPartIDOrdinal)
                .PartCode = reader.GetString(fPartCodeOrdinal)
                .PartAcc = reader.GetString(fPartAccOrdinal)
                .Department = reader.GetString(fDepartmentOrdinal)
                .EmplID = reader.GetInt32(fEmplIDRespInOrdinal)
                .EmplCode = reader.GetString(fEmplCodeOrdinal)
                .DateIn = reader.GetDateTime(fDateInOrdinal)
                .DocNum = reader.GetString(fDocNumOrdinal)
                .Maker = reader.GetString(fMakerOrdinal)
                ' fMAKEYEAR must be a 16-bit column to match GetInt16 and the Short property.
                .MakeYear = reader.GetInt16(fMakeYearOrdinal)
                .SerialNum = reader.GetString(fSerialNumOrdinal)
                .Passport = reader.GetString(fPassportOrdinal)
                .Brand = reader.GetString(fBrandOrdinal)
                .Descr = reader.GetString(fDescrOrdinal)
                .BalAcc = reader.GetString(fBalAccOrdinal)
                .DepAcc = reader.GetString(fDepAccOrdinal)
                .ExpAcc = reader.GetString(fExpAccOrdinal)
                ' fEXPDATE is the only column checked for DBNull: when it is NULL, ExpDate stays
                ' Nothing, while a NULL in any other column would throw.
                If Not reader.IsDBNull(fExpDateOrdinal) Then
                    .ExpDate = reader.GetDateTime(fExpDateOrdinal)
                End If
                .fDocState = reader.GetByte(fDocStateOrdinal)
                ' DocState holds the text that DocumentStates.Decode gives for the same byte that
                ' drove the account CASE in the query.
                .DocState = DocumentStates.Decode(.fDocState)
                .FullCaption = reader.GetString(fFullCaptionOrdinal)

                ' Base is the fBASE GUID that the full query joins to DOCUMENTS.fISN.
                .Base = reader.GetGuid(fBaseOrdinal)
            End If
        End With
        MyBase.AddRow(row)
    End Sub

    ''' <summary>
    ''' Загружает строку из таблицы по коду внеоборотной ценности
    ''' </summary>
    ''' <param name="InvNumCode">Код внеоборотной ценности</param>
    ''' <returns>Объект FAInvNumsRow или Nothing</returns>
    Public Function GetRowByCode(InvNumCode As String) As FAInvNumsRow
        ' Returns Nothing when no inventory number has that code, and otherwise the first record
        ' read.
        GetRowByCode = Nothing

        ' Rows is replaced with a new list before reading, so any rows this provider loaded
        ' earlier are dropped; afterwards Rows holds at most the one row found.
        Rows = New List(Of FAInvNumsRow)
        Using cmd = InnerMakeUpdatedSQLCommand(Nothing, InvNumCode)
            Using reader = cmd.ExecuteReader(CommandBehaviorFlag)
                BeforeFillRows(reader)
                ' Only the first record is read, even if several share the code; Rows(0) is taken
                ' as the row that ProcessDataReaderRow has just added through AddRow.
                If reader.Read() Then
                    ProcessDataReaderRow(reader)
                    Return Rows(0)
                End If
            End Using
        End Using
    End Function

End Class
#End Region

End Namespace
